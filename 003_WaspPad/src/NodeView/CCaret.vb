' A caret's rectangle and its owner, stamped with the moment it was created.
Namespace NodeView
Friend Class CCaret

#Region " Data "
    Friend m_scsRect As Rectangle
    Friend m_started As Date = Now
    Friend m_owner As Object
#End Region

#Region " New "
    Sub New()

    End Sub
    Sub New(ByVal scRect As Rectangle, ByVal owner As Object)
        Me.New()
        Me.m_scsRect = scRect
        m_owner = owner
    End Sub
#End Region

End Class
End Namespace
