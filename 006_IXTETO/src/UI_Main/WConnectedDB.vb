' Hosts one bound root tab view that fills the control and passes most calls straight on to it.
' The constructor builds the tab view from the store of the main window it is given. Update_try
' runs in stages: the context set by SetContextEiid must be present and valid, and then the tab
' view is updated. Names, edit mode, key handling, printing and garbage marking all go to the tab
' view.
Namespace UI_Main
    Friend Class WConnectedDB
        Inherits UI_Page.CMargined

        Private m_tabbed As UI_Tabbed.WTabs_Updatable_Bound_Root

        Public Event Event_CalculationInvalidated As UI_General.EventType_CalculationInvalidated
        Public Event Event_RequestAdditionalCheckStates As general.EventType_ObjReturn

        Public Function DoPreSaveTemplateActions_val() As general.EOpenResult
            Return m_tabbed.DoPreSaveTemplateActions_val()
        End Function

        Public Function ProcessCmdKey_FromForm(ByVal key As Windows.Forms.Keys) As Boolean
            ' Without a tab view the function returns the Boolean default, False.
            If m_tabbed IsNot Nothing Then
                Return m_tabbed.ProcessCmdKey_FromForm(key)
            End If
        End Function

        Public Overrides Sub SetWinName(ByVal sWinName As String)
            MyBase.setWinName(sWinName)

            ' The tab view is named after this control plus ".BoundRooTabs".
            m_tabbed.SetWinName(sWinName + ".BoundRooTabs")
        End Sub
        Public Overrides Sub ClearWinName()
            MyBase.ClearWinName()

            m_tabbed.ClearWinName()
        End Sub

        Friend Sub SetEditMode(ByVal EditMode As UI_General.EEditMode)
            ' The mode is stored even with no tab view; when one exists it is reformatted at once.
            m_EditMode = EditMode

            If m_tabbed IsNot Nothing Then m_tabbed.SetEditMode(EditMode, UI_General.EReformatNow.Yes)
        End Sub

        Friend Function AboutToChange_val(ByVal ca As UI_Tabbed.CChangeArgs) As general.EOpenResult
            Dim result As general.EOpenResult = general.EOpenResult.OK
            If m_tabbed IsNot Nothing Then
                ' With no tab view the change is allowed, so the result stays OK.
                result = m_tabbed.AboutToChange_val(ca)
            End If
            Return result
        End Function


        Private m_cmr As UI_Commands.CCmdManager_Repository

        Private m_main As GenericUI.WMain

        Private m_eiidContext As Element.CEIID


        Public ReadOnly Property p_eiidRoot As Element.CEIID
            Get
                Return m_eiidContext
            End Get
        End Property

        ''' <summary>
        ''' Reads the store through m_main each time, so it fails until the constructor has set
        ''' m_main.
        ''' </summary>
        Public ReadOnly Property m_store As Store.CStore
            Get
                Return m_main.g_store
            End Get
        End Property

        Private m_EditMode As UI_General.EEditMode = UI_General.EEditMode.Normal
        Public Sub New(ByVal main As GenericUI.WMain)
            m_main = main
            ' m_main is assigned first because m_store reads it; both arguments are the same
            ' main-window store.
            m_tabbed = New UI_Tabbed.WTabs_Updatable_Bound_Root(m_store, main.g_store)

            m_tabbed.Dock = Windows.Forms.DockStyle.Fill
            Me.Controls.Add(m_tabbed)
        End Sub

        Public Sub SetCmdManagerReposotory(ByVal cmr As UI_Commands.CCmdManager_Repository)
            m_cmr = cmr
            m_tabbed.SetCmdManamgerReposotory(cmr)
        End Sub

        ''' <summary>
        ''' Returns OK without reading ua, so this stage of Update_try always passes.
        ''' </summary>
        Public Function ApplyTheDataDesigToTheTabbedView_try(ByVal ua As calc.CUpdateArgs) As general.ETryOpenResult
            Dim result As general.ETryOpenResult = general.ETryOpenResult.OK

            Return result
        End Function

        Public Sub SetContextEiid(ByVal eiidContext As Element.CEIID)
            m_eiidContext = eiidContext
        End Sub

        Public Function Update_try(ByVal ua As calc.CUpdateArgs) As general.ETryOpenResult
            Dim result As general.ETryOpenResult = general.ETryOpenResult.OK

            ' Each later stage runs only if the one before gave OK; a missing or invalid context
            ' gives Invallid and the tab view is not updated.
            If m_eiidContext Is Nothing OrElse Not m_eiidContext.p_bIsvallid Then
                result = general.ETryOpenResult.Invallid
            End If

            If result = general.ETryOpenResult.OK Then
                result = ApplyTheDataDesigToTheTabbedView_try(ua)
            End If

            If result = general.ETryOpenResult.OK Then
                result = m_tabbed.Update_try(ua)
            End If
            Return result

        End Function

        Public ReadOnly Property p_etContext() As Element.CElementType
            Get
                ' With no context the getter returns Nothing.
                If m_eiidContext IsNot Nothing Then Return m_eiidContext.p_et

            End Get

        End Property

        Public Function MakeDocumentForPrinting(ByVal pd As Printing.PrintDocument, ByVal iPrintableWidth As Int32) As Object
            ' Nothing is returned when there is no tab view to print.
            If m_tabbed IsNot Nothing Then
                Return m_tabbed.MakeDocumentForPrinting(pd, iPrintableWidth)
            End If
            Return Nothing
        End Function

        Public Sub SaveViewToRegistry()
            m_tabbed.SaveViewToRegistry()
        End Sub


        Public Sub Event_Connection(ByVal Contection As GenericUI.EContection)
        End Sub

        Public Sub MarkNonGarbage(ByVal ua As calc.CUpdateArgs)
            m_tabbed.MarkNonGarbage(ua)
        End Sub

        Public Sub Event_MissedRecalc()
        End Sub
    End Class
End Namespace
