' Shows, read-only, the value of a calculated property bound to this clause, as read from a host
' element that the parent page supplies. The constructor takes the name, hint and id from the
' bound calculation definition and sets up a read-only single-line text box. The type-describing
' members forward to that definition and fall back to none, Simple or -1 when there is none.
' DoSetHost_Try copies the parent's host and calls Update_try. Update_try loads that host, asks it
' for the calculated value and writes the formatted text or an error string into the text box.
' UpdateDesign_try hands a definition flagged for table display back to the parent as an expected
' bound paragraph and marks this clause invalid.
Imports IXTETO.general.modGeneral

Imports IXTETO.Store
Imports IXTETO.UI_General.modControl
Imports IXTETO.calc
Imports IXTETO.Element
Imports IXTETO.UI_Page
Imports IXTETO.UI_Format.modFormat
Imports IXTETO.UI_Table


Namespace UI_Clause
Friend Class CPara_Clause_Simple_BoundCalc
    Inherits CPara_Clause_Simple

    ''' <summary>
    ''' Only the host reference is dropped. The bound definition and the text already shown stay
    ''' until the next successful Update_try.
    ''' </summary>
    Public Overrides Sub ClearHost()
        m_eiidHost = Nothing

    End Sub



    ''' <summary>
    ''' With EOffset.Location the graphics origin moves to the clause's location so the name and
    ''' hint draw at the clause origin and the text box draws relative to it; the opposite
    ''' translation at the end restores the caller's transform.
    ''' </summary>
    Friend Overrides Sub Rennder(ByVal g As Graphics, ByVal offset As general.EOffset)
        MyBase.Rennder(g, offset)

        If offset = general.EOffset.Location Then
            g.TranslateTransform(Me.Location.X, Me.Location.Y, Drawing2D.MatrixOrder.Prepend)
        End If

        Me.RenderNameAndHint(g, general.EOffset.None)
        c_text.Rennder(g, general.EOffset.Location)

        If offset = general.EOffset.Location Then
            g.TranslateTransform(-Me.Location.X, -Me.Location.Y, Drawing2D.MatrixOrder.Prepend)
        End If

    End Sub


    ''' <summary>
    ''' The name always comes from the bound definition; without one, gStop is called and an empty
    ''' name is returned.
    ''' </summary>
    Public Overrides ReadOnly Property p_sPropertyName() As String
        Get
            If Me.m_cpBound Is Nothing Then
                gStop()
                Return ""
            Else
                Return Me.m_cpBound.p_sName
            End If

        End Get
    End Property


    ''' <summary>
    ''' Besides the base marking, the bound term is also marked as in use for the current host, so
    ''' it survives the collection cycle while this clause shows its value.
    ''' </summary>
    Public Overrides Sub MarkNonGarbage(ByVal idGarbageCollectionCycle As calc.CUpdateArgs)
        MyBase.MarkNonGarbage(idGarbageCollectionCycle)

        If (Not m_cpBound Is Nothing) AndAlso (Not m_cpBound.m_term Is Nothing And modElement.IsEiidOccupied(Me.m_eiidHost)) Then
            m_cpBound.m_term.MarkAsNonGarbage_try(Me.m_eiidHost, New CResAssist(Me.m_eiidHost), idGarbageCollectionCycle, "", Nothing)
        End If

    End Sub

    ''' <summary>
    ''' Both icon properties return the index chosen by SetImgIndex, which is -1 when there is no
    ''' bound definition.
    ''' </summary>
    Public Overrides ReadOnly Property p_bmiIcon() As Int32
        Get
            Return Me.m_imgInd

        End Get
    End Property

    Public Overrides ReadOnly Property p_imgindIcon() As Int32
        Get
            Return Me.m_imgInd
        End Get
    End Property


    Public Overrides Function MakeDataType() As calc.CDataType
        If Not Me.m_cpBound Is Nothing Then
            Return Me.m_cpBound.MakeDataType
        Else
            Return New calc.CDataType(calc.EDataType.none)
        End If

    End Function

    Public Overrides ReadOnly Property p_dt() As calc.EDataType
        Get
            If Not Me.m_cpBound Is Nothing Then
                Return Me.m_cpBound.p_dt
            Else
                Return calc.EDataType.none
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property p_RefObjDef() As calc.IObjDef
        Get
            If Not Me.m_cpBound Is Nothing Then
                Return Me.m_cpBound.p_RefObjDef
            Else
                Return Nothing
            End If
        End Get
    End Property


    Public Overrides ReadOnly Property p_type() As calc.EPropType
        Get
            If Not Me.m_cpBound Is Nothing Then
                Return Me.m_cpBound.p_type
            Else
                Return calc.EPropType.Simple
            End If
        End Get
    End Property

    ''' <summary>
    ''' The value is read from the host by the bound definition's id, not from the text box, so it
    ''' does not depend on what is displayed; without a definition or an occupied host the result is
    ''' GeneralFailure.
    ''' </summary>
    Public Overrides Function GetPropertyValue_try(ByRef value As Object, ByVal ua As calc.CUpdateArgs) As general.ETryOpenResult

        If Not (Me.m_cpBound Is Nothing) And modElement.IsEiidOccupied(Me.m_eiidHost) Then
            Return Me.m_eiidHost.GetObjPropertyValue_try_ornot(Me.m_cpBound.p_id, ua, value)
        Else
            Return general.ETryOpenResult.GeneralFailure
        End If

    End Function

    ''' <summary>
    ''' The clause stands for its own property definition, so the overridden data-type members above
    ''' answer for it.
    ''' </summary>
    Friend Overrides ReadOnly Property p_PropDefRepresemtation() As calc.IPropDef
        Get
            Return Me
        End Get
    End Property

    Public Overrides ReadOnly Property p_bIsShowableAsTableFromBinding() As Boolean
        Get
            Return True
        End Get
    End Property


    ''' <summary>
    ''' Name edits validate against and apply to the marker of the hard-bound child, which is
    ''' m_cpBound, while hint edits below pass m_cpBound directly.
    ''' </summary>
    Protected Overrides Function Event_ValidatingName(ByVal sName As String, ByVal e As System.ComponentModel.CancelEventArgs) As Boolean
        Return UI_IntegralDd.mod_IntegralDD.ValidateFieldMarkerChange(Me.m_store, Me.p_ppe_Parent.p_env, Me.p_etContexxt, Me.p_pdHardBoundChild, sName, e)

    End Function

    Protected Overrides Function Event_NameValidated_val(ByVal sName As String) As general.EOpenResult
        Return UI_IntegralDd.mod_IntegralDD.ApplyFieldMarkerChange_val(Me.m_store, Me.p_ppe_Parent.p_env, Me.p_etContexxt, Me.p_pdHardBoundChild, sName)
    End Function

    Protected Overrides Function Event_HintValidated_val(ByVal sHint As String) As general.EOpenResult
        Return UI_IntegralDd.mod_IntegralDD.ApplyFieldHintChange_val(Me.m_store, Me.p_ppe_Parent.p_env, Me.p_etContexxt, Me.m_cpBound, sHint)
    End Function


    Public Overrides ReadOnly Property p_PropertyType() As UI_IntegralDd.EPropertyType
        Get
            Return UI_IntegralDd.EPropertyType.FieldDef
        End Get
    End Property


    Public Overrides Function GetVip(ByVal env As calc.IEnv) As UI_IntegralDd.CViewItemProperties
        ' ###PURPOSE: return NOTHING... a bound calc should never modify its name
        ' probably a bad side effect, because the name plus type returned by the type is used to 
        ' indetify the right control when switching from !Table view to a Table view

        Return Nothing

    End Function

    Public Overrides ReadOnly Property p_pdHardBoundChild() As calc.IPropDef
        Get
            Return m_cpBound
        End Get
    End Property

    Public Overrides ReadOnly Property p_bIsHard() As Boolean
        Get
            Return True
        End Get
    End Property


    ''' <summary>
    ''' Cycle id of the last successful calculation, passed to ua.Requires so the value is fetched
    ''' again only when the update arguments call for it.
    ''' </summary>
    Public m_cpBound As CCalculationPropertyDef = Nothing
    Private m_imgInd As Int32 = -1
    Friend c_text As UI_General.CTextBox = New UI_General.CTextBox(BorderStyle.None)
    Private m_idCylceUpdate As Int32 = 0
    Private m_iDataDictionaryVersion As Int32 = 0
    ''' <summary>
    ''' Set from the parent page in DoSetHost_Try and cleared by ClearHost.
    ''' </summary>
    Friend m_eiidHost As CEIID = Nothing

    ''' <summary>
    ''' cpBound must not be Nothing, because its name, hint and id are read for the base
    ''' constructor; the clause is always created read-only.
    ''' </summary>
    Public Sub New(ByVal store As CStore, ByVal etContext As CElementType, ByVal cpBound As CCalculationPropertyDef, ByVal DisplayStyle As UI_General.EDisplayStyle)

        MyBase.New(store, cpBound.p_sName, cpBound.p_sHint, cpBound.p_id, etContext, general.EAccessMode.AccessReadOnly, DisplayStyle)

        m_cpBound = cpBound
        c_text.p_ReadOnly = True
        c_text.BackColor = System.Drawing.Color.Empty
        Me.SetUpSimpleControl(c_text, general.EFormatterSize.SingleLine)

        SetImgIndex()

    End Sub

    ''' <summary>
    ''' Maps the definition's calculation type to an icon: scalar types such as Int or String give
    ''' Atom, Obj gives ObjElement, ObjList gives ObjList, ValueList gives FlagList, and any other
    ''' type falls back to Atom. It runs again on every Update_try, so the icon follows a changed
    ''' data type.
    ''' </summary>
    Private Sub SetImgIndex()

        If Not Me.m_cpBound Is Nothing Then
            Select Case ToCalcType(m_cpBound.p_dt)
                Case calc.ECalcDataType.Int, calc.ECalcDataType.Number, calc.ECalcDataType.Date, calc.ECalcDataType.Duration, calc.ECalcDataType.Boolean, calc.ECalcDataType.String
                    Me.m_imgInd = modMDIwin.EImageIndex.Atom
                Case calc.ECalcDataType.Obj
                    Me.m_imgInd = modMDIwin.EImageIndex.ObjElement
                Case calc.ECalcDataType.ObjList
                    Me.m_imgInd = modMDIwin.EImageIndex.ObjList
                Case calc.ECalcDataType.ValueList
                    Me.m_imgInd = modMDIwin.EImageIndex.FlagList
                Case Else
                    Me.m_imgInd = modMDIwin.EImageIndex.Atom
            End Select

        Else
            Me.m_imgInd = -1
        End If

    End Sub

    ''' <summary>
    ''' Without a parent page the host is left unchanged and GeneralFailure is returned; otherwise
    ''' the parent's host is adopted and the value refreshed at once.
    ''' </summary>
    Friend Overrides Function DoSetHost_Try(ByVal ua As CUpdateArgs, ByVal SetHostMode As GenericUI.ESetHostMode) As general.ETryOpenResult

        If Not Me.p_ppe_Parent Is Nothing Then
            Me.m_eiidHost = Me.p_ppe_Parent.p_eiidHost
            Return Me.Update_try(ua)
        End If

        Return general.ETryOpenResult.GeneralFailure

    End Function

    Friend Overrides ReadOnly Property p_ParaClauseType() As EParaClause_Type
        Get
            Return EParaClause_Type.DerivedValue
        End Get
    End Property

    Public ReadOnly Property p_termBound() As calc.CTerm
        Get
            If Me.m_cpBound Is Nothing Then
                Return Nothing
            Else
                Return m_cpBound.m_term '  deliberately do not clone
            End If
        End Get
    End Property

    Friend ReadOnly Property p_bTermIsTable() As Boolean
        Get
            ' Element type uid 0 is passed when the clause has no context type.
            Dim uidET As Int64
            uidET = 0
            If Not p_etContexxt Is Nothing Then
                uidET = p_etContexxt.m_uid
            End If

            Return UI_Format.modFormat.IsTermTable(uidET, p_termBound, p_sTypedFormat)

        End Get
    End Property

    ''' <summary>
    ''' Beyond the base checks, the clause is invalid when its definition is invalid, when the
    ''' definition is shown as a table (a table paragraph takes its place), or when a host is set
    ''' but invalid. A missing host passes this check.
    ''' </summary>
    Friend Overrides Function p_bIsVallid(ByVal RequireParent As ERequireParent) As Boolean

        If (Not Me.m_cpBound.p_bIsVallid) Then Return False
        If Me.m_cpBound.p_bDisplayAsTable Then Return False
        If Not Me.m_eiidHost Is Nothing Then
            If Not m_eiidHost.p_bIsvallid Then Return False
        End If

        Return MyBase.p_bIsVallid(RequireParent)

    End Function


    ''' <summary>
    ''' When the definition asks for table display, the parent is told to expect a bound paragraph
    ''' for the definition's id, with a condition pointing back here. Invallid plus Changed = Yes
    ''' then tells the caller to replace this clause; the base design update runs only if nothing of
    ''' this kind happened.
    ''' </summary>
    Public Overrides Function UpdateDesign_try(ByVal ua As CUpdateArgs, ByRef Changed As EChanged) As general.ETryOpenResult

        Dim ret As general.ETryOpenResult = general.ETryOpenResult.OK

        If Not Me.m_cpBound Is Nothing Then
            If Me.m_cpBound.p_bDisplayAsTable Then
                Me.p_ppe_Parent.RegisterExpectedBoundParagraph("", Me.m_cpBound.p_id, New CParaCondition(Me), WPage_Paras_Element.EClearance.Automatic)
                ret = general.ETryOpenResult.Invallid
                Changed = EChanged.Yes
            End If
        End If

        If ret = general.ETryOpenResult.OK Then
            If Not Me.p_bIsVallid Then ret = general.ETryOpenResult.Invallid

        End If

        If ret = general.ETryOpenResult.OK And Changed = EChanged.No Then
            Return MyBase.UpdateDesign_try(ua, Changed)
        Else
            Return ret
        End If

    End Function

    ''' <summary>
    ''' Order: refresh the icon, check validity, sync the name with the bound definition, then
    ''' compute the value only if ua requires it for this clause's last cycle.
    ''' </summary>
    Public Overrides Function Update_try(ByVal ua As CUpdateArgs) As general.ETryOpenResult
        Dim ret As general.ETryOpenResult = general.ETryOpenResult.OK

        SetImgIndex()

        If ret = general.ETryOpenResult.OK Then
            If Not Me.p_bIsVallid Then ret = general.ETryOpenResult.Invallid

        End If

        If ret = general.ETryOpenResult.OK Then
            EnsureNameMatchesHardBoundTarget()
        End If

        If ret = general.ETryOpenResult.OK And ua.Requires(Me.m_idCylceUpdate, EUpdateFlags.Calculate) Then
            ret = MyBase.Update_try(ua)
            If ret = general.ETryOpenResult.OK Then
                Dim termBound As calc.CTerm

                termBound = Me.p_termBound
                If Not (termBound Is Nothing) And Not (Me.m_eiidHost Is Nothing) Then
                    Dim sError As String = ""
                    Dim objValue As Object = Nothing
                    '.   bound is calculation
                    '    get value from eiid
                    ret = Me.m_eiidHost.EnsureLoaded_try(Storage.ECacheOlderSiblngs.No, Nothing, Nothing)

                    If ret = general.ETryOpenResult.OK Then
                        ' The value is requested by the definition's m_idPropDef; sError receives
                        ' any message from the calculation.
                        ret = Me.m_eiidHost.p_e.GetCalculatedPropertyValue_try_ornot(Me.m_cpBound.m_idPropDef, ua, objValue, sError)
                    End If

                    If ret = general.ETryOpenResult.OK Then
                        ' show value in control
                        Me.c_text.Text = Format_ObjectToString(Me.m_store, objValue, CType(Me.m_cpBound, CCalculationPropertyDesc).p_sTypedFormat)
                    Else
                        ' Failures are shown as text instead of raised; ret keeps the failure, so
                        ' the cycle is not recorded and the next update tries again.
                        If sError = "" Then sError = "Error"
                        Me.c_text.Text = sError '.   any error bad dog no biscuit
                    End If
                Else
                    ' With no term or no host, "Empty" is shown and ret stays OK, so this counts
                    ' as a completed cycle.
                    Me.c_text.Text = "Empty"
                End If

            End If
            If ret = general.ETryOpenResult.OK Then
                Me.m_idCylceUpdate = ua.m_idCycle
            End If
        End If

        Return ret

    End Function

    Friend Overrides Function MakeViewItem() As CViewItem_Clause
        ' Notes:   the view item for a bound child must use search by propdefid, because
        '         the name of the bound pipe comes from the name of the bound term

        Return New CViewItem_Clause_Simple_Bound_Child(Me.m_store, p_etContexxt, CType(Me, CPara_Clause), Me.m_cpBound, "", Me.p_idPropDef, Nothing)

    End Function

End Class

End Namespace
