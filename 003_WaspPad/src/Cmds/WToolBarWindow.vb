' A host control that keeps registered toolbars by id, shows or hides them, and lays them out in
' rows. Each toolbar gets a CTBloc record. Toolbars registered under a group name share one slot,
' sized to the group's widest and tallest member. ShowToolBar and HideToolBar set a flag and apply
' Visible at once, unless formatting is suspended. Suspend and Resume calls nest through a
' counter, and the outermost Resume applies visibility. ReformatToolbars places ungrouped bars
' first, then group slots, and sets this control's height to the bottom of the last row.
Imports WaspPad.general

Namespace Cmds
Friend Class WToolBarWindow : Inherits UserControl
    ''' <summary>
    ''' A group's width and height only grow as members register. Its left and top are written by
    ''' ReformatToolbars and then copied to every member.
    ''' </summary>
    Private Class CGroup
        Friend m_sID As String
        Friend m_iWidth As Integer = 0
        Friend m_iHeight As Integer = 0
        Friend m_iLeft As Integer = 0
        Friend m_iTop As Integer = 0
    End Class
    ''' <summary>
    ''' A bar is shown and laid out only when both m_bTurnedOn and m_bVisible are True. Registration
    ''' sets m_bTurnedOn to True and m_bVisible to False.
    ''' </summary>
    Private Class CTBloc
        Friend m_tb As IToolBar
        Friend m_sId As String
        Friend m_bTurnedOn As Boolean = True
        Friend m_Group As CGroup
        Friend m_bVisible As Boolean = False
    End Class
    ''' <summary>
    ''' Keyed by toolbar id. A VB Collection enumerates in the order items were added, so that is
    ''' the order ungrouped bars flow.
    ''' </summary>
    Private m_zTBlocs As New Collection()
    Private m_zGroups As New CHashtable
    ''' <summary>
    ''' This is a counter, so nested Suspend/Resume pairs work. Every Suspend needs one matching
    ''' Resume, or formatting stays suspended.
    ''' </summary>
    Private m_iFormattingSuspended As Integer = 0

    Protected Overrides Sub OnSizeChanged(ByVal e As System.EventArgs)
        MyBase.OnSizeChanged(e)
    End Sub

    Friend Sub SuspendFormatting()
        m_iFormattingSuspended += 1
    End Sub
    Friend Sub ResumeFormatting()
        m_iFormattingSuspended -= 1
        ' Only visibility is applied here; positions still need a call to ReformatToolbars.
        If m_iFormattingSuspended = 0 Then ReviewVisibility()
    End Sub
    Friend ReadOnly Property p_bIsFormattingSuspended() As Boolean
        Get
            Return m_iFormattingSuspended > 0
        End Get
    End Property

    Sub New()
        ' The height starts at 0 and is set by ReformatToolbars to fit the rows.
        Me.Height = 0
    End Sub
    Private Sub ClearToolBars()
        Me.Controls.Clear()
    End Sub
    Private Function GetToolBarLoc(ByVal sID As String) As CTBloc
        If m_zTBlocs.Contains(sID) Then
            ' An unknown id gives Nothing, and ShowToolBar and HideToolBar then do nothing.
            Return CType(m_zTBlocs.Item(sID), CTBloc)
        End If
        Return Nothing
    End Function


    Private Sub AddTbWithoutReformat(ByVal tb As IToolBar, ByVal sGroup As String)
        Dim tbLoc As New CTBloc()
        Dim group As CGroup
        tbLoc.m_sId = tb.p_sID
        tbLoc.m_bTurnedOn = True
        tbLoc.m_tb = tb
        tbLoc.m_bVisible = False
        ' New bars start hidden and need ShowToolBar to appear. Registering an id twice makes
        ' Collection.Add throw on the duplicate key.
        tb.p_Control.Visible = False
        m_zTBlocs.Add(tbLoc, tbLoc.m_sId)
        Me.Controls.Add(tb.p_Control)

        If sGroup <> "" Then
            group = CType(m_zGroups.Item(sGroup), CGroup)
            If group Is Nothing Then
                ' A group is created the first time its name is used.
                group = New CGroup()
                group.m_sID = sGroup
                m_zGroups.Add(group, sGroup)
            End If

            ' The group keeps the width of its widest member and the height of its tallest. All
            ' members share the one slot and are placed at the same left/top.
            If group.m_iWidth < tb.p_Control.Width Then
                group.m_iWidth = tb.p_Control.Width
            End If
            If group.m_iHeight < tb.p_Control.Height Then
                group.m_iHeight = tb.p_Control.Height
            End If
            tbLoc.m_Group = group
        End If
    End Sub

    Friend Sub ShowToolBar(ByVal sID As String)
        Dim tbLoc As CTBloc

        tbLoc = GetToolBarLoc(sID)
        If tbLoc IsNot Nothing Then
            If tbLoc.m_tb IsNot Nothing Then
                tbLoc.m_bVisible = True
                ConditionallyReviewVisibility()
            End If
        End If
    End Sub

    Friend Sub HideToolBar(ByVal sID As String)
        Dim tbLoc As CTBloc

        'Hide the toolbar and mark it as off
        tbLoc = GetToolBarLoc(sID)
        If tbLoc IsNot Nothing Then
            tbLoc.m_bVisible = False
            ConditionallyReviewVisibility()
        End If
    End Sub

    Friend Sub RegisterToolBar(ByVal tb As IToolBar, ByVal sGroup As String)
        AddTbWithoutReformat(tb, sGroup)
    End Sub
    Private Sub ConditionallyReviewVisibility()
        ' While suspended, only the flags change; the outermost ResumeFormatting applies them
        ' later.
        If m_iFormattingSuspended = 0 Then
            ReviewVisibility()
        End If
    End Sub
    Private Sub ReviewVisibility()
        For Each tbLoc As CTBloc In m_zTBlocs
            If tbLoc.m_tb IsNot Nothing Then
                If tbLoc.m_bTurnedOn And tbLoc.m_bVisible Then
                    tbLoc.m_tb.p_Control.Visible = True
                Else
                    tbLoc.m_tb.p_Control.Visible = False
                End If
            End If
        Next
    End Sub


    Sub ReformatToolbars()
        Dim ctl As Control
        Dim iLeft As Integer
        Dim iTop As Integer
        Dim iHeight As Integer
        Dim iBottom As Integer
        Dim tbLoc As CTBloc

        ' While suspended this returns without layout, and ResumeFormatting does not call it, so
        ' callers must run it again afterwards.
        If p_bIsFormattingSuspended Then Exit Sub
        iLeft = 0
        iTop = 0
        iBottom = 0
        iHeight = 0

        ' Ungrouped toolbars flow left to right and wrap to a new row, which starts below the
        ' tallest bar (iHeight) of the row before. Example: Width 300 with bars 200 and 150 wide
        ' gives the second bar Left 0 and Top equal to the first bar's height. Hidden bars take
        ' no place.
        For Each tbLoc In m_zTBlocs
            If tbLoc.m_tb IsNot Nothing And tbLoc.m_bTurnedOn And tbLoc.m_bVisible And tbLoc.m_Group Is Nothing Then
                ctl = tbLoc.m_tb.p_Control
                ' The iLeft > 0 test stops a bar wider than the control from pushing an empty row;
                ' such a bar starts at Left 0 on the current row.
                If iLeft > 0 And iLeft + ctl.Width > Me.Width Then
                    iLeft = 0
                    iTop += iHeight
                    iHeight = 0
                End If
                iHeight = Math.Max(iHeight, ctl.Height)
                ctl.Left = iLeft
                ctl.Top = iTop
                ' iBottom tracks the lowest edge placed so far and becomes this control's height.
                iBottom = iTop + iHeight
                iLeft += ctl.Width
                ' This triggers only after a bar ran past the right edge, so the next item starts
                ' a new row.
                If iLeft > Me.Width Then
                    iLeft = 0
                    iTop += iHeight
                    iHeight = 0
                End If
            End If
        Next

        ' Group slots continue the same flow after the ungrouped bars, each as high as its
        ' tallest member.
        For Each group As CGroup In m_zGroups
            If iLeft > 0 And iLeft + group.m_iWidth > Me.Width Then
                iLeft = 0
                iTop += iHeight
                iHeight = 0
            End If
            iHeight = Math.Max(iHeight, group.m_iHeight)
            group.m_iLeft = iLeft
            group.m_iTop = iTop
            iBottom = iTop + iHeight
            iLeft += group.m_iWidth
            If iLeft > Me.Width Then
                iLeft = 0
                iTop += iHeight
                iHeight = 0
            End If
        Next

        ' Members go to their group's slot whatever their m_bVisible flag, and a group slot takes
        ' its place in the flow even when no member is shown.
        For Each tbLoc In m_zTBlocs
            If tbLoc.m_tb IsNot Nothing And tbLoc.m_bTurnedOn And tbLoc.m_Group IsNot Nothing Then
                ctl = tbLoc.m_tb.p_Control
                ctl.Left = tbLoc.m_Group.m_iLeft
                ctl.Top = tbLoc.m_Group.m_iTop
            End If
        Next

        Me.Height = iBottom
    End Sub
End Class
End Namespace
