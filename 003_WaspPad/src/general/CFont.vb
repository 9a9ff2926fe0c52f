' Pairs a Font with a string key, a scale and a height, and keeps these records in a collection
' indexed by that key.
Imports System.Collections.ObjectModel

Namespace general
Friend Class CFont
    Friend m_font As Font
    Friend m_scFontHeight As Double
    Friend m_iscFontHeight As Integer
    Private m_sKey As String
    Friend m_iScale As Integer
    Public ReadOnly Property p_sKey() As String
        Get
            Return m_sKey
        End Get
    End Property
    Sub New(ByVal iScale As Integer, ByVal f As Font, ByVal skey As String, ByVal scFontHeight As Double)
        m_font = f
        m_sKey = skey
        m_scFontHeight = scFontHeight
        ' The implicit Double-to-Integer conversion rounds to the nearest integer, with ties going
        ' to even, so 12.5 gives 12 and 13.5 gives 14.
        m_iscFontHeight = scFontHeight
        m_iScale = iScale
    End Sub
End Class

Friend Class CFonts
    Inherits KeyedCollection(Of String, CFont)
    ''' <summary>
    ''' Because the key comes from p_sKey, adding two fonts with the same key throws.
    ''' </summary>
    Protected Overrides Function GetKeyForItem(ByVal item As CFont) As String
        'Define the key 
        Return item.p_sKey
    End Function
End Class
End Namespace
