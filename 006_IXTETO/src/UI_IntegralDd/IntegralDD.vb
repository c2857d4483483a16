Imports IXTETO.general

Namespace UI_IntegralDd

''' <summary>
''' ToString gives the marker, so list controls show the property's marker.
''' </summary>
Friend Class CBindable
    ''' <summary>
    ''' ToString reads this field's marker with no Nothing check, so a Nothing PropDef passed to New
    ''' makes ToString throw.
    ''' </summary>
    Friend m_PropDef As IXTETO.calc.IPropDef
    Public Overrides Function ToString() As String
        Return m_PropDef.p_sMarker
    End Function

    Sub New(ByVal PropDef As IXTETO.calc.IPropDef)
        m_PropDef = PropDef
    End Sub
End Class


''' <summary>
''' Modal-style dialog with OK and Cancel that hosts a bound-field manager panel and passes its
''' bound collection out through p_zBound.
''' </summary>
Friend Class WGenericDlg_BindManager
    Inherits IXTETO.Store.WGenericDlg_SafeFromGarbageCollection

    ''' <summary>
    ''' Created along with the dialog, so it already exists when the constructor configures it and
    ''' when SetWinName forwards to it.
    ''' </summary>
    Private m_BoundFieldManager As New WBoundFieldManager


    Private m_Purpopse As EPurpopse = EPurpopse.Page

    Friend Overrides Sub SetWinName(ByVal sWinName As String)

        MyBase.SetWinName(sWinName)

        ' The child name is derived from the dialog's name, so "Binding" gives "Binding.cntrl".
        m_BoundFieldManager.SetWinName(sWinName & ".cntrl")

    End Sub

    Friend Overrides Sub ClearWinName()

        MyBase.ClearWinName()

        ' Keeps the child's name cleared together with the dialog's, matching SetWinName.
        m_BoundFieldManager.ClearWinName()

    End Sub

    Public Sub New(ByVal store As IXTETO.Store.CStore, ByVal etContext As IXTETO.Element.CElementType, ByVal zMarkers As Collection, ByVal Purpopse As EPurpopse)
        MyBase.New(store)


        m_Purpopse = Purpopse
        ' The manager gets its context, markers and purpose before it is attached as the panel.
        m_BoundFieldManager.SetProps(etContext, zMarkers, Purpopse)

        SetPanel(m_BoundFieldManager, IXTETO.UI_General.EAutoPosition.Centre)


        ' Fixed size of 600 by 500.
        SetDlgSizeAndPosition(600, 500, IXTETO.UI_General.ESizingPolicy.FixedSize, 0, -1)

        SetButtonPackage(IXTETO.UI_Page.EButtonPackage.OKCancel)

        CType(Me, System.Windows.Forms.Form).Text = "Manage Bound Columns"

        ' Named after the panel is set, so the field manager becomes "Binding.cntrl".
        SetWinName("Binding")

    End Sub

    Protected Overrides Sub OnClosed(ByVal e As System.EventArgs)
        MyBase.OnClosed(e)

        ' Runs after the base close handling, so the names stay set while that handling runs.
        ClearWinName()
    End Sub

    Public ReadOnly Property p_zBound() As Collection
        Get
            ' Reads straight from the manager on each access rather than keeping a copy in the
            ' dialog.
            Return m_BoundFieldManager.p_zBound
        End Get
    End Property

End Class
End Namespace
