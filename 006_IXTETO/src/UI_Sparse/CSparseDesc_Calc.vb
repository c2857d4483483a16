' A sparse-grid description for calculated grids. It adds the cell term and a typed format string
' to the base X and Y lists, and joins the same compare, clone and tagged streaming scheme,
' writing its own tag after the base data.
Option Explicit On
Option Strict On

Imports System.IO

Namespace UI_Sparse
Friend Class CSparseDesc_Calc
	Inherits CSparseDesc

	Friend m_sTypedFormat As String = ""
	Friend m_termCell As calc.CTerm

	Public Overrides Function IsSameAs(ByVal sd As CSparseDesc) As Boolean
		Dim sdc As CSparseDesc_Calc

		If Not general.modGeneral.IsType(sd, GetType(CSparseDesc_Calc)) Then Return False
		If Not MyBase.IsSameAs(sd) Then Return False

		sdc = DirectCast(sd, CSparseDesc_Calc)
		' The terms must both be absent, or both be present and the same.
		If (sdc.m_termCell Is Nothing) <> (m_termCell Is Nothing) Then Return False
		If (Not sdc.m_termCell Is Nothing) Then If (Not sdc.m_termCell.IsSameAs(m_termCell)) Then Return False
		If (sdc.m_sTypedFormat <> m_sTypedFormat) Then Return False

		Return True
	End Function

	Public Function Clone() As CSparseDesc_Calc
		Dim sdc As CSparseDesc_Calc

		sdc = New CSparseDesc_Calc

		If Not m_termCell Is Nothing Then sdc.m_termCell = m_termCell.Clone
		If Not m_listX Is Nothing Then sdc.m_listX = m_listX.Clone
		If Not m_listY Is Nothing Then sdc.m_listY = m_listY.Clone
		sdc.m_sTypedFormat = m_sTypedFormat

		Return sdc
	End Function

	Public Overrides Sub ReadFromBr(ByVal env As calc.IEnv, ByVal br As BinaryReader)
		Dim i As Int32

		MyBase.ReadFromBr(env, br)
		i = br.ReadInt32
		Select Case i
			Case 67660001
				' The term is read only when the flag written by WriteToBw is True; the format
				' string always follows it.
				If br.ReadBoolean Then m_termCell = calc.modCalc.gBrGetTerm(env, br)
				m_sTypedFormat = br.ReadString
			Case Else
				Throw New IOException("Corruption in stream at CSparseDesc_Edit")
		End Select

	End Sub

	Public Overrides Sub WriteToBw(ByVal bw As BinaryWriter)
		MyBase.WriteToBw(bw)
		bw.Write(67660001)
		If Not m_termCell Is Nothing Then
			bw.Write(True)
			m_termCell.WriteToBw(bw)
		Else
			bw.Write(False)
		End If

		' Written even when empty, because ReadFromBr always reads it.
		bw.Write(m_sTypedFormat)
	End Sub

End Class

End Namespace
