' Captures detached copies of notes and their nested sub-notes, so that part of the note tree can
' be flattened to indented plain text or written to and read back from a binary stream. A CNoteImg
' holds a note's content items, its key, a flag telling whether its content was cut at the start,
' the end or both, and a CNoteListImg of child images. The two classes recurse into each other for
' building, paragraph output, key clearing and serialization. Reading must consume fields in
' exactly the order writing produced them. CSerializableBuffer pairs a type label with a raw byte
' array.
Imports System.Collections.ObjectModel
Imports System.IO
Imports WaspPad.NodeView
Imports WaspPad.general

Namespace NoteTree
    Friend Class CNoteListImg
        'obmen s bufferom
        Friend m_zSubNotes As New Collection(Of CNoteImg)
        ''' <summary>
        ''' Both sticky properties below return this single flag, so top and bottom stickiness are
        ''' never distinguished.
        ''' </summary>
        Friend m_bSticky As Boolean = False

        Public ReadOnly Property p_bIsTopSticky() As Boolean
            Get
                Return m_bSticky
            End Get
        End Property
        Public ReadOnly Property p_bIsBottomSticky() As Boolean
            Get
                Return m_bSticky
            End Get
        End Property
        ''' <summary>
        ''' Appends one paragraph per child image, depth first, so each child's own descendants
        ''' follow it one indent level deeper.
        ''' </summary>
        Public Sub GetCollectionOfParagraphs(ByVal zParas As Collection(Of String), ByVal iIndent As Integer)
            For Each note As CNoteImg In Me.m_zSubNotes
                note.GetCollectionOfParagraphs(zParas, iIndent)
            Next
        End Sub


        ''' <summary>
        ''' The layout is version 1 as Int32, the sticky flag, a True marker before each note image,
        ''' and one False marker as the terminator.
        ''' </summary>
        Public Sub WriteToBw_io(ByVal w As CWriter)
            w.m_bw.Write(1)
            w.m_bw.Write(Me.m_bSticky)
            For Each ni As CNoteImg In Me.m_zSubNotes
                w.m_bw.Write(True)
                ni.WriteToBw_io(w)
            Next
            w.m_bw.Write(False)
        End Sub
        ''' <summary>
        ''' Only version 1 is accepted, and any other value throws. The collection is replaced, so
        ''' earlier images are discarded, and reading stops at the first False marker.
        ''' </summary>
        Public Sub ReadFromBr_io(ByVal r As CReader)
            Dim iVersion As Integer = r.m_br.ReadInt32()
            If iVersion = 1 Then
                Me.m_bSticky = r.m_br.ReadBoolean()
                Me.m_zSubNotes = New Collection(Of CNoteImg)()
                While r.m_br.ReadBoolean()
                    Dim ni As New CNoteImg()
                    ni.ReadFromBr_io(r)
                    Me.m_zSubNotes.Add(ni)
                End While

                Return
            End If
            Throw New IOException("File Error")
        End Sub

        'no autonotes
        Public Sub ClearKeys()
            ' Blanks the key of every image in this subtree, recursing through child lists.
            For Each ni As CNoteImg In Me.m_zSubNotes
                ni.ClearKeys()
            Next
        End Sub
    End Class

    Friend Class CNoteImg
        Friend m_zContent As New Collection(Of IContent)
        Friend m_sKey As String = ""
        Friend m_SubNoteListImg As New CNoteListImg()

        Friend m_EndOpenness As EEndOpenness = EEndOpenness.None

        Public Sub GetCollectionOfParagraphs(ByVal zParas As Collection(Of String), ByVal iIndent As Integer)
            Dim sPara As String = ""
            ' The indent is three spaces per level; for example, iIndent 2 gives six leading
            ' spaces before the concatenated plain text of the content items.
            sPara = sPara.PadRight(iIndent * 3)

            For Each item As IContent In Me.m_zContent
                sPara += item.GetPlainTextVersion()
            Next
            zParas.Add(sPara)
            Me.m_SubNoteListImg.GetCollectionOfParagraphs(zParas, iIndent + 1)
        End Sub


        Public Sub New(ByVal sText As String)
            Me.m_zContent.Add(New CContent_Text(sText))
        End Sub
        Public Sub New(ByVal content As IContent, ByVal EndOpenness As EEndOpenness)
            Me.m_zContent.Add(content.Copy(0, -1))
            Me.m_EndOpenness = EndOpenness

        End Sub
        Public Sub New()

        End Sub
        'no autonotes
        Public Sub ClearKeys()
            Me.m_sKey = ""
            Me.m_SubNoteListImg.ClearKeys()
        End Sub
        ''' <summary>
        ''' Builds an image of the note bound to node, from content position ceFrom up to endpoint
        ''' ep.
        ''' </summary>
        Public Sub New(ByVal node As CNode, ByVal ep As CEndPoint, ByVal ceFrom As Integer)
            Dim note As CNote = node.m_noteBoundTo
            Me.m_sKey = note.p_sKey
            ' If the endpoint lies in a sub-note, this note's content after ceFrom is taken.
            ' Children before the endpoint's index are imaged whole, and the child at that index
            ' is imaged recursively from position 0 up to the nested endpoint. Openness stays None
            ' in this branch.
            If ep.p_bHasSub Then
                Me.m_zContent = note.CopyContentAfterCe(ceFrom, CNote.EEnsureNotEmpty.Yes)
                For i As Integer = 0 To ep.m_epSub.m_indexAt - 1
                    Me.m_SubNoteListImg.m_zSubNotes.Add(New CNoteImg(node.Nodes(i).m_noteBoundTo))
                Next
                Me.m_SubNoteListImg.m_zSubNotes.Add(New CNoteImg(node.Nodes(ep.m_epSub.m_indexAt), ep.m_epSub, 0))
            Else
                ' Otherwise the endpoint lies inside this note, so its offset is converted to a
                ' content position and no sub-notes are added.
                Dim ce As Integer = node.BeToCe(ep.m_beOffset, Nothing, 0, 0)
                Dim bContentIsCut As Boolean = False
                If ceFrom > 0 Then
                    Me.m_zContent = note.CopyContentBetweenCe(ceFrom, ce, CNote.EEnsureNotEmpty.Yes)
                    bContentIsCut = True
                Else
                    Me.m_zContent = note.CopyContentBeforeCe(ce, CNote.EEnsureNotEmpty.Yes)
                    bContentIsCut = False

                End If
                'и есть остальной контент
                If ce < note.p_ceLast Then
                    If bContentIsCut Then
                        m_EndOpenness = EEndOpenness.Both
                    Else
                        m_EndOpenness = EEndOpenness.end
                    End If
                Else
                    If bContentIsCut Then
                        m_EndOpenness = EEndOpenness.Start
                    Else
                        m_EndOpenness = EEndOpenness.None
                    End If
                End If
            End If

        End Sub

        ''' <summary>
        ''' Images the note from ceFrom to its end together with its sub-notes; a positive ceFrom
        ''' marks the start as cut.
        ''' </summary>
        Public Sub New(ByVal note As CNote, ByVal ceFrom As Integer)
            Me.m_zContent = note.CopyContentAfterCe(ceFrom, CNote.EEnsureNotEmpty.Yes)
            Me.m_sKey = note.p_sKey

            Me.m_SubNoteListImg = note.MakeImagesOfSublist()
            If ceFrom > 0 Then
                Me.m_EndOpenness = EEndOpenness.Start
            Else
                Me.m_EndOpenness = EEndOpenness.None
            End If
        End Sub

        ''' <summary>
        ''' Images the whole note and its sub-notes with no open ends.
        ''' </summary>
        Public Sub New(ByVal note As CNote)
            Me.m_zContent = note.CopyContent()
            Me.m_sKey = note.p_sKey


            Me.m_SubNoteListImg = note.MakeImagesOfSublist()
            Me.m_EndOpenness = EEndOpenness.None
        End Sub
        Public ReadOnly Property m_zSubNotes() As Collection(Of CNoteImg)
            Get
                Return Me.m_SubNoteListImg.m_zSubNotes
            End Get
        End Property

        ''' <summary>
        ''' Writes the version, key, openness as Int32 and content list, then the child list with
        ''' its own version header; ReadFromBr_io reads them in the same order.
        ''' </summary>
        Public Sub WriteToBw_io(ByVal w As CWriter)
            w.m_bw.Write(1)
            w.m_bw.Write(Me.m_sKey)
            w.m_bw.Write(CInt(Me.m_EndOpenness))
            CNote.WriteContentListToBw_io(Me.m_zContent, w)

            Me.m_SubNoteListImg.WriteToBw_io(w)
        End Sub
        Public Sub ReadFromBr_io(ByVal r As CReader)
            Dim iVersion As Integer = r.m_br.ReadInt32()
            If iVersion = 1 Then
                Me.m_sKey = r.m_br.ReadString()
                Me.m_EndOpenness = CType(r.m_br.ReadInt32(), EEndOpenness)
                Me.m_zContent = CNote.ReadContentListFromBr_io(r)
                ' A fresh child list replaces the one created at construction before it is filled
                ' from the stream.
                Me.m_SubNoteListImg = New CNoteListImg()
                Me.m_SubNoteListImg.ReadFromBr_io(r)
                Return
            End If
            Throw New IOException("Error reading stream.")
        End Sub

    End Class
    ''' <summary>
    ''' The Serializable attribute lets the type label and bytes pass through .NET serialization.
    ''' </summary>
    <System.Serializable()> _
    Friend Class CSerializableBuffer
        Public m_sType As String = ""
        Public m_buffer As Byte()
        Public Sub New(ByVal sType As String, ByVal buffer As Byte())
            Me.m_buffer = buffer
            Me.m_sType = sType
        End Sub
    End Class
End Namespace
