' Holds a cell's list of content items and copies it. Copy builds a new cell from
' CNote.CopyListOfContent, and CopyListOfCells copies each cell of a list in the same order.
Imports System.Collections.ObjectModel

Namespace NoteTree
    Friend Class CCell
        Friend m_zContentItems As New Collection(Of IContent)

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Stores the given collection itself, not a copy, so the caller and the cell share it.
        ''' </summary>
        Public Sub New(ByVal zContentItems As Collection(Of IContent))
            Me.m_zContentItems = zContentItems
        End Sub

        Public Function Copy() As CCell
            Return New CCell(CNote.CopyListOfContent(m_zContentItems))
        End Function

        Public Shared Function CopyListOfCells(ByVal zCells As Collection(Of CCell)) As Collection(Of CCell)
            Dim ztemp As New Collection(Of CCell)
            For Each cell As CCell In zCells
                ztemp.Add(cell.Copy)
            Next

            Return ztemp
        End Function

    End Class
End Namespace
