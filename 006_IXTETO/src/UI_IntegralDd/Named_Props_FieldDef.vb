' Provides the field-definition property panel and part of the design control it wraps.
' WPropertyDesign fills its managed-cells list from the element type referenced by the chosen
' managed field, and each change to its selection controls re-runs ReviewEnabling and
' OnFormatAssumptionsCompromized. WNamed_Props_FieldDef builds one WPropertyDesign that fills its
' client area, forwards most queries to it, and re-raises the design control's two events with
' itself as sender. It also adds staged validation of the data type, the single title column, the
' field name against the data dictionary image, and the other markers. CFieldCalcEnv is an IEnv
' that sends the object-address prompt to a real store and every other call to a pseudo store, and
' the small nested classes are value holders whose ToString supplies display text.
Option Explicit On


Imports System.Drawing

Imports IXTETO.Element
Imports IXTETO.general
Imports IXTETO.UI_General
Imports IXTETO.UI_DataDesign
Imports IXTETO.UI_Format
Imports IXTETO.UI_Clause
Imports IXTETO.UI_Page
Imports ixteto.UI_Item
Imports IXTETO.UI_Sparse
Imports IXTETO.UI_Table
Imports IXTETO.UI_IntegralDd
Imports IXTETO.calc
Namespace UI_IntegralDd

    Partial Friend Class WPropertyDesign
        Inherits IXTETO.UI_Page.CMargined


        ''' <summary>
        ''' The list, selection and text are cleared first so cells from a previously chosen managed
        ''' field never remain. If the managed field is not found, or it has no reference type, the
        ''' list stays empty.
        ''' </summary>
        Public Sub SetupManagedCells()
            c_cbManagedCells.Items.clear()
            c_cbManagedCells.SelectedItem = Nothing
            c_cbManagedCells.Text = ""
            Dim etRef As CElementType
            ' The bound managed field is held as a marker and is looked up in the context element
            ' type by the name derived from that marker.
            Dim fdManaged As CFieldDef = m_etContext.p_FieldDef(MarkerToName(p_sBoundManagedField))
            If Not fdManaged Is Nothing Then
                etRef = fdManaged.p_etRefType
            End If
            Dim fd As CFieldDef

            If Not etRef Is Nothing Then
                For Each fd In etRef.p_zFieldDefs
                    ' The And gives a nonzero value when the Hidden bit is set, which counts as
                    ' True, so hidden fields land in the empty branch and are skipped.
                    If fd.p_Flags And EPropDefFlags.Hidden Then
                    Else
                        Select Case fd.m_edt
                            ' Only these seven data types are offered, so an Enumeration or Obj
                            ' field of the referenced type is left out of the cell list.
                            Case EDataType.Bool, EDataType.D8, EDataType.Duration, EDataType.Float, EDataType.Int, EDataType.Str, EDataType.AggReference
                                c_cbManagedCells.Items.Add(fd)
                        End Select
                    End If
                Next
            End If

        End Sub



        Private Sub c_cbManagedFields_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_cbManagedFields.SelectedValueChanged

            ' The cell list is rebuilt before ReviewEnabling so that enabling is judged against
            ' the cells of the newly chosen field.
            SetupManagedCells()

            ReviewEnabling()
            OnFormatAssumptionsCompromized()

        End Sub
        Private Sub c_cbManagedCells_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_cbManagedCells.SelectedValueChanged
            ReviewEnabling()
            OnFormatAssumptionsCompromized()
        End Sub
        Private Sub c_cbTableType_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_cbTableType.SelectedValueChanged
            ReviewEnabling()
            OnFormatAssumptionsCompromized()
        End Sub
        ''' <summary>
        ''' A change of input type only invalidates the format and does not re-run ReviewEnabling.
        ''' </summary>
        Private Sub c_cbInputTypes_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_cbInputTypes.SelectedValueChanged
            OnFormatAssumptionsCompromized()
        End Sub
        Private Sub c_cbBackAdderButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_cbBackAdderButton.Click
            OnFormatAssumptionsCompromized()
        End Sub
        ''' <summary>
        ''' A user click raises both CheckedChanged and Click, so this pair of calls runs twice per
        ''' click and must tolerate being repeated.
        ''' </summary>
        Private Sub c_cbTermRefPop_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_cbTermRefPop.CheckedChanged
            ReviewEnabling()
            OnFormatAssumptionsCompromized()
        End Sub
        Private Sub c_cbTermRefPop_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_cbTermRefPop.Click

            ReviewEnabling()
            OnFormatAssumptionsCompromized()
        End Sub
        Private Sub c_rbCalcGrid_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_rbCalcGrid.CheckedChanged
            ReviewEnabling()
            OnFormatAssumptionsCompromized()
        End Sub
        ''' <summary>
        ''' A type change of a calculated grid cell can alter what is enabled and which format fits,
        ''' so both steps run.
        ''' </summary>
        Private Sub c_GridCalcs_Event_CellTypeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_GridCalcs.Event_CellTypeChanged

            ReviewEnabling()
            OnFormatAssumptionsCompromized()
        End Sub

        Partial Public Class CFieldCalcEnv
            Implements IEnv
            ''' <summary>
            ''' The constructor leaves both stores as Nothing, so they must be assigned before any
            ''' IEnv member is called.
            ''' </summary>
            Friend m_storeReal As Store.CStore
            Friend m_storePseudo As Store.CStore

            Public Sub New()

            End Sub


            ''' <summary>
            ''' Only QueryUserForObjectRefAddress reads the real store, and every other member goes
            ''' through p_envPseudo.
            ''' </summary>
            Private ReadOnly Property p_envReal() As IEnv
                Get
                    p_envReal = m_storeReal
                End Get
            End Property
            Private ReadOnly Property p_envPseudo() As IEnv
                Get
                    p_envPseudo = m_storePseudo
                End Get

            End Property


            ''' <summary>
            ''' Prompting the user for an object address is the one call that goes to the real
            ''' store, with the given form as the modal parent.
            ''' </summary>
            Public Function QueryUserForObjectRefAddress(ByVal formModalParent As System.Windows.Forms.Form) As String Implements calc.IEnv.QueryUserForObjectRefAddress
                Return p_envReal.QueryUserForObjectRefAddress(formModalParent)
            End Function

