' Holds help link descriptions for menu topics. It stores whether the user wants help entries in
' menus, using VB registry settings under Promopad/Help; if no WantedInMenus value exists, help is
' treated as wanted.
Namespace Cmds
Friend Module modHelp
    Friend k_linkdescHelpLink_FileMenuItems As New CLinkDesc("Files", "10003")
    Friend k_linkdescHelpLink_DefaultFile As New CLinkDesc("System Document", "10014")
    Friend k_linkdescHelpLink_PrintOptions As New CLinkDesc("Print options", "10015")

    Friend Function MenuHelpsWantedByUser(ByVal bWanted As Boolean) As Boolean
        If bWanted Then
            Try
                ' Deleting the section is how "wanted" is stored. DeleteSetting throws when the
                ' section does not exist, and the Catch absorbs that.
                DeleteSetting("Promopad", "Help")
            Catch e As Exception

            End Try
        Else
            SaveSetting("Promopad", "Help", "WantedInMenus", "No")
        End If
    End Function

    Friend Function AreMenuHelpsWantedByUser() As Boolean
        Return GetSetting("Promopad", "Help", "WantedInMenus", "") = ""
    End Function


End Module
End Namespace
