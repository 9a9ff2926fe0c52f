Namespace NodeView
	''' <summary>
	''' Mutable field bag; an unset m_ActualBlockHit reads Unkown, its zero value.
	''' </summary>
	Friend Class CHitResult
		Friend m_node As CNode
		Friend m_NodeHitBit As ENodeHitBit
		Friend m_beHit As Integer
		Friend m_blkHit As IBlock
		Friend m_ceHit As Integer
		Friend m_cHit As WaspPad.NoteTree.IContent
		Friend m_ActualBlockHit As EActualBlockHit
		Friend m_scdrBlock As System.Drawing.Rectangle
		Friend m_scsrBlock As System.Drawing.Rectangle
	End Class
End Namespace
