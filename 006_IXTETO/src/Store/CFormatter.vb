' Supplies the formatters and dialogs that the store's editing UI uses. The formatters validate
' and show a value as a pick from a fixed string list or from an enumeration type's values. The
' dialog classes are built in layers: WGenericDlg_SafeFromGarbageCollection suspends the store's
' garbage collection from construction until close, and WGenericDlg_WinName and WGenericDlg_Wizard
' build on it. The wizard keeps an ordered list of page controls and shows one page at a time
' through SetWizPage. It sets Back, Next and Finish enabling from the current index. Each
' formatter builds an empty edit control for an access mode, checks typed text in IsEditValueOK
' and compares itself to another formatter through IsSameAs.
Option Strict On
Option Explicit On
Imports IXTETO.general.modGeneral
Imports IXTETO.general.modGenerlPublic
Imports IXTETO.Element.modElement
Imports IXTETO.calc.modCalc
Imports IXTETO.UI_General
Imports IXTETO.general

Namespace Store
''' <summary>
''' Holds an ordered list of allowed strings. Duplicates are kept because Collection.Add is called
''' without a key. The list order is what the dropdown shows and what IsSameAs compares.
''' </summary>
Class CFormatter_StrList
    Inherits general.CFormatter

    Private m_zStrings As Collection = New Collection

    ''' <summary>
    ''' Expects f to be a CFormatter_StrList, since CType throws InvalidCastException for any other
    ''' formatter type. Two lists match only when they have the same count and the same string at
    ''' each position, so [a, b] against [b, a] fails on the first pair.
    ''' </summary>
    Public Overrides Function IsSameAs(ByVal f As general.CFormatter) As Boolean
        Dim formatterCast As CFormatter_StrList = CType(f, CFormatter_StrList)
        If formatterCast.m_zStrings.Count <> m_zStrings.Count Then Return False
        Dim iter2 As IEnumerator = formatterCast.m_zStrings.GetEnumerator
        For Each sVal1 As String In m_zStrings
            ' iter2 advances in step with the For Each loop. The count check above keeps it from
            ' running past its end.
            iter2.MoveNext()
            If sVal1 <> CType(iter2.Current, String) Then Return False
        Next
        Return True
    End Function 'IsSameAs

    ''' <summary>
    ''' Read-write mode gives a dropdown-list combo filled with the strings in list order, so the
    ''' user can only pick an existing entry. Any other mode gives the standard read-only label. The
    ''' strings are copied into the combo when it is built, so later AddValue calls do not reach
    ''' controls that already exist.
    ''' </summary>
    Friend Overrides Function GetEmptyEditControl(ByVal AccessMode As EAccessMode) As IMyControl
        If AccessMode = EAccessMode.AccessReadWrite Then
            Dim control As CComboBox = New CComboBox()
            control.Font = New Font(control.Font, FontStyle.Regular)
            control.DropDownStyle = ComboBoxStyle.DropDownList
            Dim sVal As String
            For Each sVal In m_zStrings
                control.Items.Add(sVal)
            Next
            control.CausesValidation = True
            control.BackColor = Color.Empty
            Return control
        Else
            Dim l As general.WLabel = GetStandardReadonlyLabel()
            l.BackColor = Color.Empty
            Return l
        End If
    End Function 'GetEmptyEditControl

    Public Sub New()
        MyBase.new()
    End Sub 'New

    ''' <summary>
    ''' Appends to the end of the list with no duplicate check. Adding the same string twice shows
    ''' it twice in the dropdown and changes what IsSameAs compares.
    ''' </summary>
    Friend Sub AddValue(ByVal str As String)
        m_zStrings.Add(str)
    End Sub

    ''' <summary>
    ''' Seeds the list with each enumeration value's name, in p_zVals order. Only the names are
    ''' copied, so later changes to the enumeration type do not show up here.
    ''' </summary>
    Public Sub New(ByVal ent As calc.CEnumTypeDef)
        MyBase.new()
        Dim ev As calc.CEnumVal
        For Each ev In ent.p_zVals
            m_zStrings.Add(ev.m_sName)
        Next
    End Sub

    ''' <summary>
    ''' Linear search that returns True on the first equal string.
    ''' </summary>
    Friend Function IsStrInList(ByVal str As String) As Boolean
        Dim sVal As String
        For Each sVal In m_zStrings
            If sVal = str Then Return True
        Next
        Return False
    End Function 'IsStrInList

    ''' <summary>
    ''' Text is valid only when it equals a listed string. Unlike the enumeration formatters, blank
    ''' text is not accepted unless the list itself holds a blank entry. sError is never set.
    ''' </summary>
    Friend Overrides Function IsEditValueOK(ByVal sText As Object, Optional ByRef sError As String = "") As Boolean
        Return IsStrInList(CType(sText, String))
    End Function 'IsEditValueOK


