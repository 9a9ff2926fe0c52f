Partial Friend Class CPrinter

#Region " Data "
    Private WithEvents m_PrintDocument As System.Drawing.Printing.PrintDocument
    Private m_tree As NodeView.CTree
    Private m_graphicsPrintMeasurement As Graphics
    Private m_iPageAt As Integer = 0
    Private m_ndAt As NodeView.CNode
    Private m_iLineAt As Integer = 0
    Private m_PrintOptions As CPrintOptions
    Private m_iCopiesToGo As Integer = 0
#End Region

#Region " New "
    Public Sub New(ByVal pd As System.Drawing.Printing.PrintDocument, ByVal tree As NodeView.CTree, ByVal PrintOptions As CPrintOptions)
        m_PrintDocument = pd

        ' Every later change here (printer target, expansion, expanders) is made on m_tree, never
        ' on the tree passed in.
        m_tree = tree.CopyEverythingButNodeTreeBinding
        m_iCopiesToGo = pd.DefaultPageSettings.PrinterSettings.Copies

        m_tree.SetTargetAsPrinter()
        ' Only-visible binds to the caller's tree's expansion; otherwise every branch is expanded
        ' for printing.
        If PrintOptions.m_bOnlyVisibleNodes Then
            'This is all there is to binding the node echos
            m_tree.CopyNodeTreeBinding(tree)
        Else
            m_tree.ForceTotalExpansion()
        End If
        m_tree.p_bShowExpanders = Not PrintOptions.m_bHideExpanders

        m_PrintOptions = PrintOptions

        ' Mono's PrinterSettings.CreateMeasurementGraphics throws NotImplementedException; a bitmap's
        ' graphics measures in the same units as Mono's printed and previewed pages.
        m_graphicsPrintMeasurement = Graphics.FromImage(New Bitmap(1, 1))
    End Sub

#Region " Printing events "

    Private Sub m_PrintDocument_BeginPrint(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintEventArgs) Handles m_PrintDocument.BeginPrint
        ' Page, node and line positions are reset at the start of every print run, so a second run
        ' starts from the top again.
        SetTo1stPage()
        ' The copies are printed page by page here, so the printer is asked for one (through new
        ' settings: p_iCopies reads the old, and Mono's PrinterSettings.Clone loses the printer).
        m_iCopiesToGo = p_iCopies
        Dim settings As New System.Drawing.Printing.PrinterSettings
        settings.PrinterName = m_PrintDocument.PrinterSettings.PrinterName
        settings.Copies = 1
        m_PrintDocument.PrinterSettings = settings
    End Sub

    Private Sub m_PrintDocument_EndPrint(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintEventArgs) Handles m_PrintDocument.EndPrint

    End Sub

    Public Sub SetTo1stPage()
        m_iPageAt = 0
        ' Assumes the tree holds at least one top-level node.
        m_ndAt = m_tree.Nodes(0)
        m_iLineAt = 0
    End Sub

#End Region

#End Region


    Private Sub m_PrintDocument_QueryPageSettings(ByVal sender As Object, ByVal e As System.Drawing.Printing.QueryPageSettingsEventArgs) Handles m_PrintDocument.QueryPageSettings

    End Sub

    Public ReadOnly Property p_bCollate() As Boolean
        Get
            Return Me.m_PrintDocument.DefaultPageSettings.PrinterSettings.Collate
        End Get
    End Property

    Public ReadOnly Property p_iCopies() As Integer
        Get
            Return Me.m_PrintDocument.DefaultPageSettings.PrinterSettings.Copies
        End Get
    End Property

End Class
