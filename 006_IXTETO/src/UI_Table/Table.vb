' Provides the building blocks of an element grid (table). It covers how a column presents itself
' to the calc engine, how a column's properties are edited and persisted, how cells get their
' values, and several helper property definitions, tryers and an id index. A column view item
' (CViewItem_Column_EV) owns a CPropDef_Cell proxy, which answers IPropDef queries from the
' column's bound field when there is one and from its calculated data type otherwise. Cells
' (CItem_Element) refresh by asking their column's view item to resolve the row's value, then
' store and render it. Column constructors must run NullInit before the proxy is read.
Imports IXTETO.general.modGeneral
Imports IXTETO.calc.mod_PropDef
Imports IXTETO.calc.modCalc
Imports IXTETO.calc
Imports IXTETO.Element
Imports IXTETO.Store
Imports IXTETO.general
Imports IXTETO.Datagrid
Imports IXTETO.UI_General
Imports IXTETO.Variable
Imports IXTETO.Watching
Imports IXTETO.Watching.CClosureCallbackCapsules
Imports IXTETO.UI_calc.modCalc
Imports IXTETO.UI_IntegralDd.mod_IntegralDD

Namespace UI_Table
    ''' <summary>
    ''' Presents a table column as an IPropDef for the calc engine. Each member first checks the
    ''' parent column for a bound field definition and delegates to it. Otherwise it builds the
    ''' answer from the column's calculated cell data type, so a column with no field still acts as
    ''' a read-only property.
    ''' </summary>
    Friend Class CPropDef_Cell
        Implements IXTETO.calc.IPropDef

        ''' <summary>
        ''' Owning column, set once in the constructor and dereferenced by every member, so it must
        ''' not be Nothing.
        ''' </summary>
        Private m_evParent As CViewItem_Column_EV
        ReadOnly Property p_sTypedFormat() As String Implements IXTETO.calc.IPropDef.p_sTypedFormat
            Get
                If m_evParent.p_fdBound IsNot Nothing Then
                    Return m_evParent.p_fdBound.p_sTypedFormat
                Else
                    Return ""
                End If
            End Get
        End Property
        Friend ReadOnly Property p_Flags() As IXTETO.calc.EPropDefFlags Implements IXTETO.calc.IPropDef.p_Flags
            Get
                If m_evParent.p_fdBound IsNot Nothing Then
                    Return m_evParent.p_fdBound.p_Flags
                Else
                    ' A calculated column cannot be written through this proxy, so an unbound
                    ' column always reports read-only.
                    Return EPropDefFlags.OnlyRead
                End If
            End Get
        End Property
        Public Function p_bIsVallid() As Boolean Implements IXTETO.calc.IPropDef.p_bIsVallid
            ' An unbound column always counts as valid; only a bound field can make the proxy
            ' invalid.
            Return m_evParent.p_fdBound Is Nothing OrElse m_evParent.p_fdBound.p_bIsVallid()
        End Function
        Sub New(ByVal evParent As CViewItem_Column_EV)
            m_evParent = evParent
        End Sub
        ReadOnly Property p_imgindIcon() As Integer Implements IXTETO.calc.IPropDef.p_imgindIcon
            Get
                If m_evParent.p_fdBound IsNot Nothing Then
                    Return m_evParent.p_fdBound.p_imgindIcon
                Else
                    ' For an unbound column the icon is chosen from the calculated data type,
                    ' treated as a soft property.
                    Return modCalc.GetIconImgIndexFromFieldType(m_evParent.p_CellDataType(CViewItem_Column_EV.ECalcOrFieldDataType.Calc).m_dt, calc.modCalc.EPropertyHardness.Soft)
                End If
            End Get
        End Property
        Function MakeDataType() As IXTETO.calc.CDataType Implements calc.IPropDef.MakeDataType
            If m_evParent.p_fdBound IsNot Nothing Then
                ' A bound field builds its own data type. Otherwise the calculated cell type is
                ' returned, which is Err rather than Nothing when the column cannot work one out.
                Return m_evParent.p_fdBound.PropDef_MakeDataType()
            End If
            Return m_evParent.p_CellDataType(CViewItem_Column_EV.ECalcOrFieldDataType.Calc)
        End Function
        ReadOnly Property p_dt() As IXTETO.calc.EDataType Implements calc.IPropDef.p_dt
            Get
                If m_evParent.p_fdBound IsNot Nothing Then
                    Return m_evParent.p_fdBound.p_dt
                End If
                ' Returns the bound field's type, else the enum of the calculated type. The none
                ' branch is only a guard, because p_CellDataType replaces Nothing with Err.
                Dim dt As IXTETO.calc.CDataType
                dt = m_evParent.p_CellDataType(CViewItem_Column_EV.ECalcOrFieldDataType.Calc)
                If dt IsNot Nothing Then
                    Return dt.m_dt
                End If
                Return EDataType.none
            End Get
        End Property

        ReadOnly Property p_id() As Integer Implements IXTETO.calc.IPropDef.p_id
            Get
                If m_evParent.p_fdBound IsNot Nothing Then
                    Return (m_evParent.p_fdBound.p_id)
                End If
                ' An unbound column reports its base property definition id instead of a field id.
                Return m_evParent.p_idPropDef
            End Get
        End Property

        ReadOnly Property p_RefObjDef() As IXTETO.calc.IObjDef Implements IXTETO.calc.IPropDef.p_RefObjDef
            Get
                Dim dt As CDataType
                Dim odEt As IObjDef

                If m_evParent.p_fdBound IsNot Nothing Then
                    Return m_evParent.p_fdBound.p_RefObjDef
                Else
                    ' Only reference and collection types can name an object definition. For
                    ' those, a positive element-type uid is looked up in the store's database. For
                    ' example, an ObjCollection whose p_uidElementType is 0 yields Nothing, as
                    ' does any Str or Err type.
                    dt = m_evParent.p_CellDataType(CViewItem_Column_EV.ECalcOrFieldDataType.Calc)
                    If (dt.m_dt = EDataType.Obj) Or (dt.m_dt = EDataType.AggReference) Or (dt.m_dt = EDataType.CompRefSolo) Or (dt.m_dt = EDataType.ObjCollection) Or (dt.m_dt = EDataType.CompRefCol) Then
                        If dt.p_uidElementType > 0 Then
                            odEt = m_evParent.m_store.m_dbs.GetElememtType(dt.p_uidElementType)
                            Return odEt
                        End If
                    End If
                    Return Nothing
                End If

            End Get
        End Property

        ReadOnly Property p_sName() As String Implements IXTETO.calc.IPropDef.p_sName
            Get
                If m_evParent.p_fdBound IsNot Nothing Then
                    Return m_evParent.p_fdBound.p_sName
                Else
                    Return m_evParent.p_sName
                End If
            End Get
        End Property

        ReadOnly Property p_sMarker() As String Implements calc.IPropDef.p_sMarker
            Get
                If m_evParent.p_fdBound IsNot Nothing Then
                    Return m_evParent.p_fdBound.p_sMarker
                Else
                    Return m_evParent.p_sMarker
                End If
            End Get
        End Property

        ReadOnly Property p_type() As IXTETO.calc.EPropType Implements IXTETO.calc.IPropDef.p_type
            Get
                If m_evParent.p_fdBound IsNot Nothing Then
                    Return m_evParent.p_fdBound.p_type
                Else
                    Dim dt As calc.CDataType
                    dt = m_evParent.p_CellDataType(CViewItem_Column_EV.ECalcOrFieldDataType.Calc)
                    ' Collection kinds (CompRefCol, ObjCollection) map to CompList. Single
                    ' references (Obj, AggReference, CompRefSolo) map to ObjRef. Every other type,
                    ' including Err, maps to Simple.
                    Select Case dt.m_dt
                        Case EDataType.AggReference, EDataType.CompRefCol, EDataType.CompRefSolo, EDataType.Obj, EDataType.ObjCollection
                            'we have the concept of using obj and aggreference interchangeably with a cast inbetween.
                            'the above line is a hack for the present time, making ther value icon a c symbol
                            'rather than an f symbol. Ultimately the values section of calc tree ought to properly deal with
                            'casts.
                            Select Case dt.m_dt
                                Case EDataType.CompRefCol, EDataType.ObjCollection
                                    Return calc.EPropType.CompList
                                Case Else
                                    Return calc.EPropType.ObjRef
                            End Select
                        Case Else
                            Return calc.EPropType.Simple
                    End Select
                End If
            End Get
        End Property

        ReadOnly Property p_sHint() As String Implements IXTETO.calc.IPropDef.p_sHint
            Get
                ' Only a bound field has a hint; calculated columns report an empty one.
                If m_evParent.p_fdBound IsNot Nothing Then
                    Return m_evParent.p_fdBound.p_sHint
                End If

                Return ""
            End Get
        End Property

        ReadOnly Property p_term() As calc.CTerm Implements calc.IPropDef.p_term
            Get
                ' A cell proxy has no defining term of its own.
                Return Nothing
            End Get
        End Property
    End Class
    ''' <summary>
    ''' Abstract base for grid columns whose cells come from the calc engine. It holds an optional
    ''' filter condition and its name, the CPropDef_Cell proxy and the parent grid. Subclasses
    ''' override the value type, value resolution, edit properties and binding members. This class
    ''' supplies the property-edit dialog flow, formatter choice, data type normalisation and binary
    ''' persistence.
    ''' </summary>
    Friend MustInherit Class CViewItem_Column_EV
        Inherits CViewItem_Column
        Public Enum ECalcOrFieldDataType
            Calc
            Field
        End Enum
        ''' <summary>
        ''' Optional filter condition. When it is set, WriteToBw also writes m_sFilterName, which
        ''' must then be non-Nothing, because BinaryWriter cannot write a Nothing string.
        ''' </summary>
        Friend m_termFilterCond As calc.CTerm
        Friend m_sFilterName As String
        Public MustOverride ReadOnly Property p_sMarker As String
        Public Overridable ReadOnly Property p_bNeedsUpdatingOnRecalc As Boolean
            Get
                Return False
            End Get
        End Property
        ''' <summary>
        ''' Subclasses return the property set shown in the edit dialog. The default Nothing makes
        ''' UserEditProperties_val stop after the system update request, without showing a dialog.
        ''' </summary>
        Public Overridable Function GetVip(ByVal env As IXTETO.calc.IEnv, ByVal ceParent As CColumn_Element, ByVal SubstiutionHandler As IXTETO.UI_IntegralDd.mod_IntegralDD.PrepareForFieldSubstitution) As IXTETO.UI_IntegralDd.CViewItemProperties
            Return Nothing
        End Function
        Public Overridable ReadOnly Property p_PropertyType As IXTETO.UI_IntegralDd.EPropertyType
            Get
                Return IXTETO.UI_IntegralDd.EPropertyType.None
            End Get
        End Property

        ''' <summary>
        ''' Subclasses apply edited properties in place and return True when the grid must be
        ''' recalculated. The default False means nothing was applied.
        ''' </summary>
        Public Overridable Function SetProperties(ByVal vip As IXTETO.UI_IntegralDd.CViewItemProperties, ByVal ceParent As CColumn_Element) As Boolean
            'does not work with fields.
            Return False
        End Function
        ''' <summary>
        ''' Asks the store for a system update first. Only if that succeeds and the column is still
        ''' valid does it build the property set and show the edit dialog. After OK, the result
        ''' depends on whether the edit changed the property kind (field definition or not). A kind
        ''' change means a dictionary update, a column delete and/or a column add. An unchanged kind
        ''' means a dictionary update for fields or an in-place SetProperties for others. A store
        ''' update with forced recalculation follows only a successful change that deleted, added or
        ''' set a column.
        ''' </summary>
        Function UserEditProperties_val(ByVal env As IXTETO.calc.IEnv, ByVal ceParent As CColumn_Element, ByVal SubstiutionHandler As IXTETO.UI_IntegralDd.mod_IntegralDD.PrepareForFieldSubstitution) As EOpenResult
            Dim ceri As EOpenResult = EOpenResult.OK
            Dim ErrorDisplayedToUser As EErrorDisplayedToUser = EErrorDisplayedToUser.No
            ceri = m_store.RequestSystemUpdate_val()

            If ceri = EOpenResult.OK Then
                If p_bIsVallid() Then
                    Dim i As Integer
                    ' The column's position is captured before any deletion, so a replacement
                    ' column is inserted at the same index.
                    i = ceParent.m_ind
                    Dim vip As IXTETO.UI_IntegralDd.CViewItemProperties
                    vip = GetVip(env, ceParent, SubstiutionHandler)
                    If vip IsNot Nothing Then
                        Dim wdlg As IXTETO.UI_IntegralDd.WGenericDlg_EPContainer_ViewItem
                        ' The kind is saved before the dialog runs because the dialog edits vip,
                        ' and the new kind is read back from vip afterwards.
                        Dim SaveporiginalPropType As IXTETO.UI_IntegralDd.EPropertyType = Me.p_PropertyType
                        wdlg = New IXTETO.UI_IntegralDd.WGenericDlg_EPContainer_ViewItem(Me.m_store, env, vip, "ColumnEdit", UI_IntegralDd.WGenericDlg_EPContainer_ViewItem.EPropertyDlgMode.Edit)
                        'set up EP dialog for display
                        If wdlg.GetResult(Nothing) = IXTETO.UI_General.EGenericDlgResult.OK Then
                            Dim bElementAdded As Boolean = False
                            ' Kind changed: the dictionary is updated if either side is a field,
                            ' an old non-field column is deleted, and a new non-field column is
                            ' added at the saved index if all is still OK. Example: calc to field
                            ' deletes the calc column and adds nothing, since the field reaches
                            ' the grid through the dictionary. Field to calc adds the new column
                            ' only if the dictionary update returned OK.
                            If SaveporiginalPropType <> vip.p_PropertyType Then 'if a change of data_type of column, delete old and add new.

                                If (SaveporiginalPropType = UI_IntegralDd.EPropertyType.FieldDef) Or (vip.p_PropertyType = IXTETO.UI_IntegralDd.EPropertyType.FieldDef) Then
                                    'when changing propertytype, if one is field, it will be a change in field type which needs to be saved to the data dictionary.
                                    ceri = vip.ApplyFieldDefPropertyChangesToDataDictionary_Val(ErrorDisplayedToUser)
                                End If

                                If SaveporiginalPropType <> IXTETO.UI_IntegralDd.EPropertyType.FieldDef Then

                                    ceParent.m_egParent.DeleteColumn(ceParent.m_ind) 'if deleting a field, no need to either, as the field definition will be updated with the dictionary.
                                    bElementAdded = True
                                End If


                                If ceri = EOpenResult.OK And vip.p_PropertyType <> IXTETO.UI_IntegralDd.EPropertyType.FieldDef Then
                                    ceri = ceParent.m_egParent.AddNewColumn_val(vip, i, 0)
                                    bElementAdded = True

                                End If
                            Else
                                'type is the same - either calc or field
                                If vip.p_PropertyType = IXTETO.UI_IntegralDd.EPropertyType.FieldDef Then
                                    'when changing propertytype, if one is field, it will be a change in field type which needs to be saved to the data dictionary.
                                    ceri = vip.ApplyFieldDefPropertyChangesToDataDictionary_Val(ErrorDisplayedToUser)
                                Else
                                    ' Same non-field kind: the column is changed in place, and
                                    ' SetProperties' return value decides whether the store
                                    ' recalculates.
                                    bElementAdded = SetProperties(vip, ceParent)
                                End If
                            End If

                            ' Recalculation overrides the user's recalc policy and runs only after
                            ' a successful delete, add or property change. A same-kind field edit
                            ' relies on the dictionary update alone.
                            If ceri = EOpenResult.OK And bElementAdded Then
                                m_store.OnUpdate_Val(ERecalculateInstruction.Yes_OverridingUserPolicy, Nothing)
                            End If
                        End If



                    End If

                Else
                    ' The column no longer validates, so editing is refused with GeneralFailure
                    ' and the user is told why.
                    ceri = EOpenResult.GeneralFailure
                    IXTETO.UI_General.modUI_General.MyMsgBox("The data base may have been altered on another machine!", MsgBoxStyle.OkOnly, "Can not edit column properties.", Nothing)
                End If


            End If

            ' Returns the system-update result, the dictionary or add-column result, or
            ' GeneralFailure. A cancelled dialog leaves the OK from the system update.
            Return ceri
        End Function


        ''' <summary>
        ''' Overridable defaults follow: empty tooltip, not a recalc type, no colour, empty typed
        ''' format and no hard-bound field, so subclasses only override what applies to them.
        ''' </summary>
        Public Overridable ReadOnly Property p_sToolTipDescription() As String
            Get
                Return ""
            End Get
        End Property


        Public Overridable ReadOnly Property p_bIsRecalcType() As Boolean
            Get
                Return False
            End Get
        End Property
        Public Overridable ReadOnly Property p_color() As Color
            Get
                Return Color.Empty
            End Get
        End Property
        Public Overridable ReadOnly Property p_sTypedFormat() As String
            'used as for a control in a dialog, for example
            Get
                Return ""
            End Get
        End Property
        Public Overridable ReadOnly Property p_fdHardBound() As IXTETO.Element.CFieldDef
            'self (current session) specific definition
            Get
                Return Nothing
            End Get
        End Property
        Public Overridable ReadOnly Property p_pdHardBound() As IXTETO.calc.IPropDef
            'self (current session) specific definition
            Get
                ' The hard-bound field seen as an IPropDef, so overriding p_fdHardBound in a
                ' subclass also changes this result.
                Return p_fdHardBound
            End Get
        End Property
        Public Overridable ReadOnly Property p_bIsSelfBound() As Boolean
            Get
                'ony meaningful for field_bound columns...
                Return False
            End Get
        End Property
        ''' <summary>
        ''' Subclasses compute a row's cell value into value. bCycleIdRequiresResolution is True
        ''' when the update cycle has moved on since that cell was last resolved, as decided in
        ''' CItem_Element.Update_try.
        ''' </summary>
        Friend Overridable Function Resolve_try(ByVal re As IXTETO.UI_Table.CRow_Element, ByRef value As Object, ByVal bCycleIdRequiresResolution As Boolean, ByVal ua As calc.CUpdateArgs) As IXTETO.general.ETryOpenResult
        End Function


        ''' <summary>
        ''' A column description is built only when a formatter is available, and it is always
        ''' ReadWrite; otherwise Nothing is returned.
        ''' </summary>
        Friend Overrides Function GetColDesc() As IXTETO.Datagrid.CColDesc
            'the column name is the name of the filter.
            Dim fmttr As IXTETO.general.CFormatter
            fmttr = GetFormatter()
            If fmttr IsNot Nothing Then
                Return New IXTETO.Datagrid.CColDesc(IXTETO.Datagrid.EEditOptions.ReadWrite, fmttr)
            Else
                Return Nothing
            End If
        End Function

        Friend Overridable Function GetHostFieldFromHostEiid(ByVal eiidHost As CEIID) As CField
            Return Nothing
        End Function
        Friend Overridable Function GetTargetEiidFromRowEiid(ByVal eiidRow As CEIID) As CEIID
            Return Nothing
        End Function
        ''' <summary>
        ''' The default assumes a string value, so sorting and fallback formatting still have a type
        ''' to work with.
        ''' </summary>
        Friend Overridable Function GetItemValueDataType() As CDataType
            'used for
            'sorting by this column (or for filtering in future)
            'for default formatting in case all else fails. (note that target field may be readable, but this should give us a formatting guide, if target field is not readable)
            'will be blank if it cannot be worked out, else will be the default dtformatter
            Return New CDataType(EDataType.Str)
        End Function
        ''' <summary>
        ''' Normalises the subclass's answer so callers only ever have to test for none. For
        ''' example, a calc header with a circular reference returns Err, and an unsortable lookup
        ''' returns Nothing; both come out as none.
        ''' </summary>
        Friend ReadOnly Property p_dtItemValue() As CDataType
            'never return nothing - datatype should be 'none' if there is a problem
            Get
                Dim rv As IXTETO.calc.CDataType
                rv = Me.GetItemValueDataType()
                ' RV = nothing represenets for example, sorting by lookups and calcs which are not sortable
                ' RV = Err represents for example a calc header where the calc has a circular reference.
                If rv Is Nothing Then rv = New CDataType(EDataType.none)
                If rv.m_dt = EDataType.Err Then rv = New CDataType(EDataType.none)
                Return rv
            End Get
        End Property
        ''' <summary>
        ''' Shortcut to the proxy's enum data type, which follows the bound field if any, else the
        ''' calculated type.
        ''' </summary>
        Public ReadOnly Property p_dtPropDef() As IXTETO.calc.EDataType
            Get
                Return m_PropDefProxy_Cell.p_dt
            End Get
        End Property
        Public ReadOnly Property p_PropDef() As IXTETO.calc.IPropDef
            Get
                'for Table.Cell cell
                Return m_PropDefProxy_Cell
            End Get
        End Property

        ''' <summary>
        ''' Created by NullInit in each constructor; p_PropDef and p_dtPropDef hand out or read this
        ''' same instance.
        ''' </summary>
        Private m_PropDefProxy_Cell As CPropDef_Cell
        Public ReadOnly Property p_idPropDef() As Integer
            Get
                Return m_idBasePropDef
            End Get
        End Property

        ''' <summary>
        ''' Builds an Obj context type from the parent grid's row-context object definition, then
        ''' asks GetValueType for the cell type within that context. SetElementGridParent must have
        ''' been called first, since the parent grid is dereferenced here.
        ''' </summary>
        Default ReadOnly Property p_CellDataType(ByVal CalcOrFieldDataType As ECalcOrFieldDataType) As CDataType
            'p_dataType represents the data type of the individual property definition.
            'it is not in the base class 'CGridItemProperty', as it relies on the calculation engine.
            Get
                Dim dtContext As CDataType
                Dim dtCellValue As CDataType

                'get the context value data type.
                '(which will be that of the parent grid, or the grid's parent)
                dtContext = New CDataType(EDataType.Obj, m_elementgridParent.m_ObjDef_RowContext.p_id)

                dtCellValue = GetValueType(dtContext, CalcOrFieldDataType)

                ' An override that returns Nothing is turned into Err, so this property never
                ' returns Nothing.
                If dtCellValue Is Nothing Then
                    'this is an unexpected state....
                    dtCellValue = New CDataType(EDataType.Err)
                End If

                Return dtCellValue
            End Get
        End Property
        Friend Overridable Function CanReturnNumericValue() As Boolean

        End Function
        ''' <summary>
        ''' The default Err means a column with no known value type offers no valid properties.
        ''' </summary>
        Friend Overridable Function GetValueType(ByVal dtContext As CDataType, ByVal CalcOrFieldDataType As ECalcOrFieldDataType) As CDataType
            'the Calc Or Field Date Type is needed for [p_colValidValueCells]
            'if a table column has no context - ie. all cells are errors or empty, then logically there will be no available properties.
            'this is possibly a more extreme situation than a header just having valid type 'None' properties.
            Return New CDataType(EDataType.Err)
        End Function

        ''' <summary>
        ''' Set through SetElementGridParent and read by p_CellDataType, so it must be set before
        ''' any data type query.
        ''' </summary>
        Protected m_elementgridParent As WElementGrid
        Friend Sub SetElementGridParent(ByVal elementgridParent As WElementGrid)
            m_elementgridParent = elementgridParent
        End Sub
        Friend Overridable Sub SetEnvAndObjContext(ByVal env As IXTETO.calc.IEnv, ByVal objdefRowContext As IXTETO.calc.IObjDef)

        End Sub
        ''' <summary>
        ''' Maps the data type to a format type and checks that the stored typed format parses to
        ''' the same type. If it does not, an empty format is passed to the base so its default
        ''' applies. sTypedFormat is ByVal, so the caller's string is untouched. Example: a Str
        ''' column whose stored format maps to another format type is shown with the default string
        ''' format.
        ''' </summary>
        Friend Overrides Function GetFormatter(ByVal dt As calc.CDataType, ByVal env As IXTETO.calc.IEnv, ByVal sTypedFormat As String) As IXTETO.general.CFormatter
            Dim FormatType As IXTETO.UI_Format.EFormatType
            Dim sFormat As String = sTypedFormat
            FormatType = IXTETO.UI_Format.modFormat.DataTypeToFormatType(dt.m_dt)
            Dim sDefault As String = ""
            If IXTETO.UI_Format.modFormat.FormatString_ToType(sFormat, sDefault) <> FormatType Then 'check they are consistent
                sTypedFormat = "" 'default if they are not.
            End If

            Dim fmttr As IXTETO.general.CFormatter = MyBase.GetFormatter(dt, env, sTypedFormat)
            If fmttr IsNot Nothing Then
                ' Reflection checks whether the formatter's type implements INamable; if so, the
                ' formatter takes this column's name.
                If fmttr.GetType().GetInterface(GetType(IXTETO.UI_General.INamable).Name) IsNot Nothing Then
                    CType(fmttr, IXTETO.UI_General.INamable).p_sName = Me.p_sName
                End If
            End If


            ' Never returns Nothing: CFormatter_Nothing is used when the base could not provide a
            ' formatter.
            If fmttr Is Nothing Then fmttr = New CFormatter_Nothing
            Return fmttr

        End Function


        Friend Overridable Function MakeBindableEditControl(ByVal env As IXTETO.calc.IEnv, ByVal etHost As IXTETO.Element.CElementType, ByVal bs As BorderStyle) As IXTETO.GenericUI.CEditControl_BoundRef
            'used by empty header, to facilitate its acquisition of the calculation.
            'this could be extended to the entire edit_capsule functionality of the element window, to allow easy access to the entire field set representing the row in a grid.
            'returns nothing if the cell can not be edited in linew with this specifier.

            'CANNOT BE A CONTROL AS IT WILL NOT BE PART OF THE FORM CONROL SET AS IT IS NOT IN THE ACTUAL TABLE - OTHER CONTROLS CAN BE EDITED AT THE SAME TIME IF THIS IS THE CASE.
            '                                          - [and if it is indeed in the form, an incorrect padding will be created in the header anyway.]

            Return Nothing
        End Function
        ''' <summary>
        ''' Binary layout: the base data, a Boolean flag, then the term and filter name only when
        ''' the flag is True. The BinaryReader constructor reads the same sequence, so the two must
        ''' change together.
        ''' </summary>
        Friend Overrides Sub WriteToBw(ByVal bw As System.IO.BinaryWriter)
            MyBase.WriteToBw(bw)
            If m_termFilterCond Is Nothing Then
                bw.Write(False)
            Else
                bw.Write(True)
                Me.m_termFilterCond.WriteToBw(bw)
                bw.Write(m_sFilterName)
            End If
        End Sub