End Class 'CFormatter_StrList

''' <summary>
''' Dialog that registers a window name when it is constructed and clears the name when a close goes
''' through.
''' </summary>
Class WGenericDlg_WinName
    Inherits WGenericDlg_SafeFromGarbageCollection
    Public Sub New(ByVal store As CStore, ByVal sWinName As String)
        MyBase.New(store)
        SetWinName(sWinName)
    End Sub 'New

    ''' <summary>
    ''' ClearWinName runs only when no handler has set e.Cancel, so a cancelled close keeps
    ''' the name.
    ''' </summary>
    Protected Overrides Sub OnClosing(ByVal e As System.ComponentModel.CancelEventArgs)
        MyBase.OnClosing(e)
        If Not e.Cancel Then ClearWinName()
    End Sub 'OnClosing


End Class 'WGenericDlg_WinName


''' <summary>
''' Pairs each suspend with one resume. The value returned by SuspendGarbageCollection is kept and
''' handed back to ResumeGarbageCollection in OnClosed.
''' </summary>
Class WGenericDlg_SafeFromGarbageCollection
    Inherits UI_General.WGenericDlg

    ''' <summary>
    ''' Value returned by SuspendGarbageCollection; it must reach ResumeGarbageCollection unchanged.
    ''' </summary>
    Private m_iGarbageCollectionSuspensionLevel As Int32

    Public Sub New(ByVal store As CStore)
        MyBase.New(store, "", "")
        m_store = store
        m_iGarbageCollectionSuspensionLevel = store.SuspendGarbageCollection()

    End Sub 'New
    Protected Overrides Sub OnClosed(ByVal e As System.EventArgs)
        ' The resume runs after the base close handling. Collection therefore stays suspended
        ' while any Closed event handlers raised by the base run.
        MyBase.OnClosed(e)
        m_store.ResumeGarbageCollection(m_iGarbageCollectionSuspensionLevel)

    End Sub 'OnClosed
End Class 'WGenericDlg_SafeFromGarbageCollection

''' <summary>
''' Multi-page dialog. Pages are added with AddPage and shown one at a time through SetWizPage, and
''' the Next and Back buttons move one index at a time. Subclasses hook Event_AboutToSetWizPage and
''' Event_WizPageSet and may override ReviewWizardBtnEnabling.
''' </summary>
Class WGenericDlg_Wizard
    Inherits WGenericDlg_SafeFromGarbageCollection
    Implements general.ITearDown

    ''' <summary>
    ''' One registered page: its control, the name and hint shown with it, and how SetPanel
    ''' positions it.
    ''' </summary>
    Private Class CWizPage
        Friend c_page As Control
        Friend m_sName As String = ""
        Friend m_sComment As String = ""
        Friend m_AutoPosition As UI_General.EAutoPosition = UI_General.EAutoPosition.Centre

        Public Sub New(ByVal page As Control, ByVal sName As String, _
                        ByVal sComment As String, ByVal AutoPosition As UI_General.EAutoPosition)
            c_page = page
            m_sName = sName
            m_sComment = sComment
            m_AutoPosition = AutoPosition
        End Sub 'New
    End Class 'CWizPage

    Private m_zWizPages As System.Collections.ObjectModel.Collection(Of CWizPage) = New System.Collections.ObjectModel.Collection(Of CWizPage)
    ''' <summary>
    ''' Stays -1 until the first SetWizPage call, so until then p_CurrentWizPage is Nothing and
    ''' p_iCurrentWizPage reports -1. The constructor shows no page, so the caller must call
    ''' SetWizPage(0) to show the first one.
    ''' </summary>
    Private m_iCurrentlySetWizPage As Int32 = -1

    'IMPLEMENTS ITearDown
    Public Sub DoTearDown() Implements general.ITearDown.DoTearDown
        Dim wizPage As CWizPage
        ' Only page controls with no parent are torn down here. A page that is still parented is
        ' skipped.
        For Each wizPage In m_zWizPages
            If wizPage.c_page.Parent Is Nothing Then TearDownAndDispose_ControlTree(wizPage.c_page)
        Next
    End Sub 'DoTearDown

    Public ReadOnly Property p_iCurrentWizPage() As Int32
        Get
            Return m_iCurrentlySetWizPage
        End Get
    End Property 'p_iCurrentWizPage

    ''' <summary>
    ''' Runs after the new index is stored and the buttons are refreshed, so an override sees the
    ''' final state.
    ''' </summary>
    Public Overridable Sub Event_WizPageSet(ByVal iPage As Int32)

    End Sub 'Event_WizPageSet

    ''' <summary>
    ''' Runs before the panel is swapped. At that point p_iCurrentWizPage still returns the previous
    ''' index, or -1 if no page was shown yet.
    ''' </summary>
    Public Overridable Sub Event_AboutToSetWizPage(ByVal iPage As Int32)

    End Sub 'Event_AboutToSetWizPage

    ''' <summary>
    ''' An out-of-range index, including -1, gives Nothing instead of throwing.
    ''' </summary>
    Private ReadOnly Property p_WizPage(ByVal iPage As Int32) As CWizPage
        Get
            If iPage >= 0 And iPage < m_zWizPages.Count Then
                Return m_zWizPages(iPage)
            Else
                Return Nothing
            End If
        End Get
    End Property 'p_WizPage

    ''' <summary>
    ''' Limits each request to what the current position allows. Next is enabled only when a later
    ''' page exists, and Back only when the current index is above 0. For example, with 3 pages and
    ''' index 2, Next stays disabled even if bNext is True. bFinish is passed through unchanged.
    ''' </summary>
    Public Sub SetWizardButtonEnabling(ByVal bBack As Boolean, _
                                        ByVal bNext As Boolean, _
                                        ByVal bFinish As Boolean)
        SetButtonEnableState(bFinish, True, bNext And (m_iCurrentlySetWizPage < p_iNumPages - 1), bBack And (m_iCurrentlySetWizPage > 0))
    End Sub

    Private ReadOnly Property p_CurrentWizPage() As CWizPage
        Get
            If m_iCurrentlySetWizPage >= 0 Then Return p_WizPage(m_iCurrentlySetWizPage)
            Return Nothing
        End Get
    End Property

    Private ReadOnly Property p_CurrentWizPage_Control() As Control
        Get
            Dim wizPage As CWizPage = p_CurrentWizPage
            If wizPage IsNot Nothing Then Return (wizPage.c_page)
            Return Nothing
        End Get
    End Property 'p_CurrentWizPage_Control

    Public ReadOnly Property p_iNumPages() As Int32
        Get
            Return m_zWizPages.Count
        End Get
    End Property 'p_iNumPages

    ''' <summary>
    ''' Back button: moves down one page unless already on the first page. Returns Retry whether or
    ''' not the page changed.
    ''' </summary>
    Protected Overrides Function Event_Other2() As UI_General.EEventBtnResult
        If m_iCurrentlySetWizPage > 0 Then SetWizPage(m_iCurrentlySetWizPage - 1)
        Return UI_General.EEventBtnResult.Retry
    End Function

    ''' <summary>
    ''' Next button: moves up one page unless already on the last page. Returns Retry whether or not
    ''' the page changed.
    ''' </summary>
    Protected Overrides Function Event_Other() As UI_General.EEventBtnResult
        If m_iCurrentlySetWizPage < p_iNumPages - 1 Then SetWizPage(m_iCurrentlySetWizPage + 1)
        Return UI_General.EEventBtnResult.Retry
    End Function

    ''' <summary>
    ''' Default rule: Back and Next are requested on, and Finish is enabled only on the last page.
    ''' For example, with 4 pages on index 3, bCanMoveForward is False, so Finish is enabled and
    ''' Next is limited to off.
    ''' </summary>
    Public Overridable Sub ReviewWizardBtnEnabling()
        Dim bCanMoveForward As Boolean = (m_iCurrentlySetWizPage < p_iNumPages - 1)
        SetWizardButtonEnabling(True, True, Not bCanMoveForward)
    End Sub

    ''' <summary>
    ''' Other is registered as Next and Other2 as Back. That is why Event_Other moves forward and
    ''' Event_Other2 moves backward.
    ''' </summary>
    Public Sub New(ByVal store As CStore, ByVal sTitle As String)
        MyBase.New(store)
        Me.Text = sTitle
        AddButton(UI_General.EGenericBtn.Cancel, "Cancel")
        AddButton(UI_General.EGenericBtn.OK, "Finish")
        AddButton(UI_General.EGenericBtn.Other, "Next")
        AddButton(UI_General.EGenericBtn.Other2, "Back")
    End Sub 'New

    ''' <summary>
    ''' Pages are indexed in the order they are added. Adding a page neither shows it nor refreshes
    ''' the buttons.
    ''' </summary>
    Public Sub AddPage(ByVal c As Control, _
            ByVal sPageName As String, ByVal sPageComment As String, _
            ByVal AutoPosition As UI_General.EAutoPosition)
        m_zWizPages.Add(New CWizPage(c, sPageName, sPageComment, AutoPosition))
    End Sub

    Public Sub SetWizPage(ByVal iPage As Int32)
        ' Returns early for the page already shown or for an out-of-range index, so neither hook
        ' fires in those cases.
        If m_iCurrentlySetWizPage = iPage Then Return
        Dim wizPage As CWizPage = p_WizPage(iPage)
        If wizPage Is Nothing Then Return
        Event_AboutToSetWizPage(iPage)
        SetPanel(wizPage.c_page, wizPage.m_AutoPosition)
        SetNameAndHint(wizPage.m_sName, wizPage.m_sComment)
        ' The name and hint rows are hidden when the page leaves them blank.
        p_IsNameVisible = CBool(wizPage.m_sName <> "")
        p_IsHintVisible = CBool(wizPage.m_sComment <> "")
        ' The index must be stored before ReviewWizardBtnEnabling, because that method reads it to
        ' decide Finish, Next and Back.
        m_iCurrentlySetWizPage = iPage
        ReviewWizardBtnEnabling()
        Event_WizPageSet(iPage)
    End Sub 'SetWizPage
