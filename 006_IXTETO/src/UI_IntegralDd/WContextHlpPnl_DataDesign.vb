Namespace UI_IntegralDd
''' <summary>
''' Help panel for a property error: the error text, then what to do about it.
''' </summary>
Friend Class WContextHlpPnl_DataDesign
    Inherits System.Windows.Forms.UserControl

    Friend WithEvents Label1 As System.Windows.Forms.Label
    Protected m_store As Store.CStore

    Public Sub New(ByVal store As Store.CStore, ByVal sText As String)
        m_store = store
        Me.Label1 = New System.Windows.Forms.Label
        Me.SuspendLayout()
        Me.Label1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label1.Name = "Label1"
        Me.Label1.TabIndex = 0
        Me.Label1.Text = sText
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.Color.Transparent
        Me.Controls.Add(Me.Label1)
        Me.Font = New System.Drawing.Font("Arial", 16.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
        Me.Name = "WContextHlpPnl_DataDesign"
        Me.Size = New System.Drawing.Size(438, 230)
        Me.ResumeLayout(False)
    End Sub
End Class
''' <summary>
''' Help panel shown when a new column is refused: a sub table without a row type name.
''' </summary>
Friend Class WContextHlpPnl_DataDesign_NoRowTypeNameError
    Inherits WContextHlpPnl_DataDesign
    Public Sub New(ByVal store As Store.CStore)
        MyBase.New(store, k_sPropError_SubTable_NoRowType & vbNewLine & vbNewLine & "Type a name for the new row type in the 'Name of Row Type' box.")
    End Sub
End Class
''' <summary>
''' Help panel shown when a new column is refused: a calculation without an expression.
''' </summary>
Friend Class WContextHlpPnl_DataDesign_Calc_NoTerm
    Inherits WContextHlpPnl_DataDesign
    Public Sub New(ByVal store As Store.CStore)
        MyBase.New(store, k_sPropError_Calc_NoTerm & vbNewLine & vbNewLine & "Build the calculation with the 'General Expression Editor' button, or the 'List Expression Wizard'; the box below them then shows it.")
    End Sub
End Class
''' <summary>
''' Help panel shown when a new column is refused: an input without a data type.
''' </summary>
Friend Class WContextHlpPnl_DataDesign_Input_NoType
    Inherits WContextHlpPnl_DataDesign
    Public Sub New(ByVal store As Store.CStore)
        MyBase.New(store, k_sPropError_Input_NoType & vbNewLine & vbNewLine & "Pick the kind of data from the list of input types.")
    End Sub
End Class
''' <summary>
''' Help panel shown when a new column is refused: a reference without a row type.
''' </summary>
Friend Class WContextHlpPnl_DataDesign_Ref_NoRefType
    Inherits WContextHlpPnl_DataDesign
    Public Sub New(ByVal store As Store.CStore)
        MyBase.New(store, k_sPropError_Ref_NoRefType & vbNewLine & vbNewLine & "Pick the row type from the list of row types.")
    End Sub
End Class
''' <summary>
''' Help panel shown when a new column is refused: a table of references without a row type.
''' </summary>
Friend Class WContextHlpPnl_DataDesign_RTable_NoRefType
    Inherits WContextHlpPnl_DataDesign
    Public Sub New(ByVal store As Store.CStore)
        MyBase.New(store, k_sPropError_RTable_NoRefType & vbNewLine & vbNewLine & "Pick the row type the table refers to from the list of row types.")
    End Sub
End Class
''' <summary>
''' Help panel shown when a new column is refused: a virtual table without an expression.
''' </summary>
Friend Class WContextHlpPnl_DataDesign_VTable_NoTerm
    Inherits WContextHlpPnl_DataDesign
    Public Sub New(ByVal store As Store.CStore)
        MyBase.New(store, k_sPropError_VTable_NoTerm & vbNewLine & vbNewLine & "Build the list expression with the 'List Expression Wizard' button; the box below it then shows it.")
    End Sub
End Class
End Namespace
