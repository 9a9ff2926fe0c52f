' A text item that also carries a separate clip string. Clicking it puts that string on the
' clipboard as plain text, and it draws in red with a hand cursor. It saves the base text data
' first, then an Int32 version and the clip string, and reading expects the same order. Its
' properties dialog edits the shown text and the clip string together.
Imports WaspPad.general
Imports WaspPad.NoteTree
Imports WaspPad.NodeView
Namespace Clip
Friend Class CContent_Clip : Inherits CContent_Text

    Friend m_sClip As String = ""

    Public Overrides ReadOnly Property p_MouseOverCursor() As System.Windows.Forms.Cursor
        Get
            Return Cursors.Hand
        End Get
    End Property

    Sub New()
    End Sub

    Sub New(ByVal sText As String, ByVal sClip As String)
        m_sText = sText
        m_sClip = sClip
    End Sub

    ''' <summary>
    ''' Only the shown text is cut to the range; the whole clip string goes to the copy unchanged.
    ''' </summary>
    Friend Overrides Function Copy(Optional ByVal ceFrom As Integer = 0, Optional ByVal ceTo As Integer = -1) As IContent
        Return New CContent_Clip(CopyText(ceFrom, ceTo), m_sClip)
    End Function

    Friend Overrides ReadOnly Property p_ContentType() As EContentType
        Get
            Return EContentType.Clip
        End Get
    End Property

    Friend Overrides Function ProcessMouseDown(ByVal noteContainer As CNote, ByVal MouseArgs As CMouseArgs) As Boolean
        Dim dataClip As DataObject

        'Define dropped text as clipboard data 
        MouseArgs.m_treeEdit.Cursor = Cursors.WaitCursor
        ' Only the clip string is placed on the clipboard, never the shown text.
        dataClip = New DataObject()
        dataClip.SetData(DataFormats.Text, m_sClip)

        'Put data in clipboard
        Beep()
        Clipboard.SetDataObject(dataClip)

        MouseArgs.m_treeEdit.Cursor = Cursors.Default
        Return True
    End Function

    Friend Overrides Sub ReadFromBr(ByVal r As CReader)
        Dim iVersion As Integer

        MyBase.ReadFromBr(r)
        ' Only version 1 is read. Any other value calls gStop, and m_sClip keeps its value from
        ' before the read.
        iVersion = r.m_br.ReadInt32()
        If iVersion = 1 Then
            m_sClip = r.m_br.ReadString()
        Else
            gStop()
        End If
    End Sub

    Friend Overrides Sub WriteToBw_io(ByVal w As CWriter)
        MyBase.WriteToBw_io(w)
        ' The literal 1 is an Integer, so Write emits an Int32, which matches ReadInt32 in
        ' ReadFromBr. The order of base data, then version, then clip string must stay the same in
        ' both methods.
        w.m_bw.Write(1)
        w.m_bw.Write(m_sClip)
    End Sub

    Public Overrides ReadOnly Property p_colorUnselectedForeground() As System.Drawing.Color
        Get
            Return Color.Red
        End Get
    End Property


    Public Overrides ReadOnly Property p_bPropertiesAvailable() As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overrides Sub ServiceUserPropertyEditRequest(ByVal treeEdit As CTree)
        Dim prop As WClipProperties

        MyBase.ServiceUserPropertyEditRequest(treeEdit)

        prop = New WClipProperties
        prop.p_sText = m_sText
        prop.p_sClip = m_sClip

        ' Text and clip change only when the dialog ends with OK; the dialog is disposed either
        ' way.
        If prop.ShowDialog(treeEdit.FindForm) = Windows.Forms.DialogResult.OK Then
            m_sText = prop.p_sText
            m_sClip = prop.p_sClip
        End If
        prop.Dispose()
    End Sub
End Class
End Namespace
