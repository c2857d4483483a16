' Defines a table row item holding a name, a hint and a condition, which is written to and read
' from a binary stream and edited through a generic property dialog. DoPropertyPageWork supplies
' the dialog's name and hint, adds a Bool-typed term paragraph keyed Cond, and stores the
' container on the SetParrent request. ImplimmentProperties_try then reads the edited term, name
' and hint back from the paragraphs found in that stored container. SetParrent must therefore come
' before ImplimmentProperties_try.
Imports IXTETO.UI_General
Imports IXTETO.UI_Page
Imports IXTETO.general
Imports IXTETO.Element
Imports IXTETO.UI_Format

Namespace UI_Table
Friend Class CViewItem_CondY
    '   this is a binary condition
    Inherits CViewItem
    Implements IXTETO.UI_Page.IEditableProperties

    Friend m_sHint As String = ""
    Friend m_sName As String = ""
    Friend m_termCondition As IXTETO.calc.CTerm
    ''' <summary>
    ''' Set only by the SetParrent request; GetTermProp and GetNameAndHintProp read from it.
    ''' </summary>
    Private m_epContainer As IXTETO.UI_Page.WGenericDlg_EPContainer

    Friend Overrides Sub AssureAbsoluteRefs(ByVal zCreatedImgs As System.Collections.ObjectModel.Collection(Of IXTETO.Element.CCreatedImg))
        If m_termCondition IsNot Nothing Then
            m_termCondition.AssureAbsoluteRefs(zCreatedImgs)
        End If
    End Sub

    Friend Sub New(ByVal store As Store.CStore, ByVal envLoadContext As calc.IEnv, ByVal etContext As Element.CElementType, ByVal br As System.IO.BinaryReader)
        MyBase.New(store, envLoadContext, etContext, br)
        ' The read order mirrors WriteToBw: base fields, name, hint, then term.
        m_sName = br.ReadString
        m_sHint = br.ReadString
        m_termCondition = calc.modCalc.gBrGetTerm(envLoadContext, br)
    End Sub
    Friend Overrides Sub WriteToBw(ByVal bw As System.IO.BinaryWriter)
        MyBase.WriteToBw(bw)
        bw.Write(m_sName)
        bw.Write(m_sHint)
        m_termCondition.WriteToBw(bw)
    End Sub
    Friend Sub New(ByVal store As Store.CStore, ByVal etContext As Element.CElementType, ByVal sName As String, ByVal sHint As String, ByVal termCondition As calc.CTerm, ByVal idView As Integer)
        MyBase.New(store, etContext, idView)
        m_sName = sName
        m_sHint = sHint
        m_termCondition = termCondition
    End Sub
    Public Overrides ReadOnly Property p_ViewItemType() As UI_General.EViewItemType
        Get
            Return EViewItemType.Table_Row
        End Get
    End Property
    Private Function GetNameAndHintProp() As UI_Page.WProps_NameAndHint
        Return m_epContainer.GetPropertiesParagraph("NaH")
    End Function
    Private Function GetTermProp() As UI_calc.WProps_Term
        ' The key Cond matches the paragraph added in DoPropertyPageWork.
        Return m_epContainer.GetPropertiesParagraph("Cond")
    End Function

    ''' <summary>
    ''' The condition changes when its paragraph is found, and name and hint when theirs is found.
    ''' OK is returned either way.
    ''' </summary>
    Public Function ImplimmentProperties_try(ByVal container As UI_Page.WGenericDlg_EPContainer, ByVal ua As calc.CUpdateArgs) As general.ETryOpenResult Implements UI_Page.IEditableProperties.ImplimmentProperties_try
        ' Both paragraphs are read from the container stored at SetParrent, not from the container
        ' argument.
        Dim tprop As UI_calc.WProps_Term = GetTermProp()
        Dim preNaH As UI_Page.WProps_NameAndHint = GetNameAndHintProp()
        If tprop IsNot Nothing Then
            m_termCondition = tprop.m_termResult
        End If
        If preNaH IsNot Nothing Then
            m_sName = preNaH.p_sNameProperty
            m_sHint = preNaH.p_sHintProperty
        End If
        Return general.ETryOpenResult.OK
    End Function

    Public Function DoPropertyPageWork(ByVal container As UI_Page.WGenericDlg_EPContainer, ByVal request As UI_Page.EEPStringRequests, ByRef sRet As String) As general.ETryOpenResult Implements UI_Page.IEditableProperties.DoPropertyPageWork
        Select Case request
            Case IXTETO.UI_Page.EEPStringRequests.GetPropertyDialogHint
                sRet = "This is a filter which all rows must pass to be counted in cells in the column."
            Case IXTETO.UI_Page.EEPStringRequests.PropertyDialogName
                sRet = "Condition"
            Case IXTETO.UI_Page.EEPStringRequests.AddPropertyParagraphs
                ' The term paragraph is built with a Bool data type, the current condition and the
                ' context object definition and its id.
                Dim dt As New calc.CDataType(calc.EDataType.Bool)
                container.AddPropertiesParagraph(New UI_calc.WProps_Term(m_store, m_store, m_odContext, m_odContext.p_id, "Cond", "Condition", "hinttbd", m_termCondition, dt, container))
            Case IXTETO.UI_Page.EEPStringRequests.SetParrent
                m_epContainer = container
            ' Any other request leaves sRet unchanged and still returns OK.
            Case Else
                ' do we care what parrent wants?
        End Select
        Return general.ETryOpenResult.OK
    End Function
End Class
End Namespace
