' A drop-down list of arithmetic and logical operator objects (COp), filtered by an operator-class
' flag, with an image list and centred text. The selection is read back as an EMathsOp, with None
' when nothing is selected. Pressing Enter hands focus back to the parent control instead of
' letting the combo handle it.
Imports System.Drawing
Imports System.Windows.Forms
Imports IXTETO.UI_General
Imports IXTETO.calc
Imports IXTETO.general
Imports IXTETO.UI_Page

Namespace UI_calc
Friend Class CCombo_Op : Inherits CComboBox
	Overrides Sub ClearHost()
	End Sub
	Friend Function GetOp() As EMathsOp
		' With no selection, SelectedItem is Nothing, so callers get EMathsOp.None rather than a
		' null reference.
		If p_Op Is Nothing Then
			Return EMathsOp.None
		Else
			Return p_Op.m_op
		End If
	End Function
	
	
	Friend ReadOnly Property p_Op() As COp
		Get
			Return SelectedItem
		End Get
	End Property
	Protected Overrides Sub OnKeyPress(ByVal e As KeyPressEventArgs)
		' Character 13 is Enter; marking it handled keeps the combo from also acting on the key
		' before focus moves.
		If e.KeyChar = Chr(13) Then
			e.Handled = True
			FocusOn(Parent)
		End If
	End Sub
	Public Sub New()
		MyBase.New()
		
		SetBorder(1, Color.LightGray)
		p_imagelist = g_imglistOps
		p_HeightMultiplier = 1.2
		DropDownStyle = ComboBoxStyle.DropDownList
		p_bAutoHeight = False
		p_TextAllign = HorizontalAlignment.Center
	End Sub
	Public Sub New(ByVal OpClass As FOpClass)
		Me.New()
		
		SetOps(OpClass)
	End Sub
	Public Sub SetOps(ByVal OpClass As FOpClass)
		Dim op As COp
		
		Items.clear()
		For	Each op In m_zOPs
			' The operator's class flags and the requested flags are combined bitwise; any shared
			' bit adds the operator to the list.
			If (op.p_OpClass And OpClass) Then
				Items.Add(op)
			End If
		Next 
	End Sub
	Public Sub SetOp(ByVal op As EMathsOp)
		SelectedItem = modCalcNames.p_Op(op)
	End Sub
	
	
	Protected Overrides Sub OnDropDown(ByVal e As EventArgs)
		
		ForeColor = Color.Black
	End Sub
End Class 
End Namespace
