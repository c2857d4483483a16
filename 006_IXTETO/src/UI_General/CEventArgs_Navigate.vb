' Turns keyboard and mouse-wheel input into a Navigation value, which holds a navigation kind,
' Shift, Control and Alt qualifiers, and an integer extra, and wraps it as event data with a
' source. Make first strips the modifier bits from the key data so that the remaining key code can
' be matched against the navigation keys. The wheel path always yields page-down, with the step
' count in m_iMeta.
Namespace UI_General
   Friend Structure Navigation
      Friend m_NavType As ENavType
      Friend m_Qualifiers As EQualifiers
      Friend m_iMeta As Integer

      Public Shared Function FromMouseWheelDelta(ByVal iDelta As Integer) As Navigation
         ' Wheel deltas come in steps of 120 per notch, so -240 gives an m_iMeta of -2; the sign
         ' carries the direction, not the kind. Qualifiers come from the modifier keys held at the
         ' time of the call.
         Return New Navigation(ENavType.PgDown, MakeQualifiers(System.Windows.Forms.Control.ModifierKeys), iDelta / 120)
      End Function
      ''' <summary>
      ''' Reports whether any bit of the mask is set and, if so, clears those bits in the caller's
      ''' key data.
      ''' </summary>
      Private Shared Function Review(ByRef keydata As Windows.Forms.Keys, ByVal iMask As Integer) As Boolean
         Dim bRet As Boolean
         bRet = Not ((keydata And iMask) = 0)
         If bRet Then
            keydata = keydata And Not iMask
         End If
         Return bRet
      End Function
      ''' <summary>
      ''' Since keydata is ByRef, the caller's value comes back with the Shift, Control and Alt bits
      ''' removed.
      ''' </summary>
      Friend Shared Function MakeQualifiers(ByRef keydata As Windows.Forms.Keys) As EQualifiers
         Dim q As EQualifiers
         q = EQualifiers.None
         If Review(keydata, Keys.Shift) Then
            q = q Or EQualifiers.Shift
         End If
         If Review(keydata, Keys.Control) Then
            q = q Or EQualifiers.Cntrl
         End If
         If Review(keydata, Keys.Alt) Then
            q = q Or EQualifiers.Alt
         End If
         Return q
      End Function
      Public Shared Function Make(ByVal keydata As Windows.Forms.Keys) As Navigation
         Dim NavType As ENavType
         Dim qualifiers As EQualifiers
         NavType = ENavType.None

         ' For Shift+Tab the key data holds Tab plus the Shift bit; after this call qualifiers is
         ' Shift and keydata is plain Tab, so the Select below finds Tab.
         qualifiers = MakeQualifiers(keydata)

         'The qualifiers were removed, now assess the remaining.
         Select Case keydata
            Case Keys.Escape
               NavType = ENavType.Esc
            Case Keys.Enter
               NavType = ENavType.Ret
            Case Keys.Tab
               NavType = ENavType.Tab
            Case Keys.Left
               NavType = ENavType.Left
            Case Keys.Right
               NavType = ENavType.Right
            Case Keys.Up
               NavType = ENavType.Up
            Case Keys.Down
               NavType = ENavType.Down
            Case Keys.PageUp
               NavType = ENavType.PgUp
            Case Keys.PageDown
               NavType = ENavType.PgDown
            Case Keys.End
               NavType = ENavType.Nd
            Case Keys.Home
               NavType = ENavType.Home
            ' Any other key, letters included, gives ENavType.None while the qualifiers are still
            ' kept.
            Case Else
               NavType = ENavType.None
         End Select
         Return New Navigation(NavType, qualifiers)
      End Function

      Public Sub New(ByVal NavType As ENavType, ByVal Qualifiers As EQualifiers, Optional ByVal iMeta As Integer = 0)
         m_NavType = NavType
         m_Qualifiers = Qualifiers
         m_iMeta = iMeta
      End Sub

      Public ReadOnly Property p_bAlt() As Boolean
         Get
            ' A nonzero masked result converts to True.
            Return m_Qualifiers And EQualifiers.Alt
         End Get
      End Property
      Public ReadOnly Property p_bShift() As Boolean
         Get
            Return m_Qualifiers And EQualifiers.Shift
         End Get
      End Property
      Public ReadOnly Property p_bCtrl() As Boolean
         Get
            Return m_Qualifiers And EQualifiers.Cntrl
         End Get
      End Property
   End Structure


   Friend Class CEventArgs_Navigate
      Public ReadOnly Property m_NavType() As ENavType
         Get
            Return m_Navigation.m_NavType
         End Get
      End Property
      Public m_Navigation As Navigation
      Public Sub New(ByVal Navigation As Navigation, ByVal NavSource As ENavSource)
         m_Navigation = Navigation
         m_NavSource = NavSource
      End Sub
      ''' <summary>
      ''' Leaves m_NavSource at its NonSpecific default.
      ''' </summary>
      Public Sub New(ByVal NavType As Navigation)
         m_Navigation = NavType
      End Sub
      Public Sub New(ByVal NavType As ENavType, ByVal NavSource As ENavSource)
         ' Builds a Navigation with no qualifiers, so the shift, control and alt properties all
         ' read False.
         Me.New(New Navigation(NavType, EQualifiers.None), NavSource)
      End Sub
      Public Sub New(ByVal NavType As ENavType)
         Me.New(NavType, ENavSource.NonSpecific)
      End Sub
      Public ReadOnly Property p_bShit() As Boolean
         Get
            Return m_Navigation.p_bShift
         End Get
      End Property
      Public ReadOnly Property p_bCtrl() As Boolean
         Get
            Return m_Navigation.p_bCtrl
         End Get
      End Property
      Public ReadOnly Property p_bAld() As Boolean
         Get
            Return m_Navigation.p_bAlt
         End Get
      End Property

      Public m_NavSource As ENavSource = ENavSource.NonSpecific

   End Class
End Namespace
