' Reacts to font and zoom changes, and turns wheel and hover input into zooming or vertical
' scrolling. Font and zoom changes both refresh cached sizes before Reformat runs, so layout uses
' current values. All scrolling paths end in SetVScrollValue, which clamps the value.
Option Explicit On
Option Strict Off


Imports VB = Microsoft.VisualBasic

Namespace MyRtf_NodeView

Partial Friend Class CTree
    Inherits UI_Page.CMargined
    Implements INodelistContainer


#Region "NOTE-FONT RELATED"
#Region "Font Related Data, Scale Depend member variables and propogation thereof"

    ''' <summary>
    ''' The font cache is discarded and the pixel height recomputed before Reformat, so layout
    ''' measures with the new font.
    ''' </summary>
    Protected Overrides Sub OnFontChanged(e As EventArgs)
        MyBase.OnFontChanged(e)
        m_zFonts = New Collection()
        RedoFontRelatedSizes()
        Reformat()
        Refresh()
    End Sub

    Sub RedoFontRelatedSizes()

        Dim fontNormal As Font = Font
        m_pixelFontSize = fontNormal.Height

    End Sub
#End Region

#Region "View/Zoom Scale - Scale Depend member variables and propogation thereof "

    Sub ReviewSacleDependantValues()

        EnsureScaledIndentCache()

    End Sub

    Sub Event_ScaleChanged()

        ReviewSacleDependantValues()
    End Sub

#End Region

    ''' <summary>
    ''' Applies a Zoom Delta to the control:
    '''    *  re-evaluates scale
    '''    *  re-evaluates scale dependant values
    '''    *  re-layout screen
    ''' </summary>
    ''' <param name="iDelta"></param>
    ''' <remarks></remarks>
    Sub Cmd_Zoom(iDelta As Int32)

        m_FeatureFlags = m_FeatureFlags Or RegVerLib.Questionaire.FWaspPadFeatureFlags.Zoom
        p_iScale += iDelta

        ' The scale is clamped to the range -10 to k_iMaxIndents. For example, a scale of -9 with
        ' a delta of -3 gives -12, which is raised to -10.
        If p_iScale < -10 Then
            p_iScale = -10
        ElseIf p_iScale > k_iMaxIndents Then
            p_iScale = k_iMaxIndents
        End If

        Event_ScaleChanged()
        Reformat()  ' reformating requred due to new scalling factor
        EnsureCaretVisible()
        Invalidate()

    End Sub

    Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)

        MyBase.OnMouseWheel(e)

        If (System.Windows.Forms.Control.ModifierKeys And Keys.Control) <> 0 Then

            ' One wheel notch is 120 units of Delta, and CInt rounds half to even, so a Delta of
            ' 240 gives 2 steps and a Delta of 60 gives 0.
            Cmd_Zoom(CInt(e.Delta / 120))

        ElseIf Me.p_bVScrollVisible Then
            ' The value is negated so a positive Delta lowers the scroll value, which moves the
            ' view up.
            Me.ApplyPossibleVScollDelta(-CInt(e.Delta / 120) * c_vscroll.SmallChange)
        End If
    End Sub

    Public Sub ApplyPossibleVScollDelta(iDelta As Int32)
        SetVScrollValue(c_vscroll.Value + iDelta)
    End Sub

#Region "Smart Scrolling"

    Private WithEvents c_timerScroll As Timer

    Public Sub TimerScroll()

        If p_bVScrollVisible Then
            Dim iScrollDelta As Int32 = 0
            If m_scMouseLastAt.Y < 0 Then
                ' Each 50 pixels beyond the edge adds one SmallChange, rounded by CInt. A pointer
                ' 120 pixels above the view gives -2 × SmallChange; 25 pixels or fewer gives no
                ' scroll.
                iScrollDelta = CInt(m_scMouseLastAt.Y / 50) * c_vscroll.SmallChange
            ElseIf m_scMouseLastAt.Y > p_ViewRect.Height Then ' we are below the view area
                iScrollDelta = CInt((m_scMouseLastAt.Y - p_ViewRect.Height) / 50) * c_vscroll.SmallChange
            End If

            If iScrollDelta <> 0 Then
                ApplyPossibleVScollDelta(iScrollDelta)
                ' Replays the last mouse position so the move handling acts on the content now
                ' under the pointer.
                DoOnMouseMove(m_scMouseLastAt, MouseButtons)
            End If
        End If
    End Sub

#End Region
#End Region

End Class

End Namespace
