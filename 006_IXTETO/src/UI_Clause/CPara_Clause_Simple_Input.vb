' A paragraph clause holding a field the user fills in, whose kind (text, int, float, date,
' duration, boolean, enum or object reference) comes from a CInputDesc. SetupInputControl builds a
' matching edit control, usually through a formatter. The control's EditFinsihed events validate
' input with that formatter, cache the parsed value in m_objValue and start a recalculation of the
' store; calculations then read m_objValue through GetPropertyValue_try. The last entered value is
' kept per view item in the application settings as a one-letter type prefix plus text and is
' restored when the clause gets its page parent. A value restored before the control exists waits
' in m_objWaitingEditValue until SetupInputControl applies it.
Imports IXTETO.general.modGeneral
Imports IXTETO.Store
Imports IXTETO.calc
Imports IXTETO.Element
Imports IXTETO.UI_General.modControl
Imports System.ComponentModel
Imports IXTETO.UI_Format.modFormat
Imports IXTETO.UI_General


Namespace UI_Clause
Friend Class CPara_Clause_Simple_Input
    Inherits CPara_Clause_Simple


    ''' <summary>
    ''' Declared WithEvents so the EditFinsihed handler follows each control that SetupInputControl
    ''' assigns.
    ''' </summary>
    Friend WithEvents m_EditControl As IMyControl
    Friend m_InputDesc As CInputDesc
    ''' <summary>
    ''' Only GetSimpleInputControl sets this, so Ref, Enum and Text controls run without a
    ''' formatter; a type change in UpdateProperties_val clears it.
    ''' </summary>
    Private m_formatter As general.CFormatter
    ''' <summary>
    ''' Parsed value of the last edit, which is what calculations read; it is Nothing until the
    ''' first edit or restore.
    ''' </summary>
    Private m_objValue As Object
    ''' <summary>
    ''' Restored value held until an edit control exists; applied once and then cleared in
    ''' SetupInputControl.
    ''' </summary>
    Private m_objWaitingEditValue As Object


    ''' <summary>
    ''' Same translate-draw-restore pattern as the other clauses; m_EditControl must have been built
    ''' before rendering.
    ''' </summary>
    Friend Overrides Sub Rennder(ByVal g As System.Drawing.Graphics, ByVal offset As general.EOffset)
        MyBase.Rennder(g, offset)

        If offset = general.EOffset.Location Then
            g.TranslateTransform(Me.Location.X, Me.Location.Y, Drawing2D.MatrixOrder.Prepend)
        End If

        Me.RenderNameAndHint(g, general.EOffset.None)
        Me.m_EditControl.Rennder(g, general.EOffset.Location)

        If offset = general.EOffset.Location Then
            g.TranslateTransform(-Me.Location.X, -Me.Location.Y, Drawing2D.MatrixOrder.Prepend)
        End If

    End Sub

    ''' <summary>
    ''' The edit control's check text is added under the Attributes bit, and only when the base
    ''' produced a check state.
    ''' </summary>
    Friend Overrides Function MakeCheckState(ByVal PageStateBit As UI_Page.EPageStateBit) As TestScript.CCheckState
        MakeCheckState = MyBase.MakeCheckState(PageStateBit)

        If Not MakeCheckState Is Nothing Then
            MakeCheckState.AddSubState(Me.m_EditControl.p_sCheckStateText, UI_Page.EPageStateBit.Attributes)
        End If

    End Function

    ''' <summary>
    ''' Input fields are not bound to a host, so there is nothing to release.
    ''' </summary>
    Public Overrides Sub ClearHost()

    End Sub


    Friend Overrides Function MakeViewItem() As CViewItem_Clause
        ' PURPOSE: view item is user speciied string

        Return New CViewItem_Clause_Simple_Input(Me.m_store, Me, Me.p_etContexxt, Me.p_idPropDef)

    End Function

    ''' <summary>
    ''' Adopts the new descriptor and its marker and hint. The control is rebuilt, losing formatter
    ''' and cached value, when the input type changes, when a Ref points to another element type, or
    ''' when an Enum uses another enum. Otherwise only a changed typed format is pushed to the
    ''' formatter and control; for example, an Int field whose format changes keeps its value and is
    ''' shown again in the new format. The existing descriptor must not be Nothing.
    ''' </summary>
    Public Overrides Function UpdateProperties_val(ByVal vip As UI_IntegralDd.CViewItemProperties) As general.EOpenResult

        Dim refInputDesc As CInputDesc

        refInputDesc = vip.p_InputDesc
        If Not refInputDesc Is Nothing Then

            Dim InputDescExisting As CInputDesc
            Dim bTypeChanged As Boolean

            InputDescExisting = Me.m_InputDesc
            Me.SetNameAndHint(refInputDesc.m_sMarker, refInputDesc.m_sHint)
            Me.m_InputDesc = refInputDesc

            bTypeChanged = False
            If InputDescExisting.m_type <> Me.m_InputDesc.m_type Then
                '.   different types, update
                bTypeChanged = True
            Else
                Select Case InputDescExisting.m_type
                    Case EInputControlType.Ref
                        '.   if ref and different object, update
                        bTypeChanged = (InputDescExisting.m_uidEtRef <> Me.m_InputDesc.m_uidEtRef)
                    Case EInputControlType.Enum
                        '.   if enum and different enum, update
                        bTypeChanged = (InputDescExisting.p_uidEnum <> Me.m_InputDesc.p_uidEnum)
                End Select
            End If

            If bTypeChanged Then
                Me.m_formatter = Nothing
                Me.m_objValue = Nothing

                Me.SetupInputControl()
            Else
                '.   type not changed
                If InputDescExisting.m_sTypedFormat <> refInputDesc.m_sTypedFormat Then
                    ' The formatter gets the new format before ReapplyFormatToEditControl, so the
                    ' cached value is redisplayed with it.
                    If Not Me.m_formatter Is Nothing Then
                        Me.m_formatter.p_sTypedFormat = refInputDesc.m_sTypedFormat
                        ReapplyFormatToEditControl()
                    End If
                    If Not Me.m_EditControl Is Nothing Then
                        Me.m_EditControl.p_sTypedFormat = refInputDesc.m_sTypedFormat

                    End If
                End If
            End If

        End If

        Return general.EOpenResult.OK

    End Function

    Public Overrides ReadOnly Property p_sTypedFormat() As String
        Get
            If Me.m_InputDesc Is Nothing Then
                Return ""
            Else
                Return Me.m_InputDesc.m_sTypedFormat
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property p_imgindIcon() As Int32
        Get
            Return EImageIndex.Field
        End Get
    End Property

    Public ReadOnly Property p_InputType() As EInputControlType
        Get
            If Me.m_InputDesc Is Nothing Then
                Return EInputControlType.None
            Else
                Return Me.m_InputDesc.m_type
            End If
        End Get
    End Property

    Public ReadOnly Property p_DataType() As calc.EDataType
        Get
            Return InputTypeToDataType(Me.p_InputType)
        End Get
    End Property


    ''' <summary>
    ''' Shared mapping from input kind to calculation data type, for example Date to D8 and Ref to
    ''' AggReference; an unknown kind calls gStop and yields none.
    ''' </summary>
    Public Overloads Shared Function InputTypeToDataType(ByVal type As EInputControlType) As calc.EDataType
        '.   integer/float/string/datetime

        Select Case type
            Case EInputControlType.Boolean
                Return calc.EDataType.Bool

            Case EInputControlType.Date
                Return calc.EDataType.D8
            Case EInputControlType.Duration
                Return calc.EDataType.Duration
            Case EInputControlType.Enum
                Return calc.EDataType.Enumeration
            Case EInputControlType.Float
                Return calc.EDataType.Float
            Case EInputControlType.Int
                Return calc.EDataType.Int
            Case EInputControlType.Ref
                Return calc.EDataType.AggReference
            Case EInputControlType.Text
                Return calc.EDataType.Str
            Case EInputControlType.None
                Return calc.EDataType.none

            Case Else
                gStop()
                Return calc.EDataType.none

        End Select

    End Function

    ''' <summary>
    ''' Enum and Ref carry the uid of the enum or referenced element type along with the data type;
    ''' None or an unknown kind gives Nothing. Requires m_InputDesc to be set.
    ''' </summary>
    Public Overrides Function MakeDataType() As calc.CDataType
        Select Case Me.m_InputDesc.m_type
            Case EInputControlType.Boolean, EInputControlType.Date, EInputControlType.Duration, EInputControlType.Float, EInputControlType.Int, EInputControlType.Text
                Return New CDataType(Me.p_DataType)
            Case EInputControlType.Enum
                Return New CDataType(EDataType.Enumeration, Me.m_InputDesc.p_uidEnum)
            Case EInputControlType.Ref
                Return New CDataType(EDataType.AggReference, Me.m_InputDesc.m_uidEtRef)
            Case Else
                Return Nothing
        End Select

    End Function

    Public Overrides ReadOnly Property p_dt() As calc.EDataType
        Get
            Return Me.p_DataType
        End Get
    End Property

    ''' <summary>
    ''' The referenced object definition is looked up in the data dictionary by the descriptor's
    ''' element type uid.
    ''' </summary>
    Public Overrides ReadOnly Property p_RefObjDef() As calc.IObjDef
        Get
            If Me.p_InputType = EInputControlType.Ref Then
                Return Me.m_store.p_dd.GetElementType(Me.m_InputDesc.m_uidEtRef)
            Else
                Return Nothing
            End If
        End Get

    End Property

    Public Overrides ReadOnly Property p_type() As calc.EPropType
        Get
            Select Case Me.p_InputType
                Case EInputControlType.Ref
                    Return EPropType.ObjRef
                Case Else
                    Return EPropType.Simple
            End Select
        End Get

    End Property

    ''' <summary>
    ''' Always OK; before any edit or restore the value is Nothing.
    ''' </summary>
    Public Overrides Function GetPropertyValue_try(ByRef value As Object, ByVal ua As calc.CUpdateArgs) As general.ETryOpenResult
        value = Me.m_objValue

        Return general.ETryOpenResult.OK
    End Function


    ''' <summary>
    ''' Settings key; stays empty until Event_PageParentSet can build it, and while empty PutSetting
    ''' writes nothing.
    ''' </summary>
    Private m_sRegKey_Setting As String = ""
    ''' <summary>
    ''' Encodes the control's value as a type letter plus text; an Int field holding 42 gives "i42".
    ''' A Boolean goes through the formatter and gives, for instance, "bTrue", or an empty string
    ''' without a formatter. A Ref stores its type-rec-id only for an occupied element. Enum is not
    ''' encoded and yields an empty string.
    ''' </summary>
    Public Function MakeSetting() As String
        'each line is a type with one letter
        '   remeber the last entry value in registry
        '   each control on the form

        MakeSetting = ""
        Select Case Me.m_InputDesc.m_type
            Case EInputControlType.Float
                MakeSetting = "f" & Me.m_EditControl.p_Value.ToString
            Case EInputControlType.Int
                MakeSetting = "i" & Me.m_EditControl.p_Value.ToString
            Case EInputControlType.Text
                MakeSetting = "t" & Me.m_EditControl.p_Value.ToString
            Case EInputControlType.Date
                MakeSetting = "d" & Me.m_EditControl.p_Value.ToString
            Case EInputControlType.Duration
                MakeSetting = "u" & Me.m_EditControl.p_Value.ToString
            Case EInputControlType.Boolean
                If Not Me.m_formatter Is Nothing Then
                    MakeSetting = "b" & Me.m_formatter.GetObjectFromEditValue_fe(Me.m_EditControl.p_Value, general.EErrorResponse.SupplyDefault).ToString
                End If
            Case EInputControlType.Ref
                Dim obj As Object
                obj = Me.m_EditControl.p_Value
                If IsType(obj, GetType(CEIID)) Then
                    Dim eiid As CEIID

                    eiid = obj
                    If IsEiidOccupied(eiid) Then
                        MakeSetting = "r" & eiid.p_sTypeRecId
                    End If
                End If
        End Select

    End Function

    ''' <summary>
    ''' Writes only when the key exists and the control holds a value, under the application name
    ''' and section "PipeSub".
    ''' </summary>
    Public Sub PutSetting()
        If Me.m_sRegKey_Setting <> "" Then
            If Not Me.m_EditControl.p_Value Is Nothing Then
                Dim sSetting As String

                sSetting = MakeSetting()

                SaveSetting(GenericUI.[Global].g_sAppName, "PipeSub", Me.m_sRegKey_Setting, sSetting)

            End If
        End If
    End Sub

    ''' <summary>
    ''' Key parts are joined with dots: database identifier, context element type uid, view id and
    ''' label; identifier X, type 12, view 3 and label Amount give "X.12.3.Amount".
    ''' </summary>
    Public Function MakeViewItemRegKey() As String
        Return Me.m_store.p_db.p_sIdentifier & "." & Me.p_ppe_Parent.m_etContext.m_uid.ToString & "." & Me.p_ppe_Parent.p_idView.ToString & "." & Me.p_sLabel
    End Function

    ''' <summary>
    ''' A setting needs a type letter and at least one character. The letter must match the current
    ''' input type, so a value saved while the field had another type is ignored. Scalar values go
    ''' to the control as strings. A Boolean is true when its text is "true" in any case. A Ref must
    ''' resolve to an occupied element of the referenced element type.
    ''' </summary>
    Public Sub SetSetting(ByVal sSetting As String)
        If sSetting.Length < 2 Then Exit Sub

        Dim val As Object
        Dim sObj As String

        val = Nothing
        sObj = sSetting.Substring(1)

        Select Case sSetting(0)
            Case "f"
                If Me.m_InputDesc.m_type = EInputControlType.Float Then
                    val = sObj
                End If
            Case "i"
                If Me.m_InputDesc.m_type = EInputControlType.Int Then
                    val = sObj
                End If
            Case "t"
                If Me.m_InputDesc.m_type = EInputControlType.Text Then
                    val = sObj
                End If
            Case "d"
                If Me.m_InputDesc.m_type = EInputControlType.Date Then
                    val = sObj
                End If
            Case "u"
                If Me.m_InputDesc.m_type = EInputControlType.Duration Then
                    val = sObj
                End If
            Case "b"
                If Me.m_InputDesc.m_type = EInputControlType.Boolean Then
                    If Not Me.m_formatter Is Nothing Then
                        Me.m_formatter.GetEditValueFromObject(sObj.ToLower = "true", val)
                    End If
                End If
            Case "r"
                If Me.m_InputDesc.m_type = EInputControlType.Ref Then
                    Dim eiid As CEIID

                    eiid = CEIID.GetEiidFromTupeRecIdString(Me.p_db, sObj)
                    If IsEiidOccupied(eiid) AndAlso eiid.p_et.m_uid = Me.m_InputDesc.m_uidEtRef Then
                        val = eiid
                    End If
                End If
        End Select

        ' Applied now if the control exists, otherwise parked until SetupInputControl runs.
        If Not val Is Nothing Then
            If Not Me.m_EditControl Is Nothing Then
                SetEditControlValue(val)
            Else
                Me.m_objWaitingEditValue = val
            End If
        End If

    End Sub

    ''' <summary>
    ''' Caching right after setting keeps m_objValue in step with what the control shows; does
    ''' nothing without a control.
    ''' </summary>
    Public Sub SetEditControlValue(ByVal objValue As Object)
        If Not Me.m_EditControl Is Nothing Then

            Me.m_EditControl.SetValue(objValue)
            CacheEditValue()

        End If


    End Sub

    ''' <summary>
    ''' The control is built first, so a restored setting normally goes straight into it. The
    ''' settings key needs a non-zero id, a parent with a view id other than -1 and a context
    ''' element type.
    ''' </summary>
    Public Overrides Sub Event_PageParentSet()
        SetupInputControl()

        If (Me.p_id <> 0 And Not Me.p_ppe_Parent Is Nothing) AndAlso (Me.p_ppe_Parent.p_idView <> -1 And Not Me.p_ppe_Parent.m_etContext Is Nothing) Then
            Me.m_sRegKey_Setting = Me.MakeViewItemRegKey
            Dim sSetting As String

            sSetting = GetSetting(GenericUI.[Global].g_sAppName, "PipeSub", Me.m_sRegKey_Setting, "")
            SetSetting(sSetting)
        End If
    End Sub

    Friend Overrides ReadOnly Property p_PropDefRepresemtation() As calc.IPropDef
        Get
            Return Me
        End Get
    End Property

    Friend Overrides Function DoSetHost_Try(ByVal ua As CUpdateArgs, ByVal SetHostMode As GenericUI.ESetHostMode) As general.ETryOpenResult
        '.   derived parent, fields are not bound to eiids
        Dim ret As general.ETryOpenResult


        ret = general.ETryOpenResult.OK
        ' Only edit controls that implement IBindableContext get the parent's host as context and
        ' an update; for the rest the result is OK.
        If IsInterface(m_EditControl, GetType(IBindableContext)) Then
            CType(Me.m_EditControl, IBindableContext).SetContext_Ready(Me.p_eiidHost)
            ret = Me.m_EditControl.Update_try(ua)
        End If

        Return ret

    End Function

    ''' <summary>
    ''' The edit control is updated first; a failure there skips the base update and is returned.
    ''' </summary>
    Public Overrides Function Update_try(ByVal ua As CUpdateArgs) As general.ETryOpenResult
        Dim ret As general.ETryOpenResult


        ret = general.ETryOpenResult.OK
        If Not Me.m_EditControl Is Nothing Then
            ret = Me.m_EditControl.Update_try(ua)
        End If
        If ret = general.ETryOpenResult.OK Then
            ret = MyBase.Update_try(ua)
        End If

        Return ret
    End Function

    Friend Overrides Sub Event_HostHasBeenSet_base()
        MyBase.Event_HostHasBeenSet_base()

    End Sub

    ''' <summary>
    ''' The edit control is not built here: SetupInputControl needs the page parent's environment
    ''' and context type, so it runs from Event_PageParentSet.
    ''' </summary>
    Public Sub New(ByVal store As CStore, ByVal InputDesc As CInputDesc, ByVal idPropDef As Int32, ByVal DisplayStyle As EDisplayStyle)
        MyBase.New(store, idPropDef, DisplayStyle)

        SetNameAndHint(InputDesc.m_sMarker, InputDesc.m_sHint)

        Me.m_InputDesc = InputDesc
        Me.ForeColor = System.Drawing.Color.Black
    End Sub

    ''' <summary>
    ''' Replaces m_formatter as a side effect; Nothing comes back when no formatter exists for the
    ''' data type.
    ''' </summary>
    Public Function GetSimpleInputControl(ByVal dt As EDataType, ByVal sTypedFormat As String) As IMyControl

        Me.m_formatter = UI_Format.modFormat.GetSimpleInputFormatterFromDataType(New CDataType(dt), sTypedFormat)

        If Not Me.m_formatter Is Nothing Then
            Return Me.m_formatter.GetEmptyEditControl(general.EAccessMode.AccessReadWrite)
        Else
            Return Nothing
        End If

    End Function


    ''' <summary>
    ''' Builds the control for the current input kind; a Ref control needs p_ppe_Parent to be set.
    ''' For None no control is built. The ends push any waiting value and the cached value, in the
    ''' current format, into the new control.
    ''' </summary>
    Public Sub SetupInputControl()
        Dim control As IMyControl = Nothing
        Dim fontsize As general.EFormatterSize = general.EFormatterSize.SingleLine

        Select Case Me.m_InputDesc.m_type
            Case EInputControlType.Ref
                control = New UI_Ref.CEditControl_Bindable_DropDownRef_Input(Me.m_store, Me.p_ppe_Parent.p_env, BorderStyle.None, Me.m_InputDesc.m_sTypedFormat, Me.p_ppe_Parent.m_etContext, Me.m_InputDesc.m_uidEtRef)
            Case EInputControlType.Boolean
                control = Me.GetSimpleInputControl(EDataType.Bool, Me.m_InputDesc.m_sTypedFormat)
            Case EInputControlType.Date
                control = Me.GetSimpleInputControl(EDataType.D8, Me.m_InputDesc.m_sTypedFormat)
            Case EInputControlType.Duration
                control = Me.GetSimpleInputControl(EDataType.Duration, Me.m_InputDesc.m_sTypedFormat)
            Case EInputControlType.Enum
                Dim etd As CEnumTypeDef

                etd = Me.m_store.p_dd(Me.m_InputDesc.p_uidEnum)
                control = New CComboBox_enum_input(etd)
            Case EInputControlType.Float
                control = Me.GetSimpleInputControl(EDataType.Float, Me.m_InputDesc.m_sTypedFormat)
            Case EInputControlType.Int
                control = Me.GetSimpleInputControl(EDataType.Int, Me.m_InputDesc.m_sTypedFormat)
            Case EInputControlType.Text
                control = New CTextBox(BorderStyle.None)
        End Select

        Me.m_EditControl = control
        If Not Me.m_EditControl Is Nothing Then
            If IsInterface(m_EditControl, GetType(IBindableContext)) Then
                CType(Me.m_EditControl, IBindableContext).SetContext_Ready(Me.p_eiidHost)
            End If

            If Not Me.m_objWaitingEditValue Is Nothing Then
                Me.SetEditControlValue(Me.m_objWaitingEditValue)
                Me.m_objWaitingEditValue = Nothing
            End If
        End If

        Me.SetUpSimpleControl(control, fontsize)
        ReapplyFormatToEditControl()

    End Sub


    Public Overrides ReadOnly Property p_bmiIcon() As Int32
        Get
            Return modMDIwin.EImageIndex.Field
        End Get
    End Property

    Friend Overrides ReadOnly Property p_ParaClauseType() As EParaClause_Type
        Get
            Return EParaClause_Type.Input
        End Get
    End Property

    Public Overrides Function GetVip(ByVal env As calc.IEnv) As UI_IntegralDd.CViewItemProperties
        ' The list of markers already used in the parent is passed along with the current marker,
        ' hint, format and descriptor.
        Return New UI_IntegralDd.CViewItemProperties_View(m_store, env, p_etContexxt, p_ppe_Parent, p_ppe_Parent.MakeListOfUsedMarkers(p_sPropertyMarker), p_sPropertyMarker, p_sHint, p_sTypedFormat, m_InputDesc, UI_IntegralDd.EVisibleAs.Paragraph)
    End Function

    Public Overrides ReadOnly Property p_PropertyType() As UI_IntegralDd.EPropertyType
        Get
            Return UI_IntegralDd.EPropertyType.Input
        End Get
    End Property

    ''' <summary>
    ''' The property name is derived from the marker, not stored separately.
    ''' </summary>
    Public Overrides ReadOnly Property p_sPropertyName() As String
        Get
            Return modElement.MarkerToName(Me.p_sMarker)
        End Get
    End Property


    ''' <summary>
    ''' Validating asks the formatter to check typed values, and Text, Enum and Ref input is
    ''' accepted as is. Boolean and Enum commit on Interimn, because one selection completes the
    ''' edit, and skip Final so they are not recalculated twice. All other kinds commit only on
    ''' Final, when the control loses focus.
    ''' </summary>
    Private Sub m_EditControl_EditFinsihed(ByVal sender As Object, ByVal e As CEventArgs_EditFinished) Handles m_EditControl.EditFinsihed
        'Notes : Event handler for Input Controls

        Select Case e.m_Finality
            Case EFinality.Validating
                Select Case Me.m_InputDesc.m_type
                    Case EInputControlType.Text, EInputControlType.Enum, EInputControlType.Ref
                        '.   no validation


                    Case Else
                        If Not Me.m_formatter Is Nothing Then
                            e.m_bOK = Me.m_formatter.IsEditValueOK(e.m_valueProposed, e.m_sError)
                        End If
                End Select
            Case EFinality.Interimn
                '.   edit control still active, but value changed
                Select Case Me.p_InputType
                    Case EInputControlType.Boolean, EInputControlType.Enum
                        Me.Event_ValueEditted()
                        Me.PutSetting()

                    Case Else
                        '.   do absolutely nothing, dont waste time

                End Select

            Case EFinality.Final
                '.   edit convrol has lost focus
                Select Case Me.p_InputType
                    Case EInputControlType.Boolean, EInputControlType.Enum
                        '.   nothing to do, since already done

                    Case Else
                        Me.Event_ValueEditted()
                        Me.PutSetting()

                End Select

        End Select

    End Sub

    ''' <summary>
    ''' Converts the cached value back into an edit value with the formatter's current format and
    ''' shows it; a conversion that gives Nothing leaves the control's value alone. Without a
    ''' formatter nothing happens.
    ''' </summary>
    Public Sub ReapplyFormatToEditControl()
        Dim obj As Object

        obj = Nothing
        If Not Me.m_formatter Is Nothing Then
            '.   end edit, 
            Me.m_EditControl.p_sTypedFormat = Me.m_formatter.p_sTypedFormat
            Me.m_formatter.GetEditValueFromObject(Me.m_objValue, obj)
            If Not obj Is Nothing Then
                Me.m_EditControl.SetValue(obj)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Ref and Text values are cached raw. Other kinds are parsed with SupplyDefault, so unparsable
    ''' input becomes the formatter's default, and then shown again so the control displays exactly
    ''' the cached value.
    ''' </summary>
    Private Sub CacheEditValue()
        Select Case Me.m_InputDesc.m_type
            Case EInputControlType.Ref
                Me.m_objValue = Me.m_EditControl.p_Value
            Case EInputControlType.Text
                Me.m_objValue = Me.m_EditControl.p_Value
            Case Else

                If Not Me.m_formatter Is Nothing Then
                    Me.m_objValue = Me.m_formatter.GetObjectFromEditValue_fe(Me.m_EditControl.p_Value, general.EErrorResponse.SupplyDefault)

                    ReapplyFormatToEditControl()
                Else
                    Me.m_objValue = Me.m_EditControl.p_Value
                End If

        End Select

    End Sub

    ''' <summary>
    ''' Order matters: the value is cached first, the database cycle id then advances so update
    ''' arguments built after it see a new cycle, the view status is invalidated, and only then does
    ''' the store recalculate according to the user policy.
    ''' </summary>
    Private Sub Event_ValueEditted()
        Me.CacheEditValue()

        Me.p_db.AdvanceIdCycle()
        Me.m_store.m_main.InvalidateViewUpdateStatus()
        Me.m_store.OnUpdate_Val(general.ERecalculateInstruction.AsPerUserPolicy, Nothing)

    End Sub


End Class
End Namespace
