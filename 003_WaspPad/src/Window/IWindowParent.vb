' A window's parent, which exposes only its area as a Rectangle.
Option Strict On
Option Explicit On

Imports WaspPad.general

Namespace Window

  Interface IWindowParent

#Region "Access to neighbors/Parent"
    ReadOnly Property p_scsArea() As Rectangle
#End Region

  End Interface

End Namespace
