' Shows grid appearance settings as a page that fills its container. The constructor copies four
' flags from a WDataGrid into the checkboxes of a WTableSettings control. Each p_b property reads
' and writes those checkboxes directly, so the checkboxes are the only storage for the settings.
Imports IXTETO.calc.modCalc
Imports IXTETO.UI_General.modStd_Resize
Imports IXTETO.UI_Page
Imports IXTETO.UI_Page.CNamed
Namespace UI_Table
    Friend Class WProps_TablesSettings
        Inherits UI_Page.WProps
        ''' <summary>
        ''' Created at field initialisation, so it exists before the constructor body writes the p_b
        ''' properties.
        ''' </summary>
        Friend WithEvents c_TableSettings As New WTableSettings
        ''' <summary>
        ''' The inner control is named by appending ".cntrl" to this page's name.
        ''' </summary>
        Public Overrides Sub SetWinName(ByVal sWinName As String)
            MyBase.SetWinName(sWinName)
            c_TableSettings.SetWinName(sWinName + ".cntrl")
        End Sub
        Public Overrides Sub ClearWinName()
            MyBase.ClearWinName()
            c_TableSettings.ClearWinName()
        End Sub
        Friend Overrides ReadOnly Property p_sWizardPrompt() As String
            Get
                Return "Set grid appearance properties."
            End Get
        End Property
        Friend Overrides ReadOnly Property p_AutoPosition() As UI_General.EAutoPosition
            Get
                Return UI_General.EAutoPosition.Fill
            End Get
        End Property

        ''' <summary>
        ''' The grid's values are copied in only. This class never writes changes back to dg.
        ''' </summary>
        Public Sub New(ByVal store As Store.CStore, ByVal sID As String, ByVal dg As UI_General.WDataGrid, ByVal EPContainer As WGenericDlg_EPContainer)
            MyBase.New(store, sID, "Table Properties", EPContainer)
            p_bVGridLines = dg.p_bVGridLines
            p_bHGridLines = dg.p_bHGridLines
            p_bColHeaders = dg.p_bColHeaders
            p_bRowHeaders = dg.p_bRowHeaders
            ' The control is added after the flags are set; the property setters do not depend on
            ' it being on the page.
            c_TableSettings.Dock = DockStyle.Fill
            Controls.Add(c_TableSettings)
        End Sub

        ''' <summary>
        ''' The property has no backing field; its value is whatever the vertical grid-lines
        ''' checkbox shows.
        ''' </summary>
        Friend Property p_bVGridLines() As Boolean
            Get
                Return c_TableSettings.c_cbVGridLines.Checked
            End Get
            Set(ByVal bVGridLines As Boolean)
                c_TableSettings.c_cbVGridLines.Checked = bVGridLines
            End Set
        End Property
        Friend Property p_bHGridLines() As Boolean
            Get
                Return c_TableSettings.c_cbHGridLines.Checked
            End Get
            Set(ByVal bHGridLines As Boolean)
                c_TableSettings.c_cbHGridLines.Checked = bHGridLines
            End Set
        End Property

        Friend Property p_bColHeaders() As Boolean
            Get
                Return c_TableSettings.c_cbColHeaders.Checked
            End Get
            Set(ByVal bColHeaders As Boolean)
                c_TableSettings.c_cbColHeaders.Checked = bColHeaders
            End Set
        End Property
        Friend Property p_bRowHeaders() As Boolean
            Get
                Return c_TableSettings.c_cbRowHeaders.Checked
            End Get
            Set(ByVal bRowHeaders As Boolean)
                c_TableSettings.c_cbRowHeaders.Checked = bRowHeaders
            End Set
        End Property
        ''' <summary>
        ''' The settings control is laid out as the body, resized in both width and height.
        ''' </summary>
        Friend Overrides Sub Reformat()
            ReformatVerticalNameBodyHint(c_TableSettings, UI_Page.CNamed.EBodyResize.WidthAndHeight)
        End Sub
    End Class
End Namespace
