' Provides the column items for table views: one computes each cell by evaluating a calculation
' term, and the others read stored values for the row's host element or show a sub-table. A
' further item is a plain column that only keeps a width. For each row element, Resolve_try gives
' the cell value. The term column evaluates m_termCalc against the row element, while every bound
' column passes re.p_eiidRowHost to its GetBoundValue_try override. Each BinaryReader constructor
' reads back, in the same order, what the matching WriteToBw writes after the base data. On the
' term column, SetEnvAndObjContext has to run before anything that needs the row's object
' definition or environment.
Imports System.IO
Imports IXTETO.general
Imports IXTETO.UI_Format
Imports IXTETO.UI_General

Namespace UI_Table
    ''' <summary>
    ''' Calculated column, which keeps a marker, hint, typed format string and term, and also hands
    ''' that term out to table consumers through ITableTermSupplier. Its display name is not stored;
    ''' it is derived from the marker.
    ''' </summary>
    Friend Class CViewItem_Column_EV_term
        Inherits CViewItem_Column_EV
        Implements ITableTermSupplier

        Friend m_sHint As String = ""
        Friend m_sMarker As String = "" 'User chosen name, a bit like a normal variable name, has to be unique
        Friend m_termCalc As calc.CTerm
        Friend m_dtReturn As calc.CDataType = New calc.CDataType(calc.EDataType.none)
        ''' <summary>
        ''' Set only by SetEnvAndObjContext; GetFormatter asserts it is present.
        ''' </summary>
        Dim m_env As calc.IEnv
        ''' <summary>
        ''' Set only by SetEnvAndObjContext. p_dtcContext and p_FormatType build the row's object
        ''' data type from its p_id, so they fail while it is still Nothing.
        ''' </summary>
        Dim m_objdefRowContext As calc.IObjDef
        ''' <summary>
        ''' The type prefix and the letter flags in the rest of this string decide p_bAddBack and
        ''' p_PropertyType. SetProperties also pushes it into the parent column's formatter.
        ''' </summary>
        Protected m_sTypedFormat As String = ""
        Private WithEvents m_Props_Term As UI_calc.WProps_Term


        ''' <summary>
        ''' Hands the created-image list to the term so that references inside the calculation
        ''' become absolute; a column without a term has nothing to adjust.
        ''' </summary>
        Friend Overrides Sub AssureAbsoluteRefs(ByVal zCreatedImgs As System.Collections.ObjectModel.Collection(Of Element.CCreatedImg))
            If m_termCalc IsNot Nothing Then m_termCalc.AssureAbsoluteRefs(zCreatedImgs)
        End Sub

        Public Overrides ReadOnly Property p_sName() As String
            Get
                ' Derived from the marker on every call, so renaming only needs m_sMarker to
                ' change.
                Return Element.MarkerToName(m_sMarker)
            End Get
        End Property
        Public Overrides ReadOnly Property p_sMarker() As String
            Get
                Return m_sMarker
            End Get
        End Property
        Public Overrides ReadOnly Property p_sHint() As String
            Get
                Return m_sHint
            End Get
        End Property
        ''' <summary>
        ''' Gives ITableTermSupplier callers the same term the column evaluates, so table consumers
        ''' and cell values stay consistent.
        ''' </summary>
        Public ReadOnly Property p_termTable() As calc.CTerm Implements ITableTermSupplier.p_termTable
            Get
                Return m_termCalc
            End Get
        End Property


        Public Overrides ReadOnly Property p_sToolTipDescription() As String
            Get
                Return "Calculation"
            End Get
        End Property
        ''' <summary>
        ''' Calculated columns are always recalculation types, whatever the term returns.
        ''' </summary>
        Public Overrides ReadOnly Property p_bIsRecalcType() As Boolean
            Get
                Return True
            End Get
        End Property


        ''' <summary>
        ''' Collects the markers already used in the parent element group, keyed by this column's
        ''' name. It hands them to a view-properties editor together with the current marker, hint,
        ''' typed format, property definition and term, so the editor can keep the marker unique.
        ''' </summary>
        Public Overrides Function GetVip(ByVal env As calc.IEnv, ByVal ceParent As CColumn_Element, ByVal SubstiutionHandler As UI_IntegralDd.mod_IntegralDD.PrepareForFieldSubstitution) As UI_IntegralDd.CViewItemProperties
            Dim Used As Collection = ceParent.m_egParent.MakeListOfUsedMarkers(p_sName)
            Return New UI_IntegralDd.CViewItemProperties_View(m_store, env, ceParent.m_egParent.m_ObjDef_RowContext.p_etHost, ceParent.m_egParent.m_ObjDef_RowContext, Used, m_sMarker, m_sHint, m_sTypedFormat, p_PropDef, m_termCalc, UI_IntegralDd.EVisibleAs.Column, Nothing, SubstiutionHandler)
        End Function

        ''' <summary>
        ''' True only when the format's type is ObjList and the format body, with the type stripped
        ''' off, contains "A". For example, an ObjList format whose body is "AT" gives True here and
        ''' also makes p_PropertyType report a calculated table.
        ''' </summary>
        Public ReadOnly Property p_bAddBack() As Boolean Implements ITableTermSupplier.p_bAddBack
            Get
                Return (FormatString_ToType(m_sTypedFormat, "") = EFormatType.ObjList AndAlso FormatString_StripType(m_sTypedFormat).Contains("A"))
            End Get
        End Property

        Public Overrides ReadOnly Property p_PropertyType() As UI_IntegralDd.EPropertyType
            Get
                ' The same ObjList test as p_bAddBack, but with the letter "T": only then is the
                ' column edited as a calculated table instead of a single calculated value.
                If FormatString_ToType(m_sTypedFormat, "") = EFormatType.ObjList AndAlso FormatString_StripType(m_sTypedFormat).Contains("T") Then
                    Return UI_IntegralDd.EPropertyType.view_Calc_table
                Else
                    Return UI_IntegralDd.EPropertyType.view_Calc_value
                End If
            End Get
        End Property

        ''' <summary>
        ''' Takes term, marker, hint and typed format from the edited properties. It updates an
        ''' existing formatter on the parent column in place so the column shows the new format.
        ''' This override reports a change unconditionally.
        ''' </summary>
        Public Overrides Function SetProperties(ByVal vip As UI_IntegralDd.CViewItemProperties, ByVal ceParent As CColumn_Element) As Boolean
            'Return False if nothing changed
            m_termCalc = vip.p_term
            m_sMarker = vip.p_sMarker
            m_sHint = vip.p_sHint
            m_sTypedFormat = vip.p_sTypedFormat
            If ceParent.p_formatter IsNot Nothing Then ceParent.p_formatter.p_sTypedFormat = m_sTypedFormat
            Return True
        End Function

        ''' <summary>
        ''' Recalculates only when the caller says the cycle id needs resolution; otherwise value is
        ''' left as passed in and OK is returned. A GeneralFailure from the calculation becomes an
        ''' empty value with OK, so a failing term blanks the cell instead of failing the row. Other
        ''' non-OK results go back to the caller.
        ''' </summary>
        Friend Overrides Function Resolve_try(ByVal re As CRow_Element, ByRef value As Object, bCycleIdRequiresResolution As Boolean, ByVal ua As calc.CUpdateArgs) As General.ETryOpenResult
            Dim tor As General.ETryOpenResult = General.ETryOpenResult.OK

            If bCycleIdRequiresResolution Then
                ' The row element itself is the calculation context, which matches what
                ' GetHostObject returns for this column.
                tor = MakeCalculatedValue_try(ua, re.p_eiidRowHost, re, value)

                If tor = General.ETryOpenResult.GeneralFailure Then
                    value = Nothing 'In error case we don't want to leave the old value there
                    tor = General.ETryOpenResult.OK
                End If
            End If
            Return tor
        End Function


        ''' <summary>
        ''' Types the term against the row's object type. Any text in sCausedBy means the term did
        ''' not type-check, and the result is then an Err data type instead of the computed one.
        ''' p_dtReturn reports none in the same situation.
        ''' </summary>
        Friend Overrides Function GetItemValueDataType() As calc.CDataType

            Dim dt As calc.CDataType
            Dim sCausedBy As String = ""

            dt = m_termCalc.GetReturnType(p_dtcContext, sCausedBy)
            If sCausedBy = "" Then Return dt
            Return New calc.CDataType(calc.EDataType.Err)
        End Function


        ''' <summary>
        ''' Derives the display format from the term's return type, evaluated in the row's object
        ''' context. It falls back to None when there is no term, when no type comes back, or when
        ''' an error cause is reported.
        ''' </summary>
        Public Overrides ReadOnly Property p_FormatType() As EFormatType
            Get
                If m_termCalc IsNot Nothing Then
                    gAssert(m_objdefRowContext IsNot Nothing, "")
                    Dim dt As calc.CDataType
                    Dim sCausedBy As String = ""
                    dt = m_termCalc.GetReturnType(New calc.CDataType(calc.EDataType.Obj, m_objdefRowContext.p_id), sCausedBy)
                    If dt IsNot Nothing And sCausedBy = "" Then Return DataTypeToFormatType(dt.m_dt)
                    Return EFormatType.None
                Else
                    Return EFormatType.None
                End If
            End Get
        End Property


        ''' <summary>
        ''' Always claims a numeric value is possible, whatever the term's actual return type.
        ''' </summary>
        Friend Overrides Function CanReturnNumericValue() As Boolean
            Return True
        End Function


        Public Overrides ReadOnly Property p_ViewItemType() As EViewItemType
            Get
                Return EViewItemType.ev_calc
            End Get
        End Property


        ''' <summary>
        ''' Uses the caller's context type instead of the row context, and ignores the calc-or-field
        ''' choice. No error cause is kept here, so the term's return type comes back even when
        ''' typing failed.
        ''' </summary>
        Friend Overrides Function GetValueType(ByVal dtContext As calc.CDataType, ByVal CalcOrFieldDataType As ECalcOrFieldDataType) As calc.CDataType
            Return m_termCalc.GetReturnType(dtContext, "")
        End Function


        ''' <summary>
        ''' Builds a new calculated column from values supplied by the editor; the environment and
        ''' row context still have to be set afterwards through SetEnvAndObjContext.
        ''' </summary>
        Sub New(ByVal store As Store.CStore, ByVal idObjDef As Int64, ByVal etContext As Element.CElementType, ByVal idPropDef As Int32, ByVal sMarker As String, ByVal sHint As String, ByVal term As calc.CTerm, ByVal sTypedFormat As String)
            MyBase.New(store, idObjDef, etContext, idPropDef)
            m_sMarker = sMarker
            m_sHint = sHint
            m_termCalc = term
            m_sTypedFormat = sTypedFormat
        End Sub


        ''' <summary>
        ''' Must run before p_FormatType, p_dtReturn, GetItemValueDataType or GetFormatter are used,
        ''' since those read the two fields set here.
        ''' </summary>
        Friend Overrides Sub SetEnvAndObjContext(ByVal env As calc.IEnv, ByVal objdefRowContext As calc.IObjDef)
            m_env = env
            m_objdefRowContext = objdefRowContext
        End Sub


        ''' <summary>
        ''' Evaluates the term against objCalcContext, with a resolution helper built on that same
        ''' object. eiid is only checked to be occupied. With no term, or with a result other than
        ''' OK or GeneralFailure, valueRet keeps whatever the caller passed in. OK copies the
        ''' computed value, and GeneralFailure clears it and turns the result into OK.
        ''' </summary>
        Friend Function MakeCalculatedValue_try(ByVal ua As calc.CUpdateArgs, ByVal eiid As Element.CEIID, ByVal objCalcContext As calc.IObj, ByRef valueRet As Object) As General.ETryOpenResult

            'Beware - duplicated function CForm_CalcVar.f_MakeCalculatedValue()
            Dim tor As General.ETryOpenResult = General.ETryOpenResult.OK

            gAssert(eiid.p_bIsOccupied, "") 'Otherwise why calculate?
            Dim valueTemp As Object
            If m_termCalc IsNot Nothing Then
                Dim sCausedBy As String = ""
                ' valueTemp is filled through the ByRef argument and copied out only on success,
                ' so a partial result never reaches valueRet.
                tor = m_termCalc.Resolve_try(objCalcContext, New calc.CResAssist(objCalcContext), ua, sCausedBy, valueTemp)
                If tor = General.ETryOpenResult.OK Then
                    valueRet = valueTemp
                ElseIf tor = General.ETryOpenResult.GeneralFailure Then
                    valueRet = Nothing
                    tor = General.ETryOpenResult.OK
                End If
            End If
            Return tor
        End Function

        ''' <summary>
        ''' Reads base data, then marker, hint, term and typed format. The order has to mirror
        ''' WriteToBw exactly, or every later field in the stream is misread.
        ''' </summary>
        Sub New(ByVal store As Store.CStore, ByVal envLoadContext As calc.IEnv, ByVal etContext As Element.CElementType, ByVal br As BinaryReader)
            MyBase.New(store, envLoadContext, etContext, br)
            m_sMarker = br.ReadString
            m_sHint = br.ReadString
            m_termCalc = calc.modCalc.gBrGetTerm(envLoadContext, br)
            m_sTypedFormat = br.ReadString
        End Sub


        Friend Overrides Sub WriteToBw(ByVal bw As BinaryWriter)
            MyBase.WriteToBw(bw)
            bw.Write(m_sMarker)
            bw.Write(m_sHint)
            ' The term is written unconditionally, so a column must have a term when it is saved;
            ' gBrGetTerm reads it back at load.
            m_termCalc.WriteToBw(bw)
            bw.Write(m_sTypedFormat)
        End Sub


        ''' <summary>
        ''' The row's object definition as an Obj data type, rebuilt on each access; it needs the
        ''' row context from SetEnvAndObjContext.
        ''' </summary>
        Private ReadOnly Property p_dtcContext() As calc.CDataType
            Get
                Return New calc.CDataType(calc.EDataType.Obj, m_objdefRowContext.p_id)
            End Get
        End Property

        Private ReadOnly Property p_dtcRequired() As calc.CDataType
            Get
                Return New calc.CDataType(calc.EDataType.AnyCalcType)
            End Get
        End Property

        ''' <summary>
        ''' The term's return type in the row context. It is none when there is no term or when
        ''' typing reported an error position in sDummy.
        ''' </summary>
        Friend ReadOnly Property p_dtReturn() As calc.CDataType
            Get
                If m_termCalc IsNot Nothing Then
                    Dim sDummy As String = ""
                    Dim dt As calc.CDataType = m_termCalc.GetReturnType(p_dtcContext, sDummy)

                    'sDummy filled with ppos causing error
                    If sDummy = "" Then Return dt
                End If
                Return New calc.CDataType(calc.EDataType.none)
            End Get
        End Property

        ''' <summary>
        ''' Builds the formatter from the checked return type, the environment and the typed format
        ''' through the base overload; the result may be Nothing.
        ''' </summary>
        Friend Overrides Function GetFormatter() As general.CFormatter
            gAssert(m_env IsNot Nothing, "")
            GetFormatter = GetFormatter(p_dtReturn, m_env, m_sTypedFormat)
        End Function


        ''' <summary>
        ''' A calculated column is never editable. When no formatter can be built, a fixed "Error"
        ''' formatter still gives the grid a column description.
        ''' </summary>
        Friend Overrides Function GetColDesc() As Datagrid.CColDesc
            Dim f As general.CFormatter = GetFormatter()
            If f Is Nothing Then f = New CFormatter_FixedString("Error") 'We alwasy need to return a ColDes
            Return New Datagrid.CColDesc(Datagrid.EEditOptions.OnlyRead, f)
        End Function

        ''' <summary>
        ''' A calculated column's host is the row element itself; the bound child column returns the
        ''' row's host eiid instead.
        ''' </summary>
        Friend Function GetHostObject(ByVal re As CRow_Element) As calc.IObj
            'Calcs get host element
            Return re
        End Function
        ''' <summary>
        ''' Explicit interface member that forwards to the Friend method, so interface callers and
        ''' internal callers share one implementation.
        ''' </summary>
        Private Function i_GetHostObject(ByVal re As CRow_Element) As calc.IObj Implements ITableTermSupplier.GetHostObject
            Return GetHostObject(re)
        End Function
    End Class


    ''' <summary>
    ''' Column that shows the whole row. Its value is the row's own eiid, and its name and marker
    ''' come from the context object definition. Its edit control and formatter come from the
    ''' bespoke type manager registered for the element type id m_uid.
    ''' </summary>
    Friend Class CViewItem_Column_EV_Bound_Self
        Inherits CViewItem_Column_EV_Bound
        ''' <summary>
        ''' Chosen from the bespoke type manager's default when the column is created, and persisted
        ''' afterwards.
        ''' </summary>
        Dim m_sEditControlName As String = ""
        ''' <summary>
        ''' Element type id of the context, taken at creation; it is used to find the bespoke type
        ''' manager and to check validity.
        ''' </summary>
        Dim m_uid As Int64 = 0

        Public Overrides ReadOnly Property p_sHint() As String
            Get
                Return ""
            End Get
        End Property
        Public Overrides ReadOnly Property p_sName() As String
            Get
                Return m_odContext.p_sName
            End Get
        End Property
        Public Overrides ReadOnly Property p_sMarker() As String
            Get
                Return m_odContext.p_sName
            End Get
        End Property
        Public Overrides ReadOnly Property p_sToolTipDescription() As String
            Get
                Return "Whole Row"
            End Get
        End Property
        Public Overrides ReadOnly Property p_bIsSelfBound() As Boolean
            Get
                Return True
            End Get
        End Property
        ''' <summary>
        ''' The row itself is the target, so no lookup is needed.
        ''' </summary>
        Friend Overrides Function GetTargetEiidFromRowEiid(ByVal eiidRow As IXTETO.Element.CEIID) As IXTETO.Element.CEIID
            Return eiidRow
        End Function
        ''' <summary>
        ''' Besides the base checks, the column stays valid only while the data dictionary still
        ''' knows an element type for m_uid.
        ''' </summary>
        Friend Overrides Function p_bIsVallid() As Boolean
            Dim b As Boolean = MyBase.p_bIsVallid()
            If b Then b = (m_store.p_dd.GetElementType(m_uid) IsNot Nothing)
            Return b
        End Function

        ''' <summary>
        ''' Gives the field that contains the host element, not a field of it; the host must be
        ''' occupied.
        ''' </summary>
        Friend Overrides Function GetHostFieldFromHostEiid(ByVal eiidHost As IXTETO.Element.CEIID) As IXTETO.Element.CField
            gAssert(eiidHost.p_bIsOccupied, "")
            Return eiidHost.p_e.p_fContainer
        End Function

        ''' <summary>
        ''' Cell values are objects of the context element type.
        ''' </summary>
        Friend Overrides Function GetItemValueDataType() As calc.CDataType
            Return New calc.CDataType(calc.EDataType.Obj, m_uid)
        End Function

        Public Overrides ReadOnly Property p_FormatType() As EFormatType
            Get
                Return EFormatType.None
            End Get
        End Property

        Friend Overrides Function CanReturnNumericValue() As Boolean
            Return False
        End Function
        ''' <summary>
        ''' No property definition or format is passed; the stored edit control name alone selects
        ''' the control.
        ''' </summary>
        Friend Overrides Function MakeBindableEditControl(ByVal env As calc.IEnv, ByVal etHost As Element.CElementType, ByVal bs As System.Windows.Forms.BorderStyle) As GenericUI.CEditControl_BoundRef
            Return GenericUI.modGenericUI.MakeBindableEditControl(m_store, env, Nothing, "", bs, GenericUI.EEditContext.Col, m_sEditControlName)
        End Function

        Public Overrides ReadOnly Property p_ViewItemType() As EViewItemType
            Get
                Return EViewItemType.ev_bound_self
            End Get
        End Property

        Friend Overrides Function GetValueType(ByVal dtContext As calc.CDataType, ByVal CalcOrFieldDataType As ECalcOrFieldDataType) As calc.CDataType
            Return New calc.CDataType(calc.EDataType.none)
        End Function

        ''' <summary>
        ''' Writes the edit control name, then the uid, in the order the reading constructor
        ''' expects.
        ''' </summary>
        Friend Overrides Sub WriteToBw(ByVal bw As System.IO.BinaryWriter)
            MyBase.WriteToBw(bw)
            bw.Write(m_sEditControlName)
            bw.Write(m_uid)
        End Sub

        ''' <summary>
        ''' Reads the two fields in the same order WriteToBw writes them.
        ''' </summary>
        Sub New(ByVal store As Store.CStore, ByVal envLoadContext As calc.IEnv, ByVal etContext As Element.CElementType, ByVal br As BinaryReader)
            MyBase.New(store, envLoadContext, etContext, br)
            m_sEditControlName = br.ReadString
            m_uid = br.ReadInt64
        End Sub

        ''' <summary>
        ''' Expects a bespoke type manager to be registered for the context's element type; its
        ''' default bound edit control name becomes this column's control.
        ''' </summary>
        Sub New(ByVal store As Store.CStore, ByVal idObjDef As Int64, ByVal etcontext As IXTETO.Element.CElementType, ByVal idPropDef As Integer)
            MyBase.New(store, idObjDef, etcontext, idPropDef)
            m_uid = etcontext.m_uid
            Dim BespokeTypeManager As Store.CBespokeTypeManager = store.GetRegisteredBespokeTypeManager(etcontext.m_uid)
            gAssert(BespokeTypeManager IsNot Nothing, "")
            m_sEditControlName = BespokeTypeManager.GetDefaultBoundEditControlName
        End Sub


        ''' <summary>
        ''' Nothing when no manager is registered for m_uid, which the assert also flags.
        ''' </summary>
        Friend Overrides Function GetFormatter() As IXTETO.general.CFormatter
            Dim BespokeTypeManager As Store.CBespokeTypeManager = m_store.GetRegisteredBespokeTypeManager(m_uid)
            gAssert(BespokeTypeManager IsNot Nothing, "")
            If BespokeTypeManager IsNot Nothing Then Return BespokeTypeManager.GetFormatter(m_store)
            Return Nothing
        End Function

        ''' <summary>
        ''' The eiid itself is the value, so nothing is read from storage and the result is always
        ''' OK.
        ''' </summary>
        Friend Overrides Function GetBoundValue_try(ByVal eiid As IXTETO.Element.CEIID, ByRef valRet As Object, ByVal ua As calc.CUpdateArgs) As General.ETryOpenResult
            Dim tor As General.ETryOpenResult = General.ETryOpenResult.OK
            valRet = eiid
            Return tor
        End Function
    End Class

    ''' <summary>
    ''' Base for columns whose values are stored, not calculated. It has no references to make
    ''' absolute, and it routes every row through GetBoundValue_try.
    ''' </summary>
    Friend MustInherit Class CViewItem_Column_EV_Bound
        Inherits CViewItem_Column_EV

        '================================================
        '== It is intrinsic to the notion of boundEV ===
        '== that it is not calculated, therefore these =
        '== functions get the value from the database ==
        '================================================
        Friend MustOverride Function GetBoundValue_try(ByVal eiid As Element.CEIID, ByRef valRet As Object, ByVal ua As calc.CUpdateArgs) As General.ETryOpenResult
        Friend Overrides Sub AssureAbsoluteRefs(ByVal zCreatedImgs As System.Collections.ObjectModel.Collection(Of Element.CCreatedImg))
        End Sub
        ''' <summary>
        ''' Ignores bCycleIdRequiresResolution and always reads the stored value for the row's host
        ''' eiid.
        ''' </summary>
        Friend Overrides Function Resolve_try(ByVal re As CRow_Element, ByRef value As Object, bCycleIdRequiresResolution As Boolean, ByVal ua As calc.CUpdateArgs) As IXTETO.General.ETryOpenResult
            Return GetBoundValue_try(re.p_eiidRowHost, value, ua)
        End Function

        Sub New(ByVal store As Store.CStore, ByVal idObjDef As Int64, ByVal etcontext As Element.CElementType, ByVal idPropDef As Int32)
            MyBase.New(store, idObjDef, etcontext, idPropDef)
        End Sub
        Sub New(ByVal store As Store.CStore, ByVal envLoadContext As calc.IEnv, ByVal etContext As IXTETO.Element.CElementType, ByVal br As System.IO.BinaryReader)
            MyBase.New(store, envLoadContext, etContext, br)
        End Sub

    End Class


    ''' <summary>
    ''' Child column bound to a property that shows as a sub-table. It produces no cell value, and
    ''' it is drawn in the referenced type's colour.
    ''' </summary>
    Friend Class CViewItem_Column_EV_Bound_Child_Sublist
        Inherits CViewItem_Column_EV_Bound_Child

        Public Overrides ReadOnly Property p_sToolTipDescription() As String
            Get
                Return "Sub Table"
            End Get
        End Property

        Public Overrides ReadOnly Property p_sName() As String
            Get
                If m_pdBound IsNot Nothing Then Return m_pdBound.p_sName
                Return ""
            End Get
        End Property
        Friend Overrides ReadOnly Property p_pdBound() As calc.IPropDef
            Get
                Return m_pdBound
            End Get
        End Property
        ''' <summary>
        ''' Uses the bright back colour of the referenced element type, but only when the column is
        ''' hard-bound to a field definition that has a reference type; otherwise it uses
        ''' Color.Empty so the default colour applies.
        ''' </summary>
        Public Overrides ReadOnly Property p_color() As System.Drawing.Color
            Get
                If p_fdHardBound IsNot Nothing AndAlso p_fdHardBound.p_etRefType IsNot Nothing Then
                    Return p_fdHardBound.p_etRefType.p_colorBackBright
                Else
                    Return Drawing.Color.Empty
                End If
            End Get
        End Property
        Sub New(ByVal store As Store.CStore, ByVal idObjDef As Int64, ByVal etcontext As Element.CElementType, ByVal pd As calc.IPropDef)
            MyBase.New(store, idObjDef, etcontext, pd)
        End Sub


        Sub New(ByVal store As Store.CStore, ByVal envLoadContext As calc.IEnv, ByVal etContext As Element.CElementType, ByVal br As BinaryReader)
            MyBase.New(store, envLoadContext, etContext, br)
        End Sub

        ''' <summary>
        ''' valRet is not assigned, so the cell keeps whatever value the caller passed in.
        ''' </summary>
        Friend Overrides Function GetBoundValue_try(ByVal eiid As IXTETO.Element.CEIID, ByRef valRet As Object, ByVal ua As calc.CUpdateArgs) As General.ETryOpenResult
            Return General.ETryOpenResult.OK ' Sublists are not values (they come out as complete views)
        End Function


        ''' <summary>
        ''' Shows an implicit-link formatter that carries the property name, whatever the row's data
        ''' is.
        ''' </summary>
        Friend Overrides Function GetFormatter() As general.CFormatter
            Dim f As New UI_Clause.CFormatter_ImplicitLink
            f.p_sName = p_sName
            Return f
        End Function


        ''' <summary>
        ''' The sub-table has no scalar value type, whichever context or kind is asked for.
        ''' </summary>
        Friend Overrides Function GetValueType(ByVal dtContext As calc.CDataType, ByVal CalcOrFieldDataType As ECalcOrFieldDataType) As calc.CDataType
            Return New calc.CDataType(calc.EDataType.none)
        End Function


        Public Overrides ReadOnly Property p_ViewItemType() As EViewItemType
            Get
                Return EViewItemType.ev_bound_child_sublist
            End Get
        End Property

    End Class


    Friend Class CViewItem_SimpleCol
        'If you are ever joining a Tagalong Selector or a row heading to
        'a column, then you would use something like this to provide a column
        Inherits CViewItem

        ''' <summary>
        ''' Persisted after a fixed tag; it stays 0 when the tag is missing at load.
        ''' </summary>
        Friend m_iWidth As Int32

        Sub New(ByVal store As Store.CStore, ByVal odContext As calc.IObjDef)
            MyBase.New(store, odContext, 0)
        End Sub


        Friend Overrides Sub WriteToBw(ByVal bw As System.IO.BinaryWriter)
            MyBase.WriteToBw(bw)
            ' The tag lets the reader tell whether a width follows.
            bw.Write(18980001)
            bw.Write(m_iWidth)
        End Sub


        Sub New(ByVal store As Store.CStore, ByVal envLoadContext As calc.IEnv, ByVal etContext As IXTETO.Element.CElementType, ByVal br As System.IO.BinaryReader)
            MyBase.New(store, envLoadContext, etContext, br)
            ' An Int32 is always consumed here, and the width is read only when it equals the tag
            ' written by WriteToBw.
            Dim i As Int32 = br.ReadInt32
            If i = 18980001 Then
                m_iWidth = br.ReadInt32
            End If
        End Sub


        ''' <summary>
        ''' The column holds no references that could need making absolute.
        ''' </summary>
        Friend Overrides Sub AssureAbsoluteRefs(ByVal zCreatedImgs As System.Collections.ObjectModel.Collection(Of Element.CCreatedImg))
            'No references
        End Sub

        Public Overrides ReadOnly Property p_ViewItemType() As EViewItemType
            Get
                Return EViewItemType.Table_SimpleCol
            End Get
        End Property
    End Class

    '-----------------------------------------------------
    '---- CViewItem_Column_EV_Bound_Child -----------------------
    '-----------------------------------------------------
    Friend Class CViewItem_Column_EV_Bound_Child
        Inherits CViewItem_Column_EV_Bound
        Implements ISubListSupplier, ITableTermSupplier

        'NOTE: This can be extensible calculation propDef and therefore updated
        Friend m_pdBound As calc.IPropDef
        ''' <summary>
        ''' Only object and aggregate-reference properties need refreshing on recalculation; without
        ''' a bound property the answer is False.
        ''' </summary>
        Public Overrides ReadOnly Property p_bNeedsUpdatingOnRecalc() As Boolean
            Get
                Return m_pdBound IsNot Nothing AndAlso (m_pdBound.p_dt = calc.EDataType.Obj Or m_pdBound.p_dt = calc.EDataType.AggReference)
            End Get
        End Property
        Public Overrides ReadOnly Property p_sName() As String
            Get
                If m_pdBound IsNot Nothing Then Return m_pdBound.p_sName
                Return ""
            End Get
        End Property
        ''' <summary>
        ''' Returns the bound property only when IsType reports it as a calculation property
        ''' definition; p_termTable and GetHostObject depend on this.
        ''' </summary>
        Public ReadOnly Property p_cpdBound() As Element.CCalculationPropertyDef
            Get
                If m_pdBound IsNot Nothing AndAlso IsType(m_pdBound, GetType(Element.CCalculationPropertyDef)) Then Return m_pdBound
                Return Nothing
            End Get
        End Property
        ''' <summary>
        ''' The row's host eiid is returned only for calculation-backed properties, paired with
        ''' p_termTable being set. Plain fields give Nothing.
        ''' </summary>
        Public Function GetHostObject(ByVal re As CRow_Element) As calc.IObj Implements ITableTermSupplier.GetHostObject
            'fields get the host element
            If p_cpdBound IsNot Nothing Then Return re.p_eiidRowHost
            Return Nothing
        End Function
        Public ReadOnly Property p_termTable() As calc.CTerm Implements ITableTermSupplier.p_termTable
            Get
                ' Nothing unless the bound property is a calculation property definition.
                Return p_cpdBound?.p_term
            End Get
        End Property
        ''' <summary>
        ''' Reads the hint straight from the bound property, so a bound property is required here.
        ''' </summary>
        Public Overrides ReadOnly Property p_sHint() As String
            Get
                Return m_pdBound.p_sHint
            End Get
        End Property
        ''' <summary>
        ''' Only collection-typed properties (ObjCollection or CompRefCol) supply a sub-list; every
        ''' other type gives Nothing.
        ''' </summary>
        Public ReadOnly Property p_pdSubList() As calc.IPropDef Implements ISubListSupplier.p_pdSubList
            Get
                If m_pdBound IsNot Nothing AndAlso (m_pdBound.p_dt = calc.EDataType.ObjCollection Or m_pdBound.p_dt = calc.EDataType.CompRefCol) Then
                    Return m_pdBound
                Else
                    Return Nothing
                End If
            End Get
        End Property
        Public Overrides ReadOnly Property p_sToolTipDescription() As String
            Get
                Return "Column"
            End Get
        End Property
        ''' <summary>
        ''' Tests the RecalcType bit of the bound property's flags; a bound property is required.
        ''' </summary>
        Public Overrides ReadOnly Property p_bIsRecalcType() As Boolean
            Get
                Return (m_pdBound.p_Flags And calc.EPropDefFlags.RecalcType) <> 0
            End Get
        End Property

        Friend Overrides ReadOnly Property p_pdBound() As calc.IPropDef
            Get
                Return m_pdBound
            End Get
        End Property
        ''' <summary>
        ''' An exact type comparison, so only CFieldDef itself qualifies and not a subclass. This
        ''' differs from the IsType test in p_cpdBound.
        ''' </summary>
        Public Overrides ReadOnly Property p_fdHardBound() As Element.CFieldDef 'Sublists have presentation propname so can't make this p_fdBound
            Get
                If m_pdBound IsNot Nothing AndAlso m_pdBound.GetType Is GetType(Element.CFieldDef) Then Return m_pdBound
                Return Nothing
            End Get
        End Property
        Public Overrides ReadOnly Property p_sTypedFormat() As String
            Get
                If m_pdBound IsNot Nothing Then Return m_pdBound.p_sTypedFormat
                Return ""
            End Get
        End Property

        ''' <summary>
        ''' Unbound columns and the element type index field give Nothing, so they offer no property
        ''' editor. Otherwise storage properties are built with the markers used in the parent
        ''' group.
        ''' </summary>
        Public Overrides Function GetVip(ByVal env As calc.IEnv, ByVal ceParent As CColumn_Element, ByVal SubstiutionHandler As UI_IntegralDd.mod_IntegralDD.PrepareForFieldSubstitution) As UI_IntegralDd.CViewItemProperties
            If m_pdBound IsNot Nothing AndAlso m_pdBound.p_id <> Element.modElement.k_fid_ElementType_Index Then
                Dim Used As Collection = ceParent.m_egParent.MakeListOfUsedMarkers(p_sName)
                Return New UI_IntegralDd.CViewItemProperties_Storage(m_store, env, ceParent.m_egParent.m_ObjDef_RowContext.p_etHost, ceParent.m_egParent.m_ObjDef_RowContext, Used, m_pdBound, UI_IntegralDd.EVisibleAs.Column, SubstiutionHandler)
            End If
            Return Nothing
        End Function

        Public Overrides ReadOnly Property p_PropertyType() As UI_IntegralDd.EPropertyType
            Get
                Dim PropertyType As UI_IntegralDd.EPropertyType = UI_IntegralDd.EPropertyType.FieldDef
                Return PropertyType
            End Get
        End Property

        Public Overrides ReadOnly Property p_pdHardBound() As calc.IPropDef
            Get
                Return m_pdBound
            End Get
        End Property

        ''' <summary>
        ''' Looks up the bound property's field on the host element by id; an empty host gives
        ''' Nothing.
        ''' </summary>
        Friend Overrides Function GetHostFieldFromHostEiid(ByVal eiidHost As Element.CEIID) As Element.CField
            If eiidHost.p_bIsOccupied Then Return eiidHost.p_e.p_field(m_pdBound.p_id)
            Return Nothing
        End Function

        ''' <summary>
        ''' The bound property's full data type, or none when unbound.
        ''' </summary>
        Friend Overrides Function GetItemValueDataType() As calc.CDataType
            If m_pdBound IsNot Nothing Then Return m_pdBound.MakeDataType
            Return New calc.CDataType(calc.EDataType.none)
        End Function

        ''' <summary>
        ''' Valid only when the base is valid and a bound property exists that is itself valid.
        ''' </summary>
        Friend Overrides Function p_bIsVallid() As Boolean
            Return MyBase.p_bIsVallid AndAlso (m_pdBound IsNot Nothing AndAlso m_pdBound.p_bIsVallid)
        End Function

        Public Overrides ReadOnly Property p_FormatType() As EFormatType
            Get
                If m_pdBound IsNot Nothing Then Return DataTypeToFormatType(m_pdBound.p_dt)
                Return EFormatType.None
            End Get
        End Property

        ''' <summary>
        ''' Numeric means castable to Float; a missing data type is treated as none, which then
        ''' decides the cast test.
        ''' </summary>
        Friend Overrides Function CanReturnNumericValue() As Boolean
            Dim dt As calc.CDataType = m_pdBound.MakeDataType
            If dt Is Nothing Then dt = New calc.CDataType(calc.EDataType.none)
            Return dt.CanBeCastToAnyOf(New calc.CDataType(calc.EDataType.Float))
        End Function

        ''' <summary>
        ''' Builds the edit control from the bound property and its format. A returned control must
        ''' be a UI_Page.CMargined, because DirectCast throws otherwise; it gets no border inside
        ''' the column.
        ''' </summary>
        Friend Overrides Function MakeBindableEditControl(ByVal env As calc.IEnv, ByVal etHost As Element.CElementType, ByVal bs As System.Windows.Forms.BorderStyle) As GenericUI.CEditControl_BoundRef
            Dim c As GenericUI.CEditControl_BoundRef = GenericUI.modGenericUI.MakeBindableEditControl(m_store, env, m_pdBound, m_pdBound.p_sTypedFormat, bs, GenericUI.EEditContext.Col, "")
            If c IsNot Nothing Then DirectCast(c, UI_Page.CMargined).p_BorderStyle = System.Windows.Forms.BorderStyle.None
            Return c
        End Function

        Public Overrides ReadOnly Property p_ViewItemType() As EViewItemType
            Get
                Return EViewItemType.ev_bound_child
            End Get
        End Property

        ''' <summary>
        ''' Replaces the bound property; the constructor from a property definition uses this too.
        ''' </summary>
        Friend Sub SetFieldDef(ByVal pd As calc.IPropDef)
            m_pdBound = pd
        End Sub
        ''' <summary>
        ''' Calc gives the property's full data type. Field gives the non-calculated type of the
        ''' underlying field definition when PropDefToFieldDef finds one, and otherwise falls back
        ''' to the property's type. Any other choice stops and returns Nothing.
        ''' </summary>
        Friend Overrides Function GetValueType(ByVal dtContext As calc.CDataType, ByVal CalcOrFieldDataType As ECalcOrFieldDataType) As calc.CDataType
            Select Case CalcOrFieldDataType
                Case ECalcOrFieldDataType.Calc
                    Return m_pdBound.MakeDataType
                Case ECalcOrFieldDataType.Field
                    Dim fd As Element.CFieldDef = Element.modElement.PropDefToFieldDef(m_pdBound)
                    If fd IsNot Nothing Then Return fd.MakeNonCalcDataType
                    Return m_pdBound.MakeDataType
                Case Else
                    gStop()
                    Return Nothing
            End Select
        End Function


        ''' <summary>
        ''' pd must not be Nothing, because its id is passed to the base before it is stored.
        ''' </summary>
        Sub New(ByVal store As Store.CStore, ByVal idObjDef As Int64, ByVal etcontext As Element.CElementType, ByVal pd As calc.IPropDef)
            MyBase.New(store, idObjDef, etcontext, pd.p_id)
            SetFieldDef(pd)
        End Sub


        ''' <summary>
        ''' Reads a presence flag, then the property id. When etContext is Nothing the id is still
        ''' consumed, so the stream stays aligned, but m_pdBound stays Nothing.
        ''' </summary>
        Sub New(ByVal store As Store.CStore, ByVal envLoadContext As calc.IEnv, ByVal etContext As Element.CElementType, ByVal br As BinaryReader)
            MyBase.New(store, envLoadContext, etContext, br)
            Dim b As Boolean = br.ReadBoolean
            If b Then
                Dim id As Int32 = br.ReadInt32
                If etContext IsNot Nothing Then
                    m_pdBound = etContext.p_Prop(id)
                End If
            Else
                m_pdBound = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Writes the presence flag and, if bound, the property id, matching the reading
        ''' constructor.
        ''' </summary>
        Friend Overrides Sub WriteToBw(ByVal bw As BinaryWriter)
            MyBase.WriteToBw(bw)
            If m_pdBound Is Nothing Then
                bw.Write(False)
            Else
                bw.Write(True)
                bw.Write(m_pdBound.p_id)
            End If
        End Sub

        ''' <summary>
        ''' Formats by the field's stored type, not the calculated one, with no environment and with
        ''' the bound property's typed format.
        ''' </summary>
        Friend Overrides Function GetFormatter() As general.CFormatter
            Dim dt As calc.CDataType = GetValueType(Nothing, ECalcOrFieldDataType.Field)
            GetFormatter = MyBase.GetFormatter(dt, Nothing, m_pdBound.p_sTypedFormat)
        End Function

        ''' <summary>
        ''' Cells are editable unless the property is flagged OnlyRead or is a collection. For
        ''' example, a CompRefCol property with a formatter gives OnlyRead. Without a formatter the
        ''' column shows a fixed "-" and is read-only.
        ''' </summary>
        Friend Overrides Function GetColDesc() As Datagrid.CColDesc

            Dim f As general.CFormatter = GetFormatter()
            If f IsNot Nothing Then
                Dim eOptions As Datagrid.EEditOptions = Datagrid.EEditOptions.ReadWrite
                If (m_pdBound.p_Flags And calc.EPropDefFlags.OnlyRead) <> 0 Or m_pdBound.p_dt = calc.EDataType.CompRefCol _
                    Or m_pdBound.p_dt = calc.EDataType.ObjCollection Then eOptions = Datagrid.EEditOptions.OnlyRead
                Return New Datagrid.CColDesc(eOptions, f)
            End If
            Return New Datagrid.CColDesc(Datagrid.EEditOptions.OnlyRead, New CFormatter_FixedString("-"))
        End Function

        Private Function GetFieldProps() As GenericUI.ViewManagement.WProps_BoundField
            If m_EPContainer IsNot Nothing Then Return m_EPContainer.GetPropertiesParagraph("Field")
            Return Nothing
        End Function

        ''' <summary>
        ''' Loads the host eiid without caching older siblings. Load failures are returned with
        ''' valRet untouched, and an empty host gives Nothing. Without a bound property the eiid
        ''' itself becomes the value, as in the whole-row column.
        ''' </summary>
        Friend Overrides Function GetBoundValue_try(ByVal eiid As Element.CEIID, ByRef valRet As Object, ByVal ua As calc.CUpdateArgs) As General.ETryOpenResult
            Dim tor As General.ETryOpenResult = General.ETryOpenResult.OK

            If m_pdBound IsNot Nothing Then
                tor = eiid.EnsureLoaded_try(IXTETO.Storage.ECacheOlderSiblngs.No, Nothing, Nothing)
                If tor = General.ETryOpenResult.OK Then
                    gAssert(eiid.p_bIsvallid, "")
                    If eiid.p_bIsOccupied Then
                        tor = eiid.GetObjPropertyValue_try_ornot(m_pdBound.p_id, ua, valRet)
                    Else
                        valRet = Nothing
                    End If
                End If
            Else
                'Return eiid if no field CM-1682
                valRet = eiid
            End If
            Return tor
        End Function

        ''' <summary>
        ''' Marker of the bound property, or an empty string when unbound.
        ''' </summary>
        Public Overrides ReadOnly Property p_sMarker() As String
            Get
                If m_pdBound IsNot Nothing Then Return m_pdBound.p_sMarker
                Return ""
            End Get
        End Property
        ''' <summary>
        ''' Same ObjList and "A" test as in the calculated column, except that it searches the whole
        ''' typed string with the type prefix included.
        ''' </summary>
        Public ReadOnly Property p_bAddBack() As Boolean Implements ITableTermSupplier.p_bAddBack
            Get
                Return (FormatString_ToType(p_sTypedFormat, "") = EFormatType.ObjList AndAlso p_sTypedFormat.Contains("A"))
            End Get
        End Property

    End Class
End Namespace
