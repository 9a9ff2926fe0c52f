Imports Microsoft.VisualBasic.Collection
Imports WaspPad.general
Imports WaspPad.NodeView
Namespace NoteTree
''' <summary>
''' A note's checkbox item holding one Boolean state. A click toggles it and records an undo step.
''' It is saved as a single Boolean and laid out as one square block as wide as the default font is
''' high.
''' </summary>
Friend Class CContent_CheckBox
    Implements IContent

    ''' <summary>
    ''' The checked state. Copy duplicates it, and it is the only value that ReadFromBr and
    ''' WriteToBw_io read or write.
    ''' </summary>
    Friend m_bState As Boolean = False

    Public Sub ServiceUserPropertyEditRequest(treeEdit As CTree) Implements IContent.ServiceUserPropertyEditRequest
    End Sub

    ReadOnly Property p_bPropertiesAvailable() As Boolean Implements IContent.p_bPropertiesAvailable
        Get
            Return FALSE
        End Get
    End Property

    Function InsertionPermission(eAt As Integer, InsertionType As EInsertionType) As EInsertionPermission Implements IContent.InsertionPermission
        ' The box itself never takes inserted text. At offset 0 new content goes before it; at any
        ' other offset it goes after it.
        If eAt = 0 Then Return EInsertionPermission.InsertContBefore
        Return EInsertionPermission.InsertContAfter
    End Function

    Public Function ProcessMouseDown(ntCont As CNote, ma As CMouseArgs) As Boolean Implements IContent.ProcessMouseDown

        Dim rec As CRecord_Complex
        Dim change As New CContentChange
        change.m_keyNoteTarget = ntCont.p_sKey
        ' The content is copied once before the toggle and once after, so the change record holds
        ' both states for undo and redo. Moving the toggle outside these two copies would store
        ' the same state twice.
        change.m_zOldContent = ntCont.CopyContent()
        m_bState = Not m_bState
        change.m_zNewContent = ntCont.CopyContent()
        Dim SelectionAfter As CSelectionRecord_None = Nothing
        ' The selection is captured before it is cleared, so undoing restores it. The selection
        ' after the toggle is recorded as none.
        Dim zsr As ISelectionRecord = ma.m_treeEdit.MakeSelRecFromCurrentSelection()
        SelectionAfter = New CSelectionRecord_None()
        ma.m_treeEdit.ClearSelectionAndCaret()
        rec = New CRecord_Complex(ma.m_treeEdit, ma.m_treeEdit, "", change, Nothing, Nothing, Nothing, zsr, SelectionAfter)
        ma.m_treeEdit.m_RecordCenter.AddAction(rec)
        ma.m_treeEdit.InvalidateNoteContents(ntCont)
        ' True tells the caller that the click was consumed here.
        Return True
    End Function

    Function GetPlainTextVersion() As String Implements IContent.GetPlainTextVersion
        If m_bState Then
            Return "[X]"
        Else
            Return "[0]"
        End If
    End Function

    Function p_bIsEmpty() As Boolean Implements IContent.p_bIsEmpty
        Return FALSE
    End Function

    Function Copy(Optional ceFrom As Integer = 0, Optional ceTo As Integer = -1) As IContent Implements IContent.Copy
        Dim zCopy As New CContent_CheckBox
        zCopy.m_bState = m_bState
        Return zCopy
    End Function

    Function GetObject(ObjectIndex As Integer) As Object Implements IContent.GetObject
        Return Nothing
    End Function

    ReadOnly Property p_iObjectCount() As Integer Implements IContent.p_iObjectCount
        Get
            ' Counts as one object, while p_exactLen returns 2. This follows the text content's
            ' rule of object count plus one.
            Return 1
        End Get
    End Property

    Friend Function DeleteObject(exactAt As Integer) As EDeleteContent Implements IContent.DeleteObject
        ' Deleting at any position removes the whole checkbox.
        Return EDeleteContent.Yes
    End Function

    Sub ReadFromBr(r As CReader) Implements IContent.ReadFromBr
        m_bState = r.m_br.ReadBoolean
    End Sub

    Sub WriteToBw_io(w As CWriter) Implements IContent.WriteToBw_io
        w.m_bw.Write(m_bState)
    End Sub

    ReadOnly Property p_ContentType() As EContentType Implements IContent.p_ContentType
        Get
            Return EContentType.Check
        End Get
    End Property

    Sub AddBlocks(ri As CRecacheInfo, aba As CAddBlockArgs, ByRef sczLeft As Double) Implements IContent.AddBlocks

        Dim scdWidthRemaining As Integer = CInt(ri.m_scdTreeRight - sczLeft)
        ' The box wraps when drawing it would pass the right edge, unless it already starts a
        ' line. For example, with right edge 300, left 290 and font height 16, 306 > 300, so it
        ' wraps and sczLeft becomes 16.
        Dim bNextBlockFirstOnline As Boolean = sczLeft + aba.m_fontDefault.m_scFontHeight > ri.m_scdTreeRight And Not (aba.m_NextBlockIsFirstOnLine = EFirstOnLine.Yes)
        If bNextBlockFirstOnline Then
            sczLeft = aba.m_fontDefault.m_scFontHeight
        Else
            sczLeft = sczLeft + aba.m_fontDefault.m_scFontHeight
        End If

        ' Marks the block as a line start either when it wrapped here or when the caller had
        ' already flagged the next block as first on its line.
        Dim bFirstOnLine As Boolean = bNextBlockFirstOnline Or aba.m_NextBlockIsFirstOnLine = EFirstOnLine.Yes

        Dim zb As New CBlock_Checkbox(Me, aba.m_fontDefault, bFirstOnLine)
        aba.AddBlock(zb)
        ' Whatever follows the checkbox shares its line.
        aba.m_NextBlockIsFirstOnLine = EFirstOnLine.No

    End Sub

    ReadOnly Property p_exactLen() As Integer Implements IContent.p_exactLen
        Get
            Return 2
        End Get
    End Property

    Sub InsertObject(exactAt As Integer, value As Object) Implements IContent.InsertObject
    End Sub

    Function GetPlainTextVersionCE() As String Implements IContent.GetPlainTextVersionCE
        If m_bState Then
            Return "X"
        Else
            Return "0"
        End If
    End Function

    Sub GetListOfSubStreamIds(zIds As Collection) Implements IContent.GetListOfSubStreamIds
    End Sub

End Class
End Namespace
