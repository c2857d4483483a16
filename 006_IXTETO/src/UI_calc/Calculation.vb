' A calculation editor control in which the user types an expression into a text box and defines
' named terms (A, B, ...) as term-pair paragraphs on a page below it. The expression is parsed
' using those named terms as symbols. A term pair reports its changes through a shared event
' representative, and the text box reports changes when it loses focus. Along with Clear, deleting
' a paragraph and dropping the right-hand halves, these routes all lead into
' Event_TermInvallidated, which reviews every pair, rebuilds m_term from the text, records any
' error and lays the control out again. A small CTermEdit subclass supplies a white, bordered
' editor setup.
Imports TestScript
Imports IXTETO.Parser
Imports IXTETO.calc
Imports IXTETO.Store
Imports IXTETO.GenericUI
Imports IXTETO.general
Imports IXTETO.UI_General
Imports IXTETO.UI_Help
Imports IXTETO.UI_Page

Namespace UI_calc

    Friend Class WTerm_Calculation
        Inherits WTerm
        Implements ISymbolSuplier

        ''' <summary>
        ''' Shared with every term-pair paragraph (set in AddTermPara and passed to each pair
        ''' constructor), so a change in any pair raises a single Event_TermChanged handled below.
        ''' </summary>
        Private WithEvents m_TermEventRepresentative As New CTermEventRepresentative
        Protected WithEvents m_wlblError As general.WLabel

        Protected WithEvents m_tbExpression As CTextBoxExp
        Protected WithEvents m_page As WPage_Paras
        Protected WithEvents c_btnAddTermPair As CFlatButton

        Protected WithEvents c_btnShowOpPairs As CCheckButton
        Protected WithEvents c_btnClearExp As CButton
        Protected c_labelHelp As New general.CLabel
        ''' <summary>
        ''' True while the constructor fills the display from the initial term; term-changed events
        ''' from pairs are ignored during that time so no review runs on a half-built control.
        ''' </summary>
        Private m_bTermUnderConstruction As Boolean = False
        ''' <summary>
        ''' Error text from the last ReviewTerm. Format shows it only when it is non-empty and no
        ''' pair is showing its own error.
        ''' </summary>
        Private m_sErrorShowing As String = ""
        Private m_bFormatEnabled As Boolean = False
        ''' <summary>
        ''' Re-entrancy guard for Event_TermInvallidated. Reviewing and formatting can raise further
        ''' change events, and those are dropped while this is set.
        ''' </summary>
        Private m_bProcessingInvallidatedTerm As Boolean = False
        ''' <summary>
        ''' Re-entrancy guard for ReviewTerm, which pair reviews or OnTermChanged handlers may call
        ''' back into.
        ''' </summary>
        Private m_bReviewingTerm As Boolean = False
        Private m_ForceSymbolic As EForceSymbolic

        ''' <summary>
        ''' True when some term pair's name is not referenced by the current term; False when there
        ''' is no term or every pair name is used.
        ''' </summary>
        Friend ReadOnly Property p_bUnusedSymbols() As Boolean
            Get
                If Not m_term Is Nothing Then

                    For Each p As CPara In m_page.p_zParas
                        ' Only term-pair paragraphs carry a term name, so paragraphs of any other
                        ' type are skipped.
                        If IsType(p, GetType(CPara_TermPair)) Then
                            If Not m_term.ContainsSymbol(DirectCast(p, CPara_TermPair).p_sTermName) Then
                                Return True
                            End If
                        End If
                    Next p


                    Return False
                Else
                    Return False
                End If  'Not m_term Is Nothing


            End Get
        End Property


        ''' <summary>
        ''' Expression text as of the last change check. LostFocus compares against it so that
        ''' leaving an unchanged text box does not start a review.
        ''' </summary>
        Private m_sOldText As String = ""
        ''' <summary>
        ''' The snapshot holds the expression text, the error text only while the error label is
        ''' visible, and the full page state, all as sub-states of one "Calc" state.
        ''' </summary>
        Friend Overrides Function MakeCheckState() As CCheckState
            Dim cs As CCheckState = New CCheckState("Calc", Nothing)
            cs.AddSubState(m_tbExpression.Text, 0)
            If m_wlblError.Visible Then
                cs.AddSubState(m_wlblError.Text, 0)
            End If


            cs.AddSubState(m_page.MakeCheckState(EPageStateBit.epsAll), 0)

            Return cs
        End Function

        ''' <summary>
        ''' Child names are this control's name plus a fixed suffix, e.g. a control named "X" gives
        ''' "X.Exp", "X.pairs", "X.Clear".
        ''' </summary>
        Overrides Sub SetWinName(ByVal sWinName As String)
            MyBase.SetWinName(sWinName)

            m_tbExpression.SetWinName(p_sWinName + ".Exp")
            m_page.SetWinName(p_sWinName + ".pairs")
            c_btnShowOpPairs.SetWinName(p_sWinName + ".ShowOpPairs")
            c_btnClearExp.SetWinName(p_sWinName + ".Clear")
            m_wlblError.SetWinName(p_sWinName + ".Error")
            c_labelHelp.SetWinName(p_sWinName + ".Help")

        End Sub


        Overrides Sub ClearWinName()

            MyBase.ClearWinName()

            m_tbExpression.ClearWinName()
            m_page.ClearWinName()
            c_btnClearExp.ClearWinName()
            m_wlblError.ClearWinName()
            c_labelHelp.ClearWinName()
            c_btnShowOpPairs.ClearWinName()

        End Sub

        Friend Overrides Sub ClearSelection()
            For Each p As CPara_TermPair In m_page.p_zParas
                p.ClearSelection()
            Next
        End Sub

        ReadOnly Property p_bShowPairs() As Boolean
            Get
                Return c_btnShowOpPairs.Checked
            End Get
        End Property

        ''' <summary>
        ''' Children are created in layout order, then SetDisplayToTerm builds the expression text
        ''' and pairs from the term. m_bTermUnderConstruction spans this whole setup.
        ''' </summary>
        Sub New(ByVal store As CStore, _
                          ByVal env As IXTETO.calc.IEnv, _
                          ByVal term As IXTETO.calc.CTerm, _
                          ByVal odContext As IXTETO.calc.IObjDef, _
                          ByVal dtRequired As CDataType, _
                          ByVal FS As EForceSymbolic, _
                          ByVal uidThis As Int64)

            MyBase.New(store, env, term, odContext, dtRequired, uidThis)
            SetAllMargins(0)
            m_bTermUnderConstruction = True

            p_bPaintBackground = True
            m_ForceSymbolic = FS

            c_labelHelp.Text = "Enter expression directly e.g.( 4 + 5 ) or using named terms e.g. ( A + B )."
            Me.Controls.Add(c_labelHelp)

            c_btnClearExp = New IXTETO.UI_General.CButton()
            c_btnClearExp.Text = "Clear"
            Me.Controls.Add(c_btnClearExp)

            c_btnShowOpPairs = New IXTETO.UI_General.CCheckButton()
            c_btnShowOpPairs.Text = "Pairs"
            c_btnShowOpPairs.Appearance = Appearance.Button

            ' bShow stays True unless the initial term contains a calculation with more than one
            ' operand term.
            Dim bShow As Boolean = True

            If Not term Is Nothing Then
                Dim z As New Collection
                ' Only the collection of sub-terms that MakeSyntax fills is needed here; the
                ' returned syntax text is discarded.
                term.MakeSyntax(env, z, EExpType.Exp, CTerm.ERecursiveCall.No)

                For Each t As CTerm In z

                    If t.GetType Is GetType(CTermCalc) Then
                        With DirectCast(t, CTermCalc)
                            If .p_iNumOpTerms > 1 Then
                                bShow = False
                                Exit For
                            End If
                        End With
                    End If
                Next t

            End If


            Dim sStatus As String
            sStatus = GetSetting(g_sAppName, g_sRegSecGeneral, "ShowPairs", "Show")
            ' Pairs view is on if the saved setting is non-empty (default "Show") or if a
            ' multi-operand calculation was found. For example, a saved "" with a three-operand
            ' term still gives Checked = True.
            c_btnShowOpPairs.p_Checked = (sStatus <> "") Or Not bShow
            Me.Controls.Add(c_btnShowOpPairs)


            m_tbExpression = New CTextBoxExp
            m_tbExpression.BackColor = Color.White
            m_tbExpression.Multiline = True
            m_tbExpression.p_bIssueMultiLineRetNav = True


            Me.Controls.Add(m_tbExpression)

            m_wlblError = New general.WLabel
            m_wlblError.Font = New System.Drawing.Font(Me.Font, FontStyle.Bold)
            m_wlblError.ForeColor = Color.Red
            m_wlblError.Visible = False

            Me.Controls.Add(m_wlblError)

            ' The page holds the term-pair paragraphs. Automatic paragraph formatting is turned
            ' off because Format sizes the page and calls ReFormatParagraphList itself.
            m_page = New WPage_Paras(Me.m_store, "", "", BorderStyle.None)

            m_page.p_bAutoFormatParagraphs = False

            m_page.SetAllMargins(0)
            m_page.Anchor = AnchorStyles.Left Or AnchorStyles.Top
            m_page.p_IsHintVisible = False
            m_page.p_IsNameVisible = False
            m_page.p_iDataHeightOverhead = 0
            m_page.p_iMinimumDataWidth = 200
            Me.Controls.Add(m_page)


            ' The Add Term button sits on the page, but its Click is handled in this class
            ' (c_btnAddTermPair_Click).
            c_btnAddTermPair = m_page.AddButton("Add Term", Color.FromKnownColor(KnownColor.Control), 100, EBrightness.Bright, "Adds as new name term to the list")
            c_btnAddTermPair.Size = New Size(70, c_btnAddTermPair.Font.Height + 6)


            Me.SetDisplayToTerm()
            m_bTermUnderConstruction = False

            ' The hint lines are added only while the user still wants the "Expression" hint;
            ' SetHintId ties them to that setting.
            If IsHintDialogWantedByUser("Expression") Then
                m_page.AddHelp("You can use the name of a term (A,B etc) as short hand for the term it represnts.")
                m_page.AddHelp("You can use the drop down menus to discover what references are available; ")
                m_page.AddHelp("or you can just type straight into the drop down windows.")
                m_page.AddHelp("")
                m_page.AddHelp("Double click here to hide these hints.")
                m_page.SetHintId("Expression")
            End If

        End Sub

        ''' <summary>
        ''' Stacks the help label, expression box, error label and page from top to bottom. The box
        ''' is two button heights plus the margin tall, so Clear (top) and Pairs (bottom) fit in a
        ''' 70-pixel column beside it. With 23-pixel buttons, for example, the box is 52 high.
        ''' Nothing happens until formatting is enabled.
        ''' </summary>
        Friend Overrides Sub Format()
            Dim m As Integer = 6
            Dim iTHForE As Integer = c_btnShowOpPairs.Height * 2 + m
            Dim iWidth As Integer = 70


            If Not m_page Is Nothing And p_bFormatEnabled Then


                c_labelHelp.Location = New Point(p_LeftEdge + m, p_TopEdge + m)
                c_labelHelp.Width = p_HGap - m




                m_tbExpression.SuspendLayout()
                m_tbExpression.Location = New Point(p_LeftEdge + m, c_labelHelp.Bottom)
                m_tbExpression.Size = New Size(p_HGap - (iWidth + m * 3), iTHForE)
                m_tbExpression.ResumeLayout()

                c_btnShowOpPairs.Location = New Point(p_RightEdge - (iWidth + m), m_tbExpression.Bottom - c_btnShowOpPairs.Height)
                c_btnShowOpPairs.Width = iWidth


                c_btnClearExp.Location = New Point(p_RightEdge - (iWidth + m), m_tbExpression.Top)
                c_btnClearExp.Width = iWidth

                ' The error label goes just under the text box. When the label is shown, the page
                ' starts below it; otherwise the page takes its place.
                Dim iYError As Integer = m_tbExpression.Bottom + m
                m_wlblError.Location = New Point(p_LeftEdge, iYError)
                m_wlblError.Width = p_HGap - 40
                m_wlblError.Height = m_wlblError.p_iPreferredHeight
                ' Pair-level errors take precedence, so the top-level error stays hidden while any
                ' pair shows its own.
                If m_sErrorShowing <> "" And Not p_bShowingSubError Then
                    m_wlblError.Visible = True
                    m_wlblError.Text = m_sErrorShowing
                    iYError = btm(m_wlblError) + m
                Else
                    m_wlblError.Visible = False

                End If

                m_page.Location = New Point(p_LeftEdge, iYError)
                m_page.Size = New Size(p_HGap, p_BottomEdge - m_page.Top)
                m_page.ReFormatParagraphList()

            End If

        End Sub

        ''' <summary>
        ''' The pair is linked to the shared representative before it is added, so its changes reach
        ''' this control.
        ''' </summary>
        Friend Sub AddTermPara(ByVal p As CPara_TermPair)
            p.SetTermEventRepresentative(m_TermEventRepresentative)
            m_page.AddParagraph(p, Nothing)
        End Sub

        ''' <summary>
        ''' With no term, the display becomes expression "A" and one blank pair, which is named "A"
        ''' because the page was just cleared. With a term, the text comes from MakeSyntax and each
        ''' sub-term it lists becomes a pair.
        ''' </summary>
        Private Sub SetDisplayToTerm()

            m_page.ClearParagraphs()
            If m_term Is Nothing Then
                m_tbExpression.Text = "A"
                AddBlankTermPairPara()
            Else

                Dim zLi As New Collection
                m_tbExpression.Text = m_term.MakeSyntax(m_env, zLi, EExpType.Exp, CTerm.ERecursiveCall.No)
                m_sOldText = m_tbExpression.Text

                ' When a symbolic form is required and the first pass listed no sub-terms, the
                ' term's symbol is cleared and the syntax regenerated into the same zLi, whose
                ' entries then become pairs.
                If m_ForceSymbolic = EForceSymbolic.Yes AndAlso zLi.Count = 0 Then
                    m_term.m_sSymbol = Nothing
                    m_tbExpression.Text = m_term.MakeSyntax(m_store, zLi, EExpType.Exp, CTerm.ERecursiveCall.No)

                End If

                For Each t As CTerm In zLi
                    AddTermPara(New CPara_TermPair(m_store, m_env, Me, t, m_odContext, ESyntaxType.Mathematical, m_TermEventRepresentative, m_uidThis))
                Next t

                Format()

            End If
            Format()
        End Sub

        ''' <summary>
        ''' Returns the added paragraph so callers such as Clear can move focus into it.
        ''' </summary>
        Private Function AddBlankTermPairPara() As CPara
            Return m_page.AddParagraph(New CPara_TermPair(m_store, m_env, Me, m_odContext, GetNextAvailableTermName, _
                                                ESyntaxType.Mathematical, m_TermEventRepresentative, m_uidThis), Nothing)

        End Function

        Private Sub c_btnAddTermPair_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_btnAddTermPair.Click
            AddBlankTermPairPara()
            Format()
        End Sub

        ''' <summary>
        ''' Resets to expression "A" with one blank pair and reviews at once. Because the page is
        ''' cleared first, the new pair is named "A" and matches the text.
        ''' </summary>
        Private Sub c_btnClearExp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_btnClearExp.Click
            m_page.ClearParagraphs()
            Dim p As CPara = AddBlankTermPairPara()
            m_tbExpression.Text = "A"
            Event_TermInvallidated()
            If Not p Is Nothing Then
                p.SetFocusFrom(EDirectionFrom.Left)
            End If

        End Sub

        ''' <summary>
        ''' Walks i from 0. Values 0–25 map to letters A–Z, with i = 4 ('E') always skipped, and
        ''' values above 25 give "T1", "T2", ... (i = 26 gives "T1"). The first name no pair uses is
        ''' returned; with A, B, C and D taken, for example, the result is "F".
        ''' </summary>
        Private Function GetNextAvailableTermName() As String
            Dim sName As String
            Dim i As Integer = 0
            ' bDone means "name taken, keep looking". It starts True to enter the loop and is
            ' reset to False before each check.
            Dim bDone As Boolean = True
            Do While bDone
                Select Case i
                    Case 4
                        i += 1
                        Continue Do
                    Case Is > 25
                        sName = "T" & (i - 25).ToString.Trim
                    Case Else
                        Dim iA As Integer = Asc("A"c)
                        iA = iA + i
                        sName = Chr(iA)
                End Select
                bDone = False
                For Each p As CPara_TermPair In m_page.p_zParas
                    If p.p_sTermName = sName Then
                        bDone = True
                        Exit For
                    End If
                Next
                If bDone Then
                    i += 1
                End If
            Loop
            Return sName
        End Function

        ''' <summary>
        ''' Returns one term per pair, keyed by the lowercased name, with m_sSymbol set to that
        ''' name. Names must therefore differ regardless of case, since Collection.Add rejects a
        ''' duplicate key. sIgnore leaves one name out, compared case-insensitively.
        ''' </summary>
        Public ReadOnly Property p_zSymbols(Optional ByVal sIgnore As String = "") As Collection Implements ISymbolSuplier.p_zSymbols
            Get
                Dim zList As New Collection
                Dim bMadeError As Boolean = False
                Dim sLastError As String = ""

                For Each p As CPara_TermPair In m_page.p_zParas

                    Dim t As CTerm = Nothing
                    Dim sName As String = p.m_sTermName
                    ' A pair that loaded with an error or is empty still supplies its symbol, but
                    ' as an error term carrying a message, so the parser can report which symbol
                    ' is unusable.
                    If p.p_status = EValuStatus.LoadedWithError Then
                        t = New CTermError(m_env, _
                                            New CDataType(EDataType.Any), _
                                            "Symbol '" & sName & "' is invalid.", "")
                    ElseIf p.p_status = EValuStatus.Empty Then
                        t = New CTermError(m_env, _
                                            New CDataType(EDataType.Any), _
                                            "Symbol '" & sName & "' is empty", "")
                    Else
                        t = p.GetTerm
                        gAssert(Not t Is Nothing, "")
                    End If

                    If Not t Is Nothing Then
                        t.m_sSymbol = sName
                        If sName.ToLower <> sIgnore.ToLower Then
                            zList.Add(t, sName.ToLower)
                        End If
                    End If
                Next p

                Return zList

            End Get
        End Property

        ''' <summary>
        ''' Single path for any change: review, then lay out. The guard stops nested triggers raised
        ''' during either step.
        ''' </summary>
        Private Sub Event_TermInvallidated()
            If Not m_bProcessingInvallidatedTerm Then
                m_bProcessingInvallidatedTerm = True
                ReviewTerm()
                Format()
                m_bProcessingInvallidatedTerm = False
            End If
        End Sub

        ''' <summary>
        ''' Clears each pair's term cache, re-reviews the pairs until they settle, then parses the
        ''' expression text using the pairs as symbols. Type errors are checked only when parsing
        ''' succeeded. OnTermChanged is raised only if the resulting syntax differs from before.
        ''' </summary>
        Friend Sub ReviewTerm()

            If Not m_bReviewingTerm Then
                m_bReviewingTerm = True

                Dim sError As String = ""

                ' The context type is built from m_odContext, so the control needs a context
                ' object definition before a review runs.
                Dim dtContext As New CDataType(EDataType.Obj, m_odContext.p_id)

                Dim sPreviousSyntax As String = ""
                If Not m_term Is Nothing Then sPreviousSyntax = m_term.p_syntax

                For Each pp As CPara_TermPair In m_page.p_zParas
                    pp.ClearTermCache()
                Next pp

                Dim iCallCount As Integer
                Dim iAnswerCount As Integer
                Dim iAnswerCountPrevCount As Integer
                iCallCount = 0
                iAnswerCount = 0
                iAnswerCountPrevCount = -1
                'While the name and types of other parameters is cahnging we need to call this function on the other terms
                Do
                    iAnswerCount = 0
                    For Each pp As CPara_TermPair In m_page.p_zParas
                        If pp.ReviewTerm(ERefreshDepth.AllTheWay) Then
                            iAnswerCount += 1
                        End If
                    Next
                    If iAnswerCountPrevCount = iAnswerCount _
                        Or iAnswerCount = m_page.p_zParas.Count _
                        Or iCallCount > 100 Then
                        Exit Do
                    End If
                    iAnswerCountPrevCount = iAnswerCount
                    iCallCount += 1
                Loop

                ' m_term is replaced even when parsing fails; sError then holds the parser's
                ' message.
                m_term = gMakeTermFromString(m_env, m_tbExpression.Text, dtContext, ESyntaxType.Mathematical, sError, p_zSymbols(), m_dtRequired, m_uidThis)

                If sError = "" Then
                    sError = ReviewTermForError(m_env, m_term, m_dtRequired, True, dtContext)
                End If

                m_sErrorShowing = sError

                Dim sNewSyntax As String = ""
                If Not m_term Is Nothing Then sNewSyntax = m_term.p_syntax
                ' Comparing syntax text, not term objects, keeps a review that rebuilds an
                ' equivalent term from raising a change event.
                If sPreviousSyntax <> sNewSyntax Then
                    OnTermChanged(New EventArgs())
                End If

                m_bReviewingTerm = False

            End If

        End Sub

        ''' <summary>
        ''' Changes from any pair arrive here through the shared representative.
        ''' </summary>
        Private Sub m_TermEventRepresentative_Event_TermChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_TermEventRepresentative.Event_TermChanged
            If Not m_bTermUnderConstruction Then
                Event_TermInvallidated()
            End If
        End Sub

        ''' <summary>
        ''' Navigating out of the expression box enters the page: Up and Left arrive from above, and
        ''' every other key except Esc arrives from below. Esc leaves focus where it is.
        ''' </summary>
        Private Sub m_tbExpression_Event_Navigate(ByVal sender As Object, ByVal e As IXTETO.UI_General.CEventArgs_Navigate) Handles m_tbExpression.Event_Navigate
            Select Case e.m_NavType
                Case IXTETO.UI_General.ENavType.Esc
                Case IXTETO.UI_General.ENavType.Up, _
                        IXTETO.UI_General.ENavType.Left
                    m_page.SetFocusFrom(EDirectionFrom.Up)
                Case IXTETO.UI_General.ENavType.Tab, _
                        IXTETO.UI_General.ENavType.Ret, _
                        IXTETO.UI_General.ENavType.Down, _
                        IXTETO.UI_General.ENavType.Right
                    m_page.SetFocusFrom(EDirectionFrom.Down)
                Case Else
                    m_page.SetFocusFrom(EDirectionFrom.Down)
            End Select
        End Sub

        ''' <summary>
        ''' A review runs only if the text differs from the last checked text, and the new text then
        ''' becomes the baseline.
        ''' </summary>
        Private Sub m_tbExpression_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_tbExpression.LostFocus
            If m_sOldText <> m_tbExpression.Text Then
                Event_TermInvallidated()
                m_sOldText = m_tbExpression.Text
            End If
        End Sub

        Protected Overrides Sub OnSizeChanged(ByVal e As System.EventArgs)
            MyBase.OnSizeChanged(e)
            Format()
        End Sub

        Protected Overrides Sub OnParentChanged(ByVal e As System.EventArgs)
            MyBase.OnParentChanged(e)
            Format()
        End Sub


        Friend Sub Event_TermPairDeleted()
            Event_TermInvallidated()
        End Sub

        ''' <summary>
        ''' Any navigation out of the page except Esc returns focus to the expression box.
        ''' </summary>
        Private Sub m_page_Event_Navigate(ByVal sender As Object, ByVal e As IXTETO.UI_General.CEventArgs_Navigate) Handles m_page.Event_Navigate
            Select Case e.m_NavType
                Case IXTETO.UI_General.ENavType.Esc
                Case Else
                    FocusOn(m_tbExpression)

            End Select
        End Sub

        ''' <summary>
        ''' Removing a paragraph removes a symbol, so the expression must be parsed again.
        ''' </summary>
        Private Sub m_page_Event_Paradeleted(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_page.Event_Paradeleted
            Event_TermInvallidated()
        End Sub

        ''' <summary>
        ''' Runs after the toggle, so p_bShowPairs already holds the new state. When pairs are
        ''' turned off and some pair has a right half, the user must confirm. Cancel sets the button
        ''' back on; OK clears every right half and reviews the term. The resulting state is saved
        ''' either way.
        ''' </summary>
        Private Sub c_btnShowOpPairs_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_btnShowOpPairs.Click
            If Not m_page Is Nothing Then
                Dim bTermChange As Boolean = False
                Dim sLastSelPara As String = ""
                If Not p_bShowPairs Then
                    Dim bAllowed As Boolean
                    Dim bHasRightHalf As Boolean = False
                    For Each pp As CPara_TermPair In m_page.p_zParas
                        If pp.p_bRightHalfOccupied Then
                            bHasRightHalf = True
                            Exit For
                        End If
                    Next

                    bAllowed = True

                    If bHasRightHalf AndAlso MyMsgBox("This action will cause all terms on the right hand side to be lost", MsgBoxStyle.OkCancel, "", Nothing) = MsgBoxResult.Cancel Then
                        bAllowed = False
                    End If

                    If bAllowed Then
                        If bHasRightHalf Then
                            bTermChange = True
                            For Each pp As CPara_TermPair In m_page.p_zParas
                                pp.ClearRightHalf()
                            Next
                        End If

                    Else
                        c_btnShowOpPairs.p_Checked = True
                    End If

                End If

                If bTermChange Then
                    Event_TermInvallidated()
                Else
                    ' With no term change, the paragraphs only need relaying out for the new pairs
                    ' setting.
                    m_page.ReFormatParagraphList()
                End If
                Dim sStatus As String = ""
                If p_bShowPairs Then
                    SaveTermPairSetup(EShowTermPairs.Yes)
                Else
                    SaveTermPairSetup(EShowTermPairs.No)

                End If
            End If

        End Sub
      

        ''' <summary>
        ''' True when the top-level error label is visible or when any pair shows its own error.
        ''' </summary>
        ReadOnly Property p_bShowingError() As Boolean
            Get
                If m_wlblError.Visible Then
                    Return True
                Else
                    Return p_bShowingSubError
                End If

            End Get
        End Property

        ReadOnly Property p_bShowingSubError() As Boolean
            Get
                For Each t As CPara_TermPair In m_page.p_zParas
                    If t.p_bShowingError Then
                        Return True
                    End If

                Next t
                Return False
            End Get
        End Property

        Public ReadOnly Property p_bFormatEnabled() As Boolean Implements ISymbolSuplier.p_bFormatEnabled
            Get
                Return m_bFormatEnabled
            End Get
        End Property

        ''' <summary>
        ''' Format does nothing until formatting is enabled. Enabling it runs one layout pass, and
        ''' setting the same state again has no effect.
        ''' </summary>
        Friend Sub EnableFormat(ByVal bState As Boolean)
            If m_bFormatEnabled <> bState Then
                m_bFormatEnabled = bState
                If m_bFormatEnabled Then
                    Format()
                End If
            End If
        End Sub

    End Class

    ''' <summary>
    ''' A CTermEdit preset with 3-pixel margins, a white background and a 1-pixel black border.
    ''' </summary>
    Friend Class CTermEdit_StandardSetup
        Inherits CTermEdit
        Sub New(ByVal store As CStore, _
                   ByVal env As IEnv, _
                   ByVal odContext As IObjDef, _
                   ByVal bs As BorderStyle)

            MyBase.New(store, env, odContext, bs)

            Me.SetAllMargins(3)
            Me.BackColor = Color.White

            Me.SetBorder(1, Color.Black)

        End Sub
    End Class

End Namespace
