' Something that can be asked to take focus, returning a Boolean, and reports whether it is
' focused.
Option Explicit On
Option Strict On
Namespace general
  Interface IFocusable
    Function MyFocus() As Boolean
    ReadOnly Property p_Focused() As Boolean
  End Interface
End Namespace
