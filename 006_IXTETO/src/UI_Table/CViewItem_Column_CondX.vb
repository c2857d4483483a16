' Defines a read-only table column that carries a name, a hint and a condition term, and shows its
' values as floating-point numbers. It is built either from a binary stream, reading the name,
' hint and term after the base fields, or directly from values. WriteToBw writes the same fields
' in the same order, so a written column reads back.
Imports IXTETO.UI_Format
Imports IXTETO.UI_General
Imports IXTETO.Element
Imports IXTETO.Datagrid
Imports IXTETO.UI_Page
Imports IXTETO.general

Namespace UI_Table
Friend Class CViewItem_Column_CondX
    Inherits CViewItem_Column

    Friend m_sHint As String = ""
    Friend m_sName As String = ""
    Friend m_termCondition As IXTETO.calc.CTerm

    ''' <summary>
    ''' Only the condition term receives the created images; the base implementation is not called.
    ''' </summary>
    Friend Overrides Sub AssureAbsoluteRefs(ByVal zCreatedImgs As System.Collections.ObjectModel.Collection(Of CCreatedImg))
        If m_termCondition IsNot Nothing Then
            m_termCondition.AssureAbsoluteRefs(zCreatedImgs)
        End If
    End Sub
    Public Overrides ReadOnly Property p_sName() As String
        Get
            Return m_sName
        End Get
    End Property
    Friend Sub New(ByVal store As IXTETO.Store.CStore, ByVal envLoadContext As calc.IEnv, ByVal etContext As Element.CElementType, ByVal br As System.IO.BinaryReader)
        MyBase.New(store, envLoadContext, etContext, br)
        ' The order must match WriteToBw: base fields, name, hint, then term.
        m_sName = br.ReadString()
        m_sHint = br.ReadString()
        m_termCondition = calc.modcalc.gbrGetTerm(envLoadContext, br)
    End Sub
    Friend Overrides Sub WriteToBw(ByVal bw As System.IO.BinaryWriter)
        MyBase.WriteToBw(bw)
        bw.Write(m_sName)
        bw.Write(m_sHint)
        m_termCondition.WriteToBw(bw)
    End Sub

    Public Overrides ReadOnly Property p_FormatType() As EFormatType
        Get
            Return EFormatType.Number
        End Get
    End Property
    Friend Sub New(ByVal store As IXTETO.Store.CStore, ByVal etContext As Element.CElementType, ByVal sName As String, ByVal sHint As String, ByVal termCondition As calc.CTerm, ByVal idView As Integer)
        MyBase.New(store, etContext, idView)
        m_sName = sName
        m_sHint = sHint
        m_termCondition = termCondition
    End Sub

    Friend Overrides Function GetColDesc() As IXTETO.Datagrid.CColDesc
        ' Always read-only, using the float formatter from GetFormatter.
        Return New CColDesc(EEditOptions.OnlyRead, GetFormatter)
    End Function
    Friend Overrides Function GetFormatter() As general.CFormatter
        Return New UI_Format.CFormatter_Float("")
    End Function


    Public Overrides ReadOnly Property p_ViewItemType() As UI_General.EViewItemType
        Get
            Return EViewItemType.Table_Column
        End Get
    End Property
    Private Function GetTermProp() As IXTETO.UI_calc.WProps_Term
        ' Looks up the paragraph keyed Cond in the inherited property container.
        Return m_EPContainer.GetPropertiesParagraph("Cond")
    End Function

    Public Overrides ReadOnly Property p_sHint() As String
        Get
            Return m_sHint
        End Get
    End Property

End Class
End Namespace
