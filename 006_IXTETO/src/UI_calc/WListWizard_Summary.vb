' A wizard page for choosing how a list expression is summarized: left as is, counted, or reduced
' by a summary function over one column. EnsureContext fills the column combo from the context's
' property definitions and then calls ApplySetup, which restores a choice stored earlier by Setup
' if its context id matches. Radio-button and combo events ask the owning wizard to re-check its
' buttons and re-enable the group boxes. The wizard reads the result back through p_Selection,
' p_bVallidSettings and GetDescriptors.
Imports IXTETO.UI_Help

Namespace UI_calc
Friend Class WListWizard_Summary
    Inherits IXTETO.UI_Page.CMargined

    ''' <summary>
    ''' Owning wizard. It may be Nothing, so every use of it is guarded.
    ''' </summary>
    Private m_wiz As WGenericDlg_Wizard_ListExp
    ''' <summary>
    ''' Context whose property definitions are loaded in c_cbColumn. It is compared by reference, so
    ''' passing the same object again leaves the current selections alone.
    ''' </summary>
    Private m_odContext As IXTETO.calc.IObjDef

    ''' <summary>
    ''' Each child's window name is this page's name plus a suffix, so the name "P" gives
    ''' "P.rbAsis". A child added here also needs a line in ClearWinName.
    ''' </summary>
    Public Overrides Sub SetWinName(ByVal sWinName As String)
        MyBase.SetWinName(sWinName)
        c_rbAsis.SetWinName(sWinName & ".rbAsis")
        c_lblTitle.SetWinName(sWinName & ".lblTitle")
        c_rbCount.SetWinName(sWinName & ".rbCount")
        c_rbSummarize.SetWinName(sWinName & ".rbSummarize")
        c_gbFunction.SetWinName(sWinName & ".gbFunction")
        c_gbColumn.SetWinName(sWinName & ".gbColumn")
        c_cbColumn.SetWinName(sWinName & ".cbColumn")
        c_cbFunction.SetWinName(sWinName & ".cbFunction")
    End Sub
    Public Overrides Sub ClearWinName()
        MyBase.ClearWinName()
        c_rbAsis.ClearWinName()
        c_lblTitle.ClearWinName()
        c_rbCount.ClearWinName()
        c_rbSummarize.ClearWinName()
        c_gbFunction.ClearWinName()
        c_gbColumn.ClearWinName()
        c_cbColumn.ClearWinName()
        c_cbFunction.ClearWinName()
    End Sub

    ' Class used to hold information about a column
    ' available to be summarized.
    Private Class CColField
        ''' <summary>
        ''' The combo box shows each item through ToString, so the list displays m_sDescription
        ''' while m_pd is kept for lookups.
        ''' </summary>
        Public m_pd As IXTETO.calc.IPropDef = Nothing
        Public m_sDescription As String
        Public Overrides Function ToString() As String
            Return m_sDescription
        End Function
        Public Sub New(ByVal pd As IXTETO.calc.IPropDef, ByVal sDescription As String)
            m_pd = pd
            m_sDescription = sDescription
        End Sub
    End Class

    ' Class used to hold information about a
    ' summary function that can be used.
    Private Class CSummaryFunc
        ''' <summary>
        ''' Matched by enum value in ApplySetup to restore a stored function.
        ''' </summary>
        Public m_SummaryFunction As ESummaryFunction = ESummaryFunction.None
        Public m_sDescription As String
        Public Overrides Function ToString() As String
            Return m_sDescription
        End Function
        Public Sub New(ByVal SummaryFunction As ESummaryFunction, ByVal sDescription As String)
            m_SummaryFunction = SummaryFunction
            m_sDescription = sDescription
        End Sub
    End Class

    ' Get the selected descriptors.
    Public Sub GetDescriptors(ByRef pdSummaryized As IXTETO.calc.IPropDef, ByRef SummaryType As ESummaryFunction)
        ' Setup defaults.
        SummaryType = ESummaryFunction.None

        ' pdSummaryized is assigned only in the summarize branch. For as is or count, the caller's
        ' variable keeps whatever value it had.
        If c_rbCount.Checked Then
            SummaryType = ESummaryFunction.Count
        ElseIf c_rbSummarize.Checked Then
            ' Give as is.
            SummaryType = p_SummaryFunction
            ' May be Nothing if no column is picked, just as SummaryType is None when no function
            ' is picked.
            pdSummaryized = p_pdSummaryField
        End If
    End Sub

    ' Enable or disable controls contained by
    ' correct statuses that show there contents
    ' out of order, but only when appropriate.
    Public Sub ReviewControlEnabling()
        ' The column and function boxes only matter for a summary, so they are enabled only while
        ' that option is checked.
        c_gbColumn.Enabled = c_rbSummarize.Checked
        c_gbFunction.Enabled = c_rbSummarize.Checked
    End Sub

    ' Invalidates the next and finished buttons.
    Public Sub InvalidateWizBtns()
        ' Lets the wizard re-evaluate its next and finish buttons, which depend on
        ' p_bVallidSettings.
        If m_wiz IsNot Nothing Then
            m_wiz.Event_EnablingInvallidated()
        End If
    End Sub

    ' Ensures we are loaded for a particular context.
    ' We will reload the list of applicable fields
    Public Sub EnsureContext(ByVal odContext As IXTETO.calc.IObjDef)
        ' A new context rebuilds the column list and resets every selection, because the old
        ' property definitions no longer apply.
        If Not (m_odContext Is odContext) Then
            m_odContext = odContext
            c_cbColumn.Items.Clear()
            For Each pd As IXTETO.calc.IPropDef In odContext.p_zPropDefs
                ' A property is kept only when it has none of the collection, lookup or obsolete
                ' flags. ANDing with the combined mask gives zero only in that case.
                If (pd.p_Flags And (IXTETO.calc.EPropDefFlags.PropDefFlag_Collections Or IXTETO.calc.EPropDefFlags.PropDefFlag_Lookup Or IXTETO.calc.EPropDefFlags.PropDefFlag_Obsolete)) = 0 Then
                    c_cbColumn.Items.Add(New CColField(pd, pd.p_sMarker))
                End If
            Next
            ' Select a default.
            c_cbColumn.SelectedItem = Nothing
            ' Both combos are cleared first, so any selection left after ApplySetup comes from the
            ' stored setup.
            c_cbFunction.SelectedItem = Nothing
            c_cbColumn.Text = ""
            c_cbFunction.Text = ""
            ' As is becomes the default, and ApplySetup may replace it.
            c_rbAsis.Checked = True
            ApplySetup()
            ReviewControlEnabling()
        End If
    End Sub

    ' Applies setup values to the controls.
    Public Sub ApplySetup()
        ' The stored choice is applied only when m_uidExistingContext equals the id of the current
        ' context, so a setup saved for another context is ignored.
        If m_odContext IsNot Nothing Then
            ' Verify the context hasn't changed.
            ' This might occur if the expression
            ' rendered invalid, making a need to
            ' clear out the setups.
            If m_uidExistingContext = m_odContext.p_id Then
                ' Get the components of the summary involved...
                Dim pd As IXTETO.calc.IPropDef = m_pdExisting
                Dim st As ESummaryFunction = m_stExisting

                ' Fill in the selections based on the setups
                ' that where in progress.
                Select Case st
                    ' None maps to as is and Count maps to count. Every other function selects
                    ' summarize and then looks up the matching function and column items.
                    Case ESummaryFunction.None : c_rbAsis.Checked = True
                    Case ESummaryFunction.Count : c_rbCount.Checked = True
                    Case Else
                        c_rbSummarize.Checked = True
                        ' Find the summary field.
                        For Each sf As CSummaryFunc In c_cbFunction.Items.Itterator
                            If sf.m_SummaryFunction = st Then
                                c_cbFunction.SelectedItem = sf
                                Exit For
                            End If
                        Next
                        For Each cf As CColField In c_cbColumn.Items.Itterator
                            ' Columns are matched by reference to the stored property definition,
                            ' not by id or description.
                            If cf.m_pd Is pd Then
                                c_cbColumn.SelectedItem = cf
                                Exit For
                            End If
                        Next
                End Select
            End If
        End If
    End Sub

    ' Sets up the existing setup on this control.
    Private m_uidExistingContext As Long = 0
    Private m_pdExisting As IXTETO.calc.IPropDef = Nothing
    Private m_stExisting As ESummaryFunction = ESummaryFunction.None
    ''' <summary>
    ''' Only stores the values. The controls change when ApplySetup next runs, for example on the
    ''' next context change in EnsureContext.
    ''' </summary>
    Public Sub Setup(ByVal uidExistingContext As Long, ByVal pdSummaryized As IXTETO.calc.IPropDef, ByVal stExisting As ESummaryFunction)
        m_uidExistingContext = uidExistingContext
        m_pdExisting = pdSummaryized
        m_stExisting = stExisting
    End Sub

    ''' <summary>
    ''' Forwards the wizard's store, or Nothing when there is no wizard.
    ''' </summary>
    Public ReadOnly Property m_store() As IXTETO.Store.CStore
        Get
            If m_wiz IsNot Nothing Then
                Return m_wiz.m_store
            End If
            Return Nothing
        End Get
    End Property

    ' Constructor
    Public Sub New(ByVal wiz As WGenericDlg_Wizard_ListExp)
        MyBase.New()
        InitializeComponent()
        m_wiz = wiz
        ' m_wiz is assigned before this call because the help buttons created there read m_store.
        MyInitializeControls()

        ' Initialize available function types.
        c_cbFunction.Items.Add(New CSummaryFunc(ESummaryFunction.Sum, "Total"))
        c_cbFunction.Items.Add(New CSummaryFunc(ESummaryFunction.Mean, "Mean (Average)"))
        c_cbFunction.Items.Add(New CSummaryFunc(ESummaryFunction.Median, "Median"))
        c_cbFunction.Items.Add(New CSummaryFunc(ESummaryFunction.Rms, "Root Mean Square"))
        c_cbFunction.Items.Add(New CSummaryFunc(ESummaryFunction.Highest, "Highest"))
        c_cbFunction.Items.Add(New CSummaryFunc(ESummaryFunction.Lowest, "Lowest"))

        ' Initialize combo boxes, since we use them for picking.
        c_cbColumn.p_bIsTextEditable = False
        ' Both combos are used only for picking from their lists.
        c_cbFunction.p_bIsTextEditable = False
    End Sub

    ' Required initialization.  Dock the combo box fields to the designed area.
    Public Sub MyInitializeControls()
        ' Each combo fills its group box. Both use TabIndex 7, but they sit in different
        ' containers.
        c_cbColumn.Dock = DockStyle.Fill
        c_cbColumn.Location = New System.Drawing.Point(3, 19)
        c_cbColumn.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        c_cbColumn.Name = "c_cbColumn"
        c_cbColumn.Size = New System.Drawing.Size(270, 24)
        c_cbColumn.TabIndex = 7
        c_gbColumn.Controls.Add(c_cbColumn)

        c_cbFunction.Dock = DockStyle.Fill
        c_cbFunction.Location = New System.Drawing.Point(3, 19)
        c_cbFunction.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        c_cbFunction.Name = "c_cbFunction"
        c_cbFunction.Size = New System.Drawing.Size(270, 24)
        c_cbFunction.TabIndex = 7
        c_gbFunction.Controls.Add(c_cbFunction)

        ' The help buttons share one x position (the function box's left edge plus 50) and are
        ' aligned to the label or radio button they describe.
        Controls.Add(New IXTETO.UI_Help.CHelpBtn(m_store, k_linkdescListWizard_Summary_Title, c_gbFunction.Left + 50, c_lblTitle, IXTETO.UI_Help.EPosFlags.None))
        Controls.Add(New IXTETO.UI_Help.CHelpBtn(m_store, k_linkdescListWizard_Summary_None, c_gbFunction.Left + 50, c_rbAsis, IXTETO.UI_Help.EPosFlags.None))
        Controls.Add(New IXTETO.UI_Help.CHelpBtn(m_store, k_linkdescListWizard_Summary_Count, c_gbFunction.Left + 50, c_rbCount, IXTETO.UI_Help.EPosFlags.None))
        Controls.Add(New IXTETO.UI_Help.CHelpBtn(m_store, k_linkdescListWizard_Summary_Function, c_gbFunction.Left + 50, c_rbSummarize, IXTETO.UI_Help.EPosFlags.None))
    End Sub

    ''' <summary>
    ''' Validity is checked first. Summarize with a column but no function gives Error, not Summary.
    ''' </summary>
    Public ReadOnly Property p_Selection() As ESummarySelection
        Get
            ' If we don't have a sufficient setting, say what wont work.
            If Not p_bVallidSettings Then
                Return ESummarySelection.Error
            End If

            ' Provide out output.
            If c_rbAsis.Checked Then
                Return ESummarySelection.All
            ElseIf c_rbCount.Checked Then
                Return ESummarySelection.Count
            ElseIf c_rbSummarize.Checked Then
                Return ESummarySelection.Summary
            Else
                Return ESummarySelection.Error
            End If
        End Get
    End Property
    Public ReadOnly Property p_pdSummaryField() As IXTETO.calc.IPropDef
        Get
            If c_cbColumn.SelectedItem IsNot Nothing Then
                Return DirectCast(c_cbColumn.SelectedItem, CColField).m_pd
            End If
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' Returns 0 when no column is selected.
    ''' </summary>
    Public ReadOnly Property p_fidSummaryField() As Integer
        Get
            If p_pdSummaryField IsNot Nothing Then
                Return p_pdSummaryField.p_id
            End If
            Return 0
        End Get
    End Property
    Public ReadOnly Property p_SummaryFunction() As ESummaryFunction
        Get
            If c_cbFunction.SelectedItem IsNot Nothing Then
                Return DirectCast(c_cbFunction.SelectedItem, CSummaryFunc).m_SummaryFunction
            End If
            Return ESummaryFunction.None
        End Get
    End Property

    ''' <summary>
    ''' As is and count need no further input. Summarize needs both a column and a function. If no
    ''' radio button is checked, the property returns False by default.
    ''' </summary>
    Public ReadOnly Property p_bVallidSettings() As Boolean
        Get
            If c_rbAsis.Checked Then
                Return True
            ElseIf c_rbCount.Checked Then
                Return True
            ElseIf c_rbSummarize.Checked Then
                Return (c_cbColumn.SelectedItem IsNot Nothing) And (c_cbFunction.SelectedItem IsNot Nothing)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Any change of column or function can change validity, so the wizard buttons are
    ''' re-evaluated.
    ''' </summary>
    Private Sub c_cbColumn_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_cbColumn.SelectedValueChanged
        InvalidateWizBtns()
    End Sub
    Private Sub c_cbFunction_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_cbFunction.SelectedValueChanged
        InvalidateWizBtns()
    End Sub

    ''' <summary>
    ''' Radio clicks can change both validity and which group boxes apply, so both updates run.
    ''' </summary>
    Private Sub c_rbAsis_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_rbAsis.Click
        InvalidateWizBtns()
        ReviewControlEnabling()
    End Sub
    Private Sub c_rbCount_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_rbCount.Click
        InvalidateWizBtns()
        ReviewControlEnabling()
    End Sub
    Private Sub c_rbSummarize_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_rbSummarize.Click
        InvalidateWizBtns()
        ReviewControlEnabling()
    End Sub
End Class
End Namespace
