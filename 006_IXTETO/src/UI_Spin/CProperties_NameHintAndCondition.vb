Imports IXTETO.UI_Page
Imports IXTETO.calc
Imports IXTETO.general

Namespace UI_Spin
    ''' <summary>
    ''' A grid row for a named condition. Its term is stored in the base row's m_Tag, so the getter
    ''' casts the tag back to a CTerm and the setter replaces it.
    ''' </summary>
    Friend Class CRow_Condition
        Inherits IXTETO.Datagrid.CRow

        Friend m_sHint As String = ""
        Friend m_sConditionName As String = ""

        Public Property p_termCondition() As IXTETO.calc.CTerm
            Get
                ' CType passes Nothing through but throws if m_Tag holds anything other than a
                ' CTerm.
                Return CType(m_Tag, IXTETO.calc.CTerm)
            End Get
            Set(ByVal value As IXTETO.calc.CTerm)
                m_Tag = value
            End Set
        End Property

        Friend Overrides Function MakeRowName() As String
            Return m_sConditionName
        End Function
    End Class

    Partial Friend MustInherit Class CProperties_NameHintAndCondition
        Implements IXTETO.UI_Page.IEditableProperties

        Private m_store As IXTETO.Store.CStore
        Private m_odContext As IXTETO.calc.IObjDef
        Private m_Container As IXTETO.UI_Page.WGenericDlg_EPContainer
        Private m_env As IXTETO.calc.IEnv
        Friend m_termContext As IXTETO.calc.CTerm
        Friend m_sName As String = ""
        Friend m_sHint As String = ""

        ''' <summary>
        ''' Subclasses supply the data type required of the term, along with the title and hint
        ''' shown for it in the term editor.
        ''' </summary>
        Public MustOverride ReadOnly Property p_dtRequired() As IXTETO.calc.CDataType
        Public MustOverride ReadOnly Property p_sTermTitle() As String
        Public MustOverride ReadOnly Property p_sTermHint() As String

        Public Sub New(ByVal store As IXTETO.Store.CStore, ByVal env As IXTETO.calc.IEnv, ByVal odContext As IXTETO.calc.IObjDef, ByVal termContext As IXTETO.calc.CTerm, ByVal sName As String, ByVal sHint As String)
            m_store = store
            m_odContext = odContext
            m_termContext = termContext
            m_env = env
            m_sName = sName
            m_sHint = sHint
        End Sub

        ''' <summary>
        ''' AddPropertyParagraphs creates the term editor first and the name-and-hint editor second,
        ''' adding both to the container. AreValuesOK and ImplimmentProperties_try read these
        ''' editors, so this request has to be handled before either of them is called.
        ''' ReasonForInvalidIfAny always reports OK, SetParrent only stores the container, and sRet
        ''' is never written.
        ''' </summary>
        Public Overridable Function DoPropertyPageWork(ByVal container As IXTETO.UI_Page.WGenericDlg_EPContainer, ByVal request As IXTETO.UI_Page.EEPStringRequests, ByRef sRet As String) As IXTETO.general.ETryOpenResult Implements IXTETO.UI_Page.IEditableProperties.DoPropertyPageWork
            Select Case request
                Case EEPStringRequests.AddPropertyParagraphs
                    m_PropsTerm = New IXTETO.UI_calc.WProps_Term(m_store, m_env, m_odContext, m_odContext.p_id, "Condition", p_sTermTitle, p_sTermHint, m_termContext, p_dtRequired, container)
                    container.AddPropertiesParagraph(m_PropsTerm)
                    m_PropsNameAndHint = New WProps_NameAndHint(m_store, "NameAndHint", m_sName, m_sHint, ENameLabeling.None, container)
                    container.AddPropertiesParagraph(m_PropsNameAndHint)
                Case EEPStringRequests.ReasonForInvalidIfAny
                    Return ETryOpenResult.OK
                Case EEPStringRequests.SetParrent
                    m_Container = container
            End Select
            Return ETryOpenResult.OK
        End Function

        ''' <summary>
        ''' Returns "" when the values are acceptable and a message otherwise. The name must not be
        ''' blank, and the term's return type, resolved against an object type with the context's
        ''' id, must be Bool. A Nothing term or an unresolved type counts as not Boolean, and the
        ''' problem text from GetReturnType is discarded.
        ''' </summary>
        Public Function AreValuesOK() As String
            If m_PropsNameAndHint.p_sNameProperty.Trim() = "" Then
                Return "Use the 'Name and Hint' tab to enter a name for the condition."
            End If
            Dim bIsBool As Boolean = False
            Dim term As IXTETO.calc.CTerm = m_PropsTerm.m_termResult
            Dim dt As IXTETO.calc.CDataType
            Dim sProb As String = Nothing
            If term IsNot Nothing Then
                dt = term.GetReturnType(New IXTETO.calc.CDataType(EDataType.Obj, m_odContext.p_id), sProb)
                If dt IsNot Nothing Then
                    bIsBool = dt.m_dt = EDataType.Bool
                End If
            End If
            If Not bIsBool Then
                Return "You must enter a condition expression which resolves to a logical(true/false) value."
            End If
            Return ""
        End Function

        ''' <summary>
        ''' Copies the editors' values back into the name, the hint and the term without calling
        ''' AreValuesOK.
        ''' </summary>
        Public Function ImplimmentProperties_try(ByVal container As IXTETO.UI_Page.WGenericDlg_EPContainer, ByVal ua As IXTETO.calc.CUpdateArgs) As IXTETO.general.ETryOpenResult Implements IXTETO.UI_Page.IEditableProperties.ImplimmentProperties_try
            m_sName = m_PropsNameAndHint.p_sNameProperty
            m_sHint = m_PropsNameAndHint.p_sHintProperty
            m_termContext = m_PropsTerm.m_termResult
        End Function
    End Class
End Namespace