#Region "io value"
            ''' <summary>
            ''' Values are read and written in the pseudo store's binary format.
            ''' </summary>
            Public Function BrGetValue(ByVal br As System.IO.BinaryReader) As Object Implements calc.IEnv.BrGetValue
                Return p_envPseudo.BrGetValue(br)
            End Function

            Public Sub BwPutValue(ByVal bw As System.IO.BinaryWriter, ByVal value As Object) Implements calc.IEnv.BwPutValue
                p_envPseudo.BwPutValue(bw, value)
            End Sub
#End Region


#Region "Find Prop Defs"
            ''' <summary>
            ''' Environment property lookups by id and by name both resolve against the pseudo
            ''' store.
            ''' </summary>
            Public Function GetEnvProp(ByVal pidEnvProp As Integer) As calc.IPropDef Implements calc.IEnv.GetEnvProp
                Return p_envPseudo.GetEnvProp(pidEnvProp)
            End Function
            Public Function GetEnvProp(ByVal sEnvProp As String) As calc.IPropDef Implements calc.IEnv.GetEnvProp
                Return p_envPseudo.GetEnvProp(sEnvProp)
            End Function
            ''' <summary>
            ''' The try-result is returned unchanged, and the ByRef argument is passed through so
            ''' the pseudo store fills the caller's variable directly.
            ''' </summary>
            Public Function GetInstance_try_tr(ByVal uidObjDef As Long, ByVal idInstance As Long, ByRef objRet As calc.IObj) As general.ETryOpenResult Implements calc.IEnv.GetInstance_try_tr
                Return p_envPseudo.GetInstance_try_tr(uidObjDef, idInstance, objRet)
            End Function
            Public Function GetEnumRefFromEnumKey_try_tr(ByVal sObjDef As String, ByVal sKey As String, ByRef idOriginal As Integer, ByRef sidDbOriginal As String) As general.ETryOpenResult Implements calc.IEnv.GetEnumRefFromEnumKey_try_tr
                Return p_envPseudo.GetEnumRefFromEnumKey_try_tr(sObjDef, sKey, idOriginal, sidDbOriginal)
            End Function

            Public Function GetRefAddressFromEnumKey_try_tr(ByVal sObjDef As String, ByVal sKey As String, ByRef sRefAddress As String) As general.ETryOpenResult Implements calc.IEnv.GetRefAddressFromEnumKey_try_tr
                Return p_envPseudo.GetRefAddressFromEnumKey_try_tr(sObjDef, sKey, sRefAddress)
            End Function

            ''' <summary>
            ''' Dynamic object definition ids are allocated by the pseudo store, not the real one,
            ''' and iGroupSize defaults to a single id.
            ''' </summary>
            Public Function GetNextFreeDinamicObjDefIdGroup(Optional ByVal iGroupSize As Integer = 1) As Long Implements calc.IEnv.GetNextFreeDinamicObjDefIdGroup
                Return p_envPseudo.GetNextFreeDinamicObjDefIdGroup(iGroupSize)
            End Function
            ''' <summary>
            ''' The Ghost argument is forwarded to the pseudo store together with the id.
            ''' </summary>
            Public Function GetObjDef(ByVal id As Long, Optional ByVal Ghost As calc.EGhost = calc.EGhost.No) As calc.IObjDef Implements calc.IEnv.GetObjDef
                Return p_envPseudo.GetObjDef(id, Ghost)
            End Function
            ''' <summary>
            ''' Lookup by name also goes to the pseudo store, like the id overload above.
            ''' </summary>
            Public Function GetObjDef(ByVal sName As String) As calc.IObjDef Implements calc.IEnv.GetObjDef
                Return p_envPseudo.GetObjDef(sName)
            End Function
            Public Function IsReservedWord(ByVal sLabel As String) As Boolean Implements calc.IEnv.IsReservedWord
                Return p_envPseudo.IsReservedWord(sLabel)
            End Function

            Public Function p_EnumType(ByVal uid As Long) As calc.CEnumTypeDefId Implements calc.IEnv.p_EnumType
                Return p_envPseudo.p_EnumType(uid)
            End Function


            Public Function p_EnumType(ByVal sName As String) As calc.CEnumTypeDefId Implements calc.IEnv.p_EnumType
                Return p_envPseudo.p_EnumType(sName)
            End Function

            Public Function p_EnumTypes() As Microsoft.VisualBasic.Collection Implements calc.IEnv.p_EnumTypes
                Return p_envPseudo.p_EnumTypes()
            End Function

            Public Function p_zEnvProps() As Microsoft.VisualBasic.Collection Implements calc.IEnv.p_zEnvProps
                Return p_envPseudo.p_zEnvProps()
            End Function
#End Region


            ''' <summary>
            ''' Both the update arguments and the ByRef result go straight through to the pseudo
            ''' store.
            ''' </summary>
            Public Function GetGetEnvValue_try(ByVal ua As calc.CUpdateArgs, ByVal pid As Integer, ByRef result As Object) As general.ETryOpenResult Implements calc.IEnv.GetGetEnvValue_try
                Return p_envPseudo.GetGetEnvValue_try(ua, pid, result)
            End Function
            Public Function GetEnumRef(ByVal uidObjDef As Long, ByVal idOriginal As Integer, ByVal sidOriginalDb As String) As calc.IObj Implements calc.IEnv.GetEnumRef
                Return p_envPseudo.GetEnumRef(uidObjDef, idOriginal, sidOriginalDb)
            End Function



        End Class


        ''' <summary>
        ''' Display text for a choice entry is fixed at construction.
        ''' </summary>
        Public Class CChoiceNew
            Public Sub New(ByVal sText As String)
                m_sText = sText
            End Sub
            Private m_sText As String = ""
            Public Overrides Function ToString() As String
                Return m_sText
            End Function
        End Class
        ''' <summary>
        ''' This sentinel entry has no state and always displays the same fixed text.
        ''' </summary>
        Public Class CEtChoiceNone
            Public Sub New()

            End Sub
            Public Overrides Function ToString() As String
                Return "- No Explicit Row Type -"
            End Function


        End Class


        ''' <summary>
        ''' Ordering uses only m_sRefElementType, so two input types with different names but the
        ''' same reference element type compare as equal. The argument must be a CInputType, or the
        ''' CType conversion throws.
        ''' </summary>
        Public Class CInputType
            Implements IComparable
            Public Overrides Function tostring() As String
                Return m_sName
            End Function
            Public Sub New(ByVal dt As CDataType, ByVal sName As String)
                m_dt = dt
                m_sName = sName
            End Sub
            ''' <summary>
            ''' Chains to the two-argument constructor and then records the reference element type,
            ''' which stays empty when the shorter constructor is used.
            ''' </summary>
            Public Sub New(ByVal dt As CDataType, ByVal sName As String, ByVal sRefElementType As String)
                Me.New(dt, sName)
                m_sRefElementType = sRefElementType
            End Sub
            Private m_sName As String = ""
            Friend m_sRefElementType As String = ""
            Friend m_dt As CDataType
            Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
                Return String.Compare(m_sRefElementType, CType(obj, CInputType).m_sRefElementType)
            End Function
        End Class


        ''' <summary>
        ''' Pairs a display description, returned by ToString, with the kind of table it stands for.
        ''' </summary>
        Public Class CTableType
            Public Sub New(ByVal sDescription As String, ByVal kind As EKindOfTable)
                m_sDescription = sDescription
                m_kind = kind
            End Sub
            Public Overrides Function ToString() As String
                ToString = m_sDescription
            End Function
            Private m_sDescription As String = ""
            Friend m_kind As EKindOfTable = EKindOfTable.None

        End Class

    End Class
    Partial Friend Class WNamed_Props_FieldDef
        Inherits WProps


        ''' <summary>
        ''' WithEvents lets the Handles clauses at the end of the class relay this control's events.
        ''' </summary>
        Private WithEvents c_SimpleFieldDef As WPropertyDesign
        Private m_etContext As CElementType
        Private m_ViewItemProperties As CViewItemProperties
        Private m_env As IEnv

        Public Event Event_DataTypeChanged As EventType_NoArgs
        Public Event Event_FormatAssumptionsCompromized As EventType_NoArgs



        ''' <summary>
        ''' Nearly every member from here on forwards to c_SimpleFieldDef, which the constructor
        ''' creates, so this panel keeps little state of its own.
        ''' </summary>
        Public Function MakeCalcGridDesc() As CSparseDesc_Calc
            Return c_SimpleFieldDef.MakeCalcGridDesc
        End Function

        Public ReadOnly Property p_fdBoundManagedField() As CFieldDef
            Get
                Return c_SimpleFieldDef.p_fdBoundManagedField
            End Get
        End Property

        Public ReadOnly Property p_bSortBy() As Boolean
            Get
                Return c_SimpleFieldDef.p_bSortBy
            End Get
        End Property
        Public ReadOnly Property p_TableType() As EKindOfTable
            Get
                Return c_SimpleFieldDef.p_TableType
            End Get
        End Property

        Public ReadOnly Property p_bIsRefListSelfPopulating() As Boolean
            Get
                Return c_SimpleFieldDef.p_bIsRefListSelfPopulating
            End Get
        End Property

        Public ReadOnly Property p_sBoundManagedCell() As String
            Get
                Return c_SimpleFieldDef.p_sBoundManagedCell
            End Get
        End Property

        Public ReadOnly Property p_sBoundManagedField() As String
            Get
                Return c_SimpleFieldDef.p_sBoundManagedField
            End Get
        End Property
        Public ReadOnly Property p_bIsSparseManaged() As Boolean
            Get
                Return c_SimpleFieldDef.p_bIsSparseManaged
            End Get
        End Property
        Public ReadOnly Property p_bIsManaged() As Boolean
            Get
                Return c_SimpleFieldDef.p_bIsManaged
            End Get
        End Property
        Public Function GetManagedFieldDesc() As CManDesc
            Return c_SimpleFieldDef.GetManagedFieldDesc
        End Function
        Public ReadOnly Property p_bBackAdder() As Boolean
            Get
                Return c_SimpleFieldDef.p_bBackAdder
            End Get
        End Property


        Public ReadOnly Property p_bEnumerationTable() As Boolean
            Get
                Return c_SimpleFieldDef.p_bEnumerationTable
            End Get
        End Property

        Public ReadOnly Property p_InputDesc() As CInputDesc
            Get
                Return c_SimpleFieldDef.p_InputDesc
            End Get
        End Property

        Public Property p_InputControlType() As EInputControlType
            Get
                Return c_SimpleFieldDef.p_InputControlType
            End Get
            Set(ByVal Value As EInputControlType)
                c_SimpleFieldDef.p_InputControlType = Value
            End Set
        End Property

        Public ReadOnly Property p_bListAsTable() As Boolean
            Get
                Return c_SimpleFieldDef.p_bListAsTable
            End Get
        End Property

        Public ReadOnly Property p_bIsCaption() As Boolean
            Get
                Return c_SimpleFieldDef.p_bIsCaption
            End Get
        End Property
        Friend Sub Event_AboutToOk()
            c_SimpleFieldDef.Event_AboutToOk()
        End Sub
        Friend Function HasUserChanged() As Boolean
            Return c_SimpleFieldDef.HasUserChanged()
        End Function


        ''' <summary>
        ''' This reads the value captured in the view item properties, whereas p_bIsFreezable
        ''' reflects the design control's current setting.
        ''' </summary>
        Public ReadOnly Property p_bInitiallyFreezable() As Boolean
            Get
                Return m_ViewItemProperties.m_bOriginallyFreezable
            End Get
        End Property


        Public ReadOnly Property p_bCalcTabled() As Boolean
            Get
                Return c_SimpleFieldDef.p_bCalcTabled
            End Get
        End Property

        Public ReadOnly Property p_dtTerm() As CDataType
            Get
                Return c_SimpleFieldDef.p_dtTerm
            End Get
        End Property


        ''' <summary>
        ''' The event is re-raised with this panel as sender, so outside listeners never see the
        ''' inner design control.
        ''' </summary>
        Protected Overridable Sub FormatAssumptionsCompromized()
            RaiseEvent Event_FormatAssumptionsCompromized(Me, New System.EventArgs())
        End Sub

        Public Sub EnsureInitialFocus()
            c_SimpleFieldDef.EnsureInitialFocus()

        End Sub

        Public ReadOnly Property p_Eld() As UI_Table.CListDef_Term
            Get
                Return c_SimpleFieldDef.p_Eld
            End Get
        End Property

        Public ReadOnly Property p_PropertyType() As EPropertyType
            Get
                Return c_SimpleFieldDef.p_PropertyType
            End Get
        End Property

        ''' <summary>
        ''' The design control is named after this panel with ".FieldDef" appended.
        ''' </summary>
        Public Overrides Sub SetWinName(ByVal sWinName As String)
            MyBase.SetWinName(sWinName)
            c_SimpleFieldDef.SetWinName(sWinName & ".FieldDef")
        End Sub

        Public Overrides Sub ClearWinName()
            MyBase.ClearWinName()
            c_SimpleFieldDef.ClearWinName()
        End Sub

        Friend Overridable Sub OnDataTypeChanged()
            RaiseEvent Event_DataTypeChanged(Me, New System.EventArgs())
        End Sub

        ''' <summary>
        ''' This panel is centred, while the format panel fills its space.
        ''' </summary>
        Friend Overrides ReadOnly Property p_AutoPosition() As EAutoPosition
            Get
                Return EAutoPosition.Centre
            End Get
        End Property

        ''' <summary>
        ''' The base constructor runs first, then the design control is built from the same store,
        ''' environment and context.
        ''' </summary>
        Public Sub New( _
                           ByVal store As Store.CStore, _
                           ByVal ddi As CDataDictionaryImg, _
                                               ByVal env As calc.IEnv, ByVal etContext As CElementType, ByVal odViewContext As calc.IObjDef, _
                           ByVal ViewItemProperties As CViewItemProperties, _
                           ByVal sId As String, _
                           ByVal sTitle As String, _
                           ByVal EpContainer As WGenericDlg_EPContainer, _
                           ByVal weight As EWeight, _
                           ByVal VisibleAs As EVisibleAs)

            MyBase.New(store, sId, sTitle, EpContainer)
            m_etContext = etContext

            m_ViewItemProperties = ViewItemProperties



            c_SimpleFieldDef = New WPropertyDesign(store, env, ddi, etContext, odViewContext, ViewItemProperties, weight, VisibleAs)
            ' The panel takes the design control's size before docking, so its starting size is
            ' the child's size, and Fill then makes the child follow the panel.
            Me.Size = c_SimpleFieldDef.Size
            c_SimpleFieldDef.Dock = DockStyle.Fill


            Me.Controls.Add(c_SimpleFieldDef)
            m_env = env


        End Sub
        Public ReadOnly Property p_sOriginalMarker() As String
            Get
                Return m_ViewItemProperties.p_sOriginalMarker
            End Get
        End Property
        Public ReadOnly Property p_bIsFreezable() As Boolean
            Get
                Return c_SimpleFieldDef.p_bIsFreezable
            End Get
        End Property
        ''' <summary>
        ''' Validation runs in three stages, and each stage runs only while the result is still
        ''' empty. The function name holds the result, so Exit Function returns whatever message it
        ''' holds at that point.
        ''' </summary>
        Friend Function GetReasonForInvalidIfAny(ByVal ddi As CDataDictionaryImg) As String

            'Validate my current settings.
            GetReasonForInvalidIfAny = c_SimpleFieldDef.GetReasonForInvalidIfAny()

            Dim dtFreeze As CDataType
            Dim bFound As Boolean
            Dim eltypeimg As UI_DataDesign.CElementTypeImg
            Dim oExisting As Object

            If GetReasonForInvalidIfAny = "" Then
                ' Only the FieldDef property type gets extra checks here, and the other listed
                ' types pass unchanged.
                Select Case c_SimpleFieldDef.p_PropertyType
                    Case EPropertyType.CalcGrid, EPropertyType.SparseEdit
                    Case EPropertyType.FieldDef
                        If p_bIsCalcField Then
                            If p_bIsFreezable Then
                                ' The return type is computed in the original hard calc context.
                                ' When it cannot be determined it becomes EDataType.none, which
                                ' falls to Case Else and is rejected.
                                dtFreeze = p_term.GetReturnType(m_ViewItemProperties.p_dtOriginalHardCalcPropContext, "")
                                If dtFreeze Is Nothing Then dtFreeze = New CDataType(EDataType.none)
                                Select Case dtFreeze.m_dt
                                    Case _
                                    EDataType.Bool, _
                                    EDataType.D8, _
                                    EDataType.Duration, _
                                    EDataType.Enumeration, _
                                    EDataType.Float, _
                                    EDataType.Int, _
                                    EDataType.Obj, _
                                    EDataType.Str
                                    Case Else 'tried to freeze something that can not be stered as a value.
                                        GetReasonForInvalidIfAny = "Freeze-able calculations can only return simple data types."
                                End Select
                            End If
                        Else
                            ' For stored fields only a Str caption is checked, and AggReference
                            ' and Enumeration are listed only to pass unchanged.
                            Select Case c_SimpleFieldDef.p_edt
                                Case EDataType.AggReference, EDataType.Enumeration

                                Case EDataType.Str
                                    ' A caption is allowed when the table has none yet, or when
                                    ' the field being edited was itself the caption. Marking a new
                                    ' field as caption in a table that already has one therefore
                                    ' gives bFound False and is rejected.
                                    If p_bIsCaption Then
                                        If Not (m_ViewItemProperties Is Nothing) Then

                                            'UI does not allow a caption column to exist once deleted ie re-positioned.
                                            If Not (m_ViewItemProperties.p_etContext Is Nothing) Then
                                                bFound = False
                                                If Not (m_ViewItemProperties.p_fdOriginal Is Nothing) Then
                                                    bFound = m_ViewItemProperties.p_fdOriginal.p_bIsCaption
                                                End If
                                                If m_ViewItemProperties.p_etContext.p_bHasCaption And Not bFound Then
                                                    GetReasonForInvalidIfAny = "A table is only allowed one title column."
                                                End If
                                            Else
                                                gStop()
                                            End If
                                        Else
                                            gStop()
                                        End If
                                    End If

                            End Select
                        End If

                    Case EPropertyType.view_Calc_value

                    Case EPropertyType.view_Calc_table

                    Case EPropertyType.SpinTable_View

                    Case EPropertyType.None

                    Case EPropertyType.Input

                End Select
            End If
            If GetReasonForInvalidIfAny = "" Then

                ' The element type image is found by the context type's name, and a missing image
                ' produces the fixed error text.
                eltypeimg = ddi.p_ElementTypeDefImg(m_etContext.p_sName)
                If Not (eltypeimg Is Nothing) Then

                    ' When an existing field is being edited, it is looked up first among field
                    ' definitions and then among calculated property definitions, and the result
                    ' is passed to IsNewFieldNameOk. For a new field oExisting stays Nothing.
                    If p_sOriginalMarker <> "" Then
                        oExisting = eltypeimg(MarkerToName(p_sOriginalMarker))
                        If oExisting Is Nothing Then
                            oExisting = eltypeimg.p_CalcPropDefImg(MarkerToName(p_sOriginalMarker))
                        End If
                    End If


                    GetReasonForInvalidIfAny = eltypeimg.IsNewFieldNameOk(p_sFieldMarker, oExisting)
                Else
                    GetReasonForInvalidIfAny = "Unexpected Error: Could not find type img."
                End If
            End If
            ' Each marker is compared case-insensitively in two ways: its derived name against the
            ' field name, and the marker itself against the field marker. If a marker's name is
            ' "Total" and the field name is "total", the result is "'total' is already used." and
            ' the loop stops at the first match.
            If GetReasonForInvalidIfAny = "" Then
                If Not m_ViewItemProperties.p_zMarkers Is Nothing Then
                    Dim sCheck As String
                    For Each sCheck In m_ViewItemProperties.p_zMarkers
                        'check name & marker.
                        If MarkerToName(sCheck).ToLower = c_SimpleFieldDef.p_sFieldName.ToLower Then
                            GetReasonForInvalidIfAny = "'" & c_SimpleFieldDef.p_sFieldName & "' is already used."
                            Exit Function
                        End If
                        If sCheck.ToLower = c_SimpleFieldDef.p_sFieldMarker.ToLower Then
                            GetReasonForInvalidIfAny = "'" & c_SimpleFieldDef.p_sFieldName & "' is already used."
                            Exit Function
                        End If
                    Next
                End If
            End If
        End Function


        Public ReadOnly Property p_dt() As EDataType
            Get
                Return c_SimpleFieldDef.p_edt
            End Get
        End Property

        Public ReadOnly Property p_sFieldMarker() As String
            Get
                Return c_SimpleFieldDef.p_sFieldMarker
            End Get
        End Property

        Public ReadOnly Property p_sFieldName() As String
            Get
                Return c_SimpleFieldDef.p_sFieldName
            End Get
        End Property

        Public ReadOnly Property p_FieldDefFlags() As FFieldDefFlags
            Get
                Return c_SimpleFieldDef.p_FieldDefFlags
            End Get
        End Property

        Public ReadOnly Property p_bRowTypeCommittable() As Boolean
            Get
                Return c_SimpleFieldDef.p_bRowTypeCommittable
            End Get
        End Property



        Public ReadOnly Property p_sFieldHint() As String
            Get
                Return c_SimpleFieldDef.p_sFieldHint
            End Get
        End Property

        Public ReadOnly Property p_iMaxStringLength() As Integer
            Get
                Return c_SimpleFieldDef.p_iMaxStringLength
            End Get
        End Property


        Public ReadOnly Property p_term() As CTerm
            Get
                Return c_SimpleFieldDef.p_term
            End Get
        End Property

        Public ReadOnly Property p_bIsRefList() As Boolean
            Get
                Return c_SimpleFieldDef.p_bIsRefList
            End Get
        End Property


        Public ReadOnly Property p_sMetaRefType() As String
            Get
                Return c_SimpleFieldDef.p_sMetaRefType
            End Get
        End Property

        ''' <summary>
        ''' The new reference type name is returned with surrounding spaces trimmed.
        ''' </summary>
        Public ReadOnly Property p_sNewRefTypeName() As String
            Get
                Return c_SimpleFieldDef.p_sNewRefTypeName.Trim
            End Get
        End Property

        Public ReadOnly Property p_sRefType() As String
            Get
                Return c_SimpleFieldDef.p_sRefType
            End Get
        End Property

        Public ReadOnly Property p_colorBack() As System.Drawing.Color
            Get
                Return c_SimpleFieldDef.p_colorBack
            End Get
        End Property

        Public ReadOnly Property p_colorGrid() As System.Drawing.Color
            Get
                Return c_SimpleFieldDef.p_colorGrid
            End Get
        End Property

        Public ReadOnly Property p_bIsCalcField() As Boolean
            Get
                Return c_SimpleFieldDef.p_bIsCalcField
            End Get
        End Property

        Public ReadOnly Property p_bIsCalculation() As Boolean
            Get
                Return c_SimpleFieldDef.p_bIsCalculation
            End Get
        End Property


        ''' <summary>
        ''' Relays the design control's format event through the overridable
        ''' FormatAssumptionsCompromized, so derived panels can intercept it.
        ''' </summary>
        Private Sub c_SimpleFieldDef_Event_FormatAssumptionsCompromized(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_SimpleFieldDef.Event_FormatAssumptionsCompromized
            FormatAssumptionsCompromized()
        End Sub

        ''' <summary>
        ''' Relays the data type change through OnDataTypeChanged, which re-raises it with this
        ''' panel as sender.
        ''' </summary>
        Private Sub c_SimpleFieldDef_Event_DataTypeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_SimpleFieldDef.Event_DataTypeChanged
            OnDataTypeChanged()
        End Sub
    End Class
End Namespace
