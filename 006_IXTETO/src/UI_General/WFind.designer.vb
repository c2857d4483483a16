Namespace UI_General
Partial Class WFind
    Inherits IXTETO.UI_Page.CMargined

    Friend WithEvents c_tbText As IXTETO.UI_General.CTextBox = New IXTETO.UI_General.CTextBox(BorderStyle.None)
    Friend WithEvents Label1 As General.CLabel = New General.CLabel
    Friend WithEvents Label2 As General.CLabel = New General.CLabel
    Friend WithEvents c_lbColumns As General.CLabel = New General.CLabel
    Friend WithEvents c_cbCaseSensitive As IXTETO.UI_General.CCheckBox = New IXTETO.UI_General.CCheckBox()
    Friend WithEvents c_cbTrim As IXTETO.UI_General.CCheckBox = New IXTETO.UI_General.CCheckBox()
    Friend WithEvents c_cbWholeCell As IXTETO.UI_General.CCheckBox = New IXTETO.UI_General.CCheckBox()
    Friend c_gbType As CGroupBox = New CGroupBox
    Friend WithEvents c_rbTypeNormal As IXTETO.UI_General.CRadioButton = New IXTETO.UI_General.CRadioButton
    Friend WithEvents c_rbTypeWildCard As IXTETO.UI_General.CRadioButton = New IXTETO.UI_General.CRadioButton
    Friend WithEvents c_rbTypeRegularExp As IXTETO.UI_General.CRadioButton = New IXTETO.UI_General.CRadioButton
    Friend WithEvents c_tabs As IXTETO.UI_General.WTabControl = New IXTETO.UI_General.WTabControl
    Friend WithEvents c_expSearch As IXTETO.UI_calc.CTermEdit
    Friend c_pnlText As CPanel = New CPanel
    Friend c_pnlExp As CPanel = New CPanel
    Friend c_rbFindNext As CRadioButton = New CRadioButton
    Friend c_rbHighlight As CRadioButton = New CRadioButton

    Private Sub InitializeComponent()

        Me.SuspendLayout()

        Dim iWidth As Integer = 334

        Dim iMargin As Integer = 15
        Dim iLabelWidth As Integer = 55
        Dim iTextWidth As Integer = iWidth - (iMargin + iLabelWidth + 17)

        '******************************************************************************
        'Find Text
        '******************************************************************************
        c_tbText.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        c_tbText.Location = New System.Drawing.Point(iMargin + iLabelWidth, 19)
        c_tbText.Name = "c_tbText"
        c_tbText.Size = New System.Drawing.Size(iTextWidth, 20)
        c_tbText.TabIndex = 0

        '
        'Label1
        '
        Label1.AutoSize = True
        Label1.Location = New System.Drawing.Point(iMargin, 22)
        Label1.Name = "Label1"
        Label1.Size = New System.Drawing.Size(51, 13)
        Label1.TabIndex = 1
        Label1.Text = "Find Text"

        'definitions for the 3 type radio buttons
        Dim iTypeRadButWidth As Integer = 96
        Dim iTypeRadButSep As Integer = Me.c_gbType.DisplayRectangle.Top
        Dim iTypeRadButXmargin As Integer = 10
        Dim iTypeRadButYsep As Integer = 20

        '
        'c_rbTypeNormal
        '
        c_rbTypeNormal.AutoSize = True
        c_rbTypeNormal.Location = New Point(iTypeRadButXmargin, iTypeRadButSep)
        c_rbTypeNormal.Name = "c_rbTypeNormal"
        c_rbTypeNormal.Size = New System.Drawing.Size(iTypeRadButWidth, 17)
        c_rbTypeNormal.TabIndex = 2
        c_rbTypeNormal.Text = "Normal"

        '
        'rbTypeWildCard
        '
        c_rbTypeWildCard.AutoSize = True
        c_rbTypeWildCard.Location = New Point(iTypeRadButXmargin, iTypeRadButSep + iTypeRadButYsep)
        c_rbTypeWildCard.Name = "c_rbTypeWildCard"
        c_rbTypeWildCard.Size = New System.Drawing.Size(iTypeRadButWidth, 17)
        c_rbTypeWildCard.TabIndex = 3
        c_rbTypeWildCard.Text = "Wild Card"
        '
        'c_rbTypeRegularExp
        '
        c_rbTypeRegularExp.AutoSize = True
        c_rbTypeRegularExp.Location = New Point(iTypeRadButXmargin, iTypeRadButSep + iTypeRadButYsep + iTypeRadButYsep)
        c_rbTypeRegularExp.Name = "c_rbTypeRegularExp"
        c_rbTypeRegularExp.Size = New System.Drawing.Size(iTypeRadButWidth, 17)
        c_rbTypeRegularExp.TabIndex = 4
        c_rbTypeRegularExp.Text = "RegularExp"
        '
        'gbType
        '

        c_gbType.Location = New System.Drawing.Point(iMargin + iLabelWidth, c_tbText.Bottom + 10)
        c_gbType.Name = "c_gbType"
        c_gbType.Size = New System.Drawing.Size(iTextWidth, 84)
        c_gbType.TabIndex = 5
        c_gbType.Text = "Comparison Type"
        c_gbType.Controls.Add(c_rbTypeNormal)
        c_gbType.Controls.Add(c_rbTypeWildCard)
        c_gbType.Controls.Add(c_rbTypeRegularExp)

        Dim yBegin As Integer = Me.c_gbType.Bottom + 10
        Dim xBegin As Integer = iMargin + iLabelWidth
        Dim iCbOptWidth As Integer = 200
        Dim iCbOptsep As Integer = 20
        '
        'cbCaseSensitive
        '
        c_cbCaseSensitive.AutoSize = True
        c_cbCaseSensitive.CheckAlign = System.Drawing.ContentAlignment.MiddleLeft
        c_cbCaseSensitive.Location = New System.Drawing.Point(xBegin, yBegin)
        c_cbCaseSensitive.Name = "c_cbCaseSensitive"
        c_cbCaseSensitive.Size = New System.Drawing.Size(iCbOptWidth, 17)
        c_cbCaseSensitive.TabIndex = 6
        c_cbCaseSensitive.Text = "Case Sensitive"
        '
        '
        'c_cbTrim
        '
        c_cbTrim.AutoSize = True
        c_cbTrim.CheckAlign = System.Drawing.ContentAlignment.MiddleLeft
        c_cbTrim.Location = New System.Drawing.Point(xBegin, yBegin + iCbOptsep)
        c_cbTrim.Name = "c_cbTrim"
        c_cbTrim.Size = New System.Drawing.Size(iCbOptWidth, 17)
        c_cbTrim.TabIndex = 7
        c_cbTrim.Text = "Ignore leading and trailing spaces."


        '
        'c_cbWholeCell
        '
        c_cbWholeCell.AutoSize = True
        c_cbWholeCell.CheckAlign = System.Drawing.ContentAlignment.MiddleLeft
        c_cbWholeCell.Location = New System.Drawing.Point(xBegin, yBegin + iCbOptsep + iCbOptsep)
        c_cbWholeCell.Name = "c_cbWholeCell"
        c_cbWholeCell.Size = New System.Drawing.Size(iCbOptWidth, 17)
        c_cbWholeCell.TabIndex = 8
        c_cbWholeCell.Text = "Whole Cell."


        '******************************************************************************
        'Column header
        '******************************************************************************

        'Label2
        '
        Label2.AutoSize = True
        Label2.Location = New System.Drawing.Point(iMargin, c_cbWholeCell.Bottom + 10)
        Label2.Name = "Label2"
        Label2.Size = New System.Drawing.Size(51, 13)
        Label2.TabIndex = 10
        Label2.Text = "Columns:"

        '
        'lbColumns
        '
        c_lbColumns.AutoSize = False
        c_lbColumns.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        c_lbColumns.Location = New System.Drawing.Point(iMargin + iLabelWidth, Label2.Top)
        c_lbColumns.Name = "c_lbColumns"
        c_lbColumns.Size = New System.Drawing.Size(iTextWidth, 60)
        c_lbColumns.TabIndex = 9
        c_lbColumns.Text = "All"


        c_pnlText.Size = New System.Drawing.Size(iWidth, 130)
        c_pnlText.Controls.Add(Label1)
        c_pnlText.Controls.Add(c_tbText)
        c_pnlText.Controls.Add(c_gbType)
        c_pnlText.Controls.Add(c_cbCaseSensitive)
        c_pnlText.Controls.Add(c_cbTrim)
        c_pnlText.Controls.Add(c_cbWholeCell)
        c_pnlText.Controls.Add(Label2)
        c_pnlText.Controls.Add(c_lbColumns)

        c_expSearch.Location = New Point(40, 40)
        c_expSearch.Width = 120
        c_expSearch.Height = 20
        c_expSearch.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        c_expSearch.p_BorderStyle = BorderStyle.FixedSingle
        c_pnlExp.Size = New System.Drawing.Size(200, 200)
        c_pnlExp.Controls.Add(c_expSearch)


        c_tabText = c_tabs.AddTab(c_pnlText, "Text search.", Nothing)
        c_tabTerm = c_tabs.AddTab(c_pnlExp, "Expression search.", Nothing)


        '
        'WFind
        '
        Me.Name = "WFind"
        Me.Size = New System.Drawing.Size(iWidth, 170)

        'Tabs.
        c_tabs.Location = New System.Drawing.Point(0, 0)
        c_tabs.Size = New System.Drawing.Size(iWidth, 100)
        c_tabs.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Me.Controls.Add(c_tabs)


        'Tabs is the large set of tab strips which have the two panels above.
        'The tab specified in the last section is the default. 

        'Radio for find next or highlight below the tabs.
        Dim iRadioHeight As Integer = 20

        c_rbFindNext.Location = New Point(10, 110)
        c_rbFindNext.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        c_rbFindNext.Width = 300
        c_rbFindNext.Text = "Find first."
        Me.Controls.Add(c_rbFindNext)

        c_rbHighlight.Location = New Point(10, 110 + iRadioHeight)
        c_rbHighlight.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        c_rbHighlight.Width = 300
        c_rbHighlight.Text = "Select results."
        Me.Controls.Add(c_rbHighlight)

        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
End Namespace
