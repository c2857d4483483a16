' Builds the "type" area of the property design page in code: each of two private routines writes
' one headed block of bold radio buttons, one per data type, with regular-weight comment labels
' beside some of them and help buttons attached to some rows. Both take the running top coordinate
' by reference, put their subtitle at it, move it below the subtitle and then place every radio
' button through SetIncLocation with that same variable, so the caller gets it back advanced.
' Positions come from shared layout fields (panel left and width, label width, help-button column,
' gutters and offsets), and the help buttons also take m_store. GroomTypeLabels turns a label into
' a fixed-size, left-aligned description placed beside a radio button.
Namespace UI_IntegralDd
Partial Class WPropertyDesign
    Inherits IXTETO.UI_Page.CMargined

#Region "Type Tab"
    ''' <summary>
    ''' Lays out the "Simple Types" block: a subtitle, then seven radio buttons in the order Text,
    ''' Number, Integer, Date (+Time), Duration, Flag and Reference. Number and Date (+Time) get no
    ''' comment label, and only Reference gets a help button. iRbTop must hold the y where the
    ''' subtitle should start, and on return it has moved down past at least the subtitle and its
    ''' gutter.
    ''' </summary>
    Private Sub InitializeTypeSubPanels_Simple(ByRef iRbTop As Integer)
        ' Anchoring to both left and right makes the subtitle stretch with the container's width,
        ' and the right-aligned text set below keeps the title pinned to the right edge.
        Me.c_lblSimple_SubTitle.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.c_lblSimple_SubTitle.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.c_lblSimple_SubTitle.Location = New System.Drawing.Point(m_iTypePanelDisplayLeft, iRbTop)
        ' The height comes from the font rather than a constant, so the subtitle always fits one
        ' line of its bold 8.25 point text and the following rows start just below it.
        Me.c_lblSimple_SubTitle.Size = New System.Drawing.Size(m_iTypePanelWidth, Me.c_lblSimple_SubTitle.Font.Height)
        Me.c_lblSimple_SubTitle.Name = "Label13"
        Me.c_lblSimple_SubTitle.TabIndex = 4
        Me.c_lblSimple_SubTitle.Text = "Simple Types"
        Me.c_lblSimple_SubTitle.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        ' Bottom is Top plus Height. With a start of 10, a 13-pixel font height and a gutter of 4,
        ' iRbTop becomes 27 for the first radio button, and because the parameter is ByRef the
        ' caller keeps this value.
        iRbTop = Me.c_lblSimple_SubTitle.Bottom + iRbTypeGutter
        '
        'c_rbText
        '
        Me.c_rbText.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.c_rbText.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        ' Every radio button in both blocks is placed through this same helper with the shared
        ' left edge, the running iRbTop and the gutter. Comment labels are placed relative to
        ' their button instead, so they follow the button wherever it lands.
        Me.SetIncLocation(c_rbText, iTypeRbLeft, iRbTop, iRbTypeGutter)
        Me.c_rbText.Name = "c_rbText"
        ' Radio buttons share one width, iTypeRbWidth, and a 17-pixel height. With the check mark
        ' aligned right, their check circles end up at the same x as long as the buttons share one
        ' left edge.
        Me.c_rbText.Size = New System.Drawing.Size(iTypeRbWidth, 17)
        ' All radio buttons get TabIndex 0 and all comment labels get 3. Where WinForms finds
        ' equal tab indexes in one container it falls back to z-order, so the container's child
        ' order decides keyboard tab order among these buttons.
        Me.c_rbText.TabIndex = 0
        Me.c_rbText.TabStop = True
        Me.c_rbText.Text = "Text"
        Me.c_rbText.UseVisualStyleBackColor = True
        '
        'c_lbText_Comment
        '
        Me.c_lbText_Comment.AutoSize = True
        ' Comment labels use the regular weight of the same font, so they read as a description of
        ' the bold button beside them.
        Me.c_lbText_Comment.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        ' The label's location is computed by RelLocation from c_rbText with iTypeMidGutter and
        ' iTypeLbYOffset, not from iRbTop. The label therefore moves whenever the button's
        ' placement changes.
        Me.c_lbText_Comment.Location = Me.RelLocation(c_rbText, iTypeMidGutter, iTypeLbYOffset)
        Me.c_lbText_Comment.Name = "c_lbText_Comment"
        ' Because AutoSize is True on this label, WinForms sizes it to its text, so this width and
        ' height of 13 do not hold once the text is measured. The labels without AutoSize
        ' (Reference, Rich Text, Sub Table) keep their given size.
        Me.c_lbText_Comment.Size = New System.Drawing.Size(m_iTypeLbWidth, 13)
        Me.c_lbText_Comment.TabIndex = 3
        Me.c_lbText_Comment.Text = "- Text value with a maximum length."
        '
        'c_rbNumber
        '
        Me.c_rbNumber.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.c_rbNumber.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        ' Number has no comment label or help button, so its row consists of the radio button
        ' alone.
        Me.SetIncLocation(c_rbNumber, iTypeRbLeft, iRbTop, iRbTypeGutter)
        Me.c_rbNumber.Name = "c_rbNumber"
        Me.c_rbNumber.Size = New System.Drawing.Size(iTypeRbWidth, 17)
        Me.c_rbNumber.TabIndex = 0
        Me.c_rbNumber.TabStop = True
        Me.c_rbNumber.Text = "Number"
        Me.c_rbNumber.UseVisualStyleBackColor = True
        '
        'c_rbInteger
        '
        Me.c_rbInteger.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.c_rbInteger.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SetIncLocation(c_rbInteger, iTypeRbLeft, iRbTop, iRbTypeGutter)
        Me.c_rbInteger.Name = "c_rbInteger"
        Me.c_rbInteger.Size = New System.Drawing.Size(iTypeRbWidth, 17)
        Me.c_rbInteger.TabIndex = 0
        Me.c_rbInteger.TabStop = True
        Me.c_rbInteger.Text = "Integer"
        Me.c_rbInteger.UseVisualStyleBackColor = True
        '
        'c_lbInteger_Comment
        '
        Me.c_lbInteger_Comment.AutoSize = True
        Me.c_lbInteger_Comment.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.c_lbInteger_Comment.Location = Me.RelLocation(c_rbInteger, iTypeMidGutter, iTypeLbYOffset)
        Me.c_lbInteger_Comment.Name = "c_lbInteger_Comment"
        Me.c_lbInteger_Comment.Size = New System.Drawing.Size(m_iTypeLbWidth, 13)
        Me.c_lbInteger_Comment.TabIndex = 3
        Me.c_lbInteger_Comment.Text = "- Whole number with no decimal places."
        '
        'c_rbDateTime
        '
        Me.c_rbDateTime.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.c_rbDateTime.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SetIncLocation(c_rbDateTime, iTypeRbLeft, iRbTop, iRbTypeGutter)
        Me.c_rbDateTime.Name = "c_rbDateTime"
        Me.c_rbDateTime.Size = New System.Drawing.Size(iTypeRbWidth, 17)
        Me.c_rbDateTime.TabIndex = 0
        Me.c_rbDateTime.TabStop = True
        ' Date (+Time) likewise gets no comment label, so nothing sits beside it in its row.
        Me.c_rbDateTime.Text = "Date (+Time)"
        Me.c_rbDateTime.UseVisualStyleBackColor = True
        '
        'c_rbDuration
        '
        Me.c_rbDuration.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.c_rbDuration.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SetIncLocation(c_rbDuration, iTypeRbLeft, iRbTop, iRbTypeGutter)
        Me.c_rbDuration.Name = "c_rbDuration"
        Me.c_rbDuration.Size = New System.Drawing.Size(iTypeRbWidth, 17)
        Me.c_rbDuration.TabIndex = 0
        Me.c_rbDuration.TabStop = True
        Me.c_rbDuration.Text = "Duration"
        Me.c_rbDuration.UseVisualStyleBackColor = True
        '
        'c_lbDuration_Comment
        '
        Me.c_lbDuration_Comment.AutoSize = True
        Me.c_lbDuration_Comment.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.c_lbDuration_Comment.Location = Me.RelLocation(c_rbDuration, iTypeMidGutter, iTypeLbYOffset)
        Me.c_lbDuration_Comment.Name = "c_lbDuration_Comment"
        Me.c_lbDuration_Comment.Size = New System.Drawing.Size(m_iTypeLbWidth, 13)
        Me.c_lbDuration_Comment.TabIndex = 3
        Me.c_lbDuration_Comment.Text = "- Period of time."
        '
        'c_rbFlag
        '
        Me.c_rbFlag.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.c_rbFlag.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SetIncLocation(c_rbFlag, iTypeRbLeft, iRbTop, iRbTypeGutter)
        Me.c_rbFlag.Name = "c_rbFlag"
        Me.c_rbFlag.Size = New System.Drawing.Size(iTypeRbWidth, 17)
        Me.c_rbFlag.TabIndex = 0
        Me.c_rbFlag.TabStop = True
        Me.c_rbFlag.Text = "Flag"
        Me.c_rbFlag.UseVisualStyleBackColor = True
        '
        'c_lbFlag_Comment
        '
        Me.c_lbFlag_Comment.AutoSize = True
        Me.c_lbFlag_Comment.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.c_lbFlag_Comment.Location = Me.RelLocation(c_rbFlag, iTypeMidGutter, iTypeLbYOffset)
        Me.c_lbFlag_Comment.Name = "c_lbFlag_Comment"
        Me.c_lbFlag_Comment.Size = New System.Drawing.Size(m_iTypeLbWidth, 13)
        Me.c_lbFlag_Comment.TabIndex = 3
        Me.c_lbFlag_Comment.Text = "- Logical 2 state value (TRUE/FALSE)."
        '
        'c_rbReference
        '
        Me.c_rbReference.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.c_rbReference.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SetIncLocation(c_rbReference, iTypeRbLeft, iRbTop, iRbTypeGutter)
        Me.c_rbReference.Name = "c_rbReference"
        Me.c_rbReference.Size = New System.Drawing.Size(iTypeRbWidth, 17)
        Me.c_rbReference.TabIndex = 0
        Me.c_rbReference.TabStop = True
        Me.c_rbReference.Text = "Reference"
        Me.c_rbReference.UseVisualStyleBackColor = True
        '
        'c_lbAgrRef_Comment
        '
        Me.c_lbAgrRef_Comment.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        ' Unlike the other comment labels in this block, this one is not set to AutoSize. It keeps
        ' exactly m_iTypeLbWidth by 13 pixels, so longer text would be clipped rather than
        ' widening the label.
        Me.c_lbAgrRef_Comment.Location = Me.RelLocation(c_rbReference, iTypeMidGutter, iTypeLbYOffset)
        Me.c_lbAgrRef_Comment.Name = "c_lbAgrRef_Comment"
        Me.c_lbAgrRef_Comment.Size = New System.Drawing.Size(m_iTypeLbWidth, 13)
        Me.c_lbAgrRef_Comment.TabIndex = 3
        Me.c_lbAgrRef_Comment.Text = "- Link to another row."
        '
        'hlp
        '
        Me.c_gbType.Controls.Add(New IXTETO.UI_Help.CHelpBtn(Me.m_store, IXTETO.UI_Help.modHelp.k_linkdescPropProp_Type_Reference, m_iTypeHelpLeft, Me.c_rbReference, IXTETO.UI_Help.EPosFlags.None))
        ' Visibility is switched on only after every control has its font, size and location. The
        ' order of these assignments among themselves has no effect on the result.
        Me.c_lblSimple_SubTitle.Visible = True
        Me.c_rbText.Visible = True
        Me.c_rbNumber.Visible = True
        Me.c_rbInteger.Visible = True
        Me.c_lbAgrRef_Comment.Visible = True
        Me.c_rbDateTime.Visible = True
        Me.c_lbText_Comment.Visible = True
        Me.c_lbDuration_Comment.Visible = True
        Me.c_lbFlag_Comment.Visible = True
        Me.c_rbDuration.Visible = True
        Me.c_lbInteger_Comment.Visible = True
        Me.c_rbFlag.Visible = True
        Me.c_rbReference.Visible = True
    End Sub


    ''' <summary>
    ''' Lays out the "Exotic" block the same way as the simple one: a subtitle, then Title, Rich
    ''' Text, Embedded File and Sub Table radio buttons. Each button gets a help button, and all
    ''' except Title get a comment label. iRbTop must hold the y where this subtitle should start,
    ''' and the routine leaves it advanced past at least its own subtitle and gutter.
    ''' </summary>
    Private Sub InitializeTypeSubPanels_ExtraStorage(ByRef iRbTop As Integer)
        Me.c_ExoticTypes_subTitle.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.c_ExoticTypes_subTitle.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.c_ExoticTypes_subTitle.Location = New System.Drawing.Point(m_iTypePanelDisplayLeft, iRbTop)
        Me.c_ExoticTypes_subTitle.Size = New System.Drawing.Size(m_iTypePanelWidth, Me.c_ExoticTypes_subTitle.Font.Height)
        Me.c_ExoticTypes_subTitle.Name = "Label12"
        Me.c_ExoticTypes_subTitle.TabIndex = 4
        Me.c_ExoticTypes_subTitle.Text = "Exotic"
        Me.c_ExoticTypes_subTitle.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        ' This is the same advance as in the simple block, so the first button of this block
        ' starts one gutter below the subtitle's bottom edge.
        iRbTop = Me.c_ExoticTypes_subTitle.Bottom + iRbTypeGutter
        '
        'c_rbCaption
        '
        Me.c_rbCaption.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.c_rbCaption.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        ' Title is the only button in this block without a comment label, and its help button is
        ' added right after it.
        Me.SetIncLocation(c_rbCaption, iTypeRbLeft, iRbTop, iRbTypeGutter)
        Me.c_rbCaption.Name = "c_rbcaption"
        Me.c_rbCaption.Size = New System.Drawing.Size(iTypeRbWidth, 17)
        Me.c_rbCaption.TabIndex = 0
        Me.c_rbCaption.TabStop = True
        Me.c_rbCaption.Text = "Title"
        Me.c_rbCaption.UseVisualStyleBackColor = True
        '
        'hlp
        '
        Me.c_gbType.Controls.Add(New IXTETO.UI_Help.CHelpBtn(Me.m_store, IXTETO.UI_Help.modHelp.k_linkdescPropProp_Type_Title, m_iTypeHelpLeft, Me.c_rbCaption, IXTETO.UI_Help.EPosFlags.None))

        '
        'c_rbRichText
        '
        Me.c_rbRichText.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.c_rbRichText.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SetIncLocation(c_rbRichText, iTypeRbLeft, iRbTop, iRbTypeGutter)
        Me.c_rbRichText.Name = "c_rbRichText"
        Me.c_rbRichText.Size = New System.Drawing.Size(iTypeRbWidth, 17)
        Me.c_rbRichText.TabIndex = 0
        Me.c_rbRichText.TabStop = True
        Me.c_rbRichText.Text = "Rich Text"
        Me.c_rbRichText.UseVisualStyleBackColor = True
        '
        'c_lbRichText_Comment
        '
        Me.c_lbRichText_Comment.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.c_lbRichText_Comment.Location = Me.RelLocation(c_rbRichText, iTypeMidGutter, iTypeLbYOffset)
        Me.c_lbRichText_Comment.Name = "c_lbRichText_Comment"
        ' The 19-pixel height, taller than the 13 used for one-line AutoSize labels, stays fixed
        ' because AutoSize is not set on this label.
        Me.c_lbRichText_Comment.Size = New System.Drawing.Size(m_iTypeLbWidth, 19)
        Me.c_lbRichText_Comment.TabIndex = 3
        Me.c_lbRichText_Comment.Text = "- With indents, links and pictures."
        '
        'hlp
        '
        Me.c_gbType.Controls.Add(New IXTETO.UI_Help.CHelpBtn(Me.m_store, IXTETO.UI_Help.modHelp.k_linkdescPropProp_Type_RichText, m_iTypeHelpLeft, Me.c_rbRichText, IXTETO.UI_Help.EPosFlags.None))
        '
        'c_rbEmbededFile
        '
        Me.c_rbEmbededFile.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.c_rbEmbededFile.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SetIncLocation(c_rbEmbededFile, iTypeRbLeft, iRbTop, iRbTypeGutter)
        Me.c_rbEmbededFile.Name = "c_rbEmbededFile"
        ' This button is 19 pixels tall instead of the 17 used by the other radio buttons. Its
        ' label is still offset from it by iTypeLbYOffset like the others.
        Me.c_rbEmbededFile.Size = New System.Drawing.Size(iTypeRbWidth, 19)
        Me.c_rbEmbededFile.TabIndex = 0
        Me.c_rbEmbededFile.TabStop = True
        Me.c_rbEmbededFile.Text = "Embedded File"
        Me.c_rbEmbededFile.UseVisualStyleBackColor = True
        '
        'c_lbFile_Comment
        '
        Me.c_lbFile_Comment.AutoSize = True
        Me.c_lbFile_Comment.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.c_lbFile_Comment.Location = Me.RelLocation(c_rbEmbededFile, iTypeMidGutter, iTypeLbYOffset)
        Me.c_lbFile_Comment.Name = "c_lbFile_Comment"
        Me.c_lbFile_Comment.Size = New System.Drawing.Size(m_iTypeLbWidth, 13)
        Me.c_lbFile_Comment.TabIndex = 3
        Me.c_lbFile_Comment.Text = "- A file stored inside the database."
        '
        'hlp
        '
        Me.c_gbType.Controls.Add(New IXTETO.UI_Help.CHelpBtn(Me.m_store, IXTETO.UI_Help.modHelp.k_linkdescPropProp_Type_File, m_iTypeHelpLeft, Me.c_rbEmbededFile, IXTETO.UI_Help.EPosFlags.None))
        '
        'c_rbTable
        '
        Me.c_rbTable.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.c_rbTable.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SetIncLocation(c_rbTable, iTypeRbLeft, iRbTop, iRbTypeGutter)
        Me.c_rbTable.Name = "c_rbTable"
        Me.c_rbTable.Size = New System.Drawing.Size(iTypeRbWidth, 17)
        Me.c_rbTable.TabIndex = 0
        Me.c_rbTable.TabStop = True
        Me.c_rbTable.Text = "Sub Table"
        Me.c_rbTable.UseVisualStyleBackColor = True
        '
        'c_lbTable_Comment
        '
        Me.c_lbTable_Comment.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.c_lbTable_Comment.Location = Me.RelLocation(c_rbTable, iTypeMidGutter, iTypeLbYOffset)
        Me.c_lbTable_Comment.Name = "c_lbTable_Comment"
        ' At 26 pixels, twice the one-line height of 13, this non-AutoSize label has room for a
        ' second line if its text wraps within m_iTypeLbWidth.
        Me.c_lbTable_Comment.Size = New System.Drawing.Size(m_iTypeLbWidth, 26)
        Me.c_lbTable_Comment.TabIndex = 3
        Me.c_lbTable_Comment.Text = "- Sub table in each row."
        '
        'hlp
        '
        Me.c_gbType.Controls.Add(New IXTETO.UI_Help.CHelpBtn(Me.m_store, IXTETO.UI_Help.modHelp.k_linkdescPropProp_Type_SubTable, m_iTypeHelpLeft, Me.c_rbTable, IXTETO.UI_Help.EPosFlags.None))
        ' As in the simple block, visibility is set only after layout, and each control created
        ' above is listed once.
        Me.c_ExoticTypes_subTitle.Visible = True
        Me.c_rbCaption.Visible = True
        Me.c_lbFile_Comment.Visible = True
        Me.c_rbTable.Visible = True
        Me.c_lbRichText_Comment.Visible = True
        Me.c_lbTable_Comment.Visible = True
        Me.c_rbEmbededFile.Visible = True
        Me.c_rbRichText.Visible = True
    End Sub


    ''' <summary>
    ''' Reformats an existing label into a fixed-size description beside a radio button:
    ''' left-aligned regular text, m_iTypeLbWidth wide and 35 pixels tall, positioned by RelLocation
    ''' from rbRelative with the given offsets. Callers supply the offsets, so this routine can use
    ''' gaps other than the iTypeMidGutter and iTypeLbYOffset used above.
    ''' </summary>
    Public Sub GroomTypeLabels(ByVal lbl As IXTETO.general.CLabel, ByVal rbRelative As IXTETO.UI_General.CRadioButton, ByVal iXoff As Integer, ByVal iYoff As Integer)
        lbl.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        lbl.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        ' AutoSize is turned off before Size is assigned. For a standard WinForms label, leaving
        ' AutoSize on would make the label size itself to its text, and the fixed box below would
        ' not hold.
        lbl.AutoSize = False
        ' 35 pixels gives room for two full 13-pixel lines, the one-line height used by the other
        ' labels. With AutoSize off, text wraps within m_iTypeLbWidth instead of widening the
        ' label.
        lbl.Size = New System.Drawing.Size(m_iTypeLbWidth, 35)
        ' The position is read from rbRelative at call time, so the radio button should already be
        ' placed before this routine runs. Otherwise the label lands relative to the button's old
        ' location.
        lbl.Location = Me.RelLocation(rbRelative, iXoff, iYoff)
    End Sub
#End Region

End Class
End Namespace
