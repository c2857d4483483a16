' A field-bound element grid that allows adding rows and deleting elements only when the field
' definition is not managed. It refreshes the add-button text after each successful design update,
' and exposes the root's element when the root is a plain CEIID.
Imports ixteto.general
Imports ixteto.UI_General
Imports ixteto.UI_Page
Imports ixteto.Element
Imports ixteto.GenericUI
Imports ixteto.calc
Imports ixteto.Store
Imports ixteto.Datagrid

Namespace UI_Table
    Friend Class WElementGrid_R_Field_Comp
        Inherits WElementGrid_R_Field


        ''' <summary>
        ''' No field definition means no adding, in the same way that a managed field definition
        ''' does.
        ''' </summary>
        Public Overrides ReadOnly Property p_bCanAddRows() As Boolean
            Get
                Return m_fdList IsNot Nothing AndAlso Not m_fdList.p_bIsManaged
            End Get
        End Property
        Public Overrides ReadOnly Property p_bCanDeleteElement() As Boolean
            Get
                Return Me.p_fdReal IsNot Nothing AndAlso Not p_fdReal.p_bIsManaged
            End Get
        End Property


        ''' <summary>
        ''' The add-button text is refreshed only when the base design update succeeds.
        ''' </summary>
        Friend Overrides Function UpdateDesign_try(ByVal ua As CUpdateArgs, ByRef Changed As EChanged) As ETryOpenResult
            Dim openresult As ETryOpenResult = MyBase.UpdateDesign_try(ua, Changed)
            If openresult = ETryOpenResult.OK Then
                EnsureAddNewBtnText()
            End If
            Return openresult
        End Function

        Public Sub New(ByVal store As CStore, ByVal fdList As CFieldDef, ByVal env As IEnv, ByVal objPageContext As IObj, ByVal StandardCmdManagerDisplayPolicy As EStandardCmdManagerDisplayPolicy, ByVal DisplayStyle As EDisplayStyle, ByVal weight As EWeight)
            MyBase.New(store, fdList, env, objPageContext, StandardCmdManagerDisplayPolicy, DisplayStyle, weight)
        End Sub

        Public Overrides Sub ClearWinName()
            MyBase.ClearWinName()
        End Sub

        ''' <summary>
        ''' The type test is exact, so a root of any type derived from CEIID, or no root at all,
        ''' gives Nothing.
        ''' </summary>
        ReadOnly Property p_eHardRoot() As CElement
            Get
                If p_eiidRoot IsNot Nothing AndAlso p_eiidRoot.GetType Is GetType(CEIID) Then
                    Return CType(p_eiidRoot, CEIID).p_e
                End If
                Return Nothing
            End Get
        End Property

        Protected Overrides Sub Event_DoubleClick(ByVal GridPanel As CDataGrid.EGridPanel, ByVal e As Datagrid.CEventArgs_Item)
            MyBase.Event_DoubleClick(GridPanel, e)
        End Sub

    End Class

End Namespace
