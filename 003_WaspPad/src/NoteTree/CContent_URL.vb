Imports WaspPad.general
Imports WaspPad.NodeView
Namespace NoteTree
''' <summary>
''' Link content: text drawn in blue with a hand cursor, plus a target URL. A click opens the URL,
''' and the properties dialog edits both values.
''' </summary>
Friend Class CContent_URL
    Inherits CContent_Text

    Friend m_sURL As String = ""

    Public Overrides ReadOnly Property p_MouseOverCursor() As Cursor
        Get
            Return Cursors.Hand
        End Get
    End Property

    Sub New()
    End Sub

    Sub New(sText As String, sURL As String)
        m_sText = sText
        m_sURL = sURL
    End Sub

    Friend Overrides Function Copy(Optional ceFrom As Integer = 0, Optional ceTo As Integer = -1) As IContent
        ' Only the text is sliced; the copy keeps the full URL.
        Return New CContent_URL(Me.CopyText(ceFrom, ceTo), m_sURL)
    End Function

    Friend Overrides ReadOnly Property p_ContentType() As EContentType
        Get
            Return EContentType.URL
        End Get
    End Property

    Friend Overrides Function ProcessMouseDown(noteContainer As CNote, MouseArgs As CMouseArgs) As Boolean
        ' The wait cursor shows during the launch and is always reset afterwards, because launch
        ' exceptions are caught.
        MouseArgs.m_treeEdit.Cursor = Cursors.WaitCursor
        Dim proc As Process = Nothing
        Dim uriLink As Uri = Nothing
        Try
            ' Only a web link goes to the shell, so a stored path or command is never started.
            If Uri.TryCreate(m_sURL, UriKind.Absolute, uriLink) AndAlso (uriLink.Scheme = Uri.UriSchemeHttp Or uriLink.Scheme = Uri.UriSchemeHttps) Then
                proc = Process.Start(uriLink.AbsoluteUri)
            End If
        Catch ex As Exception
            proc = Nothing
        End Try
        ' Process.Start can return Nothing, for example when the shell hands the link to an
        ' existing process.
        If proc IsNot Nothing Then proc.Dispose()
        MouseArgs.m_treeEdit.Cursor = Cursors.Default
        Return TRUE
    End Function

    Friend Overrides Sub ReadFromBr(r As general.CReader)
        MyBase.ReadFromBr(r)
        ' Saved layout: the base text string, then an Int32 version, then the URL. WriteToBw_io
        ' always writes version 1, and any other version calls gStop.
        Dim iVersion As Integer = r.m_br.ReadInt32
        If iVersion = 1 Then
            m_sURL = r.m_br.ReadString
        Else
            gStop()
        End If
    End Sub

    Friend Overrides Sub WriteToBw_io(w As general.CWriter)
        MyBase.WriteToBw_io(w)
        w.m_bw.Write(1)
        w.m_bw.Write(m_sURL)
    End Sub

    Public Overrides ReadOnly Property p_colorUnselectedForeground() As System.Drawing.Color
        Get
            Return Color.Blue
        End Get
    End Property

    Public Overrides ReadOnly Property p_bPropertiesAvailable() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides Sub ServiceUserPropertyEditRequest(treeEdit As CTree)
        MyBase.ServiceUserPropertyEditRequest(treeEdit)
        Dim zd As New WLinkProperties
        zd.p_sText = m_sText
        zd.p_sURL = m_sURL
        ' The dialog's edits are applied only on OK; the dialog is disposed either way.
        If zd.ShowDialog(treeEdit.FindForm()) = Windows.Forms.DialogResult.OK Then
            m_sText = zd.p_sText
            m_sURL = zd.p_sURL
        End If
        zd.Dispose()
    End Sub


End Class
End Namespace
