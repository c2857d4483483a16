' Describes a clause that shows an input control defined by a CInputDesc, plus an optional setting
' string taken from the paragraph. On load the input description reads itself and returns a value.
' The setting string follows only when that value matches the one constant checked; otherwise
' m_sSetting stays empty. Writing always emits the description and then the setting string.
Imports IXTETO.Store
Imports IXTETO.Element
Imports IXTETO.calc
Imports System.IO
Imports IXTETO.UI_General
Imports IXTETO.UI_Page

Namespace UI_Clause
    Friend Class CViewItem_Clause_Simple_Input
        Inherits CViewItem_Clause_Simple

        Private m_InputDesc As CInputDesc = New CInputDesc()
        Private m_sSetting As String = ""

        Sub New(ByVal store As CStore, ByVal para As CPara_Clause_Simple_Input, ByVal etContext As CElementType, ByVal idPropDef As Int32)
            MyBase.New(store, etContext, para, idPropDef)
            Me.m_InputDesc = New CInputDesc(para.m_InputDesc)
            Me.m_sSetting = para.MakeSetting
        End Sub

        Sub New(ByVal store As CStore, ByVal envLoadContext As IEnv, ByVal etContext As CElementType, ByVal br As BinaryReader)
            MyBase.New(store, envLoadContext, etContext, br)
            Dim i As Integer
            i = Me.m_InputDesc.InitFromBr(br)
            If i = 129883002 Then
                Me.m_sSetting = br.ReadString
            End If
            REM VIEWITEM
        End Sub

        Friend Overrides Sub WriteToBw(ByVal bw As BinaryWriter)
            MyBase.WriteToBw(bw)
            REM VIEWITEM
            Me.m_InputDesc.WriteToBw(bw)
            bw.Write(Me.m_sSetting)
        End Sub

        ''' <summary>
        ''' The item is invalid without a store. It is also invalid when a reference input names an
        ''' element type the data dictionary lacks, or an enum input names an enum it lacks. Other
        ''' input types need only the base check.
        ''' </summary>
        Friend Overrides Function p_bIsVallid() As Boolean
            If Not (Me.m_store Is Nothing) Then
                If Me.m_InputDesc.m_type = EInputControlType.Ref Then
                    If Me.m_store.p_dd.GetElementType(Me.m_InputDesc.m_uidEtRef) Is Nothing Then
                        Return False
                    End If
                ElseIf Me.m_InputDesc.m_type = EInputControlType.Enum Then
                    If Me.m_store.p_dd(Me.m_InputDesc.p_uidEnum) Is Nothing Then
                        Return False
                    End If
                End If
            Else
                Return False
            End If
            Return MyBase.p_bIsVallid
        End Function

        Friend Overrides Sub AssureAbsoluteRefs(ByVal zCreatedImgs As Collections.ObjectModel.Collection(Of CCreatedImg))
        End Sub

        ''' <summary>
        ''' An empty setting skips SetSetting, so only the input description, the base property id
        ''' and the display style shape the paragraph.
        ''' </summary>
        Protected Overrides Function DoMakeParagrph(ByVal ppe As WPage_Paras_Element, ByVal Env As IEnv, ByVal objContext As IObj, ByVal DisplayStyle As EDisplayStyle) As CPara_Clause
            Dim para As CPara_Clause_Simple_Input = New CPara_Clause_Simple_Input(Me.m_store, Me.m_InputDesc, Me.m_idBasePropDef, DisplayStyle)

            If Me.m_sSetting <> "" Then
                para.SetSetting(Me.m_sSetting)
            End If
            Return para
        End Function


        Public Overrides ReadOnly Property p_ViewItemType() As EViewItemType
            Get
                Return EViewItemType.clause_simple_Input
            End Get

        End Property
    End Class
End Namespace
