' Gives a note a picture made of an unscaled size and an integer image id, where a positive id
' names a substream of the document, a negative id names an image in the temp store, and 0 means
' no image. WriteToBw_io and ReadFromBr share one tagged layout, and writing to a store can move a
' temp image into a new substream and change the id. AddBlocks scales the size for the view and
' places one CBlock_Picture, which draws the image and maps clicks to the two edit positions. A
' mouse-down near the block's right or bottom edge returns a CCaptor_Picture, which tracks a drag
' outline that keeps the image's proportions. On mouse-up the captor writes the new unscaled size
' back and records an undoable content change.
Namespace Picture

#Region "CContent_Picture"
Partial Friend Class CContent_Picture
    Implements NoteTree.IContent
    Private m_size As Size
    Private m_id As Integer = 0

    Public Sub GetListOfSubStreamIds(ByVal zIds As Microsoft.VisualBasic.Collection) Implements NoteTree.IContent.GetListOfSubStreamIds
        ' Only positive ids are substreams. Each id is added once, keyed by its lowercase text,
        ' and ids already present are skipped.
        If m_id > 0 Then
            If zIds.Contains(m_id.ToString.ToLower) = False Then
                zIds.Add(m_id.ToString.ToLower, m_id.ToString.ToLower)
            End If
        End If

    End Sub
    Public Sub WriteToBw_io(ByVal w As general.CWriter) Implements NoteTree.IContent.WriteToBw_io
        ' The layout is an Int16 tag, width, height, then a Boolean: True is followed by the image
        ' bytes, False by the Int32 id. ReadFromBr reads the same fields in the same order.
        w.m_bw.Write(CShort(23403))
        w.m_bw.Write(m_size.Width)
        w.m_bw.Write(m_size.Height)
        Dim img As Image = Nothing
        Dim imgNew As Image
        'If we are writing to the same WaspPad then simply write the id of the WaspPad.
        'Alternatively we could search and retrieve any available
        Select Case w.m_ImgDest
            ' For stream output the image is embedded inline when ReadImage can supply it;
            ' otherwise only the id is written below.
            Case Is = general.EImgDest.Stream
                img = general.ReadImage(m_id, w.m_temp, w.m_msSource)
            ' For store output, only a negative (temp) id is converted. The image is copied into a
            ' new substream and m_id takes that substream's id, so writing changes this content.
            ' If no destination or temp store is given, or the substream cannot be opened, the id
            ' becomes 0. Positive ids pass through unchanged.
            Case Is = general.EImgDest.Store
                img = Nothing
                If m_id < 0 Then
                    If w.m_msDest IsNot Nothing And w.m_temp IsNot Nothing Then
                        imgNew = general.ReadImage(m_id, w.m_temp, Nothing)
                        If imgNew IsNot Nothing Then

                            m_id = w.m_msDest.GetNextAvailableStreamId("")
                            Dim subImg As SubStreams.CSubStream = w.m_msDest.OpenSubStream(m_id.ToString, SubStreams.CMultiStream.ECreateIfDoesNotExist.Yes, "")
                            If subImg IsNot Nothing Then
                                general.WriteImgToStream(imgNew, subImg)
                                subImg.Close()
                            Else
                                m_id = 0
                            End If
                        End If
                    Else
                        m_id = 0

                    End If
                End If
        End Select
        ' img can be non-Nothing only after the Stream branch.
        If img IsNot Nothing Then
            w.m_bw.Write(True)
            general.WriteImgToBw(img, w.m_bw)
        Else
            w.m_bw.Write(False)
            w.m_bw.Write(m_id)
        End If

    End Sub

    ''' <summary>
    ''' Sets the size in logical units before scaling; CCaptor_Picture calls this on mouse-up with
    ''' the dragged size.
    ''' </summary>
    Public Sub SetUnscaledSize(ByVal szNew As Size)
        m_size = szNew
    End Sub
    Sub New(ByVal size As Size, ByVal id As Integer)
        m_id = id
        m_size = size
    End Sub

    Sub New()
    End Sub

    ''' <summary>
    ''' Reads the layout WriteToBw_io writes. An embedded image goes into the temp store under a new
    ''' negative id.
    ''' </summary>
    Public Sub ReadFromBr(ByVal r As general.CReader) Implements NoteTree.IContent.ReadFromBr
        ' An unknown tag calls general.gStop and reads no further fields.
        If r.m_br.ReadInt16 = 23403 Then
            m_size.Width = r.m_br.ReadInt32
            m_size.Height = r.m_br.ReadInt32
            If r.m_br.ReadBoolean Then
                Dim img As Image = general.ReadImgFromBr(r.m_br)
                m_id = 0
                ' If the image cannot be read or there is no temp store, the id stays 0 and the
                ' picture has no image.
                If img IsNot Nothing And r.m_temp IsNot Nothing Then m_id = r.m_temp.WriteImg(img)
            Else
                m_id = r.m_br.ReadInt32
            End If
        Else
            general.gStop()
        End If
    End Sub

    Public Sub ServiceUserPropertyEditRequest(ByVal treeEdit As NodeView.CTree) Implements NoteTree.IContent.ServiceUserPropertyEditRequest
    End Sub

    Public ReadOnly Property p_bPropertiesAvailable() As Boolean Implements NoteTree.IContent.p_bPropertiesAvailable
        Get
            Return False
        End Get
    End Property

    Public Function InsertionPermission(ByVal eAt As Integer, ByVal InsertionType As NoteTree.EInsertionType) As NoteTree.EInsertionPermission Implements NoteTree.IContent.InsertionPermission
        ' The picture spans two positions (p_exactLen is 2): position 0 inserts before it, and any
        ' other position inserts after it.
        If eAt = 0 Then
            Return NoteTree.EInsertionPermission.InsertContBefore
        Else
            Return NoteTree.EInsertionPermission.InsertContAfter
        End If
    End Function
    Public Function ProcessMouseDown(ByVal ntCont As NoteTree.CNote, ByVal ma As NoteTree.CMouseArgs) As Boolean Implements NoteTree.IContent.ProcessMouseDown
    End Function
    Public Function GetPlainTextVersion() As String Implements NoteTree.IContent.GetPlainTextVersion
        Return "Picture"

    End Function

    Public Function p_bIsEmpty() As Boolean Implements NoteTree.IContent.p_bIsEmpty
        Return False
    End Function

    Public Function Copy(Optional ByVal ceFrom As Integer = 0, Optional ByVal ceTo As Integer = -1) As NoteTree.IContent Implements NoteTree.IContent.Copy
        ' The range arguments are not used, and the copy keeps the same id, so both copies refer
        ' to the same stored image.
        Return New CContent_Picture(m_size, m_id)
    End Function

    Public Function GetObject(ByVal ObjectIndex As Integer) As Object Implements NoteTree.IContent.GetObject
        Return Nothing
    End Function

    Public ReadOnly Property p_iObjectCount() As Integer Implements NoteTree.IContent.p_iObjectCount
        Get
            Return 1
        End Get
    End Property

    Friend Function DeleteObject(ByVal exactAt As Integer) As NoteTree.EDeleteContent Implements NoteTree.IContent.DeleteObject
        Return NoteTree.EDeleteContent.Yes
    End Function

    Public ReadOnly Property p_ContentType() As NoteTree.EContentType Implements NoteTree.IContent.p_ContentType
        Get
            Return NoteTree.EContentType.Picture
        End Get
    End Property

    Public Sub AddBlocks(ByVal ri As NodeView.CRecacheInfo, ByVal aba As NodeView.CAddBlockArgs, ByRef sczLeft As Double) Implements NoteTree.IContent.AddBlocks
        Dim bFirstOnLine As Boolean
        Dim bWrapped As Boolean
        Dim block As CBlock_Picture
        Dim img As Image
        Dim scSize As Size
        ' scRoomLeft is not read again in this method.
        Dim scRoomLeft As Integer = CInt(ri.m_scdTreeRight - sczLeft)

        scSize = general.LCszToSCsz(m_size, ri.m_iNetScale)
        ' Wraps when the scaled width would pass the tree's right edge and the block is not
        ' already first on its line. Example: sczLeft 300, width 150, right edge 400; 450 is past
        ' 400, so it wraps and sczLeft restarts at 150.
        bWrapped = sczLeft + scSize.Width > ri.m_scdTreeRight And Not (aba.m_NextBlockIsFirstOnLine = NodeView.EFirstOnLine.Yes)
        If bWrapped Then
            sczLeft = scSize.Width
        Else
            sczLeft = sczLeft + scSize.Width
        End If
        ' The flag is cleared below after the block is added, so only the next block can inherit a
        ' pending first-on-line.
        bFirstOnLine = bWrapped Or aba.m_NextBlockIsFirstOnLine = NodeView.EFirstOnLine.Yes

        'find image in cache
        img = Nothing

        ' With id 0 the block gets no image; Render then draws nothing but still advances by the
        ' width.
        If m_id <> 0 Then
            img = aba.m_nodeTarget.GetImageViaCache(m_id, ri.m_msdStore, ri.m_tempStore)
        End If
        block = New CBlock_Picture(Me, scSize, bFirstOnLine, img)
        aba.AddBlock(block)
        aba.m_NextBlockIsFirstOnLine = NodeView.EFirstOnLine.No
    End Sub

    Public ReadOnly Property p_exactLen() As Integer Implements NoteTree.IContent.p_exactLen
        Get
            Return 2
        End Get
    End Property

    Public Sub InsertObject(ByVal exactAt As Integer, ByVal value As Object) Implements NoteTree.IContent.InsertObject

    End Sub

    Public Function GetPlainTextVersionCE() As String Implements NoteTree.IContent.GetPlainTextVersionCE
        Return "Picture"
    End Function
