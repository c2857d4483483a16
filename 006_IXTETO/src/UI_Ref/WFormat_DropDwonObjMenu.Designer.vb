Imports IXTETO.UI_Page
Imports IXTETO.UI_General
Imports IXTETO.UI_Help
Imports IXTETO.general

Namespace UI_Ref

    Partial Class WFormat_DropDwonObjMenu
        Inherits CMargined

        <System.Diagnostics.DebuggerNonUserCode()> _
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
            End If
            MyBase.Dispose(disposing)
        End Sub
        Private components As System.ComponentModel.IContainer

        Private c_lbHint As New CLabel
        Friend WithEvents c_pnlSingle As New CPanel
        Friend WithEvents c_rbNone As New CRadioButton
        Friend WithEvents c_rbSingle As New CRadioButton
        Private c_hlpLink As New WHelpLinksPanel

        <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
            Me.SuspendLayout()
            '
            'c_lbHint
            '
            Me.c_lbHint.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                        Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
            Me.c_lbHint.Name = "c_lbHint"
            Me.c_lbHint.Size = New System.Drawing.Size(519, 29)
            Me.c_lbHint.Enabled = True
            Me.c_lbHint.TabIndex = 5
            Me.c_lbHint.Text = "Define how the user will enter a reference in this field."
            '
            'c_rbNone
            '
            Me.c_rbNone.AutoSize = True
            Me.c_rbNone.p_Checked = True
            Me.c_rbNone.Location = New System.Drawing.Point(3, c_lbHint.Bottom + 4)
            Me.c_rbNone.Name = "c_rbNone"
            Me.c_rbNone.Size = New System.Drawing.Size(73, 17)
            Me.c_rbNone.TabIndex = 3
            Me.c_rbNone.TabStop = True
            Me.c_rbNone.Text = "Generic Reference Browser"
            Me.c_rbNone.UseVisualStyleBackColor = True
            '
            'c_rbSingle
            '
            Me.c_rbSingle.AutoSize = True
            Me.c_rbSingle.Location = New System.Drawing.Point(3, c_rbNone.Bottom + 4)
            Me.c_rbSingle.Name = "c_rbSingle"
            Me.c_rbSingle.Size = New System.Drawing.Size(73, 17)
            Me.c_rbSingle.TabIndex = 3
            Me.c_rbSingle.TabStop = True
            Me.c_rbSingle.Text = "Drop Down Menu"
            Me.c_rbSingle.UseVisualStyleBackColor = True
            '
            'c_pnlSingle
            '
            Me.c_pnlSingle.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                        Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
            Me.c_pnlSingle.Location = New System.Drawing.Point(2, c_rbSingle.Bottom + 4)
            Me.c_pnlSingle.Name = "c_pnlSingle"
            Me.c_pnlSingle.Size = New System.Drawing.Size(519, 29)
            Me.c_pnlSingle.Enabled = False
            Me.c_pnlSingle.TabIndex = 5
            '
            'c_CalcHelp 1
            '
            Dim CalcHelp1 As New CHelpBtn(Me.m_store, modHelp.k_linkdesc_Ref_Format_DropDown, _
                            c_pnlSingle.Right - 16, c_rbSingle, EPosFlags.AnchorToRight)
            Me.Controls.Add(CalcHelp1)

            '
            'c_CalcHelp 2
            '
            Dim CalcHelp2 As New CHelpBtn(Me.m_store, modHelp.k_linkdesc_Ref_Format_Generic, _
                            c_pnlSingle.Right - 16, c_rbNone, EPosFlags.AnchorToRight)
            Me.Controls.Add(CalcHelp2)

            'c_hlpLinks
            Me.c_hlpLink.Location = New System.Drawing.Point(3, c_pnlSingle.Bottom + 4)
            Me.c_hlpLink.Name = "c_hlpLink"
            Me.c_hlpLink.Size = New System.Drawing.Size(500, 17)
            Me.c_hlpLink.TabIndex = 3
            Me.c_hlpLink.TabStop = True
            Me.c_rbNone.p_Checked = True
            Me.Controls.Add(c_hlpLink)
            Me.Controls.Add(Me.c_lbHint)
            Me.Controls.Add(Me.c_rbNone)
            Me.Controls.Add(Me.c_pnlSingle)
            Me.Controls.Add(Me.c_rbSingle)
            Me.Name = "WFormat_DropDwonObjMenu"
            Me.Size = New System.Drawing.Size(544, Me.c_hlpLink.Bottom + 10)
            Me.ResumeLayout(False)
            Me.PerformLayout()

        End Sub

    End Class

End Namespace
