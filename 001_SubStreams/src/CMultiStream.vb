Imports System.IO
Imports System.Collections.ObjectModel

''' <summary>
''' Packs many named sub-streams into one underlying stream cut into 4096-byte blocks. The last 8
''' bytes of each block hold the number of the next block in its chain, and 0 ends the chain. Block
''' 0 holds the header. Block 1 starts the index sub-stream, which stores every descriptor. Free
''' blocks form one more chain, running from m_iFirstUnusedBlock to m_iLastUnusedBlock.
''' </summary>
Public Class CMultiStream
    Private m_Stream As Stream
    Private m_brStream As BinaryReader
    Private m_bwStream As BinaryWriter

    ''' <summary>
    ''' Head of the free-block chain, or -1 when there are no free blocks; GetNextAvailableBlocks
    ''' takes blocks from here.
    ''' </summary>
    Private m_iFirstUnusedBlock As Long
    ''' <summary>
    ''' Tail of the free-block chain, kept so freed or new blocks can be linked on without walking
    ''' the whole chain.
    ''' </summary>
    Private m_iLastUnusedBlock As Long
    ''' <summary>
    ''' Count of blocks in the free chain. New sets it to -1 and formatting a new file sets it to 0,
    ''' so the free-list code tests for &lt;= 0 rather than = 0.
    ''' </summary>
    Private m_iNumUnusedBlocks As Long
    ''' <summary>
    ''' Total blocks, including header block 0. After ExtendFile the file length is this value times
    ''' 4096.
    ''' </summary>
    Private m_iNumberOfBlocksInFile As Long
    Private m_iNextPossibleSubStreamId As Integer ' number to start looking in the m_stream list to find the streamID
    ''' <summary>
    ''' Descriptors keyed by lowercased name, so every lookup and duplicate check ignores case.
    ''' </summary>
    Private m_zStreamDescs As Collection
    ''' <summary>
    ''' Descriptor of the index sub-stream, named "~". Its chain always starts at block 1, and it is
    ''' saved in the header rather than in the index itself.
    ''' </summary>
    Private m_FileIndexSsDesc As CSubStreamDesc
    Private m_ssFileIndex As CSubStream

    ''' <summary>
    ''' Deletes each listed sub-stream whose lowercased name is not a key in zIDs, so zIDs must use
    ''' lowercase keys. Targets are gathered into zDelete first because DeleteSubStream removes
    ''' items from m_zStreamDescs, which cannot change while it is being enumerated.
    ''' </summary>
    Public Sub DeleteUnusedStreams(ByVal zIDs As Collection)
        If Not p_bIsOpen Then Return

        Dim zDelete As Collection

        zDelete = New Collection
        For Each ssd As CSubStreamDesc In m_zStreamDescs
            If Not zIDs.Contains(ssd.m_sName.ToLower) Then zDelete.Add(ssd)
        Next
        For Each ssd As CSubStreamDesc In zDelete
            DeleteSubStream(ssd)
        Next
    End Sub


    ''' <summary>
    ''' The base version only reports whether a stream is already attached; CMultiStream_Delaid
    ''' overrides it to open the file on demand.
    ''' </summary>
    Overridable Function Open(Optional ByVal volume As EVolume = EVolume.Quiet) As Boolean
        Return p_bIsOpen
    End Function

    ''' <summary>
    ''' Substream names have to be unique in a multistream file. This increments a number until it finds an avialable name.
    ''' After calling this new streams can be created as use of namewill not be repeated
    ''' </summary>
    ''' <param name="sPre">Prefix to add to substream name. Must be lowercase (named by sPre.tolower+number)</param>
    ''' <returns></returns>
    Function GetNextAvailableStreamId(Optional ByVal sPre As String = "") As Integer
        ' Starts from the counter saved in the header and raises that counter by one per call,
        ' whatever id is returned. Example: counter 5, with "a5" and "a6" taken, returns 7 and
        ' leaves the counter at 6.
        Dim iId As Integer = m_iNextPossibleSubStreamId
        m_iNextPossibleSubStreamId += 1

        While IsSsdListed(sPre.ToLower & iId.ToString)
            iId += 1
        End While
        Return iId

    End Function

    Function NumberOfSubStreams() As Integer
        If p_bIsOpen Then Return m_zStreamDescs.Count
        Return 0
    End Function

    ''' <summary>
    ''' Walks a chain from iBlock and marks each visited block in aBlockReports, which is shared
    ''' across chains. It returns the block count, or 0 with a message appended to sError.
    ''' iLastBlock is set only when a 0 link is reached and otherwise stays -1.
    ''' </summary>
    Private Function CheckBlockStream(ByVal iBlock As Long, ByVal aBlockReports() As Boolean, ByRef sError As String, ByRef iLastBlock As Long) As Long
        Dim iNextBlock As Long
        Dim iNumBlocks As Long = 0
        Dim iLocation As Long  'location of next blocknumber

        iLastBlock = -1
        iLocation = 0
        iNextBlock = 0
        ' Cap on iterations so the walk cannot run forever; a cycle is normally caught sooner,
        ' because the revisited block is already marked.
        Dim iLoopProt As Long = 500000000
        If iBlock > 0 Then
            While iLoopProt > 0
                iLoopProt -= 1

                iNumBlocks += 1

                ' Check Error cases
                '
                If iBlock > 0 And iBlock < aBlockReports.Length Then
                    If aBlockReports(CInt(iBlock)) Then
                        sError = sError & "Block is reused-(" & iBlock.ToString & ") "
                        Return 0
                    Else
                        aBlockReports(CInt(iBlock)) = True
                    End If
                Else
                    System.Diagnostics.Debugger.Break()
                    sError = sError & "Out of range block in stream-(" & iBlock.ToString & ") "
                    iNumBlocks = 0
                    Return 0
                End If
                iLocation = BlockNumberToPhysicalLocationOfForwardLink(iBlock)

                m_Stream.Position = iLocation
                iNextBlock = m_brStream.ReadInt64()
                If iNextBlock = 0 Then
                    iLastBlock = iBlock
                    Return iNumBlocks
                Else
                    iBlock = iNextBlock
                End If
            End While

            Debugger.Break()
            sError = sError & "Block Stream Looped "
            Return 0
        Else
            Return 0
        End If

    End Function
    ''' <summary>
    ''' Checks one chain with CheckBlockStream, adds its block count to iTotBlocksUsed and appends
    ''' one report line. A negative isLen skips the length check, as done for the free chain, which
    ''' has no length. Returns the chain's last block, or -1 if the walk failed.
    ''' </summary>
    Friend Function ReportOnStream(ByVal sReportHeader As String, ByVal aBlockReports() As Boolean, ByVal iFirstBlock As Long, ByRef sReport As String, ByRef iTotBlocksUsed As Long, ByVal isLen As Long) As Long
        Dim iLastBlock As Long
        Dim iNumBlocks As Long
        Dim iNumReqBlocks As Long
        Dim sError As String
        sReport &= sReportHeader & " "
        sError = ""
        iNumBlocks = CheckBlockStream(iFirstBlock, aBlockReports, sError, iLastBlock)
        iTotBlocksUsed += iNumBlocks
        If isLen >= 0 Then
            iNumReqBlocks = CSubStream.GetNumberOfBlockRequiredForStreamLen(isLen)
            If iNumBlocks < iNumReqBlocks Then
                Debugger.Break()
                sError &= "number of blocks is less than number required for len (" & isLen.ToString & ") " & iNumReqBlocks.ToString & "/" & iNumBlocks.ToString & " (required/ actual) "
            End If
        End If

        If sError <> "" Then
            sReport &= sError
        Else
            sReport &= "OK Len= " & isLen.ToString & " blocks=" & iNumBlocks.ToString
        End If
        sReport &= vbCrLf
        Return iLastBlock
    End Function

    ''' <summary>
    ''' Builds a text report. It walks every descriptor chain, the index chain from block 1 and the
    ''' free chain, all into one marks array, so a block shared by two chains is reported as reused.
    ''' It then checks that every block from 2 upward was visited and that visited blocks plus the
    ''' header equal the stored count.
    ''' </summary>
    Function CheckBlockIntegrity() As String
        Dim sReport As String = ""

        If p_bIsOpen Then
            Dim iNumBlocksUsed As Long = 0


            If m_iNumberOfBlocksInFile < 2 Then
                Debugger.Break()
                Return "Multi stream only has " & m_iNumberOfBlocksInFile.ToString & " blocks."
            End If

            ' A VB array bound is the upper index, so the array length equals the block count and
            ' block numbers index it directly.
            Dim aBlockReports(CInt(m_iNumberOfBlocksInFile - 1)) As Boolean
            Dim iBlock As Long
            For iBlock = 0 To m_iNumberOfBlocksInFile - 1
                aBlockReports(CInt(iBlock)) = False ' This is an array index in array with length equal to number of blocks in stream
            Next

            Dim iLast As Long

            For Each ssd As CSubStreamDesc In m_zStreamDescs
                Me.ReportOnStream("stream " + ssd.m_sName, aBlockReports, ssd.m_iFirstBlock, sReport, iNumBlocksUsed, ssd.m_isLen)
            Next
            Me.ReportOnStream("File Index", aBlockReports, 1, sReport, iNumBlocksUsed, 0)


            If m_iFirstUnusedBlock > 0 Then
                iLast = Me.ReportOnStream("Unused Blocks", aBlockReports, m_iFirstUnusedBlock, sReport, iNumBlocksUsed, -1)
                ' The free chain's real end must match the stored tail, or later frees and
                ' extensions would link onto the wrong block.
                If iLast <> m_iLastUnusedBlock Then
                    Debugger.Break()
                    sReport = sReport & "Last Unused block did not match stream." & vbCrLf
                End If
            Else
                sReport = sReport & "Unused Blocks : None" & vbCrLf

            End If

            ' Blocks 0 and 1 are skipped here.
            For iBlock = 2 To m_iNumberOfBlocksInFile - 1
                If Not aBlockReports(CInt(iBlock)) Then
                    Debugger.Break()
                    sReport = sReport & "Unused block-(" & iBlock.ToString & ")" & vbCrLf
                End If
            Next ' iBlock

            ' Header block 0 belongs to no chain, so it is added once to the visited total.
            Dim iFileInfoHead As Long = 1
            If iNumBlocksUsed + iFileInfoHead <> m_iNumberOfBlocksInFile Then
                Debugger.Break()
                sReport = sReport & "Number of blocks wrong. Claimed=" & m_iNumberOfBlocksInFile.ToString _
                & " actual=" & (iNumBlocksUsed + iFileInfoHead).ToString
            Else
                sReport = sReport & "Number of blocks (" & m_iNumberOfBlocksInFile.ToString & ") is correct."
            End If
            sReport &= vbCrLf
            Return sReport
        End If

        Return "MultiFile is not opon"

    End Function

    ''' <summary>
    ''' Given the first block in a sub stream, follow though the blocks until the last block in the stream and count the number.
    ''' </summary>
    ''' <param name="iBlock"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function GetLastBlock(ByVal iBlock As Long, ByRef iNumBlocks As Long) As Long
        iNumBlocks = 0


        Dim iLoc As Long = 0
        Dim iNextBlock As Long = 0
        ' A valid chain cannot have more blocks than the file, so this bounds the walk.
        Dim iLoopProt As Long = m_iNumberOfBlocksInFile
        If iBlock > 0 Then
            While iLoopProt > 0
                iLoopProt -= 1
                If iBlock <= 0 OrElse iBlock >= m_iNumberOfBlocksInFile Then Return 0
                iNumBlocks += 1

                iLoc = BlockNumberToPhysicalLocationOfForwardLink(iBlock)
                m_Stream.Position = iLoc
                iNextBlock = m_brStream.ReadInt64()
                If iNextBlock = 0 Then
                    Return iBlock
                Else
                    iBlock = iNextBlock
                End If
            End While
            Return 0
        Else
            Return 0
        End If

    End Function

    ''' <summary>
    ''' Open means an underlying stream is attached; Close clears it.
    ''' </summary>
    ReadOnly Property p_bIsOpen() As Boolean
        Get
            Return Not m_Stream Is Nothing
        End Get
    End Property


    Private Sub RemoveSsd(ByVal ssd As CSubStreamDesc)
        Dim sName As String
        sName = ssd.m_sName.ToLower

        If m_zStreamDescs.Contains(sName) Then
            m_zStreamDescs.Remove(sName)
        End If
    End Sub
    Private Sub AddSsd(ByVal ssd As CSubStreamDesc)
        Dim sName As String
        sName = ssd.m_sName.ToLower
        ' A second descriptor whose name differs only in case is ignored, and the first one stays
        ' listed.
        If Not m_zStreamDescs.Contains(sName) Then m_zStreamDescs.Add(ssd, sName)

    End Sub
    Private Function IsSsdListed(ByVal sName As String) As Boolean
        Dim sSearchName As String

        sSearchName = sName.ToLower
        Return m_zStreamDescs.Contains(sSearchName)

    End Function
    ''' <summary>
    ''' Deletes a substream. its blocks will now belong to this file and may be be used if other substreams are expanded
    ''' </summary>
    ''' <param name="ssd"></param>
    ''' <remarks></remarks>
    Private Function DeleteSubStream(ByVal ssd As CSubStreamDesc) As String
        Dim sError As String
        sError = ""

        If Not ssd Is Nothing Then
            If p_bIsOpen Then

                If Not ssd.p_bIsOpen Then
                    Dim iLast As Long
                    Dim iNumBlocks As Long = 0
                    iLast = GetLastBlock(ssd.m_iFirstBlock, iNumBlocks)
                    If iLast > 0 Then

                        ' With no free tail there is nothing to link to, so the deleted chain
                        ' becomes the whole free list.
                        If m_iLastUnusedBlock > 0 Then
                            Dim iLocation As Long
                            iLocation = BlockNumberToPhysicalLocationOfForwardLink(m_iLastUnusedBlock)
                            m_Stream.Position = iLocation
                            m_bwStream.Write(CInt(ssd.m_iFirstBlock))
                        End If
                        m_iLastUnusedBlock = iLast

                        If m_iFirstUnusedBlock <= 0 Then m_iFirstUnusedBlock = ssd.m_iFirstBlock

                        m_iNumUnusedBlocks += iNumBlocks

                        Me.RemoveSsd(ssd)
                    End If
                Else
                    sError = "Can not deltete an open substream."
                End If
            Else
                sError = "Multistream file isnot open"
            End If
        End If
        Return sError
    End Function

    ''' <summary>
    ''' The name lookup ignores case. An unknown name yields the same message used for an unopened
    ''' file.
    ''' </summary>
    Function DeleteSubStream(ByVal sStream As String) As String
        Dim sError As String
        sError = ""
        Dim ssd As CSubStreamDesc
        ssd = Me.GetSubStreamDesc(sStream)
        If Not ssd Is Nothing Then
            sError = Me.DeleteSubStream(ssd)
        Else
            sError = "Multistream file isnot open"

        End If
        Return sError
    End Function

    ''' <summary>
    ''' Keeps sf as the backing stream. A non-empty stream is read as an existing file. An empty
    ''' writable stream is formatted as 8192 bytes, two blocks: header 0 and index block 1 with an
    ''' end link. An empty read-only stream is rejected. A writer is created only for a writable
    ''' stream, so every write path needs CanWrite.
    ''' </summary>
    Friend Function Initialize(ByVal sf As Stream) As String
        Dim sError As String = ""

        m_Stream = sf
        m_brStream = New BinaryReader(sf)
        If sf.CanWrite Then m_bwStream = New BinaryWriter(sf)


        If sf.Length > 0 Then
            sError = Me.ReadMultiStreamOverhead()
        Else

            If sf.CanWrite Then
                sf.SetLength(8192)

                m_iFirstUnusedBlock = -1
                m_iLastUnusedBlock = -1
                m_iNumUnusedBlocks = 0
                m_iNumberOfBlocksInFile = 2
                m_zStreamDescs = New Collection

                m_FileIndexSsDesc = New CSubStreamDesc(Me)
                m_FileIndexSsDesc.m_sName = "~"
                m_FileIndexSsDesc.m_iFirstBlock = 1
                m_FileIndexSsDesc.m_isLen = 0

                Dim iLocation As Long
                iLocation = BlockNumberToPhysicalLocationOfForwardLink(1)
                m_Stream.Position = iLocation
                ' Ends the index chain at block 1 with a zero link.
                m_bwStream.Write(0)

                m_ssFileIndex = m_FileIndexSsDesc.Open(sError)

                If sError = "" Then
                    Me.WriteMultiStreamOverhead()
                End If
            Else
                sError = "Can not read from an unitialized file."
            End If
        End If
        Return sError

    End Function


    ''' <summary>
    ''' Serializes every descriptor into the index sub-stream, each preceded by True, with False
    ''' ending the list. It then rewrites the header at block 0 in this order: tag (Int32), four
    ''' Int64 block fields, the next-id counter (Int32), then the index descriptor.
    ''' ReadMultiStreamOverhead reads these fields in exactly this order and width.
    ''' </summary>
    Friend Sub WriteMultiStreamOverhead()
        Dim bw As BinaryWriter
        bw = New BinaryWriter(m_ssFileIndex)
        bw.Seek(0, SeekOrigin.Begin)

        ' write ssds
        For Each ssd As CSubStreamDesc In m_zStreamDescs
            bw.Write(True)
            ssd.WriteToBw(bw)
        Next
        bw.Write(False) 'end of stream descrptions

        ' write file pointers 
        m_Stream.Position = 0
        ' Fixed tag that ReadMultiStreamOverhead compares to recognize the format.
        m_bwStream.Write(448378001) ' 4 bytes
        m_bwStream.Write(m_iFirstUnusedBlock) '8
        m_bwStream.Write(m_iLastUnusedBlock)
        m_bwStream.Write(m_iNumUnusedBlocks)
        m_bwStream.Write(m_iNumberOfBlocksInFile)
        m_bwStream.Write(m_iNextPossibleSubStreamId)

        Me.m_FileIndexSsDesc.WriteToBw(m_bwStream)

    End Sub

    ''' <summary>
    ''' Reverse of WriteMultiStreamOverhead: it reads the header fields, opens the index sub-stream
    ''' from its descriptor, then reads descriptors while each leading boolean is True. A wrong tag
    ''' breaks into the debugger and returns an error without reading further.
    ''' </summary>
    Friend Function ReadMultiStreamOverhead() As String
        Dim sError As String
        sError = ""

        Dim bRead As Boolean
        Dim iVer As Integer

        Dim brIndex As BinaryReader
        Dim ssd As CSubStreamDesc

        m_Stream.Position = 0
        iVer = m_brStream.ReadInt32
        If iVer = 448378001 Then
            m_iFirstUnusedBlock = m_brStream.ReadInt64
            m_iLastUnusedBlock = m_brStream.ReadInt64
            m_iNumUnusedBlocks = m_brStream.ReadInt64
            m_iNumberOfBlocksInFile = m_brStream.ReadInt64
            m_iNextPossibleSubStreamId = m_brStream.ReadInt32

            m_FileIndexSsDesc = New CSubStreamDesc(Me)
            m_FileIndexSsDesc.ReadFromBr(m_brStream)
        Else
            Call gstop()
            sError = "Underlying stream is not a multi stream."
        End If

        If sError = "" Then
            m_ssFileIndex = m_FileIndexSsDesc.Open(sError)
            If sError = "" Then

                ' Read md-steam-index
                brIndex = New BinaryReader(m_ssFileIndex)
                brIndex.BaseStream.Position = 0
                m_zStreamDescs = New Collection
                bRead = brIndex.ReadBoolean

                While bRead
                    ssd = New CSubStreamDesc(Me)
                    ssd.ReadFromBr(brIndex)
                    Me.AddSsd(ssd)
                    bRead = brIndex.ReadBoolean
                End While

            Else
                ' Failed to open m_ssFileIndex
            End If


        Else
            'sError has a message in it.
        End If

        Return sError
    End Function

    ''' <summary>
    ''' Runs only with a writer attached, so read-only files never rewrite their header or index.
    ''' </summary>
    Friend Sub Flush()
        If (Not m_Stream Is Nothing And Not m_bwStream Is Nothing) Then
            WriteMultiStreamOverhead()
            m_Stream.Flush()
        End If


    End Sub
    ''' <summary>
    ''' Writes pending metadata, closes each open sub-stream, then closes the stream. m_Stream is
    ''' cleared even when Close throws, so p_bIsOpen is False afterwards. Returns the exception
    ''' message, or "" on success.
    ''' </summary>
    Function Close() As String
        Dim sError As String
        sError = ""
        If p_bIsOpen Then
            If Not m_bwStream Is Nothing Then Flush()

            For Each ssd As CSubStreamDesc In m_zStreamDescs
                ssd.EnsureClosed()
            Next

            Try
                m_Stream.Close()
            Catch ex As Exception
                sError = ex.Message
            End Try

        End If

        m_Stream = Nothing

        Return sError
    End Function

    ''' <summary>
    ''' Maps EFileShare to an access and share pair; a value not matched keeps Read with no sharing.
    ''' On failure it returns Nothing with the exception message in sError. sError is not cleared on
    ''' success, so callers must pass "" in.
    ''' </summary>
    Shared Function OpenFileStream(ByVal sFile As String, ByVal FileMode As FileMode, ByVal access As EFileShare, ByRef sError As String) As System.IO.FileStream
        Dim fsFileStream As FileStream
        Dim ShareMode As FileShare
        Dim faAccess As FileAccess

        fsFileStream = Nothing
        ShareMode = FileShare.None
        faAccess = FileAccess.Read

        Select Case access
            Case EFileShare.Read_Shared
                ShareMode = FileShare.Read
                faAccess = FileAccess.Read

            Case EFileShare.Read_NoShare
                ShareMode = FileShare.None
                faAccess = FileAccess.Read

            Case EFileShare.ReadWrite_NoShare
                ShareMode = FileShare.None
                faAccess = FileAccess.ReadWrite
        End Select

        Try
            fsFileStream = New FileStream(sFile, FileMode, faAccess, ShareMode)
        Catch ex As Exception
            sError = ex.Message
            fsFileStream = Nothing
        End Try

        Return fsFileStream
    End Function


    ''' <summary>
    ''' Success is judged by sError staying "", so it must be empty on entry. The file is closed
    ''' again if the multi-stream fails to initialize.
    ''' </summary>
    Shared Function OpenMultiStreamFile(ByVal sFile As String, ByVal FileMode As FileMode, ByVal access As EFileShare, ByRef sError As String) As CMultiStream
        Dim msMultiStream As CMultiStream
        Dim fsFileStream As FileStream


        msMultiStream = Nothing

        fsFileStream = CMultiStream.OpenFileStream(sFile, FileMode, access, sError)
        If (Not fsFileStream Is Nothing) And sError = "" Then
            msMultiStream = CMultiStream.CreateMultiStream(fsFileStream, sError)
            If msMultiStream Is Nothing Then fsFileStream.Close()
        End If


        Return msMultiStream


    End Function


    ''' <summary>
    ''' Returns Nothing for a Nothing stream, leaving sError unchanged, or when Initialize reports
    ''' an error.
    ''' </summary>
    Friend Shared Function CreateMultiStream(ByVal stream As Stream, ByRef sError As String) As CMultiStream
        Dim msStream As CMultiStream


        msStream = Nothing

        If Not (stream Is Nothing) Then
            msStream = New CMultiStream
            sError = msStream.Initialize(stream)
            If sError <> "" Then msStream = Nothing
        End If
        Return msStream
    End Function

    Friend ReadOnly Property p_stream() As Stream
        Get
            Return m_Stream
        End Get
    End Property

    ''' <summary>
    ''' Defaults before Initialize; reading an existing header overwrites them.
    ''' </summary>
    Friend Sub New()
        m_iFirstUnusedBlock = -1
        m_iLastUnusedBlock = -1
        m_iNumUnusedBlocks = -1
        m_iNumberOfBlocksInFile = 0
        m_iNextPossibleSubStreamId = 1
    End Sub

    ''' <summary>
    ''' Grows the file by iNumBlocks blocks and links them in order onto the free-chain tail, ending
    ''' the last one with 0, then returns their numbers. Example: 5 blocks, extend by 3 gives length
    ''' 8*4096, blocks 5, 6 and 7 are added, and block 7's link is 0.
    ''' </summary>
    Friend Function ExtendFile(ByVal iNumBlocks As Long) As Collection(Of Long)
        Dim zRet As Collection(Of Long)
        zRet = New Collection(Of Long)
        If iNumBlocks > 0 Then
            Dim iBlock As Long
            Dim iNewFileLen As Long
            Dim iPrevLinkLocation As Long

            iNewFileLen = Me.m_iNumberOfBlocksInFile + iNumBlocks

            m_Stream.SetLength(iNewFileLen * 4096)

            iBlock = m_iNumberOfBlocksInFile
            iPrevLinkLocation = -1

            ' With no free blocks the first new block becomes both head and tail, and
            ' iPrevLinkLocation stays -1, so no earlier link is written.
            If m_iNumUnusedBlocks <= 0 Then
                m_iFirstUnusedBlock = iBlock
                m_iLastUnusedBlock = iBlock
            Else
                iPrevLinkLocation = Me.BlockNumberToPhysicalLocationOfForwardLink(m_iLastUnusedBlock)
            End If
            Do
                zRet.Add(iBlock)
                m_iLastUnusedBlock = iBlock
                m_iNumUnusedBlocks += 1
                If iPrevLinkLocation > 0 Then
                    m_Stream.Position = iPrevLinkLocation
                    m_bwStream.Write(CInt(iBlock))
                End If

                iPrevLinkLocation = Me.BlockNumberToPhysicalLocationOfForwardLink(iBlock)

                iBlock += 1
                If iBlock >= iNewFileLen Then
                    m_Stream.Position = iPrevLinkLocation
                    m_bwStream.Write(0)
                    Exit Do
                End If
            Loop
            m_iNumberOfBlocksInFile = iNewFileLen
        End If
        Return zRet
    End Function

    ''' <summary>
    ''' Removes iNumBlocks blocks from the head of the free chain, growing the file first if too few
    ''' are free. The taken blocks keep their links to each other, and the last one's link is zeroed
    ''' so they form their own chain. Returns an empty collection if there are still too few.
    ''' </summary>
    Friend Function GetNextAvailableBlocks(ByVal iNumBlocks As Long) As Collection(Of Long)
        Dim zRet As Collection(Of Long)
        Dim iLocation As Long

        zRet = New Collection(Of Long)

        If iNumBlocks > m_iNumUnusedBlocks Then
            ' Grows by the free count plus the request. Example: 2 free and 5 needed gives 7 new
            ' blocks, so 4 stay free after taking 5.
            Me.ExtendFile(m_iNumUnusedBlocks + iNumBlocks)
        End If

        If m_iNumUnusedBlocks >= iNumBlocks Then
            Dim iBlock As Long
            iBlock = m_iFirstUnusedBlock

            Do
                zRet.Add(iBlock)
                iLocation = BlockNumberToPhysicalLocationOfForwardLink(iBlock)
                m_Stream.Position = iLocation
                iBlock = m_brStream.ReadInt64

                ' The head moves to the taken block's successor.
                m_iFirstUnusedBlock = iBlock
                m_iNumUnusedBlocks -= 1

                ' An emptied free list resets both ends to -1, so ExtendFile starts a fresh chain.
                If m_iNumUnusedBlocks = 0 Then
                    m_iFirstUnusedBlock = -1
                    m_iLastUnusedBlock = -1
                End If

                iNumBlocks -= 1

                If iNumBlocks = 0 Then
                    m_Stream.Position = iLocation
                    m_bwStream.Write(0)
                    Exit Do
                End If
            Loop
        End If
        Return zRet
    End Function

    ''' <summary>
    ''' Takes iNumBlocks free blocks and links the first onto iBlock, which must be the end of an
    ''' existing chain. The new blocks are returned for the caller to fill; nothing is linked when
    ''' none could be taken.
    ''' </summary>
    Friend Function AppendBlocksAfter(ByVal iBlock As Long, ByVal iNumBlocks As Long) As Collection(Of Long)
        Dim iLocation As Long

        Dim zNewBlocks As Collection(Of Long)
        zNewBlocks = GetNextAvailableBlocks(iNumBlocks)
        If zNewBlocks.Count = 0 Then
            Return zNewBlocks
        End If
        iLocation = BlockNumberToPhysicalLocationOfForwardLink(iBlock)
        m_Stream.Position = iLocation
        m_bwStream.Write(zNewBlocks(0))
        Return zNewBlocks

    End Function


    Public Enum ECreateIfDoesNotExist
        Yes
        No
    End Enum
    ''' <summary>
    ''' Opens an existing sub-stream by name, ignoring case, or creates it when CreateIfDoesNotExist
    ''' is Yes. Returns Nothing if the file is closed, the sub-stream is already open, or it is
    ''' absent and not created; in that last case sError is left unchanged.
    ''' </summary>
    Function OpenSubStream(ByVal sStream As String, _
                           Optional ByVal CreateIfDoesNotExist As ECreateIfDoesNotExist = ECreateIfDoesNotExist.No, _
                           Optional ByRef sError As String = "") As CSubStream

        Dim ssd As CSubStreamDesc

        If p_bIsOpen Then
            ssd = Me.GetSubStreamDesc(sStream)
            If Not ssd Is Nothing Then
                Return ssd.Open(sError)
            ElseIf CreateIfDoesNotExist = ECreateIfDoesNotExist.Yes Then
                Return Me.OpenNewSubStream(sStream, sError)
            End If
        Else
            sError = "Multi stream isnot open"
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' A new sub-stream gets one block and length 0. Its descriptor is listed before opening, so it
    ''' stays listed even if Open fails. The name is stored as given, while the key is lowercased.
    ''' </summary>
    Private Function OpenNewSubStream(ByVal sStream As String, ByRef sError As String) As CSubStream
        Dim ss As CSubStream
        Dim zNewBlocks As Collection(Of Long)
        Dim ssd As CSubStreamDesc
        ss = Nothing

        If p_bIsOpen Then
            If Not Me.IsSsdListed(sStream) Then

                zNewBlocks = Me.GetNextAvailableBlocks(1)
                If zNewBlocks.Count = 1 Then
                    ssd = New CSubStreamDesc(Me)
                    ssd.m_sName = sStream
                    ssd.m_iFirstBlock = zNewBlocks(0)
                    ssd.m_isLen = 0
                    Me.AddSsd(ssd)

                    ss = ssd.Open(sError)
                End If
            Else
                sError = "Substream alrady exists called '" & sStream & "'"
            End If
        Else
            sError = "Multistream is not open."
        End If

        Return ss
    End Function

    Friend Function GetSubStreamDesc(ByVal sStream As String) As CSubStreamDesc
        If Not (m_zStreamDescs Is Nothing) Then
            If Me.IsSsdListed(sStream) Then
                Return CType(m_zStreamDescs(sStream.ToLower), CSubStreamDesc)
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Interogates the blohck hedder for the next block after iblock
    ''' </summary>
    ''' <param name="iBlock"></param>
    Friend Function GetStreamBlockAfter(ByVal iBlock As Long) As Long
        Dim iLocation As Long

        iLocation = BlockNumberToPhysicalLocationOfForwardLink(iBlock)

        m_Stream.Position = iLocation
        Return (m_brStream.ReadInt64)
    End Function

    ''' <summary>
    ''' Each block spans 4096 bytes, and its last 8 bytes, starting at offset 4088, hold the forward
    ''' link. Example: block 2 gives 2*4096+4088 = 12280.
    ''' </summary>
    Friend Function BlockNumberToPhysicalLocationOfForwardLink(ByVal iBlock As Long) As Long

        Return (iBlock * 4096L + 4088L)

    End Function

End Class