End Class
#End Region

#Region "CCaptor_Picture"
Friend Class CCaptor_Picture
    Implements NodeView.IMouseCaptor
    Private m_blockPicture As CBlock_Picture
    Private m_scBlockOriginal As Rectangle
    ''' <summary>
    ''' Which handle started the drag; only Right and Bottom change the outline.
    ''' </summary>
    Private m_grabbed As EPicHndlBit = EPicHndlBit.Body
    Private m_scDownAt As Point
    Private m_AspectRatio As Single = 1.0
    Private m_rectCursor As Rectangle
    Private m_node As NodeView.CNode
    ''' <summary>
    ''' The height is taken from the block, not from the rectangle passed in.
    ''' </summary>
    Sub New(ByVal blockPicture As CBlock_Picture, ByVal scBlock As Rectangle, ByVal grabbed As EPicHndlBit, ByVal scDownAt As Point, ByVal node As NodeView.CNode)
        scBlock.Height = blockPicture.p_scHeight
        m_blockPicture = blockPicture
        m_scBlockOriginal = scBlock
        m_grabbed = grabbed
        m_scDownAt = scDownAt
        m_rectCursor = scBlock
        m_node = node
    End Sub

    ''' <summary>
    ''' The grabbed axis grows by the mouse travel since mouse-down, and the other axis follows the
    ''' image's height/width ratio. Example: a 200x100 image gives ratio 0.5; dragging the right
    ''' handle 40 from width 100 gives width 140 and height 70.
    ''' </summary>
    Public Sub RedoCursorSize(ByVal scsAt As Point, ByVal tree As NodeView.CTree)
        If m_blockPicture IsNot Nothing Then
            If m_blockPicture.p_img IsNot Nothing Then
                Dim dRatio As Double
                Dim sz As Size = m_blockPicture.p_img.Size
                dRatio = sz.Height / m_blockPicture.p_img.Size.Width

                Select Case m_grabbed
                    Case EPicHndlBit.Bottom
                        m_rectCursor.Height = m_scBlockOriginal.Height + (scsAt.Y - m_scDownAt.Y)
                        m_rectCursor.Width = m_rectCursor.Height * (1 / dRatio)
                    Case EPicHndlBit.Right
                        m_rectCursor.Width = m_scBlockOriginal.Width + (scsAt.X - m_scDownAt.X)
                        m_rectCursor.Height = m_rectCursor.Width * dRatio
                    Case Else
                        'Body. Handled elsewhere.
                End Select
            End If
        End If

    End Sub
    Public Sub OnMouseMove(ByVal e As System.Windows.Forms.MouseEventArgs, ByVal MouseArgs As NoteTree.CMouseArgs) Implements NodeView.IMouseCaptor.OnMouseMove
        ' The old outline is invalidated before recomputing and the new one after, then Update
        ' repaints at once so no stale outline is left.
        MouseArgs.m_treeEdit.Invalidate(m_rectCursor)
        RedoCursorSize(MouseArgs.m_scAt, MouseArgs.m_treeEdit)
        MouseArgs.m_treeEdit.Invalidate(m_rectCursor)
        MouseArgs.m_treeEdit.Update()
    End Sub

    Public Sub OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs, ByVal MouseArgs As NoteTree.CMouseArgs) Implements NodeView.IMouseCaptor.OnMouseUp
        MouseArgs.m_treeEdit.Invalidate(m_rectCursor)
        RedoCursorSize(MouseArgs.m_scAt, MouseArgs.m_treeEdit)  'very likeley will invalidate, which is good.
        MouseArgs.m_treeEdit.Invalidate(m_rectCursor)
        If m_node IsNot Nothing Then
            Dim noteRestore As NoteTree.CNote = m_node.m_noteBoundTo
            If noteRestore IsNot Nothing Then
                Dim tree As NodeView.CTree = MouseArgs.m_treeEdit


                Dim contentChange As New NodeView.CContentChange
                contentChange.m_keyNoteTarget = m_node.p_sKey
                ' The content is copied before the size change, so the change record holds both
                ' the before and after states for undo.
                contentChange.m_zOldContent = noteRestore.CopyContent
                'need to adjust the new sizes

                Dim dScale As Double = general.modScale.ScaleToMultiplier(m_node.p_iNetScale)
                ' Converts the screen size back to logical units. Example: a multiplier of 2 and
                ' an outline of 140x70 give 70x35.
                Dim dPerLiRat As Double = 1 / dScale
                Dim szAdj As Size
                ' Each side is held to at least 10 logical units.
                szAdj.Width = Math.Max(CInt(dPerLiRat * m_rectCursor.Size.Width), 10)
                szAdj.Height = Math.Max(CInt(dPerLiRat * m_rectCursor.Size.Height), 10)
                m_blockPicture.p_pictureParent.SetUnscaledSize(szAdj)

                contentChange.m_zNewContent = noteRestore.CopyContent
                Dim selRecCurrent As NodeView.ISelectionRecord = tree.MakeSelRecFromCurrentSelection
                Dim selRecNew As New NodeView.CSelectionRecord_None
                ' The selection is captured before it is cleared, so the change record can restore
                ' it.
                tree.ClearSelectionAndCaret()
                Dim recChange As New NodeView.CRecord_Complex(tree, tree, "", contentChange, Nothing, Nothing, Nothing, selRecCurrent, selRecNew)
                tree.m_RecordCenter.AddAction(recChange)
                m_node.ReformatHeader_PropogateResizes_AndInvalidate()
            End If

        End If
    End Sub

    Public Sub RenderCursor(ByVal g As System.Drawing.Graphics) Implements NodeView.IMouseCaptor.RenderCursor
        'Rectangle required to be normalized
        Dim rect As New Rectangle(m_rectCursor.Location, m_rectCursor.Size)
        ' DrawRectangle covers width+1 by height+1 pixels, so shrinking by one keeps the outline
        ' inside the tracked rectangle. Rectangles of 1 pixel or less are not drawn.
        If rect.Height > 1 And rect.Width > 1 Then
            rect.Width -= 1
            rect.Height -= 1
            g.DrawRectangle(Pens.Black, rect)
        End If

    End Sub
End Class
#End Region

#Region "CBlock_Picture"
Friend Class CBlock_Picture
    Implements NodeView.IBlock
    Private m_Picture As CContent_Picture
    Private m_bFirstOnLine As Boolean = False
    Private m_bLastOnLine As Boolean = False
    Private m_scSize As Size
    Private m_img As Image
    Private m_scLineHeight As Integer = 0

    ''' <summary>
    ''' Shows the image in a dialog at its own size, shrunk to fit the screen less 10 pixels while
    ''' keeping its proportions. Example: a 3000x1500 image on 1910x1070 first becomes 2140x1070,
    ''' then 1910x955. Returns True whether or not there is an image.
    ''' </summary>
    Public Function OnDblClick(ByVal MouseArgs As NoteTree.CMouseArgs) As Boolean Implements NodeView.IBlock.OnDblClick
        If Me.m_img IsNot Nothing Then
            MouseArgs.m_treeEdit.FindForm()
            Dim sz As Size = m_img.Size
            Dim screenSize As Size = My.Computer.Screen.Bounds.Size
            screenSize.Width -= 10
            screenSize.Height -= 10
            Dim ratio As Double
            Dim pic As WPicture
            If screenSize.Width > 10 And screenSize.Height > 10 Then
                ratio = sz.Width / sz.Height
                If sz.Height > screenSize.Height Then
                    sz.Height = screenSize.Height
                    sz.Width = sz.Height * ratio
                End If
                If sz.Width > screenSize.Width Then
                    sz.Width = screenSize.Width
                    sz.Height = sz.Width / ratio
                End If
                pic = New WPicture
                pic.Size = sz
                pic.BackgroundImage = m_img
                pic.ShowDialog()
                pic.Dispose()

            End If
        End If
        Return True
    End Function
    Public ReadOnly Property p_img() As Image
        Get
            Return m_img
        End Get
    End Property
    Public ReadOnly Property p_pictureParent() As CContent_Picture
        Get
            Return m_Picture
        End Get
    End Property
    Public Property p_scLineHeight() As Integer Implements NodeView.IBlock.p_scLineHeight
        Get
            Return m_scLineHeight
        End Get
        Set(ByVal Value As Integer)
            m_scLineHeight = Value
        End Set
    End Property
    Sub New(ByVal pic As CContent_Picture, ByVal scSize As Size, ByVal bFirstOnLine As Boolean, ByVal img As Image)
        m_Picture = pic
        m_bFirstOnLine = bFirstOnLine
        m_scSize = scSize
        m_img = img

    End Sub

    Public Function GetBeFromScOffset(ByVal g As Graphics, ByVal scAt As Integer, ByVal RenderDest As general.ERenderDest) As Integer Implements NodeView.IBlock.GetBeFromScOffset
        ' The left half of the block maps to position 0 and the right half to 1; with width 100,
        ' offset 49 gives 0 and offset 50 gives 1.
        If scAt >= CInt(m_scSize.Width / 2) Then
            Return 1
        Else
            Return 0
        End If
    End Function

    Public Function GetScOffsetFromBe(ByVal g As Graphics, ByVal beAt As Integer, ByVal RenderDest As general.ERenderDest) As Integer Implements NodeView.IBlock.GetScOffsetFromBe
        ' Position 1 or more maps to the block's right edge.
        If beAt > 0 Then
            Return m_scSize.Width
        Else
            Return 0
        End If
    End Function

    Public ReadOnly Property p_bChopped() As Boolean Implements NodeView.IBlock.p_bChopped
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property p_bIsFirstOnLine() As Boolean Implements NodeView.IBlock.p_bIsFirstOnLine
        Get
            Return m_bFirstOnLine
        End Get
    End Property

    Public Property p_bIsLastOnLine() As Boolean Implements NodeView.IBlock.p_bIsLastOnLine
        Get
            Return m_bLastOnLine
        End Get
        Set(ByVal Value As Boolean)
            m_bLastOnLine = Value
        End Set
    End Property

    Public ReadOnly Property p_exactLen() As Integer Implements NodeView.IBlock.p_exactLen
        Get
            Return 2
        End Get
    End Property

    Public ReadOnly Property p_scWidth() As Integer Implements NodeView.IBlock.p_scWidth
        Get
            Return m_scSize.Width
        End Get
    End Property

    Public Sub Render(ByVal friFace As NodeView.CFaceRenderInfo, ByVal scsRectFace As System.Drawing.Rectangle, ByRef scsPtAt As System.Drawing.Point) Implements NodeView.IBlock.Render
        Dim rectPic As RectangleF
        Dim rectclip As RectangleF = friFace.m_graphics.ClipBounds
        rectPic = New RectangleF(scsPtAt.X, scsPtAt.Y, m_scSize.Width, m_scSize.Height)
        ' Drawing is skipped when the block lies outside the clip or has no image; the pen point
        ' still advances by the width below.
        If rectclip.IntersectsWith(rectPic) And m_img IsNot Nothing Then
            friFace.m_graphics.DrawImage(m_img, scsPtAt.X, scsPtAt.Y, m_scSize.Width, m_scSize.Height)
        End If
        scsPtAt.X += m_scSize.Width
    End Sub

    Public ReadOnly Property p_contentBound() As NoteTree.IContent Implements NodeView.IBlock.p_contentBound
        Get
            Return m_Picture
        End Get
    End Property

    Public Function GetHandleBit(ByVal scsBlockRect As Rectangle, ByVal scPt As Point) As EPicHndlBit
        ' Uses the picture's own height, since the passed rectangle may be taller. The right edge
        ' is tested first, so the corner counts as Right, and points beyond an edge also qualify.
        scsBlockRect.Height = m_scSize.Height
        If scsBlockRect.Right - scPt.X < 5 Then
            Return EPicHndlBit.Right
        End If
        If scsBlockRect.Bottom - scPt.Y < 5 Then
            Return EPicHndlBit.Bottom
        End If
        Return EPicHndlBit.Body
    End Function
    Public ReadOnly Property p_MouseOverCursor(ByVal scsBlockRect As Rectangle, ByVal scAt As Point) As Cursor Implements NodeView.IBlock.p_MouseOverCursor
        Get
            Select Case GetHandleBit(scsBlockRect, scAt)
                Case EPicHndlBit.Right
                    Return Cursors.SizeWE
                Case EPicHndlBit.Bottom
                    Return Cursors.SizeNS
                Case Else
                    Return Cursors.Hand
            End Select

        End Get
    End Property
    Public ReadOnly Property p_scHeight() As Integer Implements NodeView.IBlock.p_scHeight
        Get
            Return m_scSize.Height
        End Get
    End Property

    ''' <summary>
    ''' Only edge grabs start a captor; a grab on the body returns Nothing.
    ''' </summary>
    Public Function OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs, ByVal MouseArgs As NoteTree.CMouseArgs) As NodeView.IMouseCaptor Implements NodeView.IBlock.OnMouseDown
        Dim mc As NodeView.IMouseCaptor = Nothing
        Dim grabbed As Picture.EPicHndlBit = GetHandleBit(MouseArgs.m_scsBlock, MouseArgs.m_scAt)

        Select Case grabbed
            Case EPicHndlBit.Right, EPicHndlBit.Bottom
                mc = New Picture.CCaptor_Picture(Me, MouseArgs.m_scsBlock, grabbed, MouseArgs.m_scAt, MouseArgs.m_nodeHit)
            Case Else
                'body stuff is not draggable.
        End Select

        Return mc
    End Function

    Public Sub CheckIntegrity() Implements NodeView.IBlock.CheckIntegrity
    End Sub
End Class
#End Region
End Namespace
