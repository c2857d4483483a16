' Holds the shared UI resources and helpers: image and bitmap lists filled from icon files, fonts,
' colors, help paths and modal message box routines. Field initializers run first, so g_Init loads
' the navigation and check-box images before Sub New loads the drop-down, close and rich-text
' icons and sets the help paths. MyMsgBox shows WGenericDlg_MsgBox owned by the form from
' GetMsgBoxParentForm, and suspends garbage collection while it is open. In the ImageLists each
' index constant is the position of its Add, so constants and load order must agree.
Option Strict On
Option Explicit On

Imports IXTETO.Element
Imports IXTETO.general
Imports IXTETO.calc
Imports IXTETO.Store
Imports IXTETO.engine
Imports IXTETO.UI_Commands

Imports System.Math


Namespace UI_General
Friend Module modUI_General

  ''' <summary>
  ''' Created during module initialization, before Sub New runs; its constructor assigns g_imglist,
  ''' the k_idImg values and g_bmlCheckBox. Those fields are declared below with no initializers,
  ''' and adding one would overwrite what this constructor set, because initializers run in
  ''' declaration order.
  ''' </summary>
  Friend g_Init As New CInit_UIGeneral

  Friend m_idOpened As Integer = 100

  Friend g_bmlDataDesign As CBitmapList

  Friend g_bmlCheckBox As CBitmapList
  ''' <summary>
  ''' Indexes into g_bmlCheckBox, which CInit_UIGeneral fills.
  ''' </summary>
  Friend Const g_imgCheckBox_Checked As Integer = 0
  Friend Const g_imgCheckBox_Checked_Dissabled As Integer = 1

  Friend g_imglist As ImageList
  Friend k_idImg_GoBack As Integer
  Friend k_idImg_GoForward As Integer
  Friend k_idImg_Goto As Integer

  'Standard command managers:
  '----------------------------------------------------------------------
  'Command managers cause the insert command menus to be displayed 
  'so that rtf commands targetted at the control or form ( Insert Table etc )
  'can find thier commands.
  Friend Const k_sCmdManager_RTF1 As String = "RTF1"
  Friend Const k_sCmdManager_RTF2 As String = "RTF2"
  Friend Const k_sCmdManager_RTF3 As String = "RTF3"
  '----------------------------------------------------------------------

  Friend g_fontTabs As System.Drawing.Font = New System.Drawing.Font(New System.Drawing.FontFamily("Arial"), 12, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel)
  Friend g_fontButtons As System.Drawing.Font = New System.Drawing.Font(New System.Drawing.FontFamily("Arial"), 12, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel)

  Friend g_colorGridViewButtons As System.Drawing.Color = System.Drawing.Color.FromArgb(255, 246, 206, 131)
  Friend g_colorGridViewButtons_fore As System.Drawing.Color = System.Drawing.Color.FromArgb(255, 0, 0, 0)

  Friend k_colorUnEnabled As System.Drawing.Color = System.Drawing.Color.FromKnownColor(System.Drawing.KnownColor.ControlDark)


  Friend g_colorViewButtons As System.Drawing.Color = System.Drawing.Color.FromArgb(255, 200, 200, 255)
  Friend g_colorViewItemButtons As System.Drawing.Color = System.Drawing.Color.FromArgb(255, 0, 128, 192)
  Friend g_colorViewItemButtons_fore As System.Drawing.Color = System.Drawing.Color.FromArgb(255, 255, 255, 255)
  ''' <summary>
  ''' Both storage colors are darkened through Darken by the factor 0.9, once, when the module
  ''' initializes.
  ''' </summary>
  Friend g_colorStorageButtons As System.Drawing.Color = Darken(System.Drawing.Color.FromArgb(255, 179, 215, 185), 0.9)
  Friend g_colorStorageButtons_dk As System.Drawing.Color = Darken(System.Drawing.Color.FromArgb(255, 130, 185, 155), 0.9)
  Friend g_ivgButtons As Integer = 2


  Friend g_imglistRTF As ImageList
  Friend g_imgPARA_CENTER As Integer
  Friend g_imgPARA_JUSTIFY As Integer
  Friend g_imgPARA_LEFT_JUSTIFY As Integer
  Friend g_imgPARA_LEFT_INDENT As Integer
  Friend g_imgPARA_LEFT_INDENT_DEC As Integer
  Friend g_imgPARA_LEFT_HANG As Integer
  Friend g_imgPARA_LEFT_HANG_DEC As Integer
  Friend g_imgPARA_BULLET As Integer
  Friend g_imgPARA_RIGHT_JUSTIFY As Integer
  Friend g_imgCHAR_FONTS As Integer
  Friend g_imgCHAR_BOLD_ON As Integer
  Friend g_imgCHAR_ITALIC_ON As Integer
  Friend g_imgCHAR_ULINE_ON As Integer
  Friend g_imgTABLE_INSERT As Integer
  Friend g_imgTABLE_DEL_CELLS As Integer
  Friend g_imgTABLE_INSERT_COL As Integer
  Friend g_imgTABLE_INSERT_ROW As Integer
  Friend g_imgTABLE_SHOW_GRID As Integer
  Friend g_imgINSERT_HLINK As Integer
  Friend g_imgINSERT_DRAW_OBJECT As Integer
  Friend g_imgEMBED_PICT As Integer

  '--- Help path: --------------
  Friend g_sHelpPath As String = ""
  Friend g_sHelpFile As String = ""
  Friend g_sHelpPagesPath As String = ""
  '----------------------------

  Friend g_bmlDropDownBtn As New CBitmapList(2)
  Friend g_iImgIndex_DropDownBtn_DropDown As Integer
  Friend g_iImgIndex_DropDownBtn_DropUp As Integer
  ''' <summary>
  ''' True only while a MyMsgBox dialog is open; MyMsgBox sets and clears it.
  ''' </summary>
  Friend g_bBugFix_NoFocus As Boolean = False
  Friend Const k_sCheckStateType_Combo_textAndMainList As String = "Combo_textAndMainList"
  Friend Const g_iImgIndex_DropDownBtn_ExpandDown As Integer = 0
  Friend Const g_iImgIndex_DropDownBtn_Contract As Integer = 1

  Friend g_bmlSmallClose As New CBitmapList(1)
  Friend g_iImg_Close As Integer = 0

  Sub New()
    ' At this point g_iImgIndex_DropDownBtn_DropDown still holds its default 0, since it is
    ' assigned below, so the close icon lands at index 0, the one g_iImg_Close names.
    g_bmlSmallClose.AddBitmapFromFile(g_iImgIndex_DropDownBtn_DropDown, g_sIconPath() & "/Close.ico")

    g_iImgIndex_DropDownBtn_DropDown = 0
    g_bmlDropDownBtn.AddBitmapFromFile(g_iImgIndex_DropDownBtn_DropDown, g_sIconPath() & "/RefCmdMenu.ico")
    g_iImgIndex_DropDownBtn_DropUp = 1
    g_bmlDropDownBtn.AddBitmapFromFile(g_iImgIndex_DropDownBtn_DropUp, g_sIconPath() & "/RefCmdMenu_up.ico")

    ' Paths are rooted at the startup folder; a startup path of C:\App gives
    ' C:\App\help\BrabeVik.chm and C:\App\WHelpPages.
    g_sHelpPath = PubGen.g_AppData.StartupPath & "\help"
    g_sHelpFile = g_sHelpPath & "\BrabeVik.chm"
    g_sHelpPagesPath = PubGen.g_AppData.StartupPath & "\WHelpPages"

    ' Each index constant must equal the number of images added before it. JustifyBoth is the 18th
    ' Add, so g_imgPARA_JUSTIFY is 17, and inserting an icon mid-list shifts every later index.
    ' Image.FromFile throws when a file is missing, and an exception here fails module
    ' initialization.
    g_imglistRTF = New ImageList
    g_imgPARA_CENTER = 0
    g_imglistRTF.Images.Add(System.Drawing.Image.FromFile(g_sIconPath() & "/JustifyCentre.ico"))
    g_imgPARA_LEFT_JUSTIFY = 1
    g_imglistRTF.Images.Add(System.Drawing.Image.FromFile(g_sIconPath() & "/JustifyLeft.ico"))
    g_imgPARA_LEFT_INDENT = 2
    g_imglistRTF.Images.Add(System.Drawing.Image.FromFile(g_sIconPath() & "/IndentAdd.ico"))
    g_imgPARA_LEFT_INDENT_DEC = 3
    g_imglistRTF.Images.Add(System.Drawing.Image.FromFile(g_sIconPath() & "/IndentSub.ico"))
    g_imgPARA_RIGHT_JUSTIFY = 4
    g_imglistRTF.Images.Add(System.Drawing.Image.FromFile(g_sIconPath() & "/JustifyRight.ico"))
    g_imgCHAR_FONTS = 5
    g_imglistRTF.Images.Add(System.Drawing.Image.FromFile(g_sIconPath() & "/Font.ico"))
    g_imgCHAR_BOLD_ON = 6
    g_imglistRTF.Images.Add(System.Drawing.Image.FromFile(g_sIconPath() & "/Bold.ico"))
    g_imgCHAR_ITALIC_ON = 7
    g_imglistRTF.Images.Add(System.Drawing.Image.FromFile(g_sIconPath() & "/Italic.ico"))
    g_imgCHAR_ULINE_ON = 8
    g_imglistRTF.Images.Add(System.Drawing.Image.FromFile(g_sIconPath() & "/Underline.ico"))
    g_imgTABLE_INSERT = 9
    g_imglistRTF.Images.Add(System.Drawing.Image.FromFile(g_sIconPath() & "/TableNew.ico"))
    g_imgTABLE_DEL_CELLS = 10
    g_imglistRTF.Images.Add(System.Drawing.Image.FromFile(g_sIconPath() & "/TableDeleteCells.ico"))
    g_imgTABLE_INSERT_COL = 11
    g_imglistRTF.Images.Add(System.Drawing.Image.FromFile(g_sIconPath() & "/TableNewColumn.ico"))
    g_imgTABLE_INSERT_ROW = 12
    g_imglistRTF.Images.Add(System.Drawing.Image.FromFile(g_sIconPath() & "/TableNewRow.ico"))
    g_imgTABLE_SHOW_GRID = 13
    g_imglistRTF.Images.Add(System.Drawing.Image.FromFile(g_sIconPath() & "/TableShowGrid.ico"))
    g_imgINSERT_HLINK = 14
    g_imglistRTF.Images.Add(System.Drawing.Image.FromFile(g_sIconPath() & "/LinkNew.ico"))
    g_imgINSERT_DRAW_OBJECT = 15
    g_imglistRTF.Images.Add(System.Drawing.Image.FromFile(g_sIconPath() & "/DrawNew.ico"))
    g_imgEMBED_PICT = 16
    g_imglistRTF.Images.Add(System.Drawing.Image.FromFile(g_sIconPath() & "/PictureNew.ico"))
    g_imgPARA_JUSTIFY = 17
    g_imglistRTF.Images.Add(System.Drawing.Image.FromFile(g_sIconPath() & "/JustifyBoth.ico"))
    g_imgPARA_BULLET = 18
    g_imglistRTF.Images.Add(System.Drawing.Image.FromFile(g_sIconPath() & "/BulletToggle.ico"))
    g_imgPARA_LEFT_HANG = 19
    g_imglistRTF.Images.Add(System.Drawing.Image.FromFile(g_sIconPath() & "/HangPlus.ico"))
    g_imgPARA_LEFT_HANG_DEC = 20
    g_imglistRTF.Images.Add(System.Drawing.Image.FromFile(g_sIconPath() & "/HangMinus.ico"))
  End Sub

  '------------------------------------------------------------------------
  Public Function GetWarningImage() As System.Drawing.Image
    ' With no icon path set, nothing is read and Nothing is returned. Otherwise each call loads a
    ' new bitmap with white made transparent, so each caller holds its own copy.
    If g_sIconPath() <> "" Then
      Dim image As New System.Drawing.Bitmap(g_sIconPath() & "/warning48.bmp")
      image.MakeTransparent(System.Drawing.Color.White)

      Return image
    Else
      Return Nothing
    End If
  End Function

  'Func: MyMsgBox()
  '------------------------------------------------------------------------
  Public Function MyMsgBox(ByVal store As CStore, ByVal linkdescHelp As CLinkDesc, ByVal Prompt As String, Optional ByVal Buttons As MsgBoxStyle = MsgBoxStyle.OkOnly, Optional ByVal Title As String = "", Optional ByVal imageType As System.Drawing.Image = Nothing) As MsgBoxResult
    ' -1 means garbage collection was not suspended, so nothing is resumed later.
    Dim iPrevState As Integer = -1

    g_bBugFix_NoFocus = True

    If m_SuspendableGarbageControl IsNot Nothing Then
      iPrevState = m_SuspendableGarbageControl.SuspendGarbageCollection()
    End If

    Dim form As New WGenericDlg_MsgBox(store, Title.ToString, Prompt.ToString, Buttons, imageType)

    If linkdescHelp IsNot Nothing Then
      form.AddHelpLink(linkdescHelp)
    End If

    ' The dialog is modal; its owner is the newest live form registered with SetMsgBoxParentForm,
    ' or none.
    form.ShowDialog(GetMsgBoxParentForm())

    Dim result As MsgBoxResult = form.p_MsgBoxResult
    form.Dispose()

    ' Passes back the state that SuspendGarbageCollection returned, and only when a suspension was
    ' made.
    If iPrevState >= 0 Then
      m_SuspendableGarbageControl.ResumeGarbageCollection(iPrevState)
    End If

    g_bBugFix_NoFocus = False

    Return result
  End Function


  ''' <summary>
  ''' Shortcut with no store and no help link.
  ''' </summary>
  Public Function MyMsgBox(ByVal Prompt As String, Optional ByVal Buttons As MsgBoxStyle = MsgBoxStyle.OkOnly, Optional ByVal Title As String = "", Optional ByVal imageType As System.Drawing.Image = Nothing) As MsgBoxResult
    Return MyMsgBox(Nothing, Nothing, Prompt, Buttons, Title, imageType)
  End Function

  ''' <summary>
  ''' Every item on the strip must be a ToolStripMenuItem; a separator or other item type fails the
  ''' cast in the For Each loop.
  ''' </summary>
  Friend Function MakeContextMenuStateCheck(ByVal m As System.Windows.Forms.ToolStrip) As TestScript.CCheckState

    Dim mi As System.Windows.Forms.ToolStripMenuItem
    Dim zmi As New Collection
    For Each mi In m.Items
      zmi.Add(mi)
    Next

    Return MakeContextMenuStateCheck(zmi)

  End Function

  ''' <summary>
  ''' Builds a tree rooted at "Menu" with one node per item, named by its text and enabled flag. An
  ''' item with a drop-down is followed by a sibling subtree built the same way. For example, an
  ''' enabled "Open" with a disabled child "Recent" yields "Open(True)" followed by a "Menu" node
  ''' containing "Recent(False)". The same ToolStripMenuItem precondition applies.
  ''' </summary>
  Friend Function MakeContextMenuStateCheck(ByVal zmi As Collection) As TestScript.CCheckState
    Dim cstate As New TestScript.CCheckState("Menu", Nothing)

    Dim mi As System.Windows.Forms.ToolStripMenuItem
    For Each mi In zmi
      cstate.AddSubState(New TestScript.CCheckState(mi.Text & "(" & mi.Enabled.ToString & ")", Nothing), 0)
      If mi.DropDown.Items.Count > 0 Then
        Dim mi2 As System.Windows.Forms.ToolStripMenuItem
        Dim zmi2 As New Collection
        For Each mi2 In mi.DropDown.Items
          zmi2.Add(mi2)
        Next
        cstate.AddSubState(MakeContextMenuStateCheck(zmi2), 0)
      End If
    Next

    Return cstate

  End Function


  ''' <summary>
  ''' When the navigation has any type, OnNavigate is raised with EditControl as the source and True
  ''' is returned. With ENavType.None nothing is raised and False is returned.
  ''' </summary>
  Friend Function StandardCmdKeyNavigation(ByVal nav As Navigation, ByVal OnNavigate As deligateOnNavigate) As Boolean
    If nav.m_NavType <> ENavType.None Then
      OnNavigate.Invoke(New CEventArgs_Navigate(nav, ENavSource.EditControl))
      Return True
    Else
      Return False
    End If
  End Function

  Public Delegate Sub deligateOnNavigate(ByVal e As CEventArgs_Navigate)

  Public Function SetMyControlValue(ByVal db As CDataBase, ByVal mc As IMyControl, ByVal value As Object) As ETryOpenResult
    mc.SetValue(value)
  End Function

  ''' <summary>
  ''' Shows WNoFocusMsgBox modally with the given title and message. Unlike MyMsgBox, it uses the
  ''' explicit parent instead of the registered stack, leaves g_bBugFix_NoFocus and garbage
  ''' collection alone, and returns no result.
  ''' </summary>
  Friend Sub NoFocusMsgBox(ByVal sMsg As String, ByVal sTitle As String, Optional ByVal formParent As Form = Nothing)
    Dim form As New WNoFocusMsgBox
    form.Text = sTitle
    form.c_lblMsg.Text = sMsg
    form.ShowDialog(formParent)
    form.Dispose()
  End Sub


End Module

''' <summary>
''' Loads the navigation image list and the check-box bitmaps into module fields; each construction
''' replaces them with new lists. The k_idImg values are the positions of the Add calls, as in the
''' rich-text list.
''' </summary>
Friend Class CInit_UIGeneral

  Sub New()
    g_imglist = New ImageList
    k_idImg_GoBack = 0
    g_imglist.Images.Add(System.Drawing.Image.FromFile(g_sIconPath() & "/BrowseGoBack.ico"))
    k_idImg_GoForward = 1
    g_imglist.Images.Add(System.Drawing.Image.FromFile(g_sIconPath() & "/BrowseGoForward.ico"))
    k_idImg_Goto = 2
    g_imglist.Images.Add(System.Drawing.Image.FromFile(g_sIconPath() & "/ElementBrowseTo.ico"))

    g_bmlCheckBox = New CBitmapList(2)
    g_bmlCheckBox.AddBitmapFromFile(g_imgCheckBox_Checked, g_sIconPath() & "/checked.ico")
    g_bmlCheckBox.AddBitmapFromFile(g_imgCheckBox_Checked_Dissabled, g_sIconPath() & "/checkedDissabled.ico")
  End Sub

End Class
End Namespace
