' A nesting counter that holds back an action while any suspension is open. Suspend raises the
' count, and each Resumme lowers it. Only when the count reaches zero does the resume policy
' decide whether Event_DoSuspendedAction is raised. p_bMissed is set from outside; Resumme reads
' it but never clears it.
Namespace NodeView
Friend Class CSuspender

#Region " Data "
    Private m_iSuspensionCounter As Integer = 0
    Private m_bMissed As Boolean
#End Region

#Region " Events "
    Public Event Event_DoSuspendedAction As WaspPad.general.EventType_NoArgs

    Protected Sub OnDoSuspended()
        RaiseEvent Event_DoSuspendedAction(Me, New System.EventArgs())
    End Sub
#End Region

#Region " Access "
    Public Property p_bMissed() As Boolean
        Get
            Return m_bMissed
        End Get
        Set(ByVal value As Boolean)
            m_bMissed = value
        End Set
    End Property

    Friend ReadOnly Property p_bSuspended() As Boolean
        Get
            Return m_iSuspensionCounter > 0
        End Get
    End Property
#End Region

#Region " Suspend / Resume "
    Friend Function Suspend() As Integer
        m_iSuspensionCounter += 1
        Return m_iSuspensionCounter
    End Function

    ''' <summary>
    ''' The event check runs only when the count lands exactly on zero. For example, two Suspend
    ''' calls take the count to 2. The first Resumme leaves 1 and raises nothing, and the second
    ''' reaches 0 and, under IfMissed, raises only if p_bMissed is True.
    ''' </summary>
    Friend Sub Resumme(ByVal iSuspensionCounter As Integer, Optional ByVal RZP As EResumeAtZeroPolicy = EResumeAtZeroPolicy.IfMissed)
        m_iSuspensionCounter -= 1
        If m_iSuspensionCounter = 0 Then
            Select Case RZP
                Case EResumeAtZeroPolicy.Allways
                    OnDoSuspended()
                Case EResumeAtZeroPolicy.IfMissed
                    If p_bMissed Then OnDoSuspended()
                Case EResumeAtZeroPolicy.Never
            End Select
        ElseIf RZP = EResumeAtZeroPolicy.Allways Then
        End If
    End Sub
#End Region

End Class
End Namespace
