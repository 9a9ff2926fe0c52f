' A square button window that fills red, and dark red while pressed. It raises Event_Click when a
' press that began on it is released inside its screen area. Pressing requests mouse capture from
' the tree and releasing clears it, and each state change repaints the button.
Imports WaspPad.general

Namespace Window

    Friend Class CWindow_CloseButton
        Inherits CWindow

        Private m_state As EState = EState.Up

        Friend Event Event_Click As EventType_NoArgs
        Enum EState
            Up
            Down
        End Enum
        Public Overridable Sub OnClick()
            RaiseEvent Event_Click(Me, New System.EventArgs)
        End Sub

        Public Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
            MyBase.OnMouseDown(e)
            m_state = EState.Down
            SetCapture(True)
            Invalidate()
        End Sub
        Public Overrides Sub OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs)
            MyBase.OnMouseUp(e)
            SetCapture(False)

            ' Releasing outside the button cancels the click; the state returns to Up either way.
            Dim bInside As Boolean = m_scsArea.Contains(e.Location)
            If bInside And m_state = EState.Down Then
                OnClick()
            End If
            m_state = EState.Up
            Invalidate()
        End Sub
        Protected Overrides Sub Render(ByVal g As System.Drawing.Graphics)
            MyBase.Render(g)
            Dim brush As Brush = Nothing
            Select Case m_state
                Case EState.Down
                    brush = Brushes.DarkRed
                Case EState.Up
                    brush = Brushes.Red
            End Select

            g.FillRectangle(brush, m_scsArea)
            g.DrawRectangle(Pens.Black, m_scsArea)
        End Sub
    End Class
End Namespace
