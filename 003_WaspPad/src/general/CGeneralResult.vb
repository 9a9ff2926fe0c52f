' Holds a result code with optional error text, defaulting to OK and an empty string. It also
' provides a Hashtable whose enumeration yields stored values instead of key/value pairs. That
' Hashtable also has an Add overload that takes the value first and then a string key.
Namespace general
Friend Class CGeneralResult
    Friend m_GeneralResult As EGeneralResult = EGeneralResult.OK
    Friend m_sError As String = ""
    Public Sub New()
        m_GeneralResult = EGeneralResult.OK
    End Sub
    Public Sub New(ByVal GeneralResult As EGeneralResult, Optional ByVal sError As String = "")
        m_GeneralResult = GeneralResult
        m_sError = sError
    End Sub
End Class

Public Class CDictEmumerator
    Implements System.Collections.IDictionaryEnumerator
    Private m_denum As System.Collections.IDictionaryEnumerator
    Public ReadOnly Property Entry() As System.Collections.DictionaryEntry Implements System.Collections.IDictionaryEnumerator.Entry
        Get
            Return m_denum.Entry
        End Get
    End Property
    Public ReadOnly Property Key() As Object Implements System.Collections.IDictionaryEnumerator.Key
        Get
            Return m_denum.Key
        End Get
    End Property
    Public ReadOnly Property Value() As Object Implements System.Collections.IDictionaryEnumerator.Value
        Get
            Return m_denum.Value
        End Get
    End Property
    Public ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
        Get
            ' A Hashtable enumerator's Current is a boxed DictionaryEntry, and only its Value is
            ' returned. For example, after Add(obj, "k"), a For Each over a CHashtable yields obj
            ' rather than the pair. Entry, Key and Value still give the full entry.
            Return CType(m_denum.Current, DictionaryEntry).Value
        End Get
    End Property
    Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
        Return m_denum.MoveNext
    End Function
    Public Sub Reset() Implements System.Collections.IEnumerator.Reset
        m_denum.Reset()
    End Sub
    Public Sub New(ByVal denum As System.Collections.IDictionaryEnumerator)
        m_denum = denum
    End Sub

End Class
Public Class CHashtable
    Inherits System.Collections.Hashtable
    Public Overrides Function GetEnumerator() As System.Collections.IDictionaryEnumerator
        Return New CDictEmumerator(MyBase.GetEnumerator())
    End Function
    ''' <summary>
    ''' Arguments are reversed from the inherited Add. When the second argument is a String, this
    ''' overload is chosen over Add(Object, Object), so Add(img, "7") stores img under the key "7".
    ''' </summary>
    Public Sub Add(ByVal value As Object, ByVal key As String)
        MyBase.Add(key, value)
    End Sub
    Public ReadOnly Property debug_pList() As Collection
        Get
            Dim col As New Collection
            ' Uses the base enumerator because the overridden one returns values, and the keys are
            ' needed here for the Collection.
            Dim en As IEnumerator = MyBase.GetEnumerator
            Do While en.MoveNext
                Dim d As DictionaryEntry = en.Current
                col.Add(d.Value, d.Key)
            Loop
            Return col
        End Get
    End Property
End Class
End Namespace
