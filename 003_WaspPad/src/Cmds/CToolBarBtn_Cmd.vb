' A toolbar button tied to one command, or a separator when given Nothing. Tooltip, icon index,
' toggle style and enabled state are copied from the command once, at construction.
Namespace Cmds
Friend Class CToolBarBtn_Cmd : Inherits ToolBarButton
    Friend m_cmd As CCmd

    Public Sub New(ByVal cmd As CCmd)
        m_cmd = cmd
        If cmd Is Nothing Then
            Style = ToolBarButtonStyle.Separator
        Else
            ToolTipText = cmd.p_sToolTip
            ImageIndex = cmd.m_idIcon
            If cmd.m_type = ECmdType.Toggle Then
                Style = ToolBarButtonStyle.ToggleButton
            End If
            Enabled = cmd.p_bEnabled
        End If
    End Sub

    Friend Sub OnCmdIssued()
        m_cmd.OnCmdIssued()
    End Sub

End Class
End Namespace
