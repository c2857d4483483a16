' Builds the "Derived" part of the property-type group box: a bold subtitle, then radio buttons
' for the calculation types, each with a comment label and a help button. The caller passes the
' running top position by reference, so it carries on laying out from wherever this routine leaves
' it. The bWithSpin flag decides whether four extra options (spin table, input view item,
' calculation grid, managed grid) are set up and shown. The virtual-table and calculated-value
' options are always set up and shown. The size-change override only forwards to the base class.
#Region "Imports"

Imports CmdMessaging
Imports CustomActions
Imports IXTETO.Engine
Imports IXTETO.UI_Help
Imports IXTETO.UI_General
Imports IXTETO.UI_Page
Imports IXTETO.Generic

#End Region

Namespace UI_IntegralDd
Partial Friend Class WPropertyDesign
    Inherits CMargined

#Region "Implementation"

    ''' <summary>
    ''' Set up the group of radio buttons that control the type
    ''' of the property displayed.
    ''' </summary>
    Private Sub InitializeTypeSubPanels_Calculation(ByRef iRbTop As Integer, _
                                                    ByVal bWithSpin As Boolean)
        ' This value sets the height of every type radio button built here: two when bWithSpin is
        ' False, six when it is True. Changing it changes the spacing of the whole list.
        Dim iGrowth As Integer = 35  ' Height of each type radio button
        Dim iShift As Integer

        '
        'c_lblDerived_SubTitle
        '
        c_lblDerived_SubTitle.Anchor = CType( _
                ((System.Windows.Forms.AnchorStyles.Top Or _
                System.Windows.Forms.AnchorStyles.Left) _
                Or System.Windows.Forms.AnchorStyles.Right), _
                System.Windows.Forms.AnchorStyles)
        ' The 8.25-point bold font matches the radio buttons below it, so the subtitle and the
        ' options read as one block.
        c_lblDerived_SubTitle.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        c_lblDerived_SubTitle.Location = New System.Drawing.Point(m_iTypePanelDisplayLeft, iRbTop)
        c_lblDerived_SubTitle.Name = "Label10"
        ' The width spans the type panel, so the right-aligned text sits at the panel's right
        ' edge. The height is one line of this font, which is what sets the subtitle's Bottom used
        ' for the next row.
        c_lblDerived_SubTitle.Size = New System.Drawing.Size(m_iTypePanelWidth, c_lblDerived_SubTitle.Font.Height)
        c_lblDerived_SubTitle.TabIndex = 4
        c_lblDerived_SubTitle.Text = "Derived"
        c_lblDerived_SubTitle.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        ' The first radio button starts below the subtitle plus one gutter. For example, a
        ' subtitle at top 100 with a font height of 13 has a bottom of 113, so with a gutter of 8
        ' the next row starts at 121.
        iRbTop = c_lblDerived_SubTitle.Bottom + iRbTypeGutter

        ' MiddleRight puts the radio circle to the right of the caption, so every option's button
        ' lines up in one column.
        c_rbVirtualTable.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        c_rbVirtualTable.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        c_rbVirtualTable.Size = New System.Drawing.Size(iTypeRbWidth, iGrowth)

        ' The button is placed from the shared left edge, the current iRbTop and the type gutter.
        ' Size must be set before this call so the placement works from the final height.
        SetIncLocation(c_rbVirtualTable, iTypeRbLeft, iRbTop, iRbTypeGutter)
        ' The Name string does not match the field name. Any lookup by control name has to use
        ' this string, not the field.
        c_rbVirtualTable.Name = "c_rbCalculation_view"
        ' Every type radio button gets TabIndex 0, so their tab order among themselves is not set
        ' by this value.
        c_rbVirtualTable.TabIndex = 0
        c_rbVirtualTable.TabStop = True
        c_rbVirtualTable.Text = "Virtual Table"
        c_rbVirtualTable.UseVisualStyleBackColor = True
        ' This is called only after the button has its location and size, so the comment label is
        ' aligned against the button's placed position, using the mid gutter and the vertical
        ' offset.
        GroomTypeLabels(c_lbVirtualSubTable_Comment, c_rbVirtualTable, iTypeMidGutter, iTypeLbYOffset)
        c_lbVirtualSubTable_Comment.Name = "c_lbHardCalc_Comment"
        c_lbVirtualSubTable_Comment.TabIndex = 3
        c_lbVirtualSubTable_Comment.Text = ("- A table consisting of rows drawn from " + "elsewhere in the database.")

        ' The help button goes into the type group box and is positioned at the shared help column
        ' against this radio button. Each option added below repeats this pattern.
        c_gbType.Controls.Add(New UI_Help.CHelpBtn(m_store, _
                                                   UI_Help.modHelp.k_linkdescPropProp_Type_VirutalTable, _
                                                   m_iTypeHelpLeft, c_rbVirtualTable, UI_Help.EPosFlags.None))

        ' ====
        ' One more line!
        ' ====
        c_rbCalcualtedValue.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        c_rbCalcualtedValue.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        c_rbCalcualtedValue.Size = New System.Drawing.Size(iTypeRbWidth, iGrowth)

        ' The same placement as the virtual-table button, starting from whatever iRbTop the
        ' previous step left.
        SetIncLocation(c_rbCalcualtedValue, iTypeRbLeft, iRbTop, iRbTypeGutter)

        c_rbCalcualtedValue.Name = "c_rbDerviedValue"
        c_rbCalcualtedValue.TabIndex = 0
        c_rbCalcualtedValue.TabStop = True
        c_rbCalcualtedValue.Text = "Calculated Value"
        c_rbCalcualtedValue.UseVisualStyleBackColor = True

        GroomTypeLabels(c_lbSoftCalc_Comment, c_rbCalcualtedValue, iTypeMidGutter, iTypeLbYOffset)
        c_lbSoftCalc_Comment.Name = "c_lbSoftCalc_Comment"
        c_lbSoftCalc_Comment.TabIndex = 3
        c_lbSoftCalc_Comment.Text = "- Value calculated via an expression."
        iShift = c_rbCalcualtedValue.Right + iTypeMidGutter + m_iTypeLbWidth + 2
        c_gbType.Controls.Add(New UI_Help.CHelpBtn(m_store, _
                                                   UI_Help.modHelp.k_linkdescPropProp_Type_SoftCalc, _
                                                   m_iTypeHelpLeft, c_rbCalcualtedValue, UI_Help.EPosFlags.None))

        '
        ' SpinTable
        '
        If bWithSpin Then

            ' These four options are configured only when bWithSpin is True. Otherwise their size,
            ' location and text are left untouched, and the visibility block at the end hides
            ' them.
            c_rbSpinTable.CheckAlign = ContentAlignment.MiddleRight
            c_rbSpinTable.Font = New Font("Microsoft Sans Serif", 8.25!, FontStyle.Bold, GraphicsUnit.Point, CType(0, Byte))
            c_rbSpinTable.Size = New Size(iTypeRbWidth, iGrowth)

            SetIncLocation(c_rbSpinTable, iTypeRbLeft, iRbTop, iRbTypeGutter)

            c_rbSpinTable.Name = "c_rbSpinTable"
            c_rbSpinTable.TabIndex = 0
            c_rbSpinTable.TabStop = True
            c_rbSpinTable.Text = "Spin Table"
            c_rbSpinTable.UseVisualStyleBackColor = True
            GroomTypeLabels(c_lbSpin_Comment, c_rbSpinTable, iTypeMidGutter, iTypeLbYOffset)
            c_lbSpin_Comment.Name = "c_lbSpin_Comment"
            c_lbSpin_Comment.TabIndex = 3
            c_lbSpin_Comment.Text = "- A local spin table."

            ' Same help-button pattern as above, tied to the spin-table link description.
            c_gbType.Controls.Add(New UI_Help.CHelpBtn(m_store, UI_Help.modHelp.k_linkdescPropProp_Type_SpinTable, m_iTypeHelpLeft, c_rbSpinTable, UI_Help.EPosFlags.None))
            ' ====
            ' Add one more line.
            ' ====
            c_rbInput.CheckAlign = ContentAlignment.MiddleRight
            c_rbInput.Font = New Font("Microsoft Sans Serif", 8.25!, FontStyle.Bold, GraphicsUnit.Point, CType(0, Byte))
            c_rbInput.Size = New Size(iTypeRbWidth, iGrowth)
            SetIncLocation(c_rbInput, iTypeRbLeft, iRbTop, iRbTypeGutter)
            c_rbInput.Name = "c_rbInput"
            c_rbInput.TabIndex = 0
            c_rbInput.TabStop = True
            c_rbInput.Text = "Input View Item"
            c_rbInput.UseVisualStyleBackColor = True

            GroomTypeLabels(c_lbInput_Comment, c_rbInput, iTypeMidGutter, iTypeLbYOffset)

            c_lbInput_Comment.Name = "c_lbInput_Comment"
            c_lbInput_Comment.TabIndex = 3
            c_lbInput_Comment.Text = "- A view item the user can type in."

            c_gbType.Controls.Add(New UI_Help.CHelpBtn(m_store, UI_Help.modHelp.k_linkdescPropProp_Type_Input, m_iTypeHelpLeft, c_rbInput, UI_Help.EPosFlags.None))

            ' ====
            ' Add one more line
            ' ====
            c_rbCalcGrid.CheckAlign = ContentAlignment.MiddleRight
            c_rbCalcGrid.Font = New Font("Microsoft Sans Serif", 8.25!, FontStyle.Bold, GraphicsUnit.Point, CType(0, Byte))
            c_rbCalcGrid.Size = New Size(iTypeRbWidth, iGrowth)
            SetIncLocation(c_rbCalcGrid, iTypeRbLeft, iRbTop, iRbTypeGutter)
            c_rbCalcGrid.Name = "c_rbCalcGrid"
            c_rbCalcGrid.TabIndex = 0
            c_rbCalcGrid.TabStop = True
            c_rbCalcGrid.Text = "Grid of Calculations"
            c_rbCalcGrid.UseVisualStyleBackColor = True

            GroomTypeLabels(c_lbCalcGrid, c_rbCalcGrid, iTypeMidGutter, iTypeLbYOffset)

            c_lbCalcGrid.Name = "c_lbCalcGrid"
            c_lbCalcGrid.TabIndex = 3
            c_lbCalcGrid.Text = "- A grid of calculations."

            c_gbType.Controls.Add(New UI_Help.CHelpBtn(m_store, UI_Help.modHelp.k_linkdescPropProp_Type_CalcGrid, m_iTypeHelpLeft, c_rbCalcGrid, UI_Help.EPosFlags.None))
            '
            ' Managed Table as a grid (ManagedGrid)
            '
            c_rbManagedGrid.CheckAlign = ContentAlignment.MiddleRight
            c_rbManagedGrid.Font = New Font("Microsoft Sans Serif", 8.25!, FontStyle.Bold, GraphicsUnit.Point, CType(0, Byte))
            c_rbManagedGrid.Size = New Size(iTypeRbWidth, iGrowth)
            SetIncLocation(c_rbManagedGrid, iTypeRbLeft, iRbTop, iRbTypeGutter)

            ' As with the virtual table, the control's Name ("c_rbAutoGrid") differs from its
            ' field name.
            c_rbManagedGrid.Name = "c_rbAutoGrid"
            c_rbManagedGrid.TabIndex = 0
            c_rbManagedGrid.TabStop = True
            c_rbManagedGrid.Text = "Managed Table as Grid"
            c_rbManagedGrid.UseVisualStyleBackColor = True

            GroomTypeLabels(c_lbAutoGrid_Comment, c_rbManagedGrid, iTypeMidGutter, iTypeLbYOffset)

            c_lbAutoGrid_Comment.Name = "c_lbAutoGrid_Comment"
            ' Unlike the other comment labels, which use 3, this one gets TabIndex 4.
            c_lbAutoGrid_Comment.TabIndex = 4
            c_lbAutoGrid_Comment.Text = "- An automatic grid."

            c_gbType.Controls.Add(New UI_Help.CHelpBtn(m_store, UI_Help.modHelp.k_linkdescPropProp_ManagedGrid, m_iTypeHelpLeft, c_rbManagedGrid, UI_Help.EPosFlags.None))
        End If

        '
        ' Set up the visible items.
        c_lblDerived_SubTitle.Visible = True
        ' Visibility is set on every run, whatever the flag. The optional buttons and their labels
        ' follow bWithSpin, while the subtitle and the first two options are always shown. Their
        ' help buttons are not covered by these lines.
        c_rbSpinTable.Visible = bWithSpin
        c_rbVirtualTable.Visible = True
        c_rbCalcualtedValue.Visible = True

        c_lbVirtualSubTable_Comment.Visible = True
        c_lbSpin_Comment.Visible = bWithSpin
        c_lbSoftCalc_Comment.Visible = True

        c_lbInput_Comment.Visible = bWithSpin
        c_rbInput.Visible = bWithSpin

        c_rbCalcGrid.Visible = bWithSpin
        c_lbCalcGrid.Visible = bWithSpin

        c_rbManagedGrid.Visible = bWithSpin
        c_lbAutoGrid_Comment.Visible = bWithSpin
    End Sub

#End Region

    ''' <summary>
    ''' Adds nothing beyond the base handler, so resizing relies on anchors such as the subtitle's
    ''' top-left-right anchoring rather than on any re-layout here.
    ''' </summary>
    Protected Overrides Sub OnSizeChanged(ByVal e As EventArgs)
        MyBase.OnSizeChanged(e)
    End Sub

End Class
End Namespace
