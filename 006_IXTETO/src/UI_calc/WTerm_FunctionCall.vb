' Provides the editor control for a function-call term. A combo box offers a placeholder entry
' plus category folders of functions filtered by the required return type, and an argument-list
' page holds the argument terms. Choosing a function carries the current argument terms over to it
' and clears m_term. ReviewTerm later rebuilds m_term from the argument paragraphs, type-checks it
' and decides whether the red error label shows. Format stacks the combo, the optional error label
' and the page top to bottom, and ReviewTerm calls it again only when the error label's visibility
' flips.
Imports System.Collections.ObjectModel

Imports IXTETO.General
Imports IXTETO.calc
Imports IXTETO.UI_General
Imports IXTETO.UI_Page
Imports TestScript

Namespace UI_calc
    Friend Class WTerm_FunctionCall
        Inherits WTerm


        ''' <summary>
        ''' Raised only when the user picks the placeholder entry, so the host can switch back to
        ''' plain expression editing.
        ''' </summary>
        Public Event Event_GotoExpressionSignaled As EventType_NoArgs


        Private WithEvents c_cmboFunctions As CComboBox


        ''' <summary>
        ''' Holds one paragraph per argument of the current function; its Navigate and
        ''' ArgumentsChanged events are handled below.
        ''' </summary>
        Private WithEvents m_page As WArgumentList

        Private m_SymbolSuplier As ISymbolSuplier

        Private m_lblFunctionHint As New WLabel
        Private m_lblFunction As Label
        ''' <summary>
        ''' SetSelectedFunction recognises the placeholder by comparing the selected item's text
        ''' with this value, not by reference.
        ''' </summary>
        Private Const k_sReturnFunctionPlaceholder As String = "<Expression>"
        Private m_function As CFunction
        Private WithEvents m_btnHelp As CFlatButton

        Private m_lblError As New WLabel
        ''' <summary>
        ''' Decides whether Format shows m_lblError and whether MakeCheckState includes its text;
        ''' kept false while the argument page already shows an error.
        ''' </summary>
        Private m_bErrorVisible As Boolean = False


        ''' <summary>
        ''' True when either this control's own error label is shown or any error is reported by the
        ''' argument page.
        ''' </summary>
        Public ReadOnly Property p_bShowingError() As Boolean
            Get
                If m_bErrorVisible Then Return True

                Return p_bShowingSubError
            End Get
        End Property
        Public ReadOnly Property p_bShowingSubError() As Boolean
            Get
                Return m_page.p_bShowingError
            End Get
        End Property


        Protected Overridable Sub OnGotoExpressionSignaled()
            RaiseEvent Event_GotoExpressionSignaled(Me, New System.EventArgs)
        End Sub

        Private Sub m_page_Event_Navigate(ByVal sender As Object, ByVal e As CEventArgs_Navigate) Handles m_page.Event_Navigate
            ' Every navigation type other than Esc sends focus back to the function combo.
            Select Case e.m_NavType
                Case ENavType.Esc
                    ' Escape is trapped before it gets here.
                Case Else
                    FocusOn(c_cmboFunctions)
            End Select
        End Sub

        ''' <summary>
        ''' Records the combo's text only, the argument page under the given page flags, and the
        ''' error text only while the label is visible.
        ''' </summary>
        Friend Overrides Function MakeCheckState() As CCheckState
            Dim checkstate As New CCheckState("Function")

            checkstate.AddSubState(c_cmboFunctions.MakeCheckState(CComboBox.EComboCheckStatePart.TextOnly))
            checkstate.AddSubState(m_page.MakeCheckState(EPageStateBit.HideBasicParagraphs Or _
                EPageStateBit.Expanded Or EPageStateBit.HideReadOnlyParagraphs))

            If m_bErrorVisible Then
                checkstate.AddSubState(m_lblError.Text)
            End If

            Return checkstate
        End Function

        ''' <summary>
        ''' Child names are built by suffix; for the name "X" the children become "X.Func",
        ''' "X.Args", "X.Error" and "X.Help".
        ''' </summary>
        Public Overrides Sub SetWinName(ByVal sWinName As String)
            MyBase.SetWinName(sWinName)
            c_cmboFunctions.SetWinName(sWinName & ".Func")
            m_page.SetWinName(sWinName & ".Args")
            m_lblError.SetWinName(sWinName & ".Error")
            m_btnHelp.SetWinName(sWinName & ".Help")
        End Sub

        Public Overrides Sub ClearWinName()
            MyBase.ClearWinName()
            c_cmboFunctions.ClearWinName()
            m_page.ClearWinName()
            m_lblError.ClearWinName()
            m_btnHelp.ClearWinName()
        End Sub

        Friend Overrides Sub ClearSelection()
            m_page.ClearSelection()
        End Sub

        Public Sub New(ByVal store As Store.CStore, ByVal env As IEnv, ByVal SymbolSuplier As ISymbolSuplier, ByVal tf As CTermFunction, ByVal odContext As IObjDef, ByVal dtRequired As CDataType, ByVal uidThis As Long)
            MyBase.New(store, env, tf, odContext, dtRequired, uidThis)

            m_SymbolSuplier = SymbolSuplier

            SetAllMargins(0)
            BackColor = System.Drawing.Color.White
            p_bPaintBackground = True


            ' The page starts with no arguments and cannot grow extra ones; SetFunction fills it
            ' from the chosen function's declared arguments.
            m_page = New WArgumentList(store, env, SymbolSuplier, odContext, Nothing, Nothing, EExtendableArguments.No, uidThis)
            m_page.Anchor = AnchorStyles.Left Or AnchorStyles.Top
            m_page.p_BorderStyle = System.Windows.Forms.BorderStyle.None

            Controls.Add(m_page)

            m_lblError.Font = New Font(Font, FontStyle.Bold)
            m_lblError.ForeColor = System.Drawing.Color.Red
            Controls.Add(m_lblError)

            m_lblFunction = New Label
            m_lblFunction.Text = "Function"
            m_lblFunction.AutoSize = True
            m_lblFunction.Anchor = AnchorStyles.Left Or AnchorStyles.Top
            m_lblFunction.TextAlign = ContentAlignment.MiddleRight
            ' Label and combo use 1.3 times the control's font size, e.g. 8.25 becomes about 10.7.
            m_lblFunction.Font = New Font(Font.FontFamily, CSng(Font.Size * 1.3), Font.Unit)

            Controls.Add(m_lblFunction)

            m_lblFunctionHint.Text = "Test hint text"
            m_lblFunctionHint.AutoSize = False
            m_lblFunctionHint.p_TextAllign = ETextAllign.Left
            Controls.Add(m_lblFunctionHint)

            c_cmboFunctions = New CComboBox
            c_cmboFunctions.Font = New Font(Font.FontFamily, CSng(Font.Size * 1.3), Font.Unit)
            c_cmboFunctions.Anchor = AnchorStyles.Top Or AnchorStyles.Left
            c_cmboFunctions.DropDownStyle = ComboBoxStyle.DropDownList
            c_cmboFunctions.p_BorderStyle = BorderStyle.None
            c_cmboFunctions.p_BtnAllign = EButtonAllign.Left

            Dim f As CFunction
            Dim uid As Long
            Dim zMaths As New Collection
            Dim zTrigonomics As New Collection
            Dim zList As New Collection
            Dim zLogical As New Collection
            Dim zText As New Collection
            Dim zTime As New Collection

            uid = 0
            ' Without a context object the type check uses object id 0.
            If Not (odContext Is Nothing) Then uid = odContext.p_id
            For Each f In g_calcSngtn.m_zFunctions
                ' A required type that is none admits every function; otherwise IsTypePossible
                ' must accept the function. Because Or does not short-circuit, IsTypePossible runs
                ' even when p_bIsNone is true.
                If m_dtRequired.p_bIsNone Or f.IsTypePossible(m_store, New CDataType(EDataType.Obj, uid), m_dtRequired, "") Then

                    ' A function whose category matches none of these six cases is left out of the
                    ' combo.
                    Select Case f.p_FunctionCategory
                        Case EFunctionCategory.List
                            zList.Add(f)
                        Case EFunctionCategory.Logical
                            zLogical.Add(f)
                        Case EFunctionCategory.Mathematical
                            zMaths.Add(f)
                        Case EFunctionCategory.Trigonomical
                            zTrigonomics.Add(f)
                        Case EFunctionCategory.Time
                            zTime.Add(f)
                        Case EFunctionCategory.String
                            zText.Add(f)
                    End Select
                End If
            Next


            ' The placeholder goes in first so it sits above all folders.
            c_cmboFunctions.Items.Add(k_sReturnFunctionPlaceholder)


            ' Folders are added only when non-empty, always in the order Maths, Trigonomics, List,
            ' Logical, Time, Text.
            If zMaths.Count > 0 Then c_cmboFunctions.Items.Add(New CPopupItem_Folder(zMaths, "Maths"))
            If zTrigonomics.Count > 0 Then c_cmboFunctions.Items.Add(New CPopupItem_Folder(zTrigonomics, "Trigonomics"))
            If zList.Count > 0 Then c_cmboFunctions.Items.Add(New CPopupItem_Folder(zList, "List"))
            If zLogical.Count > 0 Then c_cmboFunctions.Items.Add(New CPopupItem_Folder(zLogical, "Logical"))
            If zTime.Count > 0 Then c_cmboFunctions.Items.Add(New CPopupItem_Folder(zTime, "Time"))
            If zText.Count > 0 Then c_cmboFunctions.Items.Add(New CPopupItem_Folder(zText, "Text"))

            Controls.Add(c_cmboFunctions)

            If Not (tf Is Nothing) Then
                ' Loads an existing term's function and arguments before the help button exists,
                ' so nothing in that path may touch m_btnHelp.
                SetFunctionTerm(tf)
            End If

            m_btnHelp = New CFlatButton("?", System.Drawing.Color.Green, 20S, "Help with the currently selected function.", EFlatButtonFlags.NoBackGround)
            m_btnHelp.Size = New Size(20, 20)
            m_btnHelp.Font = New Font(m_btnHelp.Font.FontFamily, 16S, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel)
            Controls.Add(m_btnHelp)

        End Sub
        ''' <summary>
        ''' Checks only top-level combo items, comparing by reference; a function inside a category
        ''' folder is not found there and would be added again at top level.
        ''' </summary>
        Private Sub EnsureFunctionIsInFunctionCombo(ByVal fSubject As CFunction)
            Dim f As CFunction

            For Each f In c_cmboFunctions.Items.Itterator()
                If f Is fSubject Then Return
            Next

            c_cmboFunctions.Items.Add(fSubject)


        End Sub
        Friend Sub SetFunctionTerm(ByVal termFunction As calc.CTermFunction)

            SetFunction(termFunction.m_function, termFunction.m_ztermArguments)

            ' If setting SelectedItem raises SelectedValueChanged, the handler clears m_term,
            ' which is why the term is assigned only after this line.
            c_cmboFunctions.SelectedItem = termFunction.m_function


            Me.m_term = termFunction

        End Sub
        Private Sub SetFunction(ByVal f As CFunction, ByVal ztermArgs As Collection(Of CTerm))
            m_function = f
            ' Pairs the function's declared arguments with the supplied terms, replacing whatever
            ' paragraphs the page held.
            m_page.SetArgumentList(m_function.m_zArguments, ztermArgs)
            ClearSelection()

            m_lblFunctionHint.Text = f.m_sHint

            OnTermChanged(New System.EventArgs)
        End Sub

        ''' <summary>
        ''' Reacts to a combo choice: the placeholder raises the goto-expression event and leaves
        ''' the current function in place; a real function inherits the page's current argument
        ''' terms in paragraph order.
        ''' </summary>
        Private Sub SetSelectedFunction()
            If c_cmboFunctions.SelectedItem.ToString = k_sReturnFunctionPlaceholder Then

                OnGotoExpressionSignaled()
                Return

            End If

            Dim f As CFunction
            f = c_cmboFunctions.SelectedItem
            Dim zArguments As Collection(Of CTerm)
            Dim para As CPara_TermArg

            If Not (f Is Nothing) Then


                zArguments = New Collection(Of CTerm)
                For Each para In m_page.p_zParas
                    zArguments.Add(para.p_term)
                Next

                SetFunction(f, zArguments)

                ' The old term no longer matches the new function; m_term stays empty until
                ' ReviewTerm or SetFunctionTerm sets it.
                m_term = Nothing

            End If

        End Sub
        Private Sub c_cmboFunctions_SelectedValueChanged(ByVal sender As Object, ByVal e As EventArgs) Handles c_cmboFunctions.SelectedValueChanged
            SetSelectedFunction()
        End Sub

        ''' <summary>
        ''' Rebuilds m_term from the argument paragraphs. Any paragraph whose status is neither
        ''' Loaded nor LoadedWithError stops the scan; e.g. a bad third paragraph gives "Error in
        ''' argument 2", since iArg counts from 0, and the term becomes a CTermError.
        ''' </summary>
        Public Sub ReviewTerm(Optional ByVal RefreshDepth As ERefreshDepth = ERefreshDepth.LocalOnly)
            Dim bErrorWasVisible As Boolean
            Dim zArgs As New Collection(Of CTerm)
            Dim sError As String = ""
            Dim iArg As Integer = 0
            Dim para As CPara_TermArg
            Dim dt As CDataType

            For Each para In m_page.p_zParas
                ' With AllTheWay each paragraph re-reviews its own term first, so its status is
                ' current before it is read.
                If RefreshDepth = ERefreshDepth.AllTheWay Then
                    para.ReviewTerm(ERefreshDepth.AllTheWay)
                End If
                If para.p_status = EValuStatus.Loaded Or _
                        para.p_status = EValuStatus.LoadedWithError Then
                    zArgs.Add(para.p_term)
                Else
                    sError = "Error in argument " & iArg.ToString
                    Exit For
                End If
                iArg += 1
            Next

            ' Kept so that layout is redone only when visibility actually changes.
            bErrorWasVisible = m_bErrorVisible

            If sError = "" Then
                m_term = New CTermFunction(m_env, m_function, zArgs)

                ' Without a context object the type check uses id 0, as in the constructor.
                Dim uidContext As Long = 0
                If Not (m_odContext Is Nothing) Then uidContext = m_odContext.p_id
                dt = New CDataType(EDataType.Obj, uidContext)
                ' Checks in sequence: executable, then a return type (none with no message counts
                ' as a syntax error), then that type casts to one of the required types.
                If m_term.IsOkToExecute(dt, sError) Then
                    Dim dtRet As CDataType
                    dtRet = m_term.GetReturnType(dt, sError)

                    If dtRet Is Nothing And sError = "" Then
                        sError = "Syntax Error."
                    End If

                    If sError = "" Then
                        If Not dtRet.CanBeCastToAnyOf(m_dtRequired) Then
                            sError = "Must return type(s) - " & modCalcNames.MakeDataTypeList(m_env, m_dtRequired)
                        End If
                    End If

                Else
                    If sError = "" Then
                        'We should only get here if IsOkToExecute() returns false AND it fails to define sError, and that should never happen
                        sError = "There is a problem with the arguments of this function."
                    End If
                End If

                If sError <> "" Then
                    m_lblError.Text = sError
                    ' The label stays hidden when the argument page already shows an error, so one
                    ' problem is not reported twice.
                    m_bErrorVisible = Not p_bShowingSubError
                Else
                    m_bErrorVisible = False
                End If
            Else
                m_term = New CTermError(m_env, New CDataType(EDataType.none), sError, "")
                ' An argument error hides this control's own label; the message travels only
                ' inside the CTermError.
                m_bErrorVisible = False

            End If

            ' A changed message alone does not relayout, because the label keeps its position and
            ' height.
            If bErrorWasVisible <> m_bErrorVisible Then Format()
        End Sub
        ''' <summary>
        ''' Does nothing while the symbol supplier disables formatting. Height accumulates downward
        ''' from p_TopEdge, and the final height is the page bottom plus p_BottomGap.
        ''' </summary>
        Friend Overrides Sub Format()
            If m_SymbolSuplier.p_bFormatEnabled Then
                Dim iHeight As Integer = p_TopEdge
                Dim iSepGap As Integer = 2

                ' The function label and the hint are parked far off-screen rather than hidden, so
                ' they take no space.
                m_lblFunction.Location = New Point(-1000, 0)
                m_btnHelp.Location = New Point(p_RightEdge - (m_btnHelp.Width + iSepGap + 5), p_TopEdge + iSepGap)

                c_cmboFunctions.Location = New Point(p_LeftEdge + iSepGap, iHeight)
                ' The combo fills the width from the left edge up to a 2-pixel gap before the help
                ' button.
                c_cmboFunctions.Width = m_btnHelp.Left - iSepGap - c_cmboFunctions.Left

                m_lblFunctionHint.Location = New Point(-10000, 0)
                iHeight = btm(c_cmboFunctions) + iSepGap


                If m_bErrorVisible Then
                    m_lblError.Visible = True
                    m_lblError.Top = iHeight
                    m_lblError.Left = p_LeftEdge
                    m_lblError.Width = p_HGap
                    m_lblError.Height = m_lblError.p_iPreferredHeight

                    iHeight = m_lblError.Bottom

                Else
                    m_lblError.Visible = False

                End If

                m_page.Location = New Point(p_LeftEdge, iHeight)
                m_page.Width = p_HGap

                ' The first pass lays out paragraphs at the new width so the preferred height can
                ' be read; the second runs after that height is applied.
                m_page.ReFormatParagraphList()
                m_page.Height = m_page.p_iPrefferedHeight
                m_page.ReFormatParagraphList()

                Me.Height = m_page.Bottom + p_BottomGap
            End If

        End Sub
        Private Sub m_page_Event_ArgumentsChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_page.Event_ArgumentsChanged

            ' Any argument edit is forwarded as a change to this term.
            OnTermChanged(New System.EventArgs)
        End Sub
        Public ReadOnly Property p_SelectedFunction() As CFunction
            Get
                Return c_cmboFunctions.SelectedItem
            End Get
        End Property


        ''' <summary>
        ''' Does nothing without a selected function or with an empty help link; otherwise it hands
        ''' the link to the store.
        ''' </summary>
        Private Sub m_btnHelp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_btnHelp.Click
            Dim f As CFunction = p_SelectedFunction
            Dim sHelpLink As String

            If f Is Nothing Then Exit Sub
            sHelpLink = f.p_sHelpLink
            If sHelpLink = "" Then Exit Sub

            m_store.OnLink(New CEventArgs_Link(sHelpLink))
        End Sub

        ''' <summary>
        ''' A named folder grouping functions in the combo; SubOnly style shows only its sub-items,
        ''' and ToString supplies the folder name the combo displays.
        ''' </summary>
        Friend Class CPopupItem_Folder
            Implements IPopupItem

            Private m_zSubItems As Collection
            Private m_sName As String

            Public ReadOnly Property p_ExtenderToolTip() As CToolTipDesc Implements IPopupItem.p_ExtenderToolTip
                Get
                    Return Nothing
                End Get
            End Property

            Public ReadOnly Property p_PopupStyle() As EPopupStyle Implements IPopupItem.p_PopupStyle
                Get
                    Return EPopupStyle.SubOnly
                End Get
            End Property

            Public Sub New(ByVal zSubItems As Collection, ByVal sDisplay As String)
                m_zSubItems = zSubItems
                m_sName = sDisplay
            End Sub

            Public ReadOnly Property p_zItems() As Collection Implements IPopupItem.p_zItems
                Get
                    Return m_zSubItems
                End Get
            End Property

            Public Overrides Function ToString() As String
                Return m_sName
            End Function
        End Class

    End Class
End Namespace
