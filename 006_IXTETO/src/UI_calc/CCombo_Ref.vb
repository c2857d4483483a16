Imports System.Windows.Forms
Imports IXTETO.general
Imports IXTETO.calc
Imports IXTETO.UI_General

Namespace UI_calc
    ''' <summary>
    ''' Combo in which a value is typed as an expression; its list offers what can be referred to
    ''' from the context: the named symbols, the context row's fields, the environment's properties
    ''' and the values of a top enumeration. Picking an entry puts its syntax in the text.
    ''' </summary>
    Friend Class CCombo_Ref
        Inherits CComboBox

        Friend Enum ComboEditable
            yes
            no
        End Enum

        Private m_store As Store.CStore
        Private m_env As IEnv
        Private m_SymbolSuplier As ISymbolSuplier
        Private m_dtContext As CDataType
        Private m_SyntaxType As Parser.ESyntaxType
        Private m_IncEnvirons As EIncEnvirons = EIncEnvirons.yes
        Private m_dtRequired As CDataType
        Private m_uidThis As Int64 = 0
        Private m_entTop As Element.CEnumType
        Private m_odEnumTop As IObjDef
        Private m_sSymbolIgnored As String = ""

        Public Overrides Sub ClearHost()
        End Sub

        Friend Sub SetUp(ByVal store As Store.CStore, ByVal env As IEnv, ByVal SymbolSuplier As ISymbolSuplier, ByVal dtContext As CDataType, ByVal SyntaxType As Parser.ESyntaxType, ByVal IncEnvirons As EIncEnvirons, ByVal dtRequired As CDataType, ByVal Editable As ComboEditable, ByVal uidThis As Int64)
            m_store = store
            m_env = env
            m_SymbolSuplier = SymbolSuplier
            m_dtContext = dtContext
            m_SyntaxType = SyntaxType
            m_IncEnvirons = IncEnvirons
            m_dtRequired = dtRequired
            m_uidThis = uidThis
            If Editable = ComboEditable.yes Then
                DropDownStyle = ComboBoxStyle.DropDown
            Else
                DropDownStyle = ComboBoxStyle.DropDownList
            End If
        End Sub

        Friend Sub SetTopEnumType(ByVal ent As Element.CEnumType)
            m_entTop = ent
        End Sub

        Friend Sub SetTopEnumObjType(ByVal odEnum As IObjDef)
            m_odEnumTop = odEnum
        End Sub

        ''' <summary>
        ''' The symbol left out of the list, usually the one being edited.
        ''' </summary>
        Friend Property p_sSymbolIgnored() As String
            Get
                Return m_sSymbolIgnored
            End Get
            Set(ByVal value As String)
                m_sSymbolIgnored = value
            End Set
        End Property

        Protected Overrides Sub OnDropDown(ByVal e As System.EventArgs)
            LoadItems()
            MyBase.OnDropDown(e)
        End Sub

        ''' <summary>
        ''' The list is rebuilt each time it opens, so it follows the current symbols and fields.
        ''' </summary>
        Private Sub LoadItems()
            Items.clear()
            If Not m_entTop Is Nothing Then
                For Each v As CEnumVal In m_entTop.p_zVals
                    Items.Add(m_entTop.m_sName & "." & v.m_sName)
                Next
            End If
            If Not m_SymbolSuplier Is Nothing Then
                For Each t As CTerm In m_SymbolSuplier.p_zSymbols(m_sSymbolIgnored)
                    If Not t.m_sSymbol Is Nothing AndAlso t.m_sSymbol <> m_sSymbolIgnored Then Items.Add(t.m_sSymbol)
                Next
            End If
            If m_env Is Nothing Then Return
            If Not m_dtContext Is Nothing AndAlso m_dtContext.p_uidElementType <> 0 Then
                Dim od As IObjDef = m_env.GetObjDef(m_dtContext.p_uidElementType, EGhost.No)
                If Not od Is Nothing Then
                    For Each pd As IPropDef In od.p_zPropDefs
                        If (pd.p_Flags And (EPropDefFlags.Hidden Or EPropDefFlags.UserHiddenFromCalcs Or EPropDefFlags.InherentlyHiddenInCalcDropDown)) = 0 Then Items.Add(pd.p_sName)
                    Next
                End If
            End If
            If m_IncEnvirons = EIncEnvirons.yes AndAlso Not m_env.p_zEnvProps Is Nothing Then
                For Each pd As IPropDef In m_env.p_zEnvProps
                    Items.Add(pd.p_sName)
                Next
            End If
        End Sub
    End Class
End Namespace
