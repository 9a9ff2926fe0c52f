' Turns raw keyboard and mouse-wheel input into Navigation values: a navigation type, a set of
' Shift/Control/Alt qualifiers and, for the wheel, a step count. MakeQualifiers strips the
' modifier bits off the key data as it records them, so Make can match the bare key against its
' table. CEventArgs_Navigate wraps a Navigation with the source it came from and forwards the
' type, qualifiers and modifier tests to it.
Namespace Navigate
Structure Navigation

#Region " Data "
    Friend m_NavType As ENavType
    Friend m_Qualifiers As EQualifiers 'used only in com combo boxes
    Friend m_iMeta As Integer ' used in mouse wheel scrolling
#End Region

#Region " New "
    ''' <summary>
    ''' Modifiers come from the live Control.ModifierKeys state, not from an argument. One wheel
    ''' notch reports 120, and CType rounds delta/120 to the nearest integer with ties to even: 120
    ''' gives 1, -240 gives -2, 180 gives 2 and 60 gives 0.
    ''' </summary>
    Shared Function FromMouseWheelDelta(ByVal iDelta As Integer) As Navigation
        Dim qual As EQualifiers = MakeQualifiers(System.Windows.Forms.Control.ModifierKeys)
        Return New Navigation(ENavType.MouseWheel, qual, CType(iDelta / 120, Integer))
    End Function

    ''' <summary>
    ''' Any bit of iMask present in keydata counts as flagged, and those bits are then cleared in
    ''' the caller's variable (-1 Xor iMask is every bit except the mask). For example, Shift+Left
    ''' with mask Shift returns True and leaves Left.
    ''' </summary>
    Private Shared Function Review(ByRef keydata As Keys, ByVal iMask As Integer) As Boolean
        Dim bFlagged As Boolean = CBool(keydata And iMask)
        If bFlagged Then keydata = keydata And (-1 Xor iMask) 'Take control and shift keys out
        Return bFlagged
    End Function

    ''' <summary>
    ''' Each modifier is stripped through Review in turn, so on return keydata holds only the key
    ''' code and an unmodified key gives EQualifiers.None.
    ''' </summary>
    Friend Shared Function MakeQualifiers(ByRef keydata As Keys) As EQualifiers
        Dim qual As EQualifiers = EQualifiers.None

        If Review(keydata, Keys.Shift) Then qual = qual Or EQualifiers.Shift
        If Review(keydata, Keys.Control) Then qual = qual Or EQualifiers.Cntrl
        If Review(keydata, Keys.Alt) Then qual = qual Or EQualifiers.Alt

        Return qual
    End Function

    ''' <summary>
    ''' keydata is ByVal, so the stripping inside MakeQualifiers changes only this local copy. It
    ''' must run before the Select so that Ctrl+Home still matches Keys.Home. Keys outside the table
    ''' give ENavType.None but keep their qualifiers.
    ''' </summary>
    Shared Function Make(ByVal keydata As Keys) As Navigation
        Dim NavType As ENavType = ENavType.None
        Dim qual As EQualifiers = MakeQualifiers(keydata)
        Select Case keydata
            Case Keys.Escape : NavType = ENavType.Esc
            Case Keys.Left : NavType = ENavType.Left
            Case Keys.Right : NavType = ENavType.Right
            Case Keys.Up : NavType = ENavType.Up
            Case Keys.Down : NavType = ENavType.Down
            Case Keys.PageUp : NavType = ENavType.PgUp
            Case Keys.PageDown : NavType = ENavType.PgDown
            Case Keys.Return : NavType = ENavType.Ret
            Case Keys.Tab : NavType = ENavType.Tab
            Case Keys.End : NavType = ENavType.Nd
            Case Keys.Home : NavType = ENavType.Home
            Case Else : NavType = ENavType.None
        End Select
        Return New Navigation(NavType, qual)
    End Function

    ''' <summary>
    ''' iMeta stays 0 for keyboard navigations; only the wheel path fills it.
    ''' </summary>
    Sub New(ByVal NavType As ENavType, ByVal Qualifiers As EQualifiers, Optional ByVal iMeta As Integer = 0)
        Me.m_NavType = NavType
        Me.m_Qualifiers = Qualifiers
        Me.m_iMeta = iMeta
    End Sub
#End Region

#Region " access "

#Region " Qifiers "
    ''' <summary>
    ''' Each test masks out one flag, so several can be True together.
    ''' </summary>
    Public ReadOnly Property p_bAlt() As Boolean
        Get
            Return CBool((Me.m_Qualifiers And EQualifiers.Alt))
        End Get
    End Property
    Public ReadOnly Property p_bShift() As Boolean
        Get
            Return CBool((Me.m_Qualifiers And EQualifiers.Shift))
        End Get
    End Property
    Public ReadOnly Property p_bCtrl() As Boolean
        Get
            Return CBool((Me.m_Qualifiers And EQualifiers.Cntrl))
        End Get
    End Property
#End Region

#End Region

End Structure


#Region " Rationalization ideas "
'It would seem better to cast the qualiders as
'shiftDown
'cntrlDown
'alt down
'this would make caller implicitly remember to seperate the naviation from the cursor movement
'Also, it should be mutually exclusive.
#End Region


'Encapsulates everything to do with indicating navigation
'Should be carried by event args
Friend Class CEventArgs_Navigate

#Region " Data "
    Public ReadOnly Property m_NavType() As ENavType
        Get
            Return Me.m_Navigation.m_NavType
        End Get
    End Property
    Friend ReadOnly Property m_Qualifiers() As EQualifiers
        Get
            Return Me.m_Navigation.m_Qualifiers
        End Get
    End Property
    ''' <summary>
    ''' Navigation is a Structure, so this field holds its own copy, and every forwarding property
    ''' reads from that copy.
    ''' </summary>
    Public m_Navigation As Navigation
    Public m_NavSource As ENavSource = ENavSource.NonSpecific

#End Region

#Region " New "
    Sub New(ByVal Navigation As Navigation, ByVal NavSource As ENavSource)
        m_Navigation = Navigation
        Me.m_NavSource = NavSource
    End Sub
    ''' <summary>
    ''' m_NavSource keeps its NonSpecific default.
    ''' </summary>
    Sub New(ByVal Navigation As Navigation)
        m_Navigation = Navigation
    End Sub
#End Region

#Region " access "

#Region " qualifiers"
    Public ReadOnly Property p_bShift() As Boolean
        Get
            Return Me.m_Navigation.p_bShift
        End Get
    End Property
    Public ReadOnly Property p_bCtrl() As Boolean
        Get
            Return Me.m_Navigation.p_bCtrl
        End Get
    End Property
    Public ReadOnly Property p_bAlt() As Boolean
        Get
            Return Me.m_Navigation.p_bAlt
        End Get
    End Property
#End Region

#End Region

End Class
End Namespace
