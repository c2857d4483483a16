' Supplies the property hosts and dialogs for creating and editing spin tables and their row
' conditions, and a serializable condition column. CSpinProperties and CConditionProperties fix
' the page text and the data type their term must produce: a list for a spin table, a Boolean for
' a condition. Each dialog wraps one of these hosts and, on OK, validates and then applies the
' properties with a recalculating update. CViewItem_Cond writes itself with a BinaryWriter and
' reads itself back with a BinaryReader, in matching order.
Option Strict On
Option Explicit On
Imports System.ComponentModel
Imports IXTETO.Calc
Imports IXTETO.Element
Imports IXTETO.General
Imports IXTETO.Store
Imports IXTETO.UI_Commands
Imports IXTETO.UI_CommonControls
Imports IXTETO.UI_DataDesign
Imports IXTETO.UI_General
Imports System.Windows.Forms
Imports IXTETO.UI_Page
Imports IXTETO.UI_SplitterPanel
Imports IXTETO.UI_TreeList
Imports IXTETO.UI_FieldList
Namespace UI_Spin
    Friend Class CSpinProperties
        Inherits CProperties_NameHintAndCondition
        ''' <summary>
        ''' Answers only the dialog hint and dialog name requests with fixed text; every other
        ''' request falls through to the base class.
        ''' </summary>
        Overrides Function DoPropertyPageWork(container As WGenericDlg_EPContainer, request As EEPStringRequests, ByRef sRet As String) As ETryOpenResult

            Select Case request
                Case EEPStringRequests.GetPropertyDialogHint
                    sRet = "A spin table counts the rows in a list which meet different conditions."
                    Return ETryOpenResult.OK
                Case EEPStringRequests.PropertyDialogName
                    sRet = "Spin table."
                    Return ETryOpenResult.OK
                Case Else
                    Return MyBase.DoPropertyPageWork(container, request, sRet)
            End Select
        End Function

        Sub New(store As CStore, env As IEnv, etContext As CElementType, termContext As CTerm, sName As String, sHint As String)
            MyBase.New(store, env, etContext, termContext, sName, sHint)
        End Sub
        ''' <summary>
        ''' The list term must evaluate to an object collection. 0 fills the second argument, which
        ''' CFunc_Sort uses to carry an element type id.
        ''' </summary>
        Overrides ReadOnly Property p_dtRequired As CDataType
            Get
                Return New CDataType(EDataType.ObjCollection, 0)
            End Get
        End Property

        Overrides ReadOnly Property p_sTermHint As String
            Get
                Return "This term will identify the list of rows for the spin table."
            End Get
        End Property

        Overrides ReadOnly Property p_sTermTitle As String
            Get
                Return "List term."
            End Get
        End Property
    End Class
    Friend Class CConditionProperties
        Inherits CProperties_NameHintAndCondition

        Overrides ReadOnly Property p_sTermHint As String
            Get
                Return "This term will be used as a filter against each row in a list."
            End Get
        End Property
        Overrides ReadOnly Property p_sTermTitle As String
            Get
                Return "Condition."
            End Get
        End Property
        ''' <summary>
        ''' Same pattern as CSpinProperties: fixed hint and name for two requests, and the base
        ''' class for the rest.
        ''' </summary>
        Overrides Function DoPropertyPageWork(container As WGenericDlg_EPContainer, request As EEPStringRequests, ByRef sRet As String) As ETryOpenResult

            Select Case request
                Case EEPStringRequests.GetPropertyDialogHint
                    sRet = "Condition."
                    Return ETryOpenResult.OK
                Case EEPStringRequests.PropertyDialogName
                    sRet = "Condition"
                    Return ETryOpenResult.OK
                Case Else
                    Return MyBase.DoPropertyPageWork(container, request, sRet)
            End Select
        End Function

        ''' <summary>
        ''' Takes an IObjDef as context where CSpinProperties takes a CElementType; both pass it
        ''' straight to the base constructor.
        ''' </summary>
        Sub New(store As CStore, env As IEnv, odContext As IObjDef, termContext As CTerm, sName As String, sHint As String)
            MyBase.New(store, env, odContext, termContext, sName, sHint)
        End Sub
        ''' <summary>
        ''' A condition must yield a Boolean, which matches the filter role described in its term
        ''' hint.
        ''' </summary>
        Overrides ReadOnly Property p_dtRequired As CDataType
            Get
                Return New CDataType(EDataType.Bool)
            End Get
        End Property
    End Class
    Friend Class WGenericDlg_EPContainer_Properties_NHC
        Inherits WGenericDlg_EPContainer_EditProperties

        ''' <summary>
        ''' The title comes from the caller and the hint is left empty.
        ''' </summary>
        Public Sub New(store As CStore, epHost As CProperties_NameHintAndCondition, sTitle As String)
            MyBase.New(store, epHost, "NHCProperties")
            SetNameAndHint(sTitle, "")
            SetDlgSizeAndPosition(600, 450, ESizingPolicy.Resisable, 0, -1)
        End Sub
        '''<Summary>Override this to catch the Ok Event</Summary>
        Protected Overrides Function Event_OK() As EEventBtnResult
            ' Properties are applied only when CheckProperties returns OK. The update args request
            ' an update cycle with recalculation and the Calculate flag. Any other result from
            ' CheckProperties is returned unchanged, and nothing is applied.
            Dim resultBtn As EEventBtnResult = EEventBtnResult.OK
            resultBtn = Me.CheckProperties
            If resultBtn = EEventBtnResult.OK Then
                m_epHost.ImplimmentProperties_try(Me, New CUpdateArgs(p_db.GetUpdateCycleId(EWithRecalculation.Yes), EUpdateFlags.Calculate, Nothing))
                Return EEventBtnResult.OK
            End If
            Return resultBtn
        End Function
        ''' <summary>
        ''' Returns m_epHost cast to CProperties_NameHintAndCondition, the host type that this
        ''' class's constructor takes.
        ''' </summary>
        ReadOnly Property p_NHC() As CProperties_NameHintAndCondition
            Get
                Return CType(m_epHost, CProperties_NameHintAndCondition)
            End Get
        End Property
    End Class

    Friend Class WGenericDlg_EPContainer_Properties_NHC_SpinTable
        Inherits WGenericDlg_EPContainer_Properties_NHC
        ''' <summary>
        ''' Wraps a CSpinProperties host built from the given term, name and hint, so the dialog
        ''' opens on those values.
        ''' </summary>
        Sub New(store As CStore, env As IEnv, etContext As CElementType, sName As String, sHint As String, term As CTerm)
            MyBase.New(store, New CSpinProperties(store, env, etContext, term, sName, sHint), "Spin table properties")
        End Sub
    End Class
    Friend Class WGenericDlg_EPContainer_Properties_NHC_SpinCondition
        Inherits WGenericDlg_EPContainer_Properties_NHC
        ''' <summary>
        ''' Same as the spin table dialog, but with a CConditionProperties host bound to an object
        ''' definition.
        ''' </summary>
        Sub New(store As CStore, env As IEnv, odContext As IObjDef, sName As String, sHint As String, term As CTerm)
            MyBase.New(store, New CConditionProperties(store, env, odContext, term, sName, sHint), "Condition properties")
        End Sub
    End Class
    '''<summary>
    '''      This is used to give apropriate Title, Name and Hint for something which has a CProperties_NameHintAndCondition in the host, when it is pre-created.
    '''      This means, that when the user clicks [New], and the object is fully made and we enter ImplimmentProperties, this should not be applied again (hence it was deleted). 
    '''      This dialogue implements ImplimmentProperties(host) when the user clicks "OK". 
    ''' </summary>
    Class WGenericDlg_EPContainer_New_NameHintAndCondition
        Inherits WGenericDlg_EPContainer_EditProperties
        ''' <summary>
        ''' m_Properties_nHC is the same object that is passed to the base as host; it is used for
        ''' the extra value check on OK.
        ''' </summary>
        Private m_odContext As IObjDef
        Private m_Properties_nHC As CProperties_NameHintAndCondition

        Friend Overrides Sub ReviewButtenEnabling()
            SetButtonEnableState(True, True, True, False)
        End Sub

        Friend Sub New(store As CStore, odContext As IObjDef, Properties_nHC As CProperties_NameHintAndCondition, sTitle As String)
            MyBase.New(store, Properties_nHC, "NewNHC")
            Me.m_Properties_nHC = Properties_nHC
            Me.m_odContext = odContext
            SetNameAndHint(sTitle, "")
            SetDlgSizeAndPosition(700, 430, ESizingPolicy.Resisable, 0, -1)
        End Sub
        '''<Summary>Override this to catch the Ok Event</Summary>
        Protected Overrides Function Event_OK() As EEventBtnResult
            ' Two checks gate applying the properties: CheckProperties, then AreValuesOK, where an
            ' empty string means no problem. If AreValuesOK returns text, that text is shown in a
            ' message box and Retry is returned instead of OK, and nothing is applied.
            Dim resultBtn As EEventBtnResult = EEventBtnResult.OK
            resultBtn = Me.CheckProperties
            If resultBtn = EEventBtnResult.OK Then
                Dim sError As String = m_Properties_nHC.AreValuesOK()
                If sError = "" Then
                    m_epHost.ImplimmentProperties_try(Me, New CUpdateArgs(p_db.GetUpdateCycleId(EWithRecalculation.Yes), EUpdateFlags.Calculate, Nothing))
                    Return EEventBtnResult.OK
                End If
                MyMsgBox(sError, MsgBoxStyle.OkOnly, "There is a problem with the condition.", Nothing)
                Return EEventBtnResult.Retry
            End If
            Return resultBtn
        End Function
        ReadOnly Property p_NHC() As CProperties_NameHintAndCondition
            Get
                Return CType(m_epHost, CProperties_NameHintAndCondition)
            End Get
        End Property
    End Class
    '''<summary>
    '''       Show the user the developer specified items to create a new Spin table.
    ''' </summary>
    Class WGenericDlg_EPContainer_New_NHC_SpinTable
        Inherits WGenericDlg_EPContainer_New_NameHintAndCondition
        Friend Sub New(store As CStore, env As IEnv, etContext As CElementType)
            ' A new spin table starts with no term and an empty name and hint, which the user
            ' fills in before OK applies them.
            MyBase.New(store, etContext, New CSpinProperties(store, env, etContext, Nothing, "", ""), "New Spin Table.")
        End Sub
    End Class
    '''<summary>
    '''       Show the user the developer specified items to create a new Condition.
    ''' </summary>
    Class WGenericDlg_EPContainer_New_NHC_SpinCondition
        Inherits WGenericDlg_EPContainer_New_NameHintAndCondition
        Friend Sub New(store As CStore, env As IEnv, odContext As IObjDef)
            ' Same as for a spin table: a condition host with no term and an empty name and hint.
            MyBase.New(store, odContext, New CConditionProperties(store, env, odContext, Nothing, "", ""), "New Condition.")
        End Sub
    End Class

    ''' <summary>
    ''' One named condition column: a filter term and a width. It round-trips through WriteToBw and
    ''' the BinaryReader constructor.
    ''' </summary>
    Friend Class CViewItem_Cond

        Friend m_sName As String = ""
        Friend m_termCondition As CTerm 'This must be peristed in the data dictionary or be self contained.
        Friend m_iWidth As Integer = 0
        ''' <summary>
        ''' Lets the condition term resolve its references against zCreatedImgs; with no term this
        ''' does nothing.
        ''' </summary>
        Friend Sub AssureAbsoluteRefs(zCreatedImgs As System.Collections.ObjectModel.Collection(Of CCreatedImg))
            If m_termCondition IsNot Nothing Then
                m_termCondition.AssureAbsoluteRefs(zCreatedImgs)
            End If
        End Sub

        Sub New(sName As String, termCondition As CTerm, iWidth As Integer)
            m_sName = sName
            m_termCondition = termCondition
            m_iWidth = iWidth
        End Sub

        ''' <summary>
        ''' Layout: the name string, a Boolean flag for whether a term is present, the term's own
        ''' data only when the flag is True, then the width as Int32. For example, a condition with
        ''' no term and width 80 writes the name, False, 80. The reading constructor must follow
        ''' this exact order.
        ''' </summary>
        Public Sub WriteToBw(ByVal bw As System.IO.BinaryWriter)

            bw.Write(m_sName)
            If m_termCondition IsNot Nothing Then
                bw.Write(True)
                m_termCondition.WriteToBw(bw)
            Else
                bw.Write(False)
            End If
            bw.Write(m_iWidth)
        End Sub

        ''' <summary>
        ''' Reads fields in the order WriteToBw writes them. When the flag is False the term stays
        ''' Nothing and the next four bytes are the width.
        ''' </summary>
        Sub New(env As IEnv, br As System.IO.BinaryReader)

            m_sName = br.ReadString()
            If br.ReadBoolean() Then
                m_termCondition = gBrGetTerm(env, br)
            End If
            m_iWidth = br.ReadInt32()
        End Sub
    End Class


    Module modSpin

        ''' <summary>
        ''' Fills the spin table context menu strip from two command groups, "Edit" and "SpinTable",
        ''' both into the same strip.
        ''' </summary>
        Friend Sub InitSpinTableContextMenu(store As CStore, cmr As CCmdManager_Repository)

            cmr.InitToolStrip(store, "Edit", g_contextmenustripSpinTable)
            cmr.InitToolStrip(store, "SpinTable", g_contextmenustripSpinTable)
        End Sub
    End Module
End Namespace
