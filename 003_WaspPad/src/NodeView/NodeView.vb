' Declares two Friend enums, each with Yes and no members.
Imports System.Windows.Forms

Namespace NodeView

    Friend Enum EEnsureNodeVisible
        Yes
        ''' <summary>
        ''' VB names ignore case, so this matches the other enum's No.
        ''' </summary>
        no
    End Enum

    Friend Enum EEnsureSelectionVisible
        Yes
        [No]
    End Enum

End Namespace
