' Records a scale change as its before and after values, so it can be undone and redone. Both
' directions call Apply with the matching value, and neither returns a node.
Namespace NodeView
Friend Class CContentChange_zoom
    Implements IContentChange
    'zoom is the number of pixels at 100% expansion.


#Region " Data "
    Friend m_skeyNotesParent As String
    Friend m_iScalePre As Integer
    Friend m_iScalePost As Integer
#End Region

#Region " New "
    Sub New(ByVal skeyNotesParent As String, ByVal iScalePre As Integer, ByVal iScalePost As Integer)
        m_skeyNotesParent = skeyNotesParent
        m_iScalePre = iScalePre
        m_iScalePost = iScalePost
    End Sub
#End Region

#Region " ICC "
    ''' <summary>
    ''' The rack defaults to the source's top-level notes. A non-empty key switches to that parent
    ''' note's child notes, but a key not found in the notebook falls back to the default instead of
    ''' failing. A missing rack leaves everything unchanged.
    ''' </summary>
    Public Sub Apply(ByVal NoteSource As INodelistContainer, ByVal iScale As Integer, ByVal notebook As NoteTree.CNoteBook)
        Dim rack As NoteTree.CRackOfNotes = NoteSource.p_zNotes
        If m_skeyNotesParent <> "" Then
            Dim mynoteParent As NoteTree.CNote = notebook.FindNoteFromKey(m_skeyNotesParent)
            If mynoteParent IsNot Nothing Then
                rack = mynoteParent.Notes
            End If
        End If
        If rack IsNot Nothing Then
            rack.p_iRelScale = iScale
        End If
    End Sub
    
    Public Function Redo(ByVal NoteRoot As INodelistContainer, ByVal TreeEdit As CTree) As CNode Implements IContentChange.Redo
        Apply(NoteRoot, Me.m_iScalePost, TreeEdit.m_NoteSource)
        Return Nothing
    End Function

    Public Function Undo(ByVal NoteRoot As INodelistContainer, ByVal TreeEdit As CTree) As CNode Implements IContentChange.Undo
        Apply(NoteRoot, Me.m_iScalePre, TreeEdit.m_NoteSource)
        Return Nothing
    End Function
#End Region

End Class
End Namespace