End Class 'WGenericDlg_Wizard

''' <summary>
''' Formatter over an enumeration type. The edit value is a value's name, and the stored object is
''' the CEnumVal.
''' </summary>
Class CFormatter_Enumeration
    Inherits general.CFormatter
    Private m_ent As calc.CEnumTypeDef

    ''' <summary>
    ''' Equal only when both formatters refer to the very same CEnumTypeDef instance; two type defs
    ''' with identical values still differ. Like CFormatter_StrList.IsSameAs, it expects f to be of
    ''' its own class.
    ''' </summary>
    Public Overrides Function IsSameAs(ByVal f As general.CFormatter) As Boolean
        Dim formatterCast As CFormatter_Enumeration = CType(f, CFormatter_Enumeration)
        Return CBool(formatterCast.m_ent Is m_ent)
    End Function 'IsSameAs

    Public Sub New(ByVal ent As calc.CEnumTypeDef)
        MyBase.New()
        m_ent = ent
    End Sub 'New

    ''' <summary>
    ''' The combo is non-editable. Its items are CToolTipItem entries built from each value's name,
    ''' passed twice, and the value's hint, in p_zVals order.
    ''' </summary>
    Friend Overrides Function GetEmptyEditControl(ByVal AccessMode As EAccessMode) As IMyControl
        If AccessMode = EAccessMode.AccessReadWrite Then
            Dim control As CComboBox = New CComboBox()
            control.Font = New Font(control.Font, FontStyle.Regular)
            control.DropDownStyle = ComboBoxStyle.DropDownList
            control.p_bIsTextEditable = False
            control.SetTextAgainstLeftLimit()
            Dim ev As calc.CEnumVal
            For Each ev In m_ent.p_zVals
                control.Items.Add(New CToolTipItem(ev.m_sName, ev.m_sName, ev.m_sHint))
            Next
            control.CausesValidation = True
            control.BackColor = Color.Empty
            Return control
        Else
            Return GetStandardReadonlyLabel()
        End If
    End Function 'GetEmptyEditControl

    Friend Overrides Sub GetEditValueFromObject(ByVal value As Object, ByRef objectRet As Object)
        If value IsNot Nothing Then
            ' The check compares exact types with GetType, so only a CEnumVal itself gives its
            ' name. Nothing or any other object gives an empty edit value.
            If value.GetType() Is GetType(calc.CEnumVal) Then
                Dim ev As calc.CEnumVal = CType(value, calc.CEnumVal)
                If ev IsNot Nothing Then
                    objectRet = ev.m_sName
                Else
                    objectRet = ""
                End If
            Else
                objectRet = ""
            End If
        Else
            objectRet = ""
        End If
    End Sub 'GetEditValueFromObject

    ''' <summary>
    ''' Maps a name back to the type's value through its default indexer, but only after
    ''' IsValidValue accepts the name. An unknown name returns Nothing.
    ''' </summary>
    Friend Overrides Function GetObjectFromEditValue_fe(ByVal value As Object, _
                                ByVal ErrorResponse As general.EErrorResponse) As Object
        Dim sVal As String = CType(value, String)
        If m_ent.IsValidValue(sVal) Then
            Return m_ent(sVal)
        Else
            Return Nothing
        End If
    End Function 'GetObjectFromEditValue_fe

    Friend Overrides Function IsEditValueOK(ByVal value As Object, _
                                Optional ByRef sError As String = "") As Boolean
        Dim sInput As String = CType(value, String)
        ' Blank text is accepted, so the field can be left empty. Otherwise the text must name one
        ' of the type's values.
        If sInput = "" Then Return True
        Return m_ent.IsValidValue(sInput)
    End Function 'IsEditValueOK
End Class 'CFormatter_Enumeration

''' <summary>
''' Works like CFormatter_Enumeration, except the subclass supplies the enumeration type through
''' p_ent. p_ent is read each time a control is built or text is checked, so it must return a type
''' by then.
''' </summary>
MustInherit Class CFormatter_en
    Inherits general.CFormatter

    Public MustOverride ReadOnly Property p_ent() As calc.CEnumTypeDef

    Protected m_bManual As Boolean = False

    Public Sub New()
        MyBase.New()
    End Sub 'New

    Friend Overrides Function GetEmptyEditControl(ByVal AccessMode As EAccessMode) As IMyControl
        If AccessMode = EAccessMode.AccessReadWrite Then
            Dim control As CComboBox_enum = _
                        New CComboBox_enum(p_ent)
            control.Font = New Font(control.Font, FontStyle.Regular)
            control.DropDownStyle = ComboBoxStyle.DropDownList
            control.SetTextAgainstLeftLimit()
            control.CausesValidation = True
            CType(control, UI_General.CComboBox).BackColor = Color.Empty
            Return control
        Else
            Dim l As general.WLabel = GetStandardReadonlyLabel()
            l.BackColor = Color.Empty
            Return l
        End If
    End Function 'GetEmptyEditControl


    Friend Overrides Function IsEditValueOK(ByVal value As Object, _
                            Optional ByRef sError As String = "") As Boolean
        Dim sInput As String = CType(value, String)
        If sInput = "" Then Return True
        Return p_ent.IsValidValue(sInput)
    End Function 'IsEditValueOK
End Class 'CFormatter_en

End Namespace