#Disable Warning BC31091
        ''' <summary>
        ''' Creates the cell proxy. Both constructors call this straight after the base constructor,
        ''' so the proxy exists before p_PropDef or p_dtPropDef can be read.
        ''' </summary>
        Friend Sub NullInit()
            m_PropDefProxy_Cell = New CPropDef_Cell(Me)
        End Sub
#Enable Warning BC31091
#Disable Warning BC31091
        Public Sub New(ByVal store As CStore, ByVal envLoadContext As IXTETO.calc.IEnv, ByVal etContext As IXTETO.Element.CElementType, ByVal br As System.IO.BinaryReader)
            MyBase.New(store, envLoadContext, etContext, br)
            NullInit()
            Dim bHasFilterCond As Boolean
            ' The flag written by WriteToBw decides whether a term and filter name follow in the
            ' stream.
            bHasFilterCond = br.ReadBoolean
            If bHasFilterCond Then
                m_termFilterCond = calc.modCalc.gBrGetTerm(envLoadContext, br)
                m_sFilterName = br.ReadString
            End If
        End Sub
#Enable Warning BC31091


        ''' <summary>
        ''' Builds a new column for a property id with no filter condition; only the proxy is
        ''' initialised here.
        ''' </summary>
        Public Sub New(ByVal store As CStore, ByVal idObjDef As Long, ByVal etContext As IXTETO.Element.CElementType, ByVal idPropDef As Integer)
            MyBase.New(store, etContext, idPropDef)
            NullInit()
        End Sub

    End Class


    ''' <summary>
    ''' Keeps a duplicate-free set of CEIIDs keyed by p_sLocalInstKey. A sorted array gives
    ''' binary-search lookups and insertion points, while a second collection keeps insertion order,
    ''' which is what enumeration returns.
    ''' </summary>
    Friend Class CEiidIndex
        Implements System.Collections.IEnumerable
        ''' <summary>
        ''' Sorted ascending by p_sLocalInstKey. Only the first m_iNumEiids slots are in use; the
        ''' array's length is the capacity.
        ''' </summary>
        Private m_aCeiids() As CEIID
        Private m_iNumEiids As Integer = 0
        ''' <summary>
        ''' Holds the same entries in the order they were added; only GetEnumerator reads it.
        ''' </summary>
        Private m_zOrdered As New System.Collections.ObjectModel.Collection(Of CEIID)
        Enum ESearchResult
            NotFound = 0
            Found = 1
        End Enum
        Public ReadOnly Property Count() As Integer
            Get
                Return m_iNumEiids
            End Get
        End Property
        ''' <summary>
        ''' iInitialSize must be positive, because Add grows the array by doubling its current
        ''' length.
        ''' </summary>
        Sub New(Optional ByVal iInitialSize As Integer = 10)
            m_aCeiids = Array.CreateInstance(GetType(CEIID), iInitialSize)
        End Sub

        ''' <summary>
        ''' Only the found or not-found result matters here; the insertion index is discarded.
        ''' </summary>
        Function Contains(ByVal eiid As CEIID) As Boolean
            Return SearchFor(eiid, 0) = ESearchResult.Found
        End Function
        ''' <summary>
        ''' Looks up the key to get its insertion index. If the key is absent, it grows the array
        ''' when full, shifts the tail right by one, stores the id and appends it to the ordered
        ''' collection. Example: with keys a, c, e, adding d gets index 2, e moves to slot 3 and d
        ''' fills slot 2. Adding c again changes nothing.
        ''' </summary>
        Sub Add(ByVal eiid As CEIID)
            Dim iIndex As Integer = 0
            'if it is already in array, then we do not need to add it.

            If SearchFor(eiid, iIndex) = ESearchResult.NotFound Then
                If m_iNumEiids >= m_aCeiids.Length Then
                    Array.Resize(m_aCeiids, m_aCeiids.Length * 2)
                End If
                ' Runs from the end downwards so each element is copied before its slot is
                ' overwritten. When iIndex equals m_iNumEiids the loop does not run and the id is
                ' appended.
                For i As Integer = m_iNumEiids To iIndex + 1 Step -1
                    m_aCeiids(i) = m_aCeiids(i - 1)
                Next
                m_aCeiids(iIndex) = eiid
                m_iNumEiids += 1
                m_zOrdered.Add(eiid)
            End If

        End Sub
        ''' <summary>
        ''' Binary search over the used part of the sorted array. It narrows Low and High until they
        ''' are adjacent or equal, then settles the last one or two candidates by direct comparison.
        ''' IndexRet receives the match position, or the index where the key would be inserted.
        ''' </summary>
        Function SearchFor(ByVal eiid As CEIID, ByRef IndexRet As Integer) As ESearchResult
            'returns the position of the item if found, else the position at which it should be inserted.
            Dim MidIndex As Integer
            Dim LowIndex As Integer
            Dim HighIndex As Integer
            Dim rv As ESearchResult = ESearchResult.NotFound

            'binary search
            LowIndex = 0
            HighIndex = 0
            Dim Value As Integer = -1
            If m_iNumEiids > 0 Then
                LowIndex = 0
                HighIndex = m_iNumEiids - 1

                Value = -1
                ' With a gap of at least 2, the rounded midpoint always lies strictly between Low
                ' and High, so the range shrinks every pass. Example: Low 0 and High 3 give 1.5,
                ' which CInt rounds to 2.
                While HighIndex - LowIndex > 1
                    MidIndex = CInt((HighIndex + LowIndex) / 2)
                    If eiid.p_sLocalInstKey > m_aCeiids(MidIndex).p_sLocalInstKey Then
                        LowIndex = MidIndex
                    ElseIf eiid.p_sLocalInstKey < m_aCeiids(MidIndex).p_sLocalInstKey Then
                        HighIndex = MidIndex
                    Else
                        Value = MidIndex
                        rv = ESearchResult.Found
                        Exit While
                    End If
                End While

                ' Example: with keys a, c, e and a search for d, one pass sets Mid to 1. Since d
                ' is greater than c, Low becomes 1 with High still 2. D is neither above e nor
                ' equal to either key nor below c, so the insertion index is 2.
                If Value < 0 Then
                    'there is 1 or 2 items to compare straignt, as the value has not been found by bisection
                    If eiid.p_sLocalInstKey > m_aCeiids(HighIndex).p_sLocalInstKey Then

                        ' Larger than the last candidate means inserting after it. Example: f
                        ' among a, c, e gives 3.
                        Value = HighIndex + 1
                    ElseIf eiid.p_sLocalInstKey = m_aCeiids(HighIndex).p_sLocalInstKey Then
                        rv = ESearchResult.Found
                        Value = HighIndex
                    ElseIf eiid.p_sLocalInstKey = m_aCeiids(LowIndex).p_sLocalInstKey Then
                        rv = ESearchResult.Found
                        Value = LowIndex
                    ElseIf eiid.p_sLocalInstKey < m_aCeiids(LowIndex).p_sLocalInstKey Then
                        Value = LowIndex
                    Else
                        ' The key falls between Low and High, so it goes in at High.
                        Value = HighIndex
                    End If
                End If
            Else

                ' An empty index always inserts at position 0.
                Value = 0
            End If
            IndexRet = Value

            Return rv
        End Function

        Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Return m_zOrdered.GetEnumerator
        End Function
    End Class

    ''' <summary>
    ''' A tryer run against a database. It resolves the back-add base's source term from the root
    ''' object to find a target object, then has the list term verify the result's ultimate list
    ''' parent. m_objResult holds the outcome for the caller after Execute_try.
    ''' </summary>
    Friend Class CBackBaseTryer
        Implements IXTETO.Element.ITryer
        Friend m_objRoot As IXTETO.calc.IObj
        Friend m_babBase As IXTETO.UI_calc.CBackAddBase
        ''' <summary>
        ''' Nothing until Execute_try resolves an object, and cleared again if verification reports
        ''' GeneralFailure.
        ''' </summary>
        Friend m_objResult As calc.IObj = Nothing

        Sub New(ByVal objRoot As calc.IObj, ByVal babbase As IXTETO.UI_calc.CBackAddBase)
            m_objRoot = objRoot
            m_babBase = babbase
        End Sub

        Public Function Execute_try(ByVal db As IXTETO.Element.CDataBase) As IXTETO.general.ETryOpenResult Implements IXTETO.Element.ITryer.Execute_try
            Dim ceRi As ETryOpenResult = ETryOpenResult.OK
            Dim v As Object
            Dim resass As IXTETO.calc.CResAssist
            Dim ua As IXTETO.calc.CUpdateArgs
            Dim sMsg As String
            Dim term As calc.CTerm
            ' With no root object, resolution is skipped and ceRi stays OK, so verification still
            ' runs with Nothing as root and result.
            If m_objRoot IsNot Nothing Then
                v = Nothing
                term = m_babBase.m_bafParent.m_tSource
                resass = New IXTETO.calc.CResAssist(m_objRoot)
                ua = db.MakeAdvancedUpdateArgs(IXTETO.calc.EUpdateFlags.Calculate, general.EWithRecalculation.Yes)
                sMsg = ""
                ceRi = term.Resolve_try(Nothing, resass, ua, sMsg, v)
                If ceRi = ETryOpenResult.OK Then
                    ' The resolved value must implement IObj; any other value turns the result
                    ' into GeneralFailure and skips verification.
                    If IXTETO.general.modGeneral.IsInterface(v, GetType(calc.IObj)) Then
                        m_objResult = CType(v, IXTETO.calc.IObj)
                    Else
                        ceRi = ETryOpenResult.GeneralFailure
                    End If
                End If
            End If
            If ceRi = ETryOpenResult.OK Then
                ' Verification gets its own update arguments, built with the same Calculate flag
                ' and recalculation setting.
                ceRi = m_babBase.m_tList.VerifyUltimateListParent_try(m_objRoot, m_objRoot, m_objResult, db.MakeAdvancedUpdateArgs(IXTETO.calc.EUpdateFlags.Calculate, general.EWithRecalculation.Yes))
                ' Only GeneralFailure discards the resolved object; other non-OK results keep it.
                If ceRi = ETryOpenResult.GeneralFailure Then
                    m_objResult = Nothing
                End If
            End If
            Return ceRi
        End Function

        ReadOnly Property p_bIsVallid(ByVal db As IXTETO.Element.CDataBase) As Boolean Implements IXTETO.Element.ITryer.p_bIsVallid
            Get
                ' The tryer is usable only while a root object exists and is not flagged invalid.
                Return (m_objRoot IsNot Nothing) AndAlso (Not m_objRoot.p_IsFlagSet(IXTETO.calc.EObjFlags.Invallid))
            End Get
        End Property

    End Class


    ''' <summary>
    ''' A property definition whose value is one fixed object. Its data type is Obj tagged with that
    ''' object's definition id, its type is always ObjRef, and its referenced definition is read
    ''' from the object each time.
    ''' </summary>
    Friend Class CWholeProp_ObjRef
        Inherits calc.CPropDef_2
        Private m_objRef As calc.IObj
        ''' <summary>
        ''' Rebinding also replaces the data type, so the definition id follows the new object.
        ''' objRef must not be Nothing.
        ''' </summary>
        Friend Sub SetRefObj(ByVal objRef As IXTETO.calc.IObj)
            m_objRef = objRef
            Me.m_DataType = New calc.CDataType(EDataType.Obj, objRef.p_ObjDef.p_id)
        End Sub

        Sub New(ByVal sPropDef As String, ByVal idPropDef As Integer, ByVal objRef As calc.IObj, ByVal imgindIcon As Integer, ByVal sHint As String)
            ' objRef is dereferenced here to build the data type, so it must not be Nothing.
            MyBase.New(idPropDef, sPropDef, New calc.CDataType(EDataType.Obj, objRef.p_ObjDef.p_id), sHint, calc.modCalc.EPropertyHardness.Soft)
            m_sPropDef = sPropDef
            m_idPropDef = idPropDef
            m_objRef = objRef
            m_imgindIcon = imgindIcon

        End Sub
        Public Overrides ReadOnly Property p_type() As calc.EPropType
            Get
                Return calc.EPropType.ObjRef
            End Get
        End Property

        Public Overrides ReadOnly Property p_RefObjDef() As calc.IObjDef
            Get
                Return m_objRef.p_ObjDef
            End Get
        End Property

        Public Overrides Function Try_GetValue(ByRef Value As Object, ByVal ua As calc.CUpdateArgs) As IXTETO.general.ETryOpenResult
            ' The value is the object itself and is always OK; no calculation is involved.
            Value = m_objRef
            Return ETryOpenResult.OK
        End Function
    End Class


    'dflt string value is ""
    Friend Class CItem_Element
        Inherits IXTETO.Datagrid.CItem_Val
        ''' <summary>
        ''' Cell of an element grid. Its value comes from the column's view item for this row,
        ''' refreshed when the update cycle moves on.
        ''' </summary>
        Public Sub New()
            MyBase.New()
        End Sub
        ''' <summary>
        ''' Cycle id of the last successful update with a positive id; 0 means no such update yet.
        ''' </summary>
        Private m_idCycleCache As Integer = 0
        Public Overrides ReadOnly Property p_iCellBkColor() As System.Drawing.Color
            Get
                ' The cell gets the highlight colour when its row's rider points at this column's
                ' permanent sid; otherwise the column's colour is used.
                If m_rowParent.p_rider IsNot Nothing AndAlso m_rowParent.p_rider.m_sidColumn = m_colParent.p_sidPermanent Then
                    Return IXTETO.GenericUI.[Global].k_colorWaspArange
                Else
                    Return m_colParent.p_iCellBkColor
                End If
            End Get
        End Property

        Friend Function IsTextInside(ByVal sTarget As String, ByVal ComparisonRules As IXTETO.general.EComparisonRules) As Boolean
            ' The rendered text is brought up to date first, so a search matches what the cell
            ' displays.
            EnsureRenderValueUptoDate()
            Return IXTETO.general.modGeneral.CompareText(sTarget, m_renderer.GetSingleLineStraightTextVersion(), ComparisonRules)
        End Function

        ''' <summary>
        ''' Reading the value always runs a full update first, because the cell's clean or dirty
        ''' state is only known by resolving it.
        ''' </summary>
        Friend Overrides Function Prop_GetValue_try(ByRef Value As Object, ByVal ua As calc.CUpdateArgs) As ETryOpenResult
            'M1 Column type - finds the value from the associated element grid.... equals or uses reserve system.

            'we have to get the value just in case the cycle resolved 
            'issue- e.g. when we set a reserve value, we get -1 and we cannot find out whether it is dirty or clean, as the mechanism
            'for getting this is getvalue_try() itself...

            Return Resolve_try(Value, ua)
        End Function
        ReadOnly Property p_RowElementParent() As CRow_Element
            Get
                Return CType(m_rowParent, CRow_Element)
            End Get
        End Property
        ReadOnly Property p_ColElementParent() As CColumn_Element
            Get
                Return CType(Me.m_colParent, CColumn_Element)
            End Get
        End Property
        Public ReadOnly Property p_EvParent() As CViewItem_Column_EV
            Get
                Return p_ColElementParent.p_ViewItem_EV
            End Get

        End Property
        Friend Function Update_try(ByVal ua As calc.CUpdateArgs, ByVal RenderDataUpdatePolicy As Datagrid.ERenderDataUpdatePolicy) As IXTETO.general.ETryOpenResult
            Dim v As Object
            Dim tor As ETryOpenResult
            ' Resolution is forced when the cycle id is -1, or when it is nonzero and differs from
            ' the cached one. Example with a cache of 5: 6 forces it, 5 or 0 do not, and -1 always
            ' does.
            Dim bCycleIdRequiresResolution As Boolean
            tor = ETryOpenResult.OK
            'if the update cycle has progressed, then we need to re-evaluate all cells.
            bCycleIdRequiresResolution = ((ua.m_idCycle <> m_idCycleCache) And (ua.m_idCycle <> 0)) Or ua.m_idCycle = -1

            ' The current cell value is passed ByRef as the starting value, and the column may
            ' replace it.
            v = p_value
            tor = p_EvParent.Resolve_try(p_RowElementParent, v, bCycleIdRequiresResolution, ua)

            ' No readable session, disconnection and user cancel are passed back as they are.
            ' Every other failure becomes OK with an empty value, so the cell shows blank instead
            ' of failing.
            Select Case tor
                Case ETryOpenResult.OK, ETryOpenResult.NoReadableSession, ETryOpenResult.Disconnected, ETryOpenResult.CancelledByUser
                Case Else
                    tor = ETryOpenResult.OK
                    v = Nothing
            End Select
            If tor = ETryOpenResult.OK Then
                ' Without graphics on the column's panel the value cannot be rendered, so the
                ' update fails instead of storing it.
                If m_colParent.m_pnl.m_graphics IsNot Nothing Then
                    tor = SetValue_try(v, RenderDataUpdatePolicy)
                Else
                    tor = ETryOpenResult.GeneralFailure
                End If
            End If

            ' Only a successful update with a positive cycle id is cached. -1 and 0 are never
            ' recorded, and a failed update is retried in the same cycle.
            If tor = ETryOpenResult.OK And ua.m_idCycle > 0 Then m_idCycleCache = ua.m_idCycle

            Return tor
        End Function

        ''' <summary>
        ''' Updates the cell with the IfValueDifferent policy, then returns the stored value. On
        ''' failure the caller's value is left untouched.
        ''' </summary>
        Friend Function Resolve_try(ByRef value As Object, ByVal ua As calc.CUpdateArgs) As IXTETO.general.ETryOpenResult

            Dim ceRi As IXTETO.general.ETryOpenResult

            ceRi = Update_try(ua, Datagrid.ERenderDataUpdatePolicy.IfValueDifferent)

            If ceRi = ETryOpenResult.OK Then

                value = p_value
            End If
            Return ceRi

        End Function
    End Class

    ''' <summary>
    ''' Abstract IObjDef base holding an id and name and always reporting read-only. Subclasses
    ''' supply the ghost definition, property lookup by id or by name, and the property collection.
    ''' </summary>
    Friend MustInherit Class CObjDef
        Implements IXTETO.calc.IObjDef

        Private m_idObjDef As Long = 0
        Private m_sObjDef As String = ""

        Friend ReadOnly Property p_Flags() As IXTETO.calc.EObjDefFlags Implements IXTETO.calc.IObjDef.p_Flags
            Get
                Return IXTETO.calc.EObjDefFlags.OnlyRead
            End Get
        End Property

        Friend Overridable Sub SetObjDefId(ByVal id As Long)
            m_idObjDef = id
        End Sub

        ''' <summary>
        ''' SetObjDefName and SetName both replace the same name field.
        ''' </summary>
        Friend Sub SetObjDefName(ByVal sName As String)
            m_sObjDef = sName
        End Sub

        Sub New(ByVal idObjDef As Long, ByVal sObjDef As String)
            m_idObjDef = idObjDef
            m_sObjDef = sObjDef
        End Sub

        Public Overridable ReadOnly Property p_id() As Long Implements IXTETO.calc.IObjDef.p_id
            Get
                Return m_idObjDef
            End Get
        End Property

        ReadOnly Property p_sName() As String Implements IXTETO.calc.IObjDef.p_sName
            Get
                Return m_sObjDef
            End Get
        End Property

        Public Sub SetName(ByVal sName As String)
            m_sObjDef = sName
        End Sub
        Friend MustOverride ReadOnly Property p_odGhost() As IXTETO.calc.IObjDef Implements IXTETO.calc.IObjDef.p_odGhost
        Default Public MustOverride ReadOnly Property p_Prop(ByVal id As Int32) As IXTETO.calc.IPropDef Implements IXTETO.calc.IObjDef.p_Prop
        Default Public MustOverride ReadOnly Property p_Prop(ByVal sName As String) As IXTETO.calc.IPropDef Implements IXTETO.calc.IObjDef.p_Prop
        Public MustOverride ReadOnly Property p_zPropDefs() As Collection Implements IXTETO.calc.IObjDef.p_zPropDefs
    End Class

    Partial Friend Class CWholeProp_GridList
        Implements calc.IPropDef

        ''' <summary>
        ''' Grid whose row-context object definition is the element type of this list. SetRefObjDef
        ''' replaces it.
        ''' </summary>
        Private m_Grid As WElementGrid
        Public Sub New(ByVal grid As WElementGrid)
            m_Grid = grid
        End Sub
        ''' <summary>
        ''' Object collection of the grid's row-context definition, matching p_dt and p_RefObjDef.
        ''' </summary>
        Public Function MakeDataType() As calc.CDataType Implements calc.IPropDef.MakeDataType
            Return New calc.CDataType(EDataType.ObjCollection, m_Grid.m_ObjDef_RowContext.p_id)
        End Function
        Public Function p_bIsVallid() As Boolean Implements calc.IPropDef.p_bIsVallid
            Return m_Grid.p_bIsVallid()
        End Function

        Public ReadOnly Property p_dt() As IXTETO.calc.EDataType Implements IXTETO.calc.IPropDef.p_dt
            Get
                Return EDataType.ObjCollection
            End Get
        End Property

        ''' <summary>
        ''' Read-only, but marked as a property on which a filter can be applied.
        ''' </summary>
        ReadOnly Property p_Flags() As EPropDefFlags Implements calc.IPropDef.p_Flags
            Get
                Return EPropDefFlags.OnlyRead Or EPropDefFlags.CanApplyFilter
            End Get
        End Property

        Public ReadOnly Property p_id() As Integer Implements IXTETO.calc.IPropDef.p_id
            Get
                ' Every grid's parent-list property shares this constant id, not a grid-specific
                ' one.
                Return k_fid_Grid_RowContext_Grid
            End Get
        End Property

        ReadOnly Property p_imgindIcon() As Integer Implements IXTETO.calc.IPropDef.p_imgindIcon
            Get
                Return 3
            End Get
        End Property

        ReadOnly Property p_RefObjDef() As IXTETO.calc.IObjDef Implements IXTETO.calc.IPropDef.p_RefObjDef
            Get
                Return m_Grid.m_ObjDef_RowContext
            End Get
        End Property

        Public ReadOnly Property p_sHint() As String Implements IXTETO.calc.IPropDef.p_sHint
            Get
                Return "Table in which this row resides."
            End Get
        End Property

        ReadOnly Property p_sName() As String Implements IXTETO.calc.IPropDef.p_sName
            Get
                Return ("ParentList")
            End Get
        End Property

        ReadOnly Property p_sTypedFormat() As String Implements IXTETO.calc.IPropDef.p_sTypedFormat
            Get
                Return ""
            End Get
        End Property

        ReadOnly Property p_type() As IXTETO.calc.EPropType Implements IXTETO.calc.IPropDef.p_type
            Get
                Return (IXTETO.calc.EPropType.CompList)
            End Get
        End Property

        ''' <summary>
        ''' Rebinding the grid changes the collection's element definition, the referenced
        ''' definition and the validity check.
        ''' </summary>
        Friend Sub SetRefObjDef(ByVal egParent As WElementGrid)
            m_Grid = egParent
        End Sub
        Friend Overridable ReadOnly Property p_term() As IXTETO.calc.CTerm Implements IXTETO.calc.IPropDef.p_term
            Get
                Return Nothing
            End Get
        End Property

        ReadOnly Property p_sMarker() As String Implements IXTETO.calc.IPropDef.p_sMarker
            Get
                Return "ParentList"
            End Get
        End Property
    End Class
    ''' <summary>
    ''' Expression editor for a filter condition over the given object definition. The definition's
    ''' id is also passed as the context id, and the symbolic form is not forced. It opens at 700 by
    ''' 500, resizable, with a help link to grid filtering.
    ''' </summary>
    Friend Class WGenericDlg_EditExpression_filter
        Inherits IXTETO.UI_calc.WGenericDlg_EditExpression
        Sub New(ByVal store As CStore, ByVal env As IXTETO.calc.IEnv, ByVal sWinName As String, ByVal term As CTerm, ByVal odContext As IXTETO.calc.IObjDef, ByVal dtRequired As IXTETO.calc.CDataType)
            MyBase.New(store, env, sWinName, term, odContext, odContext.p_id, dtRequired, "", UI_calc.EForceSymbolic.No)
            SetDlgSizeAndPosition(700, 500, UI_General.ESizingPolicy.Resisable, 0, -1)
            AddHelpLink(modElementGridHelp.k_linkdescElementGrid_Filtering)
        End Sub

    End Class

    ''' <summary>
    ''' Grid cell for calculated columns. Both the accessor and the parent-set hook assert that the
    ''' column's view item is of type ev_calc before it is treated as a CViewItem_Column_EV_term.
    ''' </summary>
    Friend Class CItemTerm
        Inherits IXTETO.Datagrid.CItem_Val
        Private m_watcher As New CWatcher

        Private ReadOnly Property p_calcobjcolParent() As CColumn_Element
            Get
                Return CType(Me.m_colParent, CColumn_Element)
            End Get
        End Property
        Private ReadOnly Property p_col_ev_term() As CViewItem_Column_EV_term
            Get
                modGeneral.gAssert(p_calcobjcolParent.p_ViewItem_EV.p_ViewItemType = EViewItemType.ev_calc, "")
                Return CType(p_calcobjcolParent.p_ViewItem_EV, CViewItem_Column_EV_term)
            End Get
        End Property


        ''' <summary>
        ''' The check runs once the parent and row are set, the first point at which the parent
        ''' column is available.
        ''' </summary>
        Protected Overrides Sub Event_ParentAndRowSet()
            modGeneral.gAssert(p_calcobjcolParent.p_ViewItem_EV.p_ViewItemType = EViewItemType.ev_calc, "")
        End Sub

    End Class
End Namespace
