Imports System.Collections.ObjectModel

Namespace NoteTree
''' <summary>
''' Two note collections, both created empty with the object.
''' </summary>
Class CNoteGroup
    Friend m_znOn As New Collection(Of CNote)
    Friend m_znAfter As New Collection(Of CNote)
End Class
End Namespace
