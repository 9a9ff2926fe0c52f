' These helpers defer to a control's IFocusable implementation when it has one, calling MyFocus or
' reading p_Focused. Otherwise they use the standard Focus method and Focused property. A Nothing
' control gives False.
Namespace general
Module modFocus
    Friend Function FocusOn(ByVal c As System.Windows.Forms.Control) As Boolean
        If c IsNot Nothing Then
            If IsInterface(c, GetType(IFocusable)) Then
                Return CType(c, IFocusable).MyFocus
            Else
                Return c.Focus
            End If
        End If
        Return False
    End Function
    Friend Function IsFocused(ByVal c As System.Windows.Forms.Control) As Boolean
        If c IsNot Nothing Then
            If IsInterface(c, GetType(IFocusable)) Then
                Return CType(c, IFocusable).p_Focused
            Else
                Return c.Focused
            End If
        End If
        Return False
    End Function
End Module
End Namespace
