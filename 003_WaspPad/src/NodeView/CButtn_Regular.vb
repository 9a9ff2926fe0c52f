' A CButton subclass that only forwards its parent node and hit point to the base constructor.
Namespace NodeView

	Friend Class CButtn_Regular : Inherits CButton
		Public Sub New(ByVal parent As CNode, ByVal pointHit As Point)
			MyBase.New(parent, pointHit)
		End Sub
	End Class

End Namespace
