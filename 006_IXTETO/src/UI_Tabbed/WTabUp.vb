Option Strict On
Option Explicit On

Imports System.Drawing.Printing
Imports System.Drawing

Imports System.Windows.Forms

Imports TestScript

Imports IXTETO.calc
Imports IXTETO.Reports
Imports IXTETO.Element
Imports IXTETO.UI_Page
Imports IXTETO.UI_Help
Imports IXTETO.UI_User
Imports IXTETO.UI_Clause
Imports IXTETO.UI_General
Imports IXTETO.UI_Commands
Imports IXTETO.Store

Namespace UI_Tabbed
Partial Friend MustInherit Class WTabUp
Inherits CMargined
Implements TestScript.ICheckstateSuppler, ITab, IProcessCmdKey

Overridable Function DoPreSaveTemplateActions_val() As general.EOpenResult
Return general.EOpenResult.OK
End Function
''' <summary>
''' Handles no keys; returning False leaves every key unhandled here.
''' </summary>
Friend Overridable Function ProcessCmdKey_FromForm(ByVal key As Keys) As Boolean Implements IProcessCmdKey.ProcessCmdKey_FromForm
Select Case key
End Select
ProcessCmdKey_FromForm = False
End Function
''' <summary>
''' "CheckState" with k_sCheckType_WholeTab puts the tab's check state in bufferAck, so a tab
''' receiving it must override GetCheckState to return a value. An unknown check type returns error
''' text, and other acts go to the base.
''' </summary>
Friend Overrides Function DoAct(ByVal idAct As String, ByVal arg As TestScript.CActArg, ByRef bufferAck() As Byte) As String
DoAct = ""
Select Case idAct
    Case "CheckState"
        ' arg must be a CActArg_Text here, or DirectCast throws.
        Dim arg2 As CActArg_Text = DirectCast(arg, CActArg_Text)
        Select Case arg2.p_sText0
            Case k_sCheckType_WholeTab
                bufferAck = Me.GetCheckState.MakeBuffer()
            Case Else
                DoAct = "StateCheck type '" & arg2.p_sText0 & "' not recognized."
        End Select
    Case Else
        DoAct = MyBase.DoAct(idAct, arg, bufferAck)
End Select
End Function
Public Overridable Sub ClearHost()
'Does Nothing.
End Sub
Public ReadOnly Property p_bSelected() As Boolean
Get
    ' True only when a parent is set, it has a selected tab, and that tab's control is this
    ' instance.
    Return Not m_tabsParent Is Nothing AndAlso Not m_tabsParent.p_SelectedTab Is Nothing AndAlso m_tabsParent.p_SelectedTab.p_control Is Me
End Get
End Property
Sub AddFlatButton(ByVal btn As CTriButton, ByRef iRight As Integer, ByVal yOffset As Integer, ByVal YOrigin As EYOrigin, ByVal colorBtnForeGround As Color)
Controls.Add(btn)
btn.p_iVOffsetCorrection = 0
btn.p_bDim = False
' Starts hidden; the caller shows it.
btn.Visible = False
btn.ForeColor = colorBtnForeGround
btn.p_bTakesFocus = True
AddButton(btn, iRight, yOffset, YOrigin)
End Sub
''' <summary>
''' Places controls left to right from iRight, then moves iRight past the control plus a 6-pixel
''' gap. For example, at 10 with width 80, the next control starts at 96.
''' </summary>
Sub AddButton(ByVal c As Control, ByRef iRight As Integer, ByVal yOffset As Integer, ByVal YOrigin As EYOrigin)
Controls.Add(c)
AddNewPostionable(New CPositionable(c, EXOrigin.Left, YOrigin, New Point(iRight, yOffset)))
iRight = iRight + c.Width + 6
End Sub
Friend Overridable Function SetRoot_try(ByVal eiid As CEIID) As general.ETryOpenResult
Return general.ETryOpenResult.OK
End Function
Friend Overridable Sub Event_Hidden() Implements ITab.Event_Hidden
'This event is called when the tab is hidden.  E.G.:  a user selects another tab in the tab control.
'DO NOT PASS THIS EVENT TO SUB/EXTERNAL TABS, BUT IF WE SHOW/HIDE A CONTAINER CONTROL, WHICH IS NOT A TAB,
'pass this to the children tabs.
End Sub
Friend Overridable Sub Event_Revealed() Implements ITab.Event_Revealed
'This event is called when the tab is Revealed.  E.G.:  a user selects the tab.
'DO NOT PASS THIS EVENT TO SUB/EXTERNAL TABS, BUT IF WE SHOW/HIDE A CONTAINER CONTROL, WHICH IS NOT A TAB,
'pass this to the children tabs.
End Sub
''' <summary>
''' Only store and env are set here. The parent comes later through SetParent, and the command
''' manager through SetCmdManamgerReposotory.
''' </summary>
Public Sub New(ByVal store As CStore, ByVal env As IEnv)
m_store = store
m_env = env
End Sub
Public Overridable Function Update_try(ByVal ua As CUpdateArgs) As general.ETryOpenResult
Update_try = general.ETryOpenResult.OK
End Function
Public Overridable Sub MarkNonGarbage(ByVal idGarbageCollectionCycle As CUpdateArgs)
End Sub
Friend Sub SetCmdManamgerReposotory(ByVal cmr As CCmdManager_Repository) Implements ITab.SetCmdManamgerReposotory
m_cmr = cmr
' Subclasses react to the new repository in Event_CmrSet, which runs only after m_cmr is set.
Event_CmrSet()
End Sub
Public Overridable Sub Event_CmrSet()
End Sub
Friend Overridable ReadOnly Property p_bShowBeforeRevealedEvent() As Boolean Implements ITab.p_bShowBeforeRevealedEvent
Get
    Return False
End Get
End Property
Friend Overridable Sub Event_Removed() Implements ITab.Event_Removed
End Sub
Friend Overridable Sub Depopulate() Implements ITab.Depopulate
End Sub
Friend Overridable Function AboutToChange_val(ByVal ca As CChangeArgs) As general.EOpenResult Implements ITab.AboutToChange_val
Return general.EOpenResult.OK
End Function

Friend Overridable Sub SetEditMode(ByVal EditMode As EEditMode, ByVal ReformatNow As EReformatNow) Implements ITab.SetEditMode
'The Resourse View edit mode.  Above and beyond "Editmode", the resourse view can be set to "v" which will allow it to edit "View" characteristics.
End Sub
Friend Overridable Function MakeDocumentForPrinting(ByVal pd As PrintDocument, ByVal iWidth As Integer) _
    As Object Implements ITab.MakeDocumentForPrinting
MakeDocumentForPrinting = Nothing
End Function

Protected Overridable Sub Event_TabDoubleClicked() Implements ITab.Event_TabDoubleClicked
End Sub
Friend Overridable ReadOnly Property p_Image() As Image Implements ITab.p_Image
Get
    Return Nothing
End Get
End Property
Public Sub SetParent(ByVal tabsParent As WTabs)
m_tabsParent = tabsParent
End Sub
''' <summary>
''' The base returns Nothing; see the CheckState act in DoAct.
''' </summary>
Friend Overridable Function GetCheckState() As CCheckState Implements TestScript.ICheckstateSuppler.GetCheckState
GetCheckState = Nothing
End Function
End Class
End Namespace
