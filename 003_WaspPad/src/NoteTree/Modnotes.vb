' Holds the note file extension, stored without a dot, and two helpers that build a new collection
' holding Copy(0, -1) of each content item. Only CopyCollectionOfContent accepts Nothing, in which
' case it returns an empty collection.
Namespace NoteTree
Module ModNotes

#Region " Const "

    Friend Const k_NodeFileExtension As String = "ntp"

#End Region

#Region " Public global functions "

    Friend Function CopyContentList(ByVal zContents As ObjectModel.Collection(Of IContent)) As ObjectModel.Collection(Of IContent)
        Dim zReturn As New ObjectModel.Collection(Of IContent)
        Dim content As IContent
        For Each content In zContents
            zReturn.Add(content.Copy(0, -1))
        Next
        Return zReturn
    End Function

    Public Function CopyCollectionOfContent(ByVal zC As ObjectModel.Collection(Of IContent)) As ObjectModel.Collection(Of IContent)
        Dim zReturn As New ObjectModel.Collection(Of IContent)
        Dim content As IContent
        If zC IsNot Nothing Then
            For Each content In zC
                zReturn.Add(content.Copy(0, -1))
            Next
        End If
        Return zReturn
    End Function

#End Region

End Module
End Namespace
