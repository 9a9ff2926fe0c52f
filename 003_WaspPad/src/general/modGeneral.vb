' Shared helpers for path splitting, type tests and image storage. Images are stored as an 8-byte
' length followed by PNG bytes, and ReadImgFromBr reads that layout back. ReadImage chooses the
' source by the sign of the id: positive ids name a substream of the store, negative ids an entry
' in the temporary store, and zero gives Nothing.
Imports SubStreams

Namespace general
Module modGeneral
    Friend Const k_sBmpJpgAll_Filter As String = "Jpg(*.jpg)|*.jpg|Bmp(*.bmp)|*.bmp|All(*.*)|*.*"
    Friend Const k_iScaleMin As Integer = -10
    Friend Const k_iScaleMax As Integer = 20

    Public Sub SeparateFileFromPath(ByVal sFilePath As String, ByRef sPath As String, ByRef sFile As String)
        Dim i As Integer = sFilePath.LastIndexOf("\"c)
        ' Both ByRef outputs are left unchanged when there is no backslash (i = -1) or when it is
        ' the first or last character. For example, "C:\dir\a.txt" gives "C:\dir" and "a.txt".
        If i > 0 And i < sFilePath.Length - 1 Then
            sPath = sFilePath.Substring(0, i)
            sFile = sFilePath.Substring(i + 1)
        End If
    End Sub

    Public Function IsType(ByVal value As Object, ByVal T As System.Type) As Boolean
        If value Is Nothing Then Return False
        ' Only an exact match counts, so an instance of a derived class returns False.
        If value.GetType Is T Then Return True
        Return False
    End Function
    Public Function IsInterface(ByVal value As Object, ByVal t As System.Type) As Boolean
        If value Is Nothing Then Return False
        ' The interface is looked up by t.Name, which is its name without the namespace.
        If value.GetType.GetInterface(t.Name) IsNot Nothing Then Return True
        Return False
    End Function

    Public Function ReadImgFromBr(ByVal br As System.IO.BinaryReader) As System.Drawing.Image
        Dim img As Drawing.Image = Nothing
        Try
            Dim l As Long = br.ReadInt64
            Dim ms = New IO.MemoryStream
            ' The length prefix written by WriteImgToBw says how many bytes follow. Only
            ' IOException is caught, which breaks into the debugger and returns Nothing.
            ms.Write(br.ReadBytes(l), 0, l)
            ms.Position = 0
            img = System.Drawing.Image.FromStream(ms)
        Catch e As IO.IOException
            gStop()
            img = Nothing
        End Try
        Return img
    End Function
    Public Function ReadImgFromStream(ByVal sImg As System.IO.Stream) As System.Drawing.Image
        Dim br As System.IO.BinaryReader = New System.IO.BinaryReader(sImg)
        Return ReadImgFromBr(br)
    End Function
    Public Sub WriteImgToStream(ByVal img As System.Drawing.Image, ByVal sImg As System.IO.Stream)
        Dim bw As New System.IO.BinaryWriter(sImg)
        WriteImgToBw(img, bw)
    End Sub
    Public Sub WriteImgToBw(ByVal img As System.Drawing.Image, ByVal bw As System.IO.BinaryWriter)
        ' Save Img
        Dim ms As New System.IO.MemoryStream
        img.Save(ms, System.Drawing.Imaging.ImageFormat.Png)
        Dim l As Long = ms.Length
        ms.Position = 0
        bw.Write(l)
        ' GetBuffer returns the whole internal buffer, which can be longer than the data, so
        ' exactly l bytes are written after the length.
        bw.Write(ms.GetBuffer, 0, l)
    End Sub

    Public Function ReadImage(ByVal id As Integer, ByVal t As management.CTempStore, ByVal msStore As CMultiStream) As System.Drawing.Image
        Dim sImg As System.IO.Stream = Nothing
        If id > 0 And Not msStore Is Nothing Then
            If msStore.Open(EVolume.Quiet) Then
                ' The substream name is the decimal id, so id 7 opens "7". If the store fails to
                ' open, sImg stays Nothing and the result is Nothing.
                sImg = msStore.OpenSubStream(id.ToString, CMultiStream.ECreateIfDoesNotExist.No, "")
            End If
        ElseIf id < 0 And Not t Is Nothing Then
            sImg = t.OpenExisting(id, System.IO.FileAccess.Read)
        Else
            Return Nothing
        End If
        Dim img As Drawing.Image = Nothing
        If Not sImg Is Nothing Then
            If Not sImg Is Nothing Then
                Try
                    img = ReadImgFromStream(sImg)
                Finally
                    ' The source stream is closed whether or not reading succeeds.
                    sImg.Close()
                End Try
            End If
        End If
        ReadImage = img
    End Function

End Module
End Namespace
