' Holds a notebook's top-level notes, hands out note keys and data-file ids from counters, and
' reads and writes the whole tree as binary. Loading runs InitFromBr_io, then
' ReadFirstFewValues_io, then ReadNoteListFromDisk_io, which calls ReadNoteFromDisk_io once per
' note. Saving runs WriteToFile, which writes through WriteToBw_io into the "Main" substream of a
' multi-stream file. A random file id is set in the constructor and replaced by the one read on
' load. WriteToFile writes that id into each save and checks it before overwriting an existing
' file.
Imports System.Collections.ObjectModel

Namespace NoteTree
Friend Class CNoteBook
    Implements IRNotesParent

    Private m_zNotes As CRackOfNotes
    ''' <summary>
    ''' Next key handed out by GetNextNoteKey; InitFromBr_io restores it from disk, so keys continue
    ''' from the saved value after a load.
    ''' </summary>
    Private m_iNextNoteKey As Int32 = 0
    ''' <summary>
    ''' Next id handed out by GetNextDataFileId; it starts at 1, and a file with header version 0
    ''' resets it to 1.
    ''' </summary>
    Private m_iNextDataFileId As Int32 = 1


    ''' <summary>
    ''' Identity stamp written right after the version tag; WriteToFile will not overwrite a file
    ''' whose stored stamp differs from this one.
    ''' </summary>
    Private m_fileId As Int32 = 0

    Private m_Temp As management.CTempStore
    ''' <summary>
    ''' When non-empty, WriteToFile copies this file to a different target before writing; it is set
    ''' to the target path after each successful save.
    ''' </summary>
    Private m_sMultiFileSource As String = ""

    Public Property p_sMultiFile() As String
        Get
            Return m_sMultiFileSource
        End Get
        Set(ByVal value As String)
            m_sMultiFileSource = value
        End Set
    End Property

    Public Property p_TempStore() As management.CTempStore
        Get
            Return m_Temp
        End Get
        Set(ByVal value As management.CTempStore)
            m_Temp = value
        End Set
    End Property


    Public Function FindNoteFromKey(ByVal skey As String) As CNote
        Return m_zNotes.FindNoteFromKey(skey)
    End Function

    Public Function GetIndentSlowly() As Int32 Implements IRNotesParent.GetIndentSlowly
        Return -1
    End Function

    Public Function MakeNewNote() As CNote
        Return New CNote(Me)
    End Function

    ''' <summary>
    ''' Returns the counter's current value as text and then increments it, so a fresh notebook
    ''' hands out "0", "1", "2".
    ''' </summary>
    Public Function GetNextNoteKey() As String
        Dim sKey As String = m_iNextNoteKey.ToString
        m_iNextNoteKey += 1

        Return sKey
    End Function


    ''' <summary>
    ''' Searches each top-level note's subtree in order and returns the first match, or Nothing when
    ''' no note holds the key.
    ''' </summary>
    Public Function GetNoteFromKey(ByVal sKey As String) As CNote
        Dim it As CNote

        For Each itnote As CNote In Notes
            it = itnote.GetNoteFromKey(sKey)
            If it IsNot Nothing Then
                Return it
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Gathers the paragraphs of every note, starting each tree at level 0, and joins them with
    ''' CRLF between them but not after the last, so "a","b" gives "a" CRLF "b"; with no paragraphs
    ''' ReDim makes an empty array and the result is "".
    ''' </summary>
    Public Function GetTextVersion() As String
        Dim c As New Collection(Of String)

        For Each Note As CNote In Notes
            Note.GetCollectionOfParagraphs(c, 0)
        Next

        Dim as1() As String
        ReDim as1(c.Count - 1)

        Dim i As Int32 = 0
        For Each s As String In c
            If i <> c.Count - 1 Then
                s += vbCrLf
            End If

            as1(i) = s
            i += 1
        Next

        Return String.Concat(as1)
    End Function


    Public ReadOnly Property Notes() As CRackOfNotes
        Get
            Return m_zNotes
        End Get
    End Property

    Public Sub New()
        m_zNotes = New CRackOfNotes(Me)

        Randomize()

        ' Rnd returns a value in [0,1), so the id lies between 0 and Int32.MaxValue; Randomize
        ' seeds the generator from the system timer.
        m_fileId = CInt(Rnd() * Int32.MaxValue)
    End Sub

    Public Overridable Sub Event_SubNotesCleared() Implements IRNotesParent.Event_SubNotesCleared

    End Sub

    Friend Sub ReadNoteFromDisk_io(ByVal nodes As CRackOfNotes, ByVal r As general.CReader)
        Dim Note As New CNote(Me)
        Note.InitFromBr_io(r, Me)

        nodes.Add(Note)
    End Sub


    ''' <summary>
    ''' Reads an Int16 list version, then a scale (forced to 0 for version 0), an Int32 count and
    ''' that many notes. Version 23702 also lets the rack read more fields after the notes. A count
    ''' of 0 or less reads no notes.
    ''' </summary>
    Friend Sub ReadNoteListFromDisk_io(ByVal nodes As CRackOfNotes, ByVal r As general.CReader)
        Dim vers As Int16 = r.m_br.ReadInt16

        Select Case vers
            Case 0
                nodes.p_iRelScale = 0

                Dim c As Int32 = r.m_br.ReadInt32
                For iid As Int32 = 1 To c
                    ReadNoteFromDisk_io(nodes, r)
                Next

            Case 1
                nodes.p_iRelScale = r.m_br.ReadInt32

                Dim c As Int32 = r.m_br.ReadInt32
                For iid As Int32 = 1 To c
                    ReadNoteFromDisk_io(nodes, r)
                Next

            Case 23702
                nodes.p_iRelScale = r.m_br.ReadInt32

                Dim c As Int32 = r.m_br.ReadInt32
                For iid As Int32 = 1 To c
                    ReadNoteFromDisk_io(nodes, r)
                Next

                nodes.ReadInternalsFromBr(vers, r)
            Case Else
                Debugger.Break()
        End Select

    End Sub

    ''' <summary>
    ''' Returns the current id and then increments it, so a new notebook yields 1, 2, 3.
    ''' </summary>
    Public Function GetNextDataFileId() As Int32
        Dim id As Int32 = m_iNextDataFileId
        m_iNextDataFileId += 1

        Return id
    End Function

    ''' <summary>
    ''' Reads the Int16 header version. Version 17802 is followed by an Int32 file id, version 0 has
    ''' no id and reports 0, and any other value throws IOException, which WriteToFile catches as a
    ''' save error.
    ''' </summary>
    Public Function ReadFirstFewValues_io(ByVal br As IO.BinaryReader, ByRef iFileId As Int32) As Int16
        Dim vers As Int16 = br.ReadInt16

        Select Case vers
            Case 17802
                iFileId = br.ReadInt32

            Case 0
                iFileId = 0

            Case Else
                'warning
                general.gStop()

                Throw New IO.IOException("File format not recognized.")
        End Select

        Return vers
    End Function


    ''' <summary>
    ''' Clears the notes first so a load replaces them rather than adding to them. m_fileId is
    ''' passed ByRef, so the loaded file's stamp becomes this notebook's identity for later saves.
    ''' </summary>
    Public Sub InitFromBr_io(ByVal r As general.CReader)
        Notes.Clear()

        Dim vers As Int16 = ReadFirstFewValues_io(r.m_br, m_fileId)

        Select Case vers
            Case 0
                m_iNextNoteKey = r.m_br.ReadInt32
                m_iNextDataFileId = 1

                ReadNoteListFromDisk_io(Notes, r)

            Case 1, 17801
                m_iNextNoteKey = r.m_br.ReadInt32
                m_iNextDataFileId = r.m_br.ReadInt32

                ReadNoteListFromDisk_io(Notes, r)

            Case 17802
                m_iNextNoteKey = r.m_br.ReadInt32
                m_iNextDataFileId = r.m_br.ReadInt32

                ReadNoteListFromDisk_io(Notes, r)

            Case Else
                general.gStop()
        End Select
    End Sub

    ''' <summary>
    ''' Writes the layout that InitFromBr_io reads for version 17802: an Int16 tag, then Int32 file
    ''' id, next note key and next data file id, then the note list.
    ''' </summary>
    Public Sub WriteToBw_io(ByVal w As general.CWriter)
        w.m_bw.Write(CShort(17802))
        w.m_bw.Write(m_fileId)

        w.m_bw.Write(m_iNextNoteKey)
        w.m_bw.Write(m_iNextDataFileId)


        CNote.WriteNoteListToDisk_io(Me.Notes, w)
    End Sub


    ''' <summary>
    ''' Saves to sFilePath. If any step sets sErr, it shows a message box and returns False.
    ''' </summary>
    Public Function WriteToFile(ByVal sFilePath As String) As Boolean
        Dim bSuccess As Boolean = True

        Dim mstream As SubStreams.CMultiStream = Nothing

        If bSuccess = True Then
            'Copy file over to dest.
            'Open dest.
            Dim sErr As String = ""

            ' With no source file, any existing target is deleted so the multi-stream starts
            ' empty. When saving to a different path, the source is copied there first so its
            ' substreams exist in the target.
            If p_sMultiFile = "" Then
                If My.Computer.FileSystem.FileExists(sFilePath) = True Then
                    Try
                        My.Computer.FileSystem.DeleteFile(sFilePath)
                    Catch ex As Exception
                        sErr = ex.Message
                    End Try
                End If
            Else
                If p_sMultiFile <> sFilePath Then
                    Try
                        My.Computer.FileSystem.CopyFile(p_sMultiFile, sFilePath, True)

                    Catch ex As Exception
                        sErr = ex.Message
                    End Try
                End If
            End If


            If sErr = "" Then
                mstream = SubStreams.CMultiStream.OpenMultiStreamFile(sFilePath, IO.FileMode.OpenOrCreate, SubStreams.EFileShare.ReadWrite_NoShare, sErr)
                If mstream Is Nothing And sErr = "" Then
                    sErr = "File Error."
                End If

                If sErr <> "" Then
                    mstream = Nothing
                End If
            End If

            If sErr = "" Then
                Dim s As SubStreams.CSubStream = mstream.OpenSubStream("Main", SubStreams.CMultiStream.ECreateIfDoesNotExist.Yes, sErr)

                If sErr = "" Then
                    Dim bw As New IO.BinaryWriter(s)
                    Dim w As New general.CWriter(bw, mstream, general.EImgDest.Store, Nothing, p_TempStore)

                    Try
                        ' A non-empty Main substream already holds a saved notebook. Its header is
                        ' read to compare stamps, then the stream is rewound so WriteToBw_io
                        ' writes from the start.
                        If s.Length > 0 Then
                            Dim iFileId As Int32 = 0

                            Dim br As New IO.BinaryReader(s)
                            ReadFirstFewValues_io(br, iFileId)

                            s.Seek(0, IO.SeekOrigin.Begin)

                            If iFileId <> m_fileId Then
                                sErr = "File has been destroyed since it was loaded."
                            End If

                        End If

                        If sErr = "" Then
                            WriteToBw_io(w)

                        End If

                    Catch ex2 As IO.IOException
                        sErr = ex2.Message
                    End Try

                    ' The keep list handed to DeleteUnusedStreams is the substream ids reported by
                    ' the notes plus "main", so other substreams are removed from the file.
                    If sErr = "" Then
                        Dim c As New Microsoft.VisualBasic.Collection
                        Me.Notes.GetListOfSubStreamIds(c)

                        c.Add("main", "main")

                        Try
                            mstream.DeleteUnusedStreams(c)
                        Catch ex2 As IO.IOException
                            sErr = ex2.Message
                        End Try
                    End If
                End If

                ' Closed whether or not the main substream opened, so the file is released.
                Try
                    mstream.Close()
                    bSuccess = True
                Catch ex As Exception
                    sErr = ex.Message
                End Try

                mstream = Nothing
            End If


            If sErr <> "" Then
                MsgBox(sErr, MsgBoxStyle.OkOnly, "Error saving '" + sFilePath + "'")
                bSuccess = False
            Else
                m_sMultiFileSource = sFilePath
            End If
        End If


        Return bSuccess
    End Function

#Region "IRParent"
    ''' <summary>
    ''' A note added at the root belongs to this notebook and has no parent note.
    ''' </summary>
    Public Sub Event_NoteAdded(ByVal Note As NoteTree.CNote) Implements NoteTree.IRNotesParent.Event_NoteAdded
        Note.p_notebookParent = Me
        Note.p_noteParent = Nothing
    End Sub

    Public Sub Event_NoteRemoved(ByVal Node As NoteTree.CNote) Implements NoteTree.IRNotesParent.Event_NoteRemoved

    End Sub
#End Region

End Class
End Namespace
