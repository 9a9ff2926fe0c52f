''' <summary>
''' Identifiers for BrabeVik. The version string follows CVersionNumber's a.b.c form.
''' </summary>
Public Module modBrabevik
	Public Const				k_idproductBrabeVik As Integer = 1
	Public Const				k_sVersionBrabeVik As String = "1.1.0"
	Public Const				k_sProductNameBrabevik As String = "BrabeVik"
End Module
