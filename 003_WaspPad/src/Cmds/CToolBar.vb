' A WinForms ToolBar used as an IToolBar, holding one CToolBarBtn_Cmd per command or separator. On
' a click it stores the button's pushed state on its command and sends the command id, with this
' toolbar's id, to the command manager's handler. It then tells the button the command was issued.
' Buttons are appended one at a time, and the bar's width is set to end at the last button.
Namespace Cmds
Friend Class CToolBar : Inherits ToolBar
    Implements IToolBar

    Private m_CmdManager As CCmdManager
    Private m_sId As String = ""


    Public ReadOnly Property p_Control() As System.Windows.Forms.Control Implements IToolBar.p_Control
        Get
            Return Me
        End Get
    End Property
    Public ReadOnly Property p_sID() As String Implements IToolBar.p_sID
        Get
            Return m_sId
        End Get
    End Property

    Public Sub New(ByVal CmdManager As CCmdManager, ByVal tba As ToolBarAppearance, ByVal il As ImageList, ByVal sId As String)
        m_CmdManager = CmdManager
        Me.Anchor = AnchorStyles.Left Or AnchorStyles.Top
        Dock = DockStyle.None
        Appearance = tba
        AutoSize = True
        Divider = False
        ImageList = il
        m_sId = sId
    End Sub

    Protected Overrides Sub OnButtonClick(ByVal e As System.Windows.Forms.ToolBarButtonClickEventArgs)
        Dim cmdbtn As CToolBarBtn_Cmd

        ' The cast holds for buttons added through AddCommand and AddSeparator, which are the only
        ' ways this class adds buttons.
        cmdbtn = CType(e.Button, CToolBarBtn_Cmd)

        ' The toggled state is stored before DoCommand_Val, so the handler already sees the new
        ' pushed state.
        cmdbtn.m_cmd.m_bToggled = cmdbtn.Pushed
        m_CmdManager.p_CmdHandler.DoCommand_Val(p_sID, cmdbtn.m_cmd.m_idCmd, Nothing)


        cmdbtn.OnCmdIssued()
    End Sub

    Sub SetCmdManager(ByVal CmdManager As CCmdManager) Implements IToolBar.SetCmdManager
        m_CmdManager = CmdManager
    End Sub

    Sub AddCommand(ByVal cmd As CCmd) Implements IToolBar.AddCommand
        Me.Buttons.Add(New CToolBarBtn_Cmd(cmd))
        ' The bar is first widened to 500 and then shrunk to the right edge of the button just
        ' added.
        Me.Width = 500

        Me.Width = Me.Buttons(Me.Buttons.Count - 1).Rectangle.Right
    End Sub

    Sub AddSeparator() Implements IToolBar.AddSeparator
        Dim tb As CToolBarBtn_Cmd
        Dim bAdd As Boolean = True

        ' No separator is added when the last button is already one (its m_cmd is Nothing), so
        ' separators never stack. On an empty bar a leading separator is added.
        If Me.Buttons.Count > 0 Then
            tb = CType(Me.Buttons(Me.Buttons.Count - 1), CToolBarBtn_Cmd)
            bAdd = tb.m_cmd IsNot Nothing
        End If
        If bAdd Then
            Me.Buttons.Add(New CToolBarBtn_Cmd(Nothing))
        End If
    End Sub

    ReadOnly Property p_buttons() As System.Windows.Forms.ToolBar.ToolBarButtonCollection Implements IToolBar.p_buttons
        Get
            Return Me.Buttons
        End Get
    End Property
End Class
End Namespace
