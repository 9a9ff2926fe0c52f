Imports Microsoft.VisualBasic.Collection
Imports WaspPad.general
Imports WaspPad.NodeView
Namespace NoteTree
''' <summary>
''' A text run inside a note. It stores a string, is edited one character at a time, and is saved as
''' one string. During layout it is broken into blocks that fit the line width. It also supplies
''' shared measure and draw helpers that use GDI+ for the printer and TextRenderer for the screen.
''' </summary>
Friend Class CContent_Text
    Implements IContent

    Private Const k_TextRenderingHint As System.Drawing.Text.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAlias
    ''' <summary>
    ''' Single-line and without padding. The caller's clip and translate transform are kept, so text
    ''' lands at the graphics' current offset.
    ''' </summary>
    Private Const k_TextFormattingFlags As Windows.Forms.TextFormatFlags = Windows.Forms.TextFormatFlags.NoPadding Or TextFormatFlags.PreserveGraphicsClipping Or Windows.Forms.TextFormatFlags.PreserveGraphicsTranslateTransform Or Windows.Forms.TextFormatFlags.SingleLine
    Protected m_sText As String = ""

    Sub GetListOfSubStreamIds(zIds As Collection) Implements IContent.GetListOfSubStreamIds
    End Sub

    Function GetPlainTextVersionCE() As String Implements IContent.GetPlainTextVersionCE
        Return GetPlainTextVersion()
    End Function

    Public Overridable Sub ServiceUserPropertyEditRequest(treeEdit As CTree) Implements IContent.ServiceUserPropertyEditRequest
    End Sub

    ReadOnly Overridable Property p_MouseOverCursor() As Cursor
        Get
            Return Cursors.IBeam
        End Get
    End Property

    Public Overridable ReadOnly Property p_bPropertiesAvailable() As Boolean Implements iContent.p_bPropertiesAvailable
        Get
            Return False
        End Get
    End Property

    Public Overridable ReadOnly Property p_colorUnselectedForeground() As System.Drawing.Color
        Get
            Return Color.Black
        End Get
    End Property

    ''' <summary>
    ''' Characters are inserted in place; any other kind of insertion makes the text split at that
    ''' position.
    ''' </summary>
    Function InsertionPermission(eAt As Integer, InsertionType As EInsertionType) As EInsertionPermission Implements Icontent.InsertionPermission
        Select Case InsertionType
            Case EInsertionType.Char
                Return EInsertionPermission.GoAhead
            Case Else
                Return EInsertionPermission.Split
        End Select
    End Function

    Friend Overridable Function ProcessMouseDown(noteContainer As CNote, MouseArgs As CMouseArgs) As Boolean Implements IContent.ProcessMouseDown
        Return False
    End Function

    Function GetPlainTextVersion() As String Implements IContent.GetPlainTextVersion
        Return m_sText
    End Function

    Function p_bIsEmpty() As Boolean Implements IContent.p_bIsEmpty
        Return m_sText = ""
    End Function

    Friend Function CopyText(Optional ceFrom As Integer = 0, Optional ceTo As Integer = -1) As String

        ' -1 means up to the end. For example, "hello" with ceFrom 1 and ceTo -1 gives "ello".
        If ceTo = -1 Then ceTo = m_sText.Length

        Return m_sText.Substring(ceFrom, ceTo - ceFrom)

    End Function

    Friend Overridable Function Copy(Optional ceFrom As Integer = 0, Optional ceTo As Integer = -1) As IContent Implements IContent.Copy
        Dim zCopy As New CContent_Text
        zCopy.m_sText = CopyText(ceFrom, ceTo)
        Return zCopy
    End Function

    Function GetObject(ObjectIndex As Integer) As Object Implements IContent.GetObject
        ' An out-of-range index returns Chr(0) instead of throwing.
        If ObjectIndex >= 0 And ObjectIndex < m_sText.Length Then
            Return m_sText.Chars(ObjectIndex)
        Else
            Return Chr(0)
        End If
    End Function

    ReadOnly Property p_iObjectCount() As Integer Implements IContent.p_iObjectCount
        Get
            Return m_sText.Length
        End Get
    End Property

    Sub InsertObject(exactAt As Integer, value As Object) Implements IContent.InsertObject
        ' Only Char values are inserted. Other types, or positions outside 0..Length, are silently
        ' ignored; exactAt = Length appends.
        If value.GetType Is GetType(Char) Then
            Dim c As Char = DirectCast(value, Char)
            If exactAt >= 0 And exactAt <= m_sText.Length Then
                m_sText = m_sText.Insert(exactAt, c)
            End If
        End If
    End Sub

    Friend Function DeleteObject(exactAt As Integer) As EDeleteContent Implements IContent.DeleteObject
        If exactAt >= 0 And exactAt < m_sText.Length Then
            m_sText = m_sText.Remove(exactAt, 1)
        End If
        ' Reports Yes whenever the text is now empty, so the caller can drop this content. This
        ' holds even when the position was out of range and nothing was removed.
        If p_bIsEmpty() Then
            Return EDeleteContent.Yes
        Else
            Return EDeleteContent.No
        End If
    End Function

    ReadOnly Property p_exactLen() As Integer Implements IContent.p_exactLen
        Get
            ' One more than the character count, so "abc" gives 4.
            Return m_sText.Length + 1
        End Get
    End Property

    ReadOnly Property p_sText() As String
        Get
            Return m_sText
        End Get
    End Property

    Sub New(sText As String)
        m_sText = sText
    End Sub

    Sub New()
    End Sub

    Friend Overridable Sub ReadFromBr(r As CReader) Implements IContent.ReadFromBr
        m_sText = r.m_br.ReadString
    End Sub

    Friend Overridable Sub WriteToBw_io(w As CWriter) Implements IContent.WriteToBw_io
        w.m_bw.Write(m_sText)
    End Sub

    Friend Overridable ReadOnly Property p_ContentType() As EContentType Implements IContent.p_ContentType
        Get
            Return EContentType.Text
        End Get
    End Property

    Public Enum ECharType
        Space
        Letter
        Ret
    End Enum

    ''' <summary>
    ''' Only a carriage return breaks a line; a line feed counts as a Letter.
    ''' </summary>
    Function GetCharType(c As Char) As ECharType
        Select Case c
            Case vbCr
                Return ECharType.Ret
            Case " "c
                Return ECharType.Space
        End Select
        Return ECharType.Letter
    End Function

    ''' <summary>
    ''' Walks the block's end backwards from the end of the group toward its start, measuring the
    ''' text from iBlock1st each time. It returns the first end index whose width fits scWidth, or
    ''' the group start if none fits, and leaves the measured width in sczBlockWidth. For example,
    ''' with block start 0 and a group at 4 of length 5, it tries lengths 9, 8, 7 and so on; if
    ''' length 7 fits, it returns 7, where the next block begins.
    ''' </summary>
    Function SplitAt(g As Graphics, scWidth As Double, ByRef sText As String, iBlock1st As Integer, iGroup1st As Integer, iGroupLen As Integer, fInUse As Font, ByRef sczBlockWidth As Double, RenderDest As ERenderDest) As Integer

        'find limit
        'xxxxxxxxLLLLL
        'xxLLLLLBBBBBB

        Dim iGroupEnd As Integer = iGroup1st + iGroupLen
        Dim iBlockEndMax As Integer = iGroup1st + iGroupLen - iBlock1st
        For iBlockEndTry As Integer = iBlockEndMax To iGroup1st - iBlock1st Step -1
            Dim siz As SizeF = MyMeasureText(g, fInUse, sText, iBlock1st, iBlockEndTry, RenderDest)
            sczBlockWidth = siz.Width
            If (siz.Width <= scWidth Or iGroupEnd = iGroup1st) Then
                'This is the latest possible ending
                Exit For
            End If
            iGroupEnd -= 1
        Next iBlockEndTry
        If iGroupEnd < 0 Then gStop()
        Return iGroupEnd

    End Function

    ''' <summary>
    ''' Draws the test string twice, the second copy starting at the first one's measured width, so
    ''' any gap or overlap shows whether measuring agrees with drawing.
    ''' </summary>
    Shared Sub Test(g As Graphics, ff As Font, b As Brush)
        Const c_sTest As String = "MMMMMMMM"
        Dim zf As New Font(New FontFamily("Arial"), 17, FontStyle.Regular, GraphicsUnit.Pixel)
        Dim siz As Size = TextRenderer.MeasureText(g, c_sTest, zf, Size.Empty, Windows.Forms.TextFormatFlags.PreserveGraphicsClipping Or Windows.Forms.TextFormatFlags.PreserveGraphicsTranslateTransform Or Windows.Forms.TextFormatFlags.NoPadding)
        TextRenderer.DrawText(g, c_sTest, zf, New Point(0, 0), Color.Black, Windows.Forms.TextFormatFlags.PreserveGraphicsClipping Or Windows.Forms.TextFormatFlags.PreserveGraphicsTranslateTransform Or Windows.Forms.TextFormatFlags.NoPadding)
        TextRenderer.DrawText(g, c_sTest, zf, New Point(siz.Width, 0), Color.Black, Windows.Forms.TextFormatFlags.PreserveGraphicsClipping Or Windows.Forms.TextFormatFlags.PreserveGraphicsTranslateTransform Or Windows.Forms.TextFormatFlags.NoPadding)
    End Sub


    Public Shared Sub MyDrawText(g As Graphics, ptAt As Point, sText As String, colorText As Color, f As Font, RenderDest As ERenderDest)
        ' The printer path draws with GDI+ and the screen path uses TextRenderer. MyMeasureText
        ' makes the same split, so widths match the way the text is drawn.
        If RenderDest = ERenderDest.Printer Then
            g.TextRenderingHint = k_TextRenderingHint
            ' 12 is the upper end of the valid TextContrast range of 0 to 12.
            g.TextContrast = 12
            Dim sf As StringFormat = StringFormat.GenericTypographic
            Using br As New SolidBrush(colorText)
                g.DrawString(sText, f, br, ptAt.X, ptAt.Y, sf)
            End Using
        Else
            TextRenderer.DrawText(g, sText, f, ptAt, colorText, k_TextFormattingFlags)
        End If
    End Sub

    Public Shared Function MyMeasureText(g As Graphics, f As Font, sText As String, iFirst As Integer, iLen As Integer, RenderDest As ERenderDest) As SizeF
        If RenderDest = ERenderDest.Printer Then
            ' On the printer path, a length of -1 means to the end of the string.
            If iLen = -1 Then iLen = sText.Length
            If sText = "" Then
                Return New SizeF(0, 0)
            End If
            Dim sf As StringFormat = StringFormat.GenericTypographic
            ' Trailing spaces are measured, so a block that ends in spaces gets their width too.
            sf.FormatFlags = sf.FormatFlags Or StringFormatFlags.MeasureTrailingSpaces
            g.TextRenderingHint = k_TextRenderingHint
            Dim ranges(0) As CharacterRange
            ranges(0).First = iFirst
            ranges(0).Length = iLen
            sf.SetMeasurableCharacterRanges(ranges)
            ' Only the chosen range is measured, but inside the full string, with a 10000-unit
            ' layout box so the text does not wrap.
            Using rg As System.Drawing.Region = g.MeasureCharacterRanges(sText, f, New Rectangle(0, 0, 10000, 10000), sf)(0)
                Return rg.GetBounds(g).Size
            End Using
        Else
            ' The screen path measures the substring on its own.
            sText = sText.Substring(iFirst, iLen)
            Return TextRenderer.MeasureText(g, sText, f, Size.Empty, k_TextFormattingFlags)
        End If
    End Function

    Sub AddBlocks(ri As CRecacheInfo, aba As CAddBlockArgs, ByRef scd1stLeft As Double) Implements IContent.AddBlocks
        Dim fontDef As Font = aba.m_fontDefault.m_font
        Dim zfont As CFont = aba.m_fontDefault
        ' Empty text still adds a zero-length block, so the content keeps a place in the layout.
        If m_sText = "" Then
            Dim zbNewBlock As New CBlock_Text(Me, 0, 0, 0, aba.m_NextBlockIsFirstOnLine, aba.m_fontDefault)
            aba.m_NextBlockIsFirstOnLine = EFirstOnLine.No
            aba.AddBlock(zbNewBlock)
        Else
            ' The space still free on the current line, taken from the caller's running left
            ' position.
            Dim scdLeftToFill As Double = aba.m_scWidth - scd1stLeft
            Dim scdLen As Integer = CInt(MyMeasureText(ri.m_g, fontDef, m_sText, 0, m_sText.Length, ri.m_RenderDest).Width)
            ' Uses strict less-than, so text that exactly fills the line goes through the
            ' splitting path.
            If scdLen < scdLeftToFill Then
                Dim zbNewBlock As New CBlock_Text(Me, 0, m_sText.Length, scdLen, aba.m_NextBlockIsFirstOnLine, zfont)
                aba.AddBlock(zbNewBlock)
                ' ByRef: the next content starts after this one.
                scd1stLeft = scd1stLeft + scdLen
                aba.m_NextBlockIsFirstOnLine = EFirstOnLine.No
            Else
                'String is going to overflow
                'Setup:

                Dim s As String = m_sText  'code manipulates this variable: does not change m_sText
                Dim iLen As Integer = s.Length
                Dim iFirst As Integer = 0
                Dim scBlockWidth As Double = scd1stLeft

                Dim siz As SizeF
                Dim nftob As EFirstOnLine = EFirstOnLine.Yes
                Dim iBlockWidthMax As Integer = -1
                Dim zbPrev As CBlock_Text = Nothing
                Dim zbCreated As CBlock_Text = Nothing
                Dim bFirstIteration As Boolean = True

                Dim bFirstOnLine As Boolean
                Dim iBlockFirst As Integer
                Dim iBlockLen As Integer
                Dim zCharType As ECharType
                Dim zNextCharType As ECharType

                Dim iGroupFirst As Integer = 0
                Dim iGroupLen As Integer = 0
                Dim iBlockFirstAbs As Integer = 0  'to pass to block constructor

                ' Each pass emits one block. s is trimmed so the consumed text drops off the
                ' front, and iBlockFirstAbs adds up the offset into m_sText. For example, "hello
                ' world" with a first block of 6 characters leaves s = "world" and iBlockFirstAbs
                ' = 6.
                While iFirst < iLen
                    iBlockFirstAbs += iFirst
                    s = s.Substring(iFirst)
                    iLen -= iFirst
                    iFirst = 0
                    ' nftob records whether this block starts a line. If it does, the full width
                    ' is available and the end-of-line flag from the last pass is cleared.
                    nftob = aba.m_NextBlockIsFirstOnLine
                    If nftob = EFirstOnLine.Yes Then
                        bFirstOnLine = False
                        scdLeftToFill = aba.m_scWidth
                    End If
                    scBlockWidth = 0
                    iBlockFirst = iFirst
                    bFirstIteration = True
                    ' Grows the block one group of same-type characters at a time until the line
                    ' is full or a return is met.
                    While Not bFirstOnLine And iFirst < iLen
                        zCharType = GetCharType(s.Chars(iFirst))
                        If zCharType = ECharType.Ret Then
                            ' The return is left out of the block but consumed, and the next block
                            ' is marked as a line start.
                            iBlockLen = iFirst - iBlockFirst
                            iFirst += 1
                            bFirstOnLine = True
                            aba.m_NextBlockIsFirstOnLine = EFirstOnLine.Yes
                        Else
                            zNextCharType = zCharType
                            iGroupFirst = iFirst
                            iGroupLen = 0
                            ' Advances iFirst over a run of the same character type, stopping at
                            ' the first character of a different type.
                            While iFirst < iLen And zNextCharType = zCharType
                                iGroupLen += 1
                                zNextCharType = GetCharType(s.Chars(iFirst))
                                If zNextCharType = zCharType Then iFirst += 1
                            End While
                            iBlockLen = iFirst - iBlockFirst
                        End If

                        If Not bFirstOnLine Then
                            siz = MyMeasureText(ri.m_g, fontDef, s, iBlockFirst, iBlockLen, ri.m_RenderDest)
                            'if the first item is too big, need to break the word anyway right now
                            If siz.Width > scdLeftToFill And iBlockLen <> 1 And zCharType <> ECharType.Space Then
                                If zCharType = ECharType.Space Then
                                    iFirst = SplitAt(ri.m_g, scdLeftToFill, s, iBlockFirst, iGroupFirst, iGroupLen, fontDef, scBlockWidth, ri.m_RenderDest)
                                ElseIf Not bFirstIteration Or scdLeftToFill <> aba.m_scWidth Then
                                    ' The block already holds earlier groups, or the line was not
                                    ' fresh, so the word moves whole to the next line by
                                    ' restarting at its group.
                                    iFirst = iGroupFirst
                                Else
                                    ' The word is alone on a fresh full-width line and still too
                                    ' wide, so it is split mid-word. If nothing fits, at least one
                                    ' character is taken so the loop always advances.
                                    Dim iSplit As Integer = SplitAt(ri.m_g, scdLeftToFill, s, iBlockFirst, iGroupFirst, iGroupLen, fontDef, scBlockWidth, ri.m_RenderDest)
                                    If iSplit <> iGroupFirst Then
                                        iFirst = iSplit
                                    Else
                                        iFirst = iSplit + 1
                                    End If
                                End If

                                iBlockLen = iFirst - iBlockFirst
                                bFirstOnLine = True
                                aba.m_NextBlockIsFirstOnLine = EFirstOnLine.Yes
                            Else
                                ' Everything so far fits, so its width is kept and the next group
                                ' is tried on the same line.
                                scBlockWidth = siz.Width
                                aba.m_NextBlockIsFirstOnLine = EFirstOnLine.No
                            End If
                        End If

                        ' After a space group the block is no longer a lone word, so later
                        ' overflow breaks before the word instead of splitting it.
                        If zCharType = ECharType.Space Then bFirstIteration = False
                    End While

                    ' Passes the block's start as an absolute index into m_sText.
                    zbCreated = New CBlock_Text(Me, iBlockFirstAbs + iBlockFirst, iBlockLen, scBlockWidth, nftob, zfont)

                    aba.AddBlock(zbCreated)
                    ' A block that starts a line resets the running left to its own width;
                    ' otherwise it adds its width.
                    If nftob = EFirstOnLine.Yes Then
                        scd1stLeft = scBlockWidth
                    Else
                        scd1stLeft = scd1stLeft + scBlockWidth
                    End If
                    zbPrev = zbCreated

                End While

                ' When this is the last content, its final block is flagged as the last on its
                ' line.
                If aba.m_bLastContent And zbPrev IsNot Nothing Then zbPrev.m_bLastOnLine = TRUE

            End If
        End If
    End Sub


End Class
End Namespace
