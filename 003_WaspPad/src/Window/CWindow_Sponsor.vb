' A sponsor splash window with a close button in its top-right corner. Repeated FadeTick calls
' step it through None, Pre, Fading and Post. It shows for one tick plus 15 ticks, then fades over
' 32 ticks by lowering the background image opacity, pausing while the last mouse position lies
' over it. At the end it hides itself. ResetFade restarts the sequence at full fade.
Imports System.Drawing
Imports System.Windows.Forms
Imports WaspPad.NodeView

Namespace Window
    Friend Class CWindow_Sponsor
        Inherits CWindow

        Private WithEvents m_wbtnClose As New CWindow_CloseButton
        Private m_nFade As Double = 1.0
        Friend m_SponsorStatus As ESponsorStatus = ESponsorStatus.None
        ''' <summary>
        ''' Counts down ticks in the current phase: 15 while Pre and 32 while Fading.
        ''' </summary>
        Friend m_iLifeTick As Integer = 0

        Enum ESponsorStatus
            None
            Pre
            Fading
            Post
        End Enum

        Public Sub ResetFade()
            m_SponsorStatus = ESponsorStatus.None
            p_nFade = 1
            m_iLifeTick = 0
        End Sub
        Friend Function FadeTick() As Boolean                 'Returns true if the splash is still visible
            Dim bStillVisible As Boolean = True
            ' Uses the last mouse position the tree recorded, so hovering holds the fade countdown
            ' still.
            Dim bOverMe As Boolean = m_scsArea.Contains(m_tree.m_scsLastMouseAt)
            Select Case m_SponsorStatus
                Case ESponsorStatus.None
                    'Show the splash window and bring it into view
                    m_nFade = 1.0
                    ' Assigns the fade field directly, so m_nOpacity keeps its current value until
                    ' the Fading phase sets it.
                    m_iLifeTick = 15
                    m_SponsorStatus = ESponsorStatus.Pre
                Case ESponsorStatus.Pre
                    'Look at the window until the life times out
                    m_iLifeTick -= 1
                    If m_iLifeTick <= 0 Then
                        'Fade the spash from view
                        m_SponsorStatus = ESponsorStatus.Fading
                        m_iLifeTick = 32
                    End If
                Case ESponsorStatus.Fading
                    'Fade the splash from view
                    If Not bOverMe Then
                        m_iLifeTick -= 1
                        ' Example: the first fading tick leaves 31, giving fade 31/32 (about
                        ' 0.97), and 16 gives 0.5. Reaching 0 hides the window and reports it gone
                        ' instead of setting fade to 0.
                        If m_iLifeTick = 0 Then
                            m_SponsorStatus = ESponsorStatus.Post
                            MyBase.Showable = False
                            bStillVisible = False
                        Else
                            'Set fade level
                            p_nFade = CDbl(m_iLifeTick) / CDbl(32)
                        End If
                        ' Repaints only while the countdown advances; a hovered window is not
                        ' redrawn.
                        Invalidate()
                    End If
                Case ESponsorStatus.Post
                    'Fade complete
            End Select

            Return bStillVisible
        End Function
        Public Property p_nFade() As Double
            Get
                Return m_nFade
            End Get
            Set(ByVal Value As Double)
                m_nFade = Value
                ' Mirrors the fade into the base opacity that RenderAll applies to the background
                ' image.
                m_nOpacity = Value
            End Set
        End Property
        Public Sub New()
            Me.AddWindow(m_wbtnClose)
        End Sub
        Public Overrides Sub SetScdArea(ByVal scdArea As System.Drawing.Rectangle)
            MyBase.SetScdArea(scdArea)
            ' Places the 20x20 close button 25 pixels in from the right edge and 5 down, as an
            ' offset inside this window; a width of 300 puts it at (275,5).
            m_wbtnClose.SetScdArea(New Rectangle(Me.Width - 25, 5, 20, 20))
        End Sub
        Protected Overrides Sub Render(ByVal g As System.Drawing.Graphics)
            ' Alpha is 255 times the fade, so fade 0.5 gives CInt(127.5), which is 128.
            Dim clr As Color = Color.FromArgb(CInt(255 * m_nFade), Color.Wheat)
            Dim br As New SolidBrush(clr)
            br.Dispose()
        End Sub
    End Class
End Namespace
