' An undo/redo history of IRecord actions. m_recindexAt points at the last applied action and is
' -1 when none is applied. Adding an action drops any redoable actions past that point. Undo
' reverses the action at the index and then steps back, while Redo steps forward and then
' reapplies. A change flag is set by AddAction and cleared by ResetChangeFlag or Clear; it feeds
' p_bChanged. Events report flag changes, edits to the stack, and undo/redo playback.
Imports WaspPad.general

Namespace central
Friend Class CRecordCenter
    Friend m_zActions As New System.Collections.ObjectModel.Collection(Of IRecord)
    Friend m_recindexAt As Integer = -1
    Friend m_bChangeFlag As Boolean

    Sub ResetChangeFlag()
        p_bChangeFlag = False
    End Sub

    ReadOnly Property p_bChanged() As Boolean
        Get
            ' Reports a change only if the flag is set and at least one action is still applied,
            ' so after undoing every action this is False even with the flag set.
            Return m_zActions.Count > 0 And p_bChangeFlag And m_recindexAt >= 0
        End Get
    End Property
    Sub AddAction(ByVal action As IRecord)
        ' Example: with 5 actions and the index at 2 after two undos, actions 4 and 3 are removed,
        ' the new one lands at 3, and the index becomes 3.
        While m_zActions.Count > m_recindexAt + 1
            m_zActions.RemoveAt(m_zActions.Count - 1)
        End While
        m_zActions.Add(action)
        m_recindexAt += 1
        p_bChangeFlag = True
        OnRecordStackChanged()
    End Sub

    ReadOnly Property p_bUndoAvailable() As Boolean
        Get
            Return m_recindexAt >= 0
        End Get
    End Property
    ReadOnly Property p_bRedoAvailable() As Boolean
        Get
            ' Example: with 3 actions, index 0 gives 3 >= 2, so redo is available; index 2 gives 3
            ' >= 4, so it is not.
            Return m_zActions.Count >= m_recindexAt + 2
        End Get
    End Property

    Sub Undo()
        If p_bUndoAvailable Then
            ' Undo and Redo leave the change flag alone; only p_bChanged's index test reacts to
            ' them.
            m_zActions(m_recindexAt).Undo(ERecActions.UpdateAndSelect)
            m_recindexAt -= 1
            OnRecordPlayed()
        End If
    End Sub
    Sub Redo()
        If p_bRedoAvailable Then
            m_recindexAt += 1
            m_zActions(m_recindexAt).Redo(ERecActions.UpdateAndSelect)
            OnRecordPlayed()
        End If
    End Sub

    Sub Clear()
        m_zActions = New System.Collections.ObjectModel.Collection(Of IRecord)
        m_recindexAt = -1
        p_bChangeFlag = False
        OnRecordStackChanged()
    End Sub

    Property p_bChangeFlag() As Boolean
        Get
            Return m_bChangeFlag
        End Get
        Set(ByVal Value As Boolean)
            ' The event is raised only on a real change of value, not on every assignment.
            If Value <> m_bChangeFlag Then
                m_bChangeFlag = Value
                OnAlterationStateChanged()
            End If
        End Set
    End Property

    Event Event_AlterationStateChanged As EventType_NoArgs
    Event Event_RecordStackChanged As EventType_NoArgs
    Event Event_RecordPlayed As EventType_NoArgs

    Sub OnRecordPlayed()
        RaiseEvent Event_RecordPlayed(Me, New EventArgs())
    End Sub
    Sub OnRecordStackChanged()
        RaiseEvent Event_RecordStackChanged(Me, New EventArgs())
    End Sub
    Sub OnAlterationStateChanged()
        RaiseEvent Event_AlterationStateChanged(Me, New EventArgs())
    End Sub

End Class
End Namespace
