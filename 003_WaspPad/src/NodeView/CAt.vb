' Keeps a position inside a node as two figures, m_beAt and m_ceAt, which are kept in step through
' the node's BeToCe and CeToBe conversions.
Namespace NodeView
Friend Class CAt

#Region " Active tract "
    Friend m_nodeAt As CNode = Nothing
    Friend m_beAt As Integer = 0
    Friend m_ceAt As Integer = 0
#End Region

#Region " Make "

#Region " Copy "
    ''' <summary>
    ''' The copy goes through the constructor, so m_ceAt is recomputed from m_beAt rather than
    ''' copied.
    ''' </summary>
    Public Function Copy() As CAt
        Return New CAt(Me.m_nodeAt, Me.m_beAt)
    End Function
#End Region

#Region "New "
    Sub New(ByVal nodeAt As CNode, ByVal beAt As Integer)
        m_nodeAt = nodeAt
        m_beAt = beAt
        Me.m_ceAt = m_nodeAt.BeToCe(beAt, Nothing, 0, 0)
    End Sub
#End Region

#End Region

#Region " Redos "

    Public Sub RecalcBlockExact()
        If m_nodeAt IsNot Nothing Then
            m_beAt = m_nodeAt.CeToBe(m_ceAt)
        End If
    End Sub

    ''' <summary>
    ''' Unlike RecalcBlockExact, this needs a node, and it also asks the node to ensure its caret at
    ''' the new value.
    ''' </summary>
    Sub RedoBe()
        m_beAt = m_nodeAt.CeToBe(m_ceAt)
        EnsureCaretRectangle()
    End Sub

    Sub EnsureCaretRectangle()
        If m_nodeAt IsNot Nothing Then m_nodeAt.EnsureCaret(Me.m_beAt)
    End Sub
#End Region

End Class
End Namespace
