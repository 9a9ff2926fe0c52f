Imports SubStreams

Public Class SubStreamsTests
    <Fact>
    Public Sub WritesAndReadsBackASubStreamLongerThanOneBlock()
        Dim sFile As String = Path.GetTempFileName()
        File.Delete(sFile)
        Dim sError As String = ""
        Dim ms As CMultiStream = CMultiStream.OpenMultiStreamFile(sFile, FileMode.OpenOrCreate, EFileShare.ReadWrite_NoShare, sError)
        Assert.Equal("", sError)
        Dim ss As CSubStream = ms.OpenSubStream("data", CMultiStream.ECreateIfDoesNotExist.Yes, sError)
        Dim aData(9999) As Byte
        For i As Integer = 0 To aData.Length - 1
            aData(i) = CByte(i Mod 251)
        Next
        ss.Write(aData, 0, aData.Length)
        ss.Close()
        Assert.Equal("", ms.Close())

        ms = CMultiStream.OpenMultiStreamFile(sFile, FileMode.Open, EFileShare.Read_Shared, sError)
        Assert.Equal("", sError)
        ss = ms.OpenSubStream("data")
        Assert.Equal(10000L, ss.Length)
        Dim aBack(9999) As Byte
        Assert.Equal(10000, ss.Read(aBack, 0, 10000))
        Assert.Equal(aData, aBack)
        Assert.Contains("is correct", ms.CheckBlockIntegrity())
        ms.Close()
        File.Delete(sFile)
    End Sub
End Class
