Namespace Cmds

''' <summary>
''' Arguments passed when an action is emited.
''' </summary>
Friend Class CEventArgs_ToolBar : Inherits EventArgs
    Friend m_toolbar As IToolBar
    Friend m_ToolBarAction As EToolBarAction

    ''' <summary>
    ''' Records which toolbar raised the action and which action it was.
    ''' </summary>
    Friend Sub New(ByVal toolbar As IToolBar, ByVal ToolBarAction As EToolBarAction)
        m_toolbar = toolbar
        m_ToolBarAction = ToolBarAction
    End Sub

End Class
End Namespace
