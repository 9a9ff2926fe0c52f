Imports SubStreams

Public Class SubStreamsTests
    ''' <summary>
    ''' GetTempFileName creates the file, so deleting it leaves a free path. That lets
    ''' FileMode.CreateNew succeed and lets OpenOrCreate build a fresh multistream.
    ''' </summary>
    Private Shared Function NewFile() As String
        Dim sFile As String = Path.GetTempFileName()
        File.Delete(sFile)
        Return sFile
    End Function

    ''' <summary>
    ''' Byte i is (i + iSeed) Mod 251, so it stays in 0..250 and CByte cannot overflow. For example,
    ''' seed 7 gives 7 at i=0 and 0 at i=244. A different seed shifts the pattern, so chunks written
    ''' with different seeds are told apart.
    ''' </summary>
    Private Shared Function MakeData(ByVal iLen As Integer, ByVal iSeed As Integer) As Byte()
        Dim aData(iLen - 1) As Byte
        For i As Integer = 0 To iLen - 1
            aData(i) = CByte((i + iSeed) Mod 251)
        Next
        Return aData
    End Function

    ''' <summary>
    ''' OpenOrCreate makes a new multistream when the file is missing and reopens it otherwise. Any
    ''' open error fails the test here.
    ''' </summary>
    Private Shared Function OpenFile(ByVal sFile As String, ByVal access As EFileShare) As CMultiStream
        Dim sError As String = ""
        Dim ms As CMultiStream = CMultiStream.OpenMultiStreamFile(sFile, FileMode.OpenOrCreate, access, sError)
        Assert.Equal("", sError)
        Return ms
    End Function

    ''' <summary>
    ''' The sub-stream is closed at once because an open sub-stream cannot be reopened or deleted.
    ''' </summary>
    Private Shared Sub WriteStream(ByVal ms As CMultiStream, ByVal sName As String, ByVal aData() As Byte)
        Dim ss As CSubStream = ms.OpenSubStream(sName, CMultiStream.ECreateIfDoesNotExist.Yes)
        ss.Write(aData, 0, aData.Length)
        ss.Close()
    End Sub

    Private Shared Function ReadStream(ByVal ms As CMultiStream, ByVal sName As String) As Byte()
        Dim ss As CSubStream = ms.OpenSubStream(sName)
        Dim aBack(CInt(ss.Length) - 1) As Byte
        ' It asks for 10 bytes more than Length. Getting back exactly Length shows that reads stop
        ' at the sub-stream's end rather than running into other blocks.
        Assert.Equal(aBack.Length, ss.Read(aBack, 0, aBack.Length + 10))
        ss.Close()
        Return aBack
    End Function

    <Fact>
    Public Sub CreatesAMultiStreamFileAndOpensItAgain()
        Dim sFile As String = NewFile()
        Dim sError As String = ""
        Dim ms As CMultiStream = CMultiStream.OpenMultiStreamFile(sFile, FileMode.CreateNew, EFileShare.ReadWrite_NoShare, sError)
        Assert.Equal("", sError)
        ' Close reports errors as a string, and an empty string means success.
        Assert.Equal("", ms.Close())
        Assert.False(ms.p_bIsOpen)

        ms = CMultiStream.OpenMultiStreamFile(sFile, FileMode.Open, EFileShare.ReadWrite_NoShare, sError)
        Assert.Equal("", sError)
        Assert.True(ms.p_bIsOpen)
        Assert.Equal(0, ms.NumberOfSubStreams())
        ms.Close()

        ' A file that is not a multistream is refused.
        File.WriteAllBytes(sFile, New Byte(8191) {})
        Assert.Null(CMultiStream.OpenMultiStreamFile(sFile, FileMode.Open, EFileShare.Read_Shared, sError))
        Assert.Equal("Underlying stream is not a multi stream.", sError)
        ' and its file is not left open.
        CMultiStream.OpenFileStream(sFile, FileMode.Open, EFileShare.ReadWrite_NoShare, sError).Close()
        File.Delete(sFile)
    End Sub

    <Fact>
    Public Sub WritesAndReadsBackASubStreamLongerThanOneBlock()
        Dim sFile As String = NewFile()
        Dim ms As CMultiStream = OpenFile(sFile, EFileShare.ReadWrite_NoShare)
        Dim aData() As Byte = MakeData(10000, 0)
        Dim ss As CSubStream = ms.OpenSubStream("data", CMultiStream.ECreateIfDoesNotExist.Yes)
        ' 10000 bytes need three blocks of 4088 data bytes, since two blocks hold only 8176. The
        ' second write starts inside the second block.
        ss.Write(aData, 0, 5000)
        ss.Write(aData, 5000, 5000)
        ' The parent's Close writes the index and closes the still open sub-stream.
        Assert.Equal("", ms.Close())
        Assert.False(ss.CanRead)

        ms = OpenFile(sFile, EFileShare.ReadWrite_NoShare)
        ss = ms.OpenSubStream("data")
        Assert.Equal(10000L, ss.Length)
        ' Seeking -10 from End puts the position at 9990, so asking for 10000 bytes returns only
        ' 10.
        ss.Seek(-10, SeekOrigin.End)
        Dim aBack(9999) As Byte
        Assert.Equal(10, ss.Read(aBack, 0, 10000))
        ' Bytes 4080 to 4095 straddle the first block's end at 4088: 8 come from block one and 8
        ' from block two.
        ss.Position = 4080
        Assert.Equal(16, ss.Read(aBack, 4080, 16))
        Assert.Equal(aData.Skip(4080).Take(16), aBack.Skip(4080).Take(16))
        ss.Close()
        ' ReadStream opens the sub-stream again, which starts at position 0 and reads the whole
        ' 10000 bytes.
        Assert.Equal(aData, ReadStream(ms, "data"))
        ms.Close()
        File.Delete(sFile)
    End Sub

    <Fact>
    Public Sub KeepsSeveralSubStreamsInOneFile()
        Dim sFile As String = NewFile()
        Dim ms As CMultiStream = OpenFile(sFile, EFileShare.ReadWrite_NoShare)
        Dim sError As String = ""
        Dim ssA As CSubStream = ms.OpenSubStream("A", CMultiStream.ECreateIfDoesNotExist.Yes)
        Dim ssB As CSubStream = ms.OpenSubStream("b", CMultiStream.ECreateIfDoesNotExist.Yes)
        ' Interleaved writes give interleaved chains of blocks.
        For i As Integer = 0 To 2
            ' Each pass gives A exactly one full block and B 3000 bytes, so after three passes A
            ' has 12264 bytes and B has 9000.
            ssA.Write(MakeData(4088, i), 0, 4088)
            ssB.Write(MakeData(3000, i + 7), 0, 3000)
        Next
        ' "a" collides with the open "A", so sub-stream names are compared without regard to case.
        ' The overload with sError reports the clash there.
        ms.OpenSubStream("a", CMultiStream.ECreateIfDoesNotExist.Yes, sError)
        Assert.Contains("already open", sError)
        ' Without ECreateIfDoesNotExist.Yes, an unknown name gives Nothing.
        Assert.Null(ms.OpenSubStream("missing"))
        ssA.Close()
        ssB.Close()
        WriteStream(ms, "c", MakeData(100, 3))
        ms.Close()

        ms = OpenFile(sFile, EFileShare.ReadWrite_NoShare)
        Assert.Equal(3, ms.NumberOfSubStreams())
        Dim aA() As Byte = ReadStream(ms, "a")
        Assert.Equal(3 * 4088, aA.Length)
        ' A's third block was written with seed 2, at offset 2 * 4088.
        Assert.Equal(MakeData(4088, 2), aA.Skip(2 * 4088).ToArray())
        Dim aB() As Byte = ReadStream(ms, "B")
        Assert.Equal(9000, aB.Length)
        ' B's second chunk came from pass i=1 with seed 1 + 7 = 8, at offset 3000. Looking B up as
        ' "B" again relies on names ignoring case.
        Assert.Equal(MakeData(3000, 8), aB.Skip(3000).Take(3000).ToArray())
        Assert.Equal(MakeData(100, 3), ReadStream(ms, "c"))
        ms.Close()
        File.Delete(sFile)
    End Sub

    <Fact>
    Public Sub GetNextAvailableStreamIdSkipsNamesInUse()
        Dim sFile As String = NewFile()
        Dim ms As CMultiStream = OpenFile(sFile, EFileShare.ReadWrite_NoShare)
        WriteStream(ms, "1", MakeData(1, 0))
        WriteStream(ms, "2", MakeData(1, 0))
        ' With "1" and "2" in use, the plain counter gives 3.
        Assert.Equal(3, ms.GetNextAvailableStreamId())
        WriteStream(ms, "3", MakeData(1, 0))
        Assert.Equal(2, ms.GetNextAvailableStreamId("img"))
        ms.Close()

        ' The counter is kept in the file.
        ms = OpenFile(sFile, EFileShare.ReadWrite_NoShare)
        Assert.Equal(4, ms.GetNextAvailableStreamId())
        ms.Close()
        File.Delete(sFile)
    End Sub

    <Fact>
    Public Sub DeletedSubStreamsFreeBlocksThatLaterWritesReuse()
        Dim sFile As String = NewFile()
        Dim ms As CMultiStream = OpenFile(sFile, EFileShare.ReadWrite_NoShare)
        WriteStream(ms, "a", MakeData(3 * 4088, 1))
        WriteStream(ms, "b", MakeData(2 * 4088, 2))
        WriteStream(ms, "keep", MakeData(10, 3))
        ms.Close()
        ' The file now holds a (3 blocks), b (2 blocks) and keep (1 block); this length is the
        ' baseline for reuse.
        Dim iLen As Long = New FileInfo(sFile).Length

        ms = OpenFile(sFile, EFileShare.ReadWrite_NoShare)
        Dim ss As CSubStream = ms.OpenSubStream("keep")
        ' DeleteSubStream returns an error string instead of throwing, and the test compares that
        ' text exactly.
        Assert.Equal("Can not deltete an open substream.", ms.DeleteSubStream("keep"))
        ss.Close()
        Assert.Equal("", ms.DeleteSubStream("a"))
        ms.Close()

        ms = OpenFile(sFile, EFileShare.ReadWrite_NoShare)
        Dim zKeep As New Collection
        zKeep.Add("keep", "keep")
        ' Every sub-stream whose name is not a key of zKeep is deleted, here b, which leaves keep
        ' as the only one.
        ms.DeleteUnusedStreams(zKeep)
        Assert.Equal(1, ms.NumberOfSubStreams())
        ' c needs 5 blocks, exactly the 3 freed by a plus the 2 freed by b, so the file must not
        ' grow.
        WriteStream(ms, "c", MakeData(5 * 4088, 4))
        ms.Close()
        Assert.Equal(iLen, New FileInfo(sFile).Length)

        ms = OpenFile(sFile, EFileShare.ReadWrite_NoShare)
        Assert.Equal(MakeData(5 * 4088, 4), ReadStream(ms, "c"))
        Assert.Equal(MakeData(10, 3), ReadStream(ms, "keep"))
        ms.Close()
        File.Delete(sFile)
    End Sub

    <Fact>
    Public Sub CheckBlockIntegrityReportsTheFileSoundAndFindsABrokenChain()
        Dim sFile As String = NewFile()
        Dim ms As CMultiStream = OpenFile(sFile, EFileShare.ReadWrite_NoShare)
        ' a takes 2 blocks and b takes 4. Deleting a frees 2, and c takes 1 of them, leaving the
        ' single unused block the report counts.
        WriteStream(ms, "a", MakeData(2 * 4088, 1))
        WriteStream(ms, "b", MakeData(4 * 4088, 2))
        Assert.Equal("", ms.DeleteSubStream("a"))
        WriteStream(ms, "c", MakeData(10, 3))
        Dim sReport As String = ms.CheckBlockIntegrity()
        Assert.Contains("is correct", sReport)
        Assert.DoesNotContain("Unused block-", sReport)
        Assert.Contains("Unused Blocks OK Len= -1 blocks=1", sReport)
        ms.Close()
        ' On a closed multistream, CheckBlockIntegrity returns this message instead of a report.
        Assert.Equal("MultiFile is not opon", ms.CheckBlockIntegrity())

        ' Linking the one block of "c" to itself makes a loop.
        Using fs As New FileStream(sFile, FileMode.Open)
            Dim bw As New BinaryWriter(fs)
            ' Blocks are 4096 bytes: 4088 data bytes followed by an 8-byte Long link to the next
            ' block. This offset is the link of block 2, and writing 2 points it at itself.
            fs.Position = 2 * 4096 + 4088
            bw.Write(2L)
        End Using
        ' Read_Shared opens the damaged file without writing to it, which is enough for the check.
        ms = OpenFile(sFile, EFileShare.Read_Shared)
        Assert.Contains("Block is reused-(2)", ms.CheckBlockIntegrity())
        ms.Close()
        File.Delete(sFile)
    End Sub

    <Fact>
    Public Sub DelaidMultiStreamOpensOnFirstUseAndAgainAfterClose()
        Dim sFile As String = NewFile()
        ' The constructor opens nothing. Open returns False because FileMode.Open needs the file,
        ' which does not exist yet.
        Dim msd As New CMultiStream_Delaid(sFile, FileMode.Open, EFileShare.ReadWrite_NoShare)
        Assert.False(msd.Open())

        Dim ms As CMultiStream = OpenFile(sFile, EFileShare.ReadWrite_NoShare)
        WriteStream(ms, "x", MakeData(5000, 5))
        ms.Close()

        Dim sError As String = ""
        ' Until Open succeeds, calls on the delayed stream fail and report through sError.
        Assert.Null(msd.OpenSubStream("x", CMultiStream.ECreateIfDoesNotExist.No, sError))
        Assert.Equal("Multi stream isnot open", sError)
        Assert.True(msd.Open())
        Assert.Equal(MakeData(5000, 5), ReadStream(msd, "x"))
        WriteStream(msd, "y", MakeData(10, 6))
        Assert.Equal("", msd.Close())
        Assert.False(msd.p_bIsOpen)
        ' After Close, Open reopens the same file with the settings given to the constructor.
        Assert.True(msd.Open())
        Assert.Equal(MakeData(10, 6), ReadStream(msd, "y"))
        msd.Close()
        File.Delete(sFile)
    End Sub

    <Fact>
    Public Sub ReadOnlyOpenReadsWhatAReadWriteOpenWrote()
        Dim sFile As String = NewFile()
        Dim ms As CMultiStream = OpenFile(sFile, EFileShare.ReadWrite_NoShare)
        Dim ss As CSubStream = ms.OpenSubStream("s", CMultiStream.ECreateIfDoesNotExist.Yes)
        Assert.True(ss.CanWrite)
        ' Write(String) stores a length prefix before the text, so ReadString below reads back
        ' exactly "hello".
        Dim bw As New BinaryWriter(ss)
        bw.Write("hello")
        bw.Write(42L)
        ' Closes the sub-stream but not the parent.
        bw.Close()
        Assert.True(ms.p_bIsOpen)
        ms.Close()

        ms = OpenFile(sFile, EFileShare.Read_Shared)
        ' Two Read_Shared opens can hold the same file at once.
        Dim ms2 As CMultiStream = OpenFile(sFile, EFileShare.Read_Shared)
        ss = ms.OpenSubStream("s")
        Assert.False(ss.CanWrite)
        Dim br As New BinaryReader(ss)
        Assert.Equal("hello", br.ReadString())
        Assert.Equal(42L, br.ReadInt64())
        ' After the string and the Long, the position equals Length, so nothing else was written
        ' to the sub-stream.
        Assert.Equal(ss.Length, ss.Position)
        Assert.Equal(1, ms2.NumberOfSubStreams())
        ms.Close()
        ms2.Close()
        File.Delete(sFile)
    End Sub
End Class
