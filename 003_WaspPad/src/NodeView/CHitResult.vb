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

		''' <summary>
		''' scdrBlock is the hit block's rectangle in data coordinates; the block is the one holding be.
		''' </summary>
		Sub New(ByVal node As CNode, ByVal be As Integer, ByVal ActualBlockHit As EActualBlockHit, ByVal scdrBlock As System.Drawing.Rectangle)
			m_node = node
			m_beHit = be
			m_ActualBlockHit = ActualBlockHit
			m_scdrBlock = scdrBlock
			m_scsrBlock = scdrBlock
			m_scsrBlock.Offset(node.p_treeParent.m_ptDataOffset)
			m_ceHit = node.BeToCe(be, m_blkHit)
			If m_blkHit IsNot Nothing Then m_cHit = m_blkHit.p_contentBound
		End Sub
	End Class
End Namespace
