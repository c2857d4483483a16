' A grid whose rows come from one field's list. It creates a CListSupplier_Field in each
' constructor and installs it as the base's list supplier, so the field definition and root
' element type are read back through that supplier. SetFdList pushes a field definition into the
' supplier and then sets the row type and the add-row button. Validity depends on the grid not
' being disposed, on the field definition, and on the root type's flags.
Imports System.Windows.Forms
Imports ixteto.UI_General
Imports ixteto.general
Imports ixteto.UI_NodeTree
Imports ixteto.Element
Imports ixteto.calc
Imports ixteto.UI_Page
Imports ixteto.UI_Help
Imports ixteto.GenericUI
Imports ixteto.Store
Namespace UI_Table
    'Functionality which is specific to a Field (rather than an eiid type)
    Friend MustInherit Class WElementGrid_R_Field
        Inherits WElementGrid_R

        Friend Event Event_BoundFieldPropertyChangedInDlg As EventType_BoundFieldPropertyChangedInDlg


        ''' <summary>
        ''' Storage-weight grids link to the storage help for the grid buttons; all other weights
        ''' link to the view help.
        ''' </summary>
        Public Overrides Function GetBtnHelpDesc() As CLinkDesc
            If m_weight = EWeight.Storage Then Return k_linkdesc_ElementGridBtns_Storage
            Return k_linkdesc_ElementGridBtns_View
        End Function

        ''' <summary>
        ''' Taken from the supplier; Nothing when there is no supplier.
        ''' </summary>
        Public Overrides ReadOnly Property p_fieldRealHost() As CField
            Get
                If m_FlattenedList IsNot Nothing Then
                    Return m_FlattenedList.p_fRealListHost
                End If
                Return Nothing
            End Get
        End Property


        Public Overrides Sub MarkNonGarbage(ByVal idGarbageCollectionCycle As CUpdateArgs)
            MyBase.MarkNonGarbage(idGarbageCollectionCycle)
        End Sub

        Private m_FlattenedList As CListSupplier_Field
        ''' <summary>
        ''' Both constructors call this, so m_FlattenedList is set from construction onward.
        ''' </summary>
        Private Sub nullinit(ByVal env As IEnv, ByVal store As CStore)
            m_FlattenedList = New CListSupplier_Field(env, store)
            SetEiidListMaker(m_FlattenedList)
        End Sub

        Public Sub New(ByVal store As CStore, ByVal env As IEnv, ByVal objPageContext As calc.IObj, ByVal StandardCmdManagerDisplayPolicy As EStandardCmdManagerDisplayPolicy, ByVal DisplayStyle As EDisplayStyle, ByVal weight As EWeight)
            MyBase.new(store, Nothing, env, objPageContext, StandardCmdManagerDisplayPolicy, DisplayStyle, weight)
            nullinit(env, store)
        End Sub


        ''' <summary>
        ''' The element type handed to the base is the field definition's p_etRefType, so fdList
        ''' must not be Nothing here.
        ''' </summary>
        Public Sub New(ByVal store As CStore, ByVal fdList As CFieldDef, ByVal env As IEnv, ByVal objPageContext As calc.IObj, ByVal StandardCmdManagerDisplayPolicy As EStandardCmdManagerDisplayPolicy, ByVal DisplayStyle As EDisplayStyle, ByVal weight As EWeight)
            MyBase.new(store, fdList.p_etRefType, env, objPageContext, StandardCmdManagerDisplayPolicy, DisplayStyle, weight)
            nullinit(env, store)
            SetFdList(fdList)
        End Sub

        Protected Friend Overrides ReadOnly Property p_fdReal() As CFieldDef
            Get
                Return m_fdList
            End Get
        End Property

        ''' <summary>
        ''' Ready only when the supplier, cast to CListSupplier_Field_Absolute, reports itself
        ''' valid.
        ''' </summary>
        Public Overrides ReadOnly Property p_bReadyToSort() As Boolean
            Get
                If m_FlattenedList Is Nothing Then Return False
                Return CType(m_FlattenedList, CListSupplier_Field_Absolute).p_bIsVallid
            End Get
        End Property

        ''' <summary>
        ''' Elements can be added only when the supplier has a real host field.
        ''' </summary>
        Protected Overrides ReadOnly Property p_bCanAddElement() As Boolean
            Get
                Return Not p_fieldRealHost Is Nothing
            End Get
        End Property

        ''' <summary>
        ''' False if the grid is disposed, has no field definition, has an invalid field definition,
        ''' or its root type carries the IsInvallid flag; otherwise the base decides.
        ''' </summary>
        Public Overrides Function p_bIsVallid() As Boolean
            If m_bDisposed Then Return False
            If m_fdList IsNot Nothing Then
                If Not m_fdList.p_bIsVallid Then Return False
            Else
                Return False
            End If
            If m_etRoot IsNot Nothing Then
                If m_etRoot.p_Flags And EObjDefFlags.IsInvallid Then Return False
            End If
            Return MyBase.p_bIsVallid
        End Function

        Friend ReadOnly Property p_FlatList() As CListSupplier
            Get
                Return m_FlattenedList
            End Get
        End Property

        ''' <summary>
        ''' An explicit root element type wins; otherwise the field definition's parent type is
        ''' used, and Nothing is returned when neither exists.
        ''' </summary>
        Friend ReadOnly Property p_etRoot() As calc.IObjDef
            Get
                'Are we looking to root in on element?
                If m_etRoot IsNot Nothing Then
                    Return m_etRoot
                ElseIf m_fdList IsNot Nothing Then
                    'No. We are rooting in on a field
                    Return m_fdList.p_etParent
                End If
                Return Nothing
            End Get
        End Property

        Private Sub ClearFdList()
            m_FlattenedList.SetFdList(Nothing)
        End Sub

        ''' <summary>
        ''' Despite its field-like name, this is read live from the supplier on every access.
        ''' </summary>
        ReadOnly Property m_fdList() As CFieldDef
            Get
                If m_FlattenedList IsNot Nothing Then Return m_FlattenedList.p_fdList Else Return Nothing
            End Get
        End Property

        ReadOnly Property m_etRoot() As CElementType
            Get
                If m_FlattenedList IsNot Nothing Then Return m_FlattenedList.p_etRoot Else Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Runs only when a supplier exists and the definition actually changes. fdList must not be
        ''' Nothing, because its p_etAparantRefType becomes the row type.
        ''' </summary>
        Private Sub SetFdList(ByVal fdList As CFieldDef)
            If m_FlattenedList IsNot Nothing AndAlso m_fdList IsNot fdList Then
                m_FlattenedList.SetFdList(fdList)
                SetRowType(fdList.p_etAparantRefType)
                SetupAddRowButton()
            End If
        End Sub


    End Class

End Namespace
