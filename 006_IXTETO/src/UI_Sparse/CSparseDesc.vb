' Describes what a sparse grid shows: optional X and Y list definitions in the base, plus four
' field ids in the edit variant. Both classes compare and stream themselves, and the edit variant
' also clones. Each level writes a tag Int32 and then its own data, and the derived class calls
' the base first, so reading must follow the same order as writing. A tag that does not match
' raises IOException.
Option Explicit On
Option Strict On

Imports System.IO

Namespace UI_Sparse
Friend Class CSparseDesc
	Friend m_listX As UI_Table.CListDef = Nothing
	Friend m_listY As UI_Table.CListDef = Nothing

	''' <summary>
	''' Two descs match only if each list is present on both or absent on both, and the present
	''' lists are not different; sd must not be Nothing.
	''' </summary>
	Public Overridable Function IsSameAs(ByVal sd As CSparseDesc) As Boolean
		If ((Not m_listX Is Nothing) <> (Not sd.m_listX Is Nothing)) Then Return False
		If ((Not m_listY Is Nothing) <> (Not sd.m_listY Is Nothing)) Then Return False

		If Not m_listY Is Nothing Then If m_listY.IsDifferent(sd.m_listY) Then Return False
		If Not m_listX Is Nothing Then If m_listX.IsDifferent(sd.m_listX) Then Return False

		Return True
	End Function

	''' <summary>
	''' A Boolean before each list says whether that list follows, as WriteToBw writes it; a list
	''' absent from the stream leaves its field as it was.
	''' </summary>
	Public Overridable Sub ReadFromBr(ByVal env As calc.IEnv, ByVal br As BinaryReader)
		Dim i As Int32

		i = br.ReadInt32
		Select Case i
			Case 87880001
				If br.ReadBoolean Then
					m_listX = UI_Table.CListDef.ReadAnyFromBr(env, br)
				End If
				If br.ReadBoolean Then
					m_listY = UI_Table.CListDef.ReadAnyFromBr(env, br)
				End If
			Case Else
				Throw New IOException("file corruption at CSparseDesc")
		End Select

	End Sub

	Public Overridable Sub WriteToBw(ByVal bw As BinaryWriter)
		bw.Write(87880001)
		If Not m_listX Is Nothing Then
			bw.Write(True)
			m_listX.WriteToBw(bw)
		Else
			bw.Write(False)
		End If
		If Not m_listY Is Nothing Then
			bw.Write(True)
			m_listY.WriteToBw(bw)
		Else
			bw.Write(False)
		End If
	End Sub

	''' <summary>
	''' Absent lists count as valid; only a present list that is not valid fails.
	''' </summary>
	Public Overridable Function p_bIsVallid() As Boolean
		If (Not m_listX Is Nothing) Then If Not m_listX.p_bIsVallid Then Return False
		If (Not m_listY Is Nothing) Then If Not m_listY.p_bIsVallid Then Return False
		Return True
	End Function
End Class

''' <summary>
''' Adds the X-ref, Y-ref, cell and target field ids, which are compared and streamed after the base
''' lists.
''' </summary>
Friend Class CSparseDesc_Edit
	Inherits CSparseDesc

	Friend m_fidXref As Int32
	Friend m_fidYref As Int32
	Friend m_fidCell As Int32
	Friend m_fidTarget As Int32

	Public Overrides Function IsSameAs(ByVal sd As CSparseDesc) As Boolean
		Dim sd_edit As CSparseDesc_Edit

		' The type check comes before the DirectCast below.
		If Not general.modGeneral.IsType(sd, GetType(CSparseDesc_Edit)) Then Return False
		If Not MyBase.IsSameAs(sd) Then Return False

		sd_edit = DirectCast(sd, CSparseDesc_Edit)
		If m_fidXref <> sd_edit.m_fidXref Then Return False
		If m_fidYref <> sd_edit.m_fidYref Then Return False
		If m_fidCell <> sd_edit.m_fidCell Then Return False
		If m_fidTarget <> sd_edit.m_fidTarget Then Return False

		Return True
	End Function

	''' <summary>
	''' Field ids are copied directly; each list is copied through its own Clone, and only when
	''' present.
	''' </summary>
	Public Function Clone() As CSparseDesc_Edit
		Dim sde As CSparseDesc_Edit

		sde = New CSparseDesc_Edit

		sde.m_fidCell = m_fidCell
		sde.m_fidTarget = m_fidTarget
		sde.m_fidXref = m_fidXref
		sde.m_fidYref = m_fidYref
		If Not m_listX Is Nothing Then sde.m_listX = m_listX.Clone
		If Not m_listY Is Nothing Then sde.m_listY = m_listY.Clone

		Return sde
	End Function

	''' <summary>
	''' The base lists are read before this level's tag, mirroring WriteToBw.
	''' </summary>
	Public Overrides Sub ReadFromBr(ByVal env As calc.IEnv, ByVal br As BinaryReader)
		Dim i As Int32

		MyBase.ReadFromBr(env, br)
		i = br.ReadInt32
		Select Case i
			Case 67650001
				m_fidXref = br.ReadInt32
				m_fidYref = br.ReadInt32
				m_fidCell = br.ReadInt32
				m_fidTarget = br.ReadInt32
			Case Else
				Throw New IOException("Corruption in stream at CSparseDesc_Edit")
		End Select

	End Sub

	''' <summary>
	''' After the base data comes the tag, then the four ids in the order X-ref, Y-ref, cell,
	''' target.
	''' </summary>
	Public Overrides Sub WriteToBw(ByVal bw As BinaryWriter)
		MyBase.WriteToBw(bw)
		bw.Write(67650001)
		bw.Write(m_fidXref)
		bw.Write(m_fidYref)
		bw.Write(m_fidCell)
		bw.Write(m_fidTarget)
	End Sub
End Class

End Namespace
