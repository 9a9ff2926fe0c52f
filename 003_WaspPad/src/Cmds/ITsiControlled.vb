' Read-only state a controlled item exposes: visibility, enabled state, text and shortcut key.
Namespace Cmds
Friend Interface ITsiControlled
    ReadOnly Property p_bIsVisible() As Boolean
    ReadOnly Property p_bIsEnabled() As Boolean
    ReadOnly Property p_sText() As String
    ReadOnly Property p_Shortcut() As Keys
End Interface
End Namespace
