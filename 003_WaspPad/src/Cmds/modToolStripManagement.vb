Namespace Cmds

Module modToolStripManagement

    ''' <summary>
    ''' Reference to the general context menu strip of all tv explorers.
    ''' It is upp to the object that changes visiblitity of the toolstrip to
    ''' set the reference to nothing.
    ''' </summary>
    Friend g_contextmenustripTreeView As New CContextMenuStrip

    ''' <summary>
    ''' Resets the ContextMenue from c if non null
    ''' </summary>
    Friend Sub SetCmsToNothing(ByVal c As Control)
        If Not c Is Nothing Then
            With c
                If Not .ContextMenuStrip Is Nothing Then
                    ' The property is passed ByRef, so the cleared value is copied back to the
                    ' control.
                    SetToNothing(.ContextMenuStrip)
                End If
            End With
        End If
    End Sub

    ''' <summary>
    ''' If cms is a toolstripmanager and not nothing, sets it to nothing.
    ''' </summary>
    Friend Sub SetToNothing(ByRef cms As ContextMenuStrip)
        If Not cms Is Nothing Then
            ' Only CContextMenuStrip counts references. Any other strip is left in place.
            If general.IsType(cms, GetType(CContextMenuStrip)) Then
                CType(cms, CContextMenuStrip).DecRef()
                cms = Nothing
            Else
                Debugger.Break()
            End If
        End If
    End Sub

    Function ProcessToolStrip(ByVal ts As ToolStrip, ByVal CmdItemVibility As ECmdItemVibility) As Boolean
        ' Returns True if any non-separator item on this level or in a submenu ends up visible.
        Dim bResult As Boolean = True
        Dim bFirstItem As Boolean
        Dim bAnyItemVisible As Boolean = False
        Dim bItemIsVisible As Boolean
        Dim tsiLastVisible As ToolStripItem = Nothing

        ' bFirstItem means no visible item since the start or the last separator. A separator is
        ' shown only when it is False, and every separator sets it back, so runs of separators
        ' collapse to one. For example, [sep, A hidden, B shown, sep, sep] leaves only B and the
        ' first following separator, which the trailing check below then hides.
        bFirstItem = True

        For Each tsi As ToolStripItem In ts.Items
            If general.IsType(tsi, GetType(ToolStripSeparator)) Then
                'If it is a separator then visible only if allready not the first item, or last item.
                bItemIsVisible = (bFirstItem = False)
                bFirstItem = True
            Else
                bItemIsVisible = False
                Dim bIsOk As Boolean
                If general.IsType(tsi, GetType(CTSMenuItem_SubMenu)) Then
                    Dim tsmSub As CTSMenuItem_SubMenu = tsi
                    ' A submenu is always enabled and visible only if something inside it is
                    ' visible.
                    tsi.Enabled = True
                    bItemIsVisible = ProcessToolStrip(tsmSub.DropDown, CmdItemVibility)
                    If bItemIsVisible Then bAnyItemVisible = True
                ElseIf general.IsType(tsi, GetType(CTSMenuItem_Help)) Then
                    ' bResult stays True throughout, so help items follow
                    ' modHelp.AreMenuHelpsWantedByUser alone. A visible help item does not count
                    ' toward the result.
                    bIsOk = bResult And modHelp.AreMenuHelpsWantedByUser()
                    tsi.Enabled = bIsOk
                    bItemIsVisible = bIsOk
                ElseIf general.IsInterface(tsi, GetType(ITsiControlled)) Then
                    Dim tsiControlled As ITsiControlled = tsi
                    ' Text and shortcut are refreshed at each opening. AllwaysVisible overrides
                    ' visibility only, not the enabled state.
                    tsi.Enabled = tsiControlled.p_bIsEnabled
                    tsi.Text = tsiControlled.p_sText
                    If general.IsType(tsi, GetType(CTSMenuItem_Cmd)) Then CType(tsi, CTSMenuItem_Cmd).ShortcutKeys = tsiControlled.p_Shortcut
                    bItemIsVisible = (tsiControlled.p_bIsVisible Or CmdItemVibility = ECmdItemVibility.AllwaysVisible)
                    If bItemIsVisible Then bAnyItemVisible = True
                Else
                    ' Items of any other type stay hidden.
                    Debugger.Break()
                End If

                If bItemIsVisible Then bFirstItem = False
            End If

            ' Every item's Visible is set on each opening, so no state carries over from an
            ' earlier opening.
            tsi.Visible = bItemIsVisible
            If bItemIsVisible Then tsiLastVisible = tsi
        Next

        'Deal with last item in case it's separator
        If Not tsiLastVisible Is Nothing AndAlso general.IsType(tsiLastVisible, GetType(ToolStripSeparator)) Then tsiLastVisible.Visible = False

        Return bAnyItemVisible
    End Function

End Module

End Namespace
