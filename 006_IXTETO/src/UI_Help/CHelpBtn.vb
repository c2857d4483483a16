Namespace UI_Help
    ''' <summary>
    ''' Small "?" button; a click opens the help link it was given through the store.
    ''' </summary>
    Friend Class CHelpBtn
        Inherits UI_Page.CFlatButton

        Private m_store As Store.CStore
        Private m_ld As UI_General.CLinkDesc

        Public Sub New(ByVal store As Store.CStore, ByVal ld As UI_General.CLinkDesc)
            MyBase.New("?", Color.LightYellow, 16, ld.p_sFullText)
            m_store = store
            m_ld = ld
        End Sub

        ''' <summary>
        ''' Placed at iLeft and centred on the height of cAlignTo.
        ''' </summary>
        Public Sub New(ByVal store As Store.CStore, ByVal ld As UI_General.CLinkDesc, ByVal iLeft As Integer, ByVal cAlignTo As Control, ByVal PosFlags As EPosFlags)
            Me.New(store, ld)
            Left = iLeft
            Top = cAlignTo.Top + CInt((cAlignTo.Height - Height) / 2)
            Select Case PosFlags
                Case EPosFlags.AnchorToRight : Anchor = AnchorStyles.Top Or AnchorStyles.Right
                Case EPosFlags.AnchorToBottom : Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
            End Select
        End Sub

        Public Sub New(ByVal store As Store.CStore, ByVal ld As UI_General.CLinkDesc, ByVal iLeft As Integer, ByVal iTop As Integer, ByVal PosFlags As EPosFlags)
            Me.New(store, ld)
            Location = New Point(iLeft, iTop)
            Select Case PosFlags
                Case EPosFlags.AnchorToRight : Anchor = AnchorStyles.Top Or AnchorStyles.Right
                Case EPosFlags.AnchorToBottom : Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
            End Select
        End Sub

        ''' <summary>
        ''' Placed iGap to the right of cNextTo and centred on its height.
        ''' </summary>
        Public Sub New(ByVal store As Store.CStore, ByVal ld As UI_General.CLinkDesc, ByVal cNextTo As Control, ByVal iGap As Integer)
            Me.New(store, ld)
            Left = cNextTo.Right + iGap
            Top = cNextTo.Top + CInt((cNextTo.Height - Height) / 2)
        End Sub

        Protected Overrides Sub OnClick(ByVal e As System.EventArgs)
            MyBase.OnClick(e)
            m_store.OnLink(New general.CEventArgs_Link(m_ld.m_sLink))
        End Sub
    End Class
End Namespace
