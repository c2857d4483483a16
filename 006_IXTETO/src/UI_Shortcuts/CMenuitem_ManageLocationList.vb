' UI pieces for location shortcuts. A menu item shows a location by name, a browse dialog is set
' up for picking a location, and a toolstrip item and a classic menu item both toggle the scratch
' panel on the main window. A holder pairs a location name with its globality. The module holds a
' shortcut key, the location command flags, and MakeLocationList, which gathers locations from the
' store's global and/or local-user display-manager folders.
Option Strict On
Option Explicit On 

Namespace UI_Shortcuts

    ''' <summary>
    ''' Carries the element id for a scratch request. Unlike the other event args here, it does not
    ''' derive from EventArgs.
    ''' </summary>
    Friend Class CEventArgs_ScratchRequest
        Friend m_eiid As IXTETO.Element.CEIID
        Public Sub New(ByVal eiid As IXTETO.Element.CEIID)
            Me.m_eiid = eiid
        End Sub

    End Class


    Friend Class CMenuItem_Location
        Inherits MenuItem
        Friend m_location As IXTETO.Reports.CLocation
        Friend m_Browser As IXTETO.UI_Clause.WBase

        Protected Overrides Sub OnClick(ByVal e As System.EventArgs)
            MyBase.OnClick(e)
        End Sub
        ''' <summary>
        ''' The location must not be Nothing, because its name is read at once for Text and later
        ''' again by ToString.
        ''' </summary>
        Public Sub New(ByVal location As IXTETO.Reports.CLocation, ByVal Browser As IXTETO.UI_Clause.WBase)
            Me.m_location = location
            Me.m_Browser = Browser
            Me.Text = location.m_sName
        End Sub
        Public Overrides Function ToString() As String
            Return Me.m_location.m_sName
        End Function
    End Class


    Friend Class WGenericDlg_Browse_ForLocation
        Inherits IXTETO.Store.WGenericDlg_Browse

        Public Sub New(ByVal store As IXTETO.Store.CStore, ByVal sWinName As String)
            ' Only the store and window name are passed, and the other two base arguments are
            ' Nothing.
            MyBase.New(store, Nothing, sWinName, Nothing)
        End Sub

    End Class
    Partial Friend Class CTSMenuitem_ManageLocationList
        Inherits IXTETO.UI_Commands.CTSMenuItem
        ''' <summary>
        ''' Toolstrip variant, reachable through Ctrl+M.
        ''' </summary>
        Public Sub New(ByVal main As IXTETO.GenericUI.WMain)
            Me.m_main = main
            Me.Text = "Shortcut panel"
            Me.ShortcutKeys = System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.M
        End Sub
        Protected Overrides Sub OnClick(ByVal e As System.EventArgs)
            ' Base Click handlers run first, then the scratch panel is toggled.
            MyBase.OnClick(e)
            Me.m_main.SwitchScratch()
        End Sub
    End Class
    Partial Friend Class CMenuitem_ManageLocationList
        Inherits MenuItem
        ''' <summary>
        ''' Classic-menu counterpart with the same caption but no shortcut key.
        ''' </summary>
        Public Sub New(ByVal main As IXTETO.GenericUI.WMain)
            Me.m_main = main
            Me.Text = "Shortcut panel"
        End Sub
        Protected Overrides Sub OnClick(ByVal e As System.EventArgs)
            MyBase.OnClick(e)
            Me.m_main.SwitchScratch()
        End Sub
    End Class

    Friend Class CLocationHolder
        Friend m_sLocationName As String
        Friend m_LocationGlobality As IXTETO.Reports.EGlobality
        ''' <summary>
        ''' Stays Nothing when built from the name-and-globality constructor.
        ''' </summary>
        Friend m_eiidTarget As IXTETO.Element.CEIID = Nothing
        Public Sub New(ByVal eiidTarget As IXTETO.Element.CEIID, ByVal sLocationName As String, ByVal LocationGlobality As IXTETO.Reports.EGlobality)
            Me.New(sLocationName, LocationGlobality)
            Me.m_eiidTarget = eiidTarget
        End Sub
        Public Sub New(ByVal sLocationName As String, ByVal LocationGlobality As IXTETO.Reports.EGlobality)
            Me.m_sLocationName = sLocationName
            Me.m_LocationGlobality = LocationGlobality
        End Sub
        ''' <summary>
        ''' For example, "Home" with Global gives "Home (Global)". Every other globality, including
        ''' Ambiguous, is labelled "Local".
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim s As String = "Local"
            If Me.m_LocationGlobality = IXTETO.Reports.EGlobality.Global Then s = "Global"
            Return Me.m_sLocationName & " (" & s & ")"
        End Function
    End Class


    Friend Class CLocationsInit
    End Class

    Friend Module mod_Locations
        ''' <summary>
        ''' Ctrl+L.
        ''' </summary>
        Friend k_shortcutLocationPanel As System.Windows.Forms.Keys = Keys.Control Or Keys.L
        Friend g_Init As New CLocationsInit
        'SKETCH: the LocationList and the Location have diffferent Shortcut manager.

        Friend Sub RegisterLocationsCommands(ByVal store As IXTETO.Store.CStore, ByVal cmr As IXTETO.UI_Commands.CCmdManager_Repository)
            'NOTE: this shortcut manager is not registered into the app menu. It apears in the window menu.
        End Sub

        Friend Const k_sCmdManager_Locations As String = "LocationsCmds"

        ''' <summary>
        ''' Values are powers of two, so commands can be combined bitwise. For example, Delete Or
        ''' Clear gives 6.
        ''' </summary>
        Friend Enum ELocationCmds
            None = 0
            NewLocation = 1
            Delete = 2
            Clear = 4
            HelpWithLocations = 8
            NewFolder = 16
        End Enum


        Friend Const k_sL_Parent_Local As String = "Local"
        Friend Const k_sL_Parent_Global As String = "Global"

        Friend Function MakeLocationList(ByVal store As IXTETO.Store.CStore, ByVal Globality As IXTETO.Reports.EGlobality) As Collection
            Dim zRet As New Collection
            ' A Nothing store gives an empty collection rather than an error.
            If store Is Nothing = True Then Return zRet

            Dim loc As IXTETO.Reports.CLocation
            ' Global locations are added first, for Global or Ambiguous. Local-user ones follow,
            ' for Local or Ambiguous, so Ambiguous gathers both.
            If store.m_DisplayManagerFolder_Global Is Nothing = False And _
            (Globality = IXTETO.Reports.EGlobality.Global Or Globality = IXTETO.Reports.EGlobality.Ambiguous) Then
                Dim de As IDictionaryEnumerator = store.m_DisplayManagerFolder_Global.p_zLocations.GetEnumerator
                While de.MoveNext
                    loc = CType(de.Current, IXTETO.Reports.CLocation)
                    zRet.Add(loc)
                End While
            End If
            ' A folder that is Nothing is skipped without affecting the other one.
            If store.m_DisplayManagerFolder_LocalUser Is Nothing = False And _
            (Globality = IXTETO.Reports.EGlobality.Local Or Globality = IXTETO.Reports.EGlobality.Ambiguous) Then
                Dim de As IDictionaryEnumerator = store.m_DisplayManagerFolder_LocalUser.p_zLocations.GetEnumerator
                While de.MoveNext
                    loc = CType(de.Current, IXTETO.Reports.CLocation)
                    zRet.Add(loc)
                End While
            End If

            Return zRet
        End Function

    End Module

End Namespace
