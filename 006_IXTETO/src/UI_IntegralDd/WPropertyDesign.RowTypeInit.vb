' Lays out the row-type group box of the property design page in code. InitializeTableRowType
' fixes the box's width first and derives left and right limits from its display rectangle. It
' then places each child control from top to bottom through InitializeControl, advancing a running
' top coordinate. Help buttons sit in a 20-pixel strip kept free at the right, and each is built
' with the control it accompanies. The box's own font, location and size are applied last, and
' p_edtOriginal passes through the original data type held by m_ViewItemProperties.
Namespace UI_IntegralDd
    Partial Friend Class WPropertyDesign
        Inherits UI_Page.CMargined


#Region "Initialization"


        ''' <summary>
        ''' Applies the common layout properties in one call. A height of zero or less sets only the
        ''' width, so the control keeps its current height; the term check box and term row below
        ''' rely on this by passing 0.
        ''' </summary>
        Public Sub InitializeControl(ByVal c As Control, ByVal iTab As Integer, _
           ByVal sName As String, ByVal iLeft As Integer, _
           ByVal iTop As Integer, ByVal iWidth As Integer, _
           ByVal iHeight As Integer, ByVal sText As String, _
           Optional ByVal f As Font = Nothing)
            ' Without a font argument, each control gets its own 8.25-point regular font instead
            ' of inheriting the parent's, so children stay regular after the group box is made
            ' bold at the end of InitializeTableRowType.
            If f Is Nothing Then
                f = New Font("Microsoft Sans Serif", 8.25, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
            End If
            c.Font = f
            c.Location = New System.Drawing.Point(iLeft, iTop)
            c.Name = sName
            If iHeight > 0 Then
                c.Size = New System.Drawing.Size(iWidth, iHeight)
            Else
                c.Width = iWidth
            End If
            c.TabIndex = iTab
            c.Text = sText
        End Sub

        Public Sub InitializeTableRowType()


            'Row Type
            Const w_cbRowType As Integer = 300
            ' The width is set before DisplayRectangle is read, so left and right are computed
            ' against the same 300-pixel box that the final Size uses.
            c_gbTableRowType.Width = w_cbRowType

            Dim w As Integer = c_gbTableRowType.DisplayRectangle.Width
            Dim edge_margin As Integer = 4
            Dim button_margin As Integer = 20

            Dim top As Integer = c_gbTableRowType.DisplayRectangle.Top
            Dim left As Integer = (c_gbTableRowType.DisplayRectangle.Left) + edge_margin
            Dim w_gbRowType As Integer = w - (2 * button_margin)
            ' For example, if the display rectangle runs from x 3 to 297, left is 7 and right is
            ' 277, which leaves 20 pixels at the right for help buttons placed at right + 2.
            Dim right As Integer = (c_gbTableRowType.DisplayRectangle.Right) - button_margin
            Dim w_gbTableTypes As Integer = w_gbRowType - edge_margin
            Const w_advanced As Integer = 100
            Const w_cbRowTypeName As Integer = 120

            'TRow Taxonomy
            c_tbNewRowType.Anchor = System.Windows.Forms.AnchorStyles.Top + System.Windows.Forms.AnchorStyles.Left

            ' The name box is aligned to right: with right at 277 it starts at x 157 and is 120
            ' wide.
            InitializeControl(c_tbNewRowType, 0, "c_tbNewRowType", right - w_cbRowTypeName, top, w_cbRowTypeName, 20, "")

            c_lbTypeNamePrompt.Name = "c_lbTypeNamePrompt"
            c_lbTypeNamePrompt.AutoSize = False
            ' The prompt fills the gap from left up to 4 pixels before the name box (157 - 4 - 7 =
            ' 146 wide in the example). Because it is 25 high, it sets the next row's top rather
            ' than the 20-high name box.
            InitializeControl(c_lbTypeNamePrompt, 0, "c_lbTypeNamePrompt", left, top, c_tbNewRowType.Left - edge_margin - left, 25, "Name of Row Type")
            c_lbTypeNamePrompt.TextAlign = ContentAlignment.MiddleRight
            top = c_lbTypeNamePrompt.Bottom + edge_margin


            '----------------------------------------------------------------
            'Advanced Button
            '----------------------------------------------------------------
            ' 23 high: Mono leaves out a button's text that does not fit 4 px inside each edge.
            InitializeControl(c_btnAdvancedRowType, 8, "c_btnAdvancedRowType", right - w_advanced, top, w_advanced, 23, "Advanced >>")
            top = c_btnAdvancedRowType.Bottom + edge_margin

            '----------------------------------------------------------------
            'Storage Types
            '----------------------------------------------------------------

            c_gbTableTypes.Anchor = System.Windows.Forms.AnchorStyles.Top + System.Windows.Forms.AnchorStyles.Left
            ' The storage-type group spans left to right at 35 high, and the combo box docked
            ' inside fills it. Its help button goes 2 pixels past the group's right edge, inside
            ' the reserved strip.
            InitializeControl(c_gbTableTypes, 0, "c_gbTableTypes", left, top, right - left, 35, "Storage Type")
            c_cbTableType.Dock = System.Windows.Forms.DockStyle.Fill
            c_gbTableTypes.Controls.Add(c_cbTableType)
            c_hlpTableTypes = New UI_Help.CHelpBtn(m_store, UI_Help.modHelp.k_linkdesc_propprop_TableTypes, c_gbTableTypes.Right + 2, c_gbTableTypes, UI_Help.EPosFlags.None)
            c_gbTableRowType.Controls.Add(c_hlpTableTypes)
            top = c_gbTableTypes.Bottom + edge_margin

            '----------------------------------------------------------------
            '   Others mode check box.
            '----------------------------------------------------------------

            c_cbRestrictedEdit.Anchor = System.Windows.Forms.AnchorStyles.Top + System.Windows.Forms.AnchorStyles.Left
            c_cbRestrictedEdit.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
            c_cbRestrictedEdit.TextAlign = System.Drawing.ContentAlignment.MiddleRight
            InitializeControl(c_cbRestrictedEdit, 0, "c_cbRestrictedEdit", left, top, right - left, 20, "Can Only be Edited in Structural Design Mode")
            top = c_cbRestrictedEdit.Bottom + edge_margin

            ' The saved top is reused three times: the committable check box starts here, the
            ' referenced-types group starts 5 pixels lower, and the manual property control starts
            ' back at this same height. These three therefore share vertical space instead of
            ' stacking.
            Dim top_temp As Integer = top

            c_cbCommittableRow.Anchor = System.Windows.Forms.AnchorStyles.Top + System.Windows.Forms.AnchorStyles.Left
            c_cbCommittableRow.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
            c_cbCommittableRow.TextAlign = System.Drawing.ContentAlignment.MiddleRight
            InitializeControl(c_cbCommittableRow, 0, "c_cbCommittableRow", left, top, right - left, 20, "Can be Frozen")
            ' Counting from top_temp rather than from the check box's bottom places the group over
            ' the committable check box's area.
            top = top_temp + 5
            '----------------------------------------------------------------
            'Referenced Types
            '----------------------------------------------------------------

            c_gbRefListType.Anchor = System.Windows.Forms.AnchorStyles.Top + System.Windows.Forms.AnchorStyles.Left
            InitializeControl(c_gbRefListType, 0, "c_gbRefListType", left, top, right - left, 35, "Types of Row Referenced in the Table")
            c_cbRefListType.Dock = System.Windows.Forms.DockStyle.Fill
            c_gbRefListType.Controls.Add(c_cbRefListType)
            c_hlpRefListType = New UI_Help.CHelpBtn(m_store, UI_Help.modHelp.k_linkdesc_propprop_RefListType, c_gbRefListType.Right + 2, c_gbRefListType, UI_Help.EPosFlags.None)
            c_gbTableRowType.Controls.Add(c_hlpRefListType)
            top = c_gbRefListType.Bottom + edge_margin

            '----------------------------------------------------------------
            'Depopulation Term
            '----------------------------------------------------------------
            c_cbTermRefPop.Anchor = System.Windows.Forms.AnchorStyles.Top + System.Windows.Forms.AnchorStyles.Left
            c_cbTermRefPop.TextAlign = System.Drawing.ContentAlignment.MiddleRight
            c_cbTermRefPop.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
            ' A height of 0 keeps the check box's own height, and top then advances from its
            ' bottom.
            InitializeControl(c_cbTermRefPop, 0, "c_cbTermRefPop", left, top, right - left, 0, "Add a Term to Populate the Table")
            c_hlpRefTablePopulationTerm = New UI_Help.CHelpBtn(m_store, UI_Help.modHelp.k_linkdesc_propprop_RefTblPopTerm, c_cbTermRefPop.Right + 2, c_cbTermRefPop, UI_Help.EPosFlags.None)
            c_gbTableRowType.Controls.Add(c_hlpRefTablePopulationTerm)
            top = c_cbTermRefPop.Bottom + edge_margin
            c_TermRow.Anchor = System.Windows.Forms.AnchorStyles.Top + System.Windows.Forms.AnchorStyles.Left
            ' Color.Empty clears any explicit back colour, so the row takes its parent's.
            c_TermRow.BackColor = System.Drawing.Color.Empty
            InitializeControl(c_TermRow, 0, "c_TermRow", left, top, right - left, 0, "Population term.")
            '----------------------------------------------------------------
            'Manually Calculated Property
            '----------------------------------------------------------------

            top = top_temp
            c_ManProp.Anchor = System.Windows.Forms.AnchorStyles.Top + System.Windows.Forms.AnchorStyles.Left
            ' Unlike the other rows, this width runs to the display rectangle's right edge, so the
            ' control also covers the 20-pixel help-button strip.
            InitializeControl(c_ManProp, 0, "c_ManProp", left, top, c_gbTableRowType.DisplayRectangle.Right - left, 0, "")
            top = c_ManProp.Bottom + edge_margin

            ' Children are added only after their bounds are set, and the help buttons created
            ' above were already added with the controls they reference.
            c_gbTableRowType.Controls.Add(c_btnAdvancedRowType)
            c_gbTableRowType.Controls.Add(c_gbTableTypes)
            c_gbTableRowType.Controls.Add(c_TermRow)
            c_gbTableRowType.Controls.Add(c_gbRefListType)
            c_gbTableRowType.Controls.Add(c_cbTermRefPop)
            c_gbTableRowType.Controls.Add(c_cbCommittableRow)
            c_gbTableRowType.Controls.Add(c_cbRestrictedEdit)
            c_gbTableRowType.Controls.Add(c_lbTypeNamePrompt)
            c_gbTableRowType.Controls.Add(c_tbNewRowType)
            c_gbTableRowType.Controls.Add(c_ManProp)
            ' The row-type help button is not kept in a field. It takes the name box as its
            ' reference with AnchorToRight, as do the two status help buttons after it.
            c_gbTableRowType.Controls.Add(New UI_Help.CHelpBtn( _
            m_store, UI_Help.modHelp.k_linkdesc_proprop_RowType, right + 2, c_tbNewRowType, UI_Help.EPosFlags.AnchorToRight))
            'Status help button
            c_hlpBtnFreezable = New UI_Help.CHelpBtn( _
                                    m_store, UI_Help.modHelp.k_linkdesc_proprop_RowType_Commitable, right + 2, c_cbCommittableRow, UI_Help.EPosFlags.AnchorToRight)
            c_gbTableRowType.Controls.Add(c_hlpBtnFreezable)

            c_hlpBtnRestrictedEdit = New UI_Help.CHelpBtn( _
                                                m_store, UI_Help.modHelp.k_linkdesc_proprop_RowType_RestrictedEdit, right + 2, c_cbRestrictedEdit, UI_Help.EPosFlags.AnchorToRight)
            c_gbTableRowType.Controls.Add(c_hlpBtnRestrictedEdit)

            ' 
            'c_gbTableRowType
            ' 
            c_gbTableRowType.Font = New Font("Microsoft Sans Serif", 8.25!, FontStyle.Bold, GraphicsUnit.Point, CType(0, Byte))
            c_gbTableRowType.ForeColor = System.Drawing.Color.Black
            c_gbTableRowType.Location = New System.Drawing.Point(652, 3)
            c_gbTableRowType.Name = "c_gbTableRowType"
            ' The 300 width repeats the one set at the start, so positions computed from the
            ' display rectangle stay valid. The bold font applied above leaves the children
            ' regular, because each was given its own font.
            c_gbTableRowType.Size = New System.Drawing.Size(300, 500)
            c_gbTableRowType.TabIndex = 12
            ' TabStop is off, so Tab skips the group box itself, while TabIndex 12 orders it among
            ' the page's controls.
            c_gbTableRowType.TabStop = False
            c_gbTableRowType.Text = "Row Type"
        End Sub

#End Region

        ''' <summary>
        ''' A read-only pass-through that caches nothing here, so each read returns
        ''' m_ViewItemProperties' current value.
        ''' </summary>
        Public ReadOnly Property p_edtOriginal() As calc.EDataType
            Get
                Return m_ViewItemProperties.p_edtOriginal
            End Get
        End Property

    End Class
End Namespace
