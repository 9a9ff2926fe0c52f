' Declares an empty argument type that Reformat hands unchanged down the window tree.
Namespace Window

    Friend Class CWinFormatArgs


    End Class
End Namespace
