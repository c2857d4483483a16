' Shows one property's value in an edit control inside a properties window (WProperties).
' ApplyProperty is called once per selected object to merge that object's property into one state:
' the first call makes it Explicit, a differing value makes it Ambiguous, and a different property
' definition makes it Invalid. SetupEditControl then asks the property's formatter for an edit
' control, seeded with the value only when the state is Explicit. Edits come back through the
' EditFinsihed handler: Validating checks a proposed value and passes it to the parent, while
' Interimn and Final commit it as the new accepted value. ResetFromLastAcceptedValue puts the last
' accepted value back into the control.
Imports TestScript
Imports ixteto.UI_General
Imports ixteto.UI_Page
Imports ixteto.UI_Clause
Imports ixteto.general
Imports ixteto.calc
Imports System.Windows.Forms
Imports ixteto.Element
Imports ixteto.Properties
Imports ixteto.Store

Namespace UI_Properties
    Friend Class CPara_Property
        Inherits CPara

        ''' <summary>
        ''' Label width handed to the base constructor for every property paragraph.
        ''' </summary>
        Const m_xDefaultLabelWidth As Double = 1

        ''' <summary>
        ''' Stays Nothing until SetupEditControl gets it from the formatter; WithEvents lets
        ''' c_edit_EditFinsihed receive its EditFinsihed events.
        ''' </summary>
        Protected WithEvents c_edit As IMyControl
        ''' <summary>
        ''' Set by the first ApplyProperty call, so p_idProperty and anything that reads the
        ''' formatter must not run before a property has been applied.
        ''' </summary>
        Friend m_PropertyDef As Properties.CPropertyDef = Nothing

        Public ReadOnly Property p_idProperty() As Integer
            Get
                Return m_PropertyDef.m_idProperty
            End Get
        End Property

        ''' <summary>
        ''' The paragraph starts hidden from view, with a bold label and margins of 4 on every side.
        ''' </summary>
        Public Sub New(ByVal store As CStore, ByVal wpParent As WProperties)
            MyBase.New(store, m_xDefaultLabelWidth, FontStyle.Bold)
            m_wpParent = wpParent
            p_bIsHiddenFromView = True
            SetAllMargins(4)
        End Sub

        ''' <summary>
        ''' The current value as a formatter object, not as the edit control's own value.
        ''' </summary>
        Friend m_value As Object = Nothing
        ''' <summary>
        ''' The value ResetFromLastAcceptedValue returns to; it moves only when ApplyProperty first
        ''' runs or an Interimn or Final edit is committed.
        ''' </summary>
        Dim m_LastAcceptedValue As Object = Nothing

        Private Sub AcceptCurrentValue()
            'See: SetValueFromEditControl
            m_LastAcceptedValue = m_value
        End Sub

        ''' <summary>
        ''' Needs c_edit to exist, because the restored value is converted by the formatter into an
        ''' edit value and pushed into the control.
        ''' </summary>
        Private Sub ResetFromLastAcceptedValue()
            m_value = m_LastAcceptedValue
            Dim editvalue As Object = Nothing
            m_PropertyDef.m_formatter.GetEditValueFromObject(m_value, editvalue)
            Me.c_edit.SetValue(editvalue)
        End Sub

        ''' <summary>
        ''' Merge state that ApplyProperty moves through: Empty, then Explicit, then Ambiguous or
        ''' Invalid.
        ''' </summary>
        Dim m_ParaPropState As EParaPropState = EParaPropState.Empty
        Dim m_wpParent As WProperties


        ''' <summary>
        ''' Each flag in PageStateBit adds one sub-state, always in the order label, hint, value
        ''' text; for example ParaNames plus ParaValues gives the label followed by the control's
        ''' check text.
        ''' </summary>
        Friend Overrides Function MakeCheckState(ByVal PageStateBit As EPageStateBit) As TestScript.CCheckState
            Dim cs As New CCheckState("Property", Nothing)
            If (PageStateBit And EPageStateBit.ParaNames) <> 0 Then cs.AddSubState(Me.p_sLabel)
            If (PageStateBit And EPageStateBit.ParaHints) <> 0 Then cs.AddSubState(Me.p_sHint)
            If (PageStateBit And EPageStateBit.ParaValues) <> 0 Then cs.AddSubState(c_edit.p_sCheckStateText)
            Return cs
        End Function

        ''' <summary>
        ''' Ensures the edit control is named only once, whichever of SetWinName and
        ''' SetupEditControl runs first.
        ''' </summary>
        Private m_bEditControlWinNameSet As Boolean = False


        ''' <summary>
        ''' The control is named "&lt;window name&gt;.data" only once both the control and this
        ''' paragraph's window name exist.
        ''' </summary>
        Private Sub SetEditControlWinName()
            If Not m_bEditControlWinNameSet Then
                If Not (c_edit Is Nothing) And Not (p_sWinName Is Nothing) Then
                    c_edit.SetWinName(p_sWinName + ".data")
                    m_bEditControlWinNameSet = True
                End If
            End If
        End Sub


        Public Overloads Overrides Sub SetWinName(ByVal sWinName As String)
            MyBase.SetWinName(sWinName)
            SetEditControlWinName()
        End Sub

        Public Overrides Sub ClearWinName()
            MyBase.ClearWinName()
            If c_edit IsNot Nothing Then c_edit.ClearWinName()
        End Sub

        Public Overrides Sub Test_Validate(ByVal ua As calc.CUpdateArgs)
            gStop()
        End Sub

        ''' <summary>
        ''' Worked example: applying value 5 sets the definition and goes Explicit; applying 5 again
        ''' under the same definition keeps it Explicit; applying 7 makes it Ambiguous; any later
        ''' property with a different definition makes it Invalid. Invalid never changes again, and
        ''' Ambiguous is only left by going Invalid.
        ''' </summary>
        Friend Sub ApplyProperty(ByVal p As CProperty)
            If m_ParaPropState = EParaPropState.Empty Then
                'We haven't set our property value, so lets do that now
                m_PropertyDef = p.m_PropertyDef
                m_value = p.m_value
                m_LastAcceptedValue = p.m_value
                m_ParaPropState = EParaPropState.Explicit
            ElseIf m_ParaPropState = EParaPropState.Invalid Then
                'There is nothing more to do
            Else
                gAssert(Not (m_PropertyDef Is Nothing))
                If p.m_PropertyDef.p_bIsSameAs(m_PropertyDef) Then
                    If m_ParaPropState = EParaPropState.Explicit Then
                        If Not m_PropertyDef.m_formatter.IsSame(m_value, p.m_value) Then
                            m_ParaPropState = EParaPropState.Ambiguous
                        End If
                    End If
                Else
                    m_ParaPropState = EParaPropState.Invalid
                End If

            End If
        End Sub

        ''' <summary>
        ''' Must run once, after ApplyProperty and before any edit. An Invalid paragraph gets no
        ''' control, and an Ambiguous one gets a control with no value. A table page shows no
        ''' border, and a multi-line field puts the control below the label.
        ''' </summary>
        Friend Sub SetupEditControl(ByVal PropsWid As WProperties)
            gAssert(c_edit Is Nothing)
            If m_ParaPropState <> EParaPropState.Invalid Then
                Dim value As Object = Nothing
                If m_ParaPropState = EParaPropState.Explicit Then value = m_value

                Dim eAccessMode As EAccessMode = EAccessMode.AccessReadWrite
                If m_PropertyDef.p_bIsReadOnly Then eAccessMode = EAccessMode.AccessReadOnly

                Dim BorderStyle As System.Windows.Forms.BorderStyle
                If PropsWid.p_PageStyle = EPageStyle.Table Then BorderStyle = System.Windows.Forms.BorderStyle.None Else BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
                m_PropertyDef.m_formatter.TryGetEditControl(value, eAccessMode, c_edit)
                SetEditControlWinName()
                c_edit.p_BorderStyle = BorderStyle

                If m_PropertyDef.p_bIsReadOnly Then c_edit.p_control.BackColor = System.Drawing.Color.LightGray

                ' m_value is read back from the control so that it matches what the control
                ' actually shows; a value the formatter cannot read falls back to its default.
                m_value = m_PropertyDef.m_formatter.GetObjectFromEditValue_fe(c_edit.p_Value, EErrorResponse.SupplyDefault)

                Dim ParaLayout As EParaLayout = EParaLayout.SideBySide
                If c_edit.p_FieldSize = EFormatterSize.MultiLine Then ParaLayout = EParaLayout.TopDown
                ' While the parent is creating an object, the control is told to accept all
                ' errors.
                If m_wpParent.m_bObjectCreationMode Then c_edit.SetFlags(EMyControlFlags.AcceptAllErrors, True)
                SetLayout_Control(c_edit, ParaLayout, EParaLayoutFlags.ColSplitsVisible)
                SetNameAndHint(m_PropertyDef.m_sName, m_PropertyDef.m_sHint)

                Reformat()
            End If
        End Sub


        ''' <summary>
        ''' m_LastAcceptedValue is left alone here, so a later ResetFromLastAcceptedValue undoes
        ''' this value.
        ''' </summary>
        Friend Sub SetPropertyValue(ByVal value As Object)
            m_value = value
            c_edit.SetValue(value)
        End Sub

        Private Sub SetValueFromEditControl()
            m_value = m_PropertyDef.m_formatter.GetObjectFromEditValue_fe(c_edit.p_Value, EErrorResponse.SupplyDefault)
        End Sub


        ''' <summary>
        ''' Validating: an unchanged proposal, or any proposal while the parent is in object
        ''' creation mode, is let through without a check. Otherwise the formatter may clear m_bOK
        ''' and set m_sError. When the value is OK, the parent sees it as a formatter object, and
        ''' the raw edit value is then put back into the event args for the control.
        ''' </summary>
        Private Sub c_edit_EditFinsihed(ByVal sender As Object, ByVal e As UI_General.CEventArgs_EditFinished) Handles c_edit.EditFinsihed
            Select Case e.m_Finality
                Case EFinality.Validating
                    If Not m_PropertyDef.m_formatter.IsSame(e.m_valueProposed, m_LastAcceptedValue) Then
                        If Not m_wpParent.m_bObjectCreationMode Then
                            Dim f As CFormatter = m_PropertyDef.m_formatter
                            If e.m_bOK Then e.m_bOK = m_PropertyDef.m_formatter.IsEditValueOK(e.m_valueProposed, e.m_sError)
                            If e.m_bOK Then
                                Dim tempvalue As Object = e.m_valueProposed
                                e.m_valueProposed = m_PropertyDef.m_formatter.GetObjectFromEditValue_fe(e.m_valueProposed, EErrorResponse.SupplyDefault)
                                m_wpParent.Event_ParaProp_EditFinsihed(Me, e)
                                e.m_valueProposed = tempvalue
                            End If
                        End If
                    End If

                ' Interimn and Final both commit: m_value is read from the control and accepted
                ' before the parent is told.
                Case EFinality.Interimn, EFinality.Final
                    SetValueFromEditControl()
                    AcceptCurrentValue()
                    m_wpParent.Event_ParaProp_EditFinsihed(Me, e)
                    ' Assigned again after the parent's handler, so the accepted value equals
                    ' m_value as it stands once the parent has finished.
                    m_LastAcceptedValue = m_value


            End Select
        End Sub

        ''' <summary>
        ''' The parent is told which property paragraph was entered before the base enter handling
        ''' runs.
        ''' </summary>
        Protected Overrides Sub OnEnter(ByVal e As System.EventArgs)
            m_wpParent.Event_PropertyParaEntered(Me)
            MyBase.OnEnter(e)
        End Sub

    End Class

End Namespace
