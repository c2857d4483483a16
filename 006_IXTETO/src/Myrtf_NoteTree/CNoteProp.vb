' Holds a note's paragraph layout: an indent, a hang and an alignment. Instances are built empty,
' from values, from another instance, or from a binary stream. WriteToBw and ReadFromBr share one
' fixed layout: a version tag followed by three Int32 values. ApplyNoteProprtyValues and
' GetPropertyValues exchange the settings as named CPropertyValue entries.
Namespace Myrtf_NoteTree
	Friend Class CNoteProp
		Friend m_iIndent As Integer = 0
		Friend m_iHang As Integer = 0
		Friend m_Alignment As EParaAligh = EParaAligh.Left

		Public Sub ApplyNoteProprtyValues(ByVal zPropVals As Collections.ObjectModel.Collection(Of CPropertyValue))
			Dim zPropVal As CPropertyValue
			For Each zPropVal In zPropVals
				Select Case zPropVal.m_sProperty
					' Only the "Allign" entry is applied here; any other property name reaches
					' gStop.
					Case "Allign"
						m_Alignment = CType(zPropVal.p_int32, EParaAligh)
					Case Else
						IXTETO.modRtf.modDebuging.gStop()
				End Select
			Next
		End Sub

		Public Function GetPropertyValues() As Collections.ObjectModel.Collection(Of CPropertyValue)
			Dim zvals As New Collections.ObjectModel.Collection(Of CPropertyValue)
			zvals.Add(New CPropertyValue("Allign", m_Alignment))
			zvals.Add(New CPropertyValue("Hang", m_iHang))
			zvals.Add(New CPropertyValue("Indent", m_iIndent))

			Return zvals
		End Function

		Public Sub New(ByVal iIndent As Integer, ByVal iHang As Integer, ByVal Alignment As EParaAligh)
			m_iIndent = iIndent
			m_iHang = iHang
			m_Alignment = Alignment
		End Sub
		Public Sub New(ByVal br As IO.BinaryReader)
			ReadFromBr(br)
		End Sub
		Public Sub Init(ByVal np As CNoteProp)
			Me.m_iIndent = np.m_iIndent
			Me.m_iHang = np.m_iHang
			Me.m_Alignment = np.m_Alignment
		End Sub
		Public Sub New(ByVal np As CNoteProp)
			Init(np)
		End Sub
		Public Sub New()
		End Sub
		''' <summary>
		''' Clamps the indent to 0..20, then limits the hang so that the indent plus the hang's size
		''' stays within 20, keeping its sign. For example, indent 15 with hang 8 gives hang 5, and
		''' indent 15 with hang -8 gives hang -5.
		''' </summary>
		Public Sub EnsureValid()
			If m_iIndent < 0 Then m_iIndent = 0
			If m_iIndent > 20 Then m_iIndent = 20

			If m_iHang < 0 Then
				If m_iIndent + Math.Abs(m_iHang) > 20 Then
					m_iHang = -(20 - m_iIndent)
				End If
			Else
				If m_iIndent + m_iHang > 20 Then
					m_iHang = 20 - m_iIndent
				End If
			End If
		End Sub
		Public Function clone() As CNoteProp
			Return New CNoteProp(Me)
		End Function

		Public Function IsSameAs(ByVal np As CNoteProp) As Boolean
			If m_iIndent <> np.m_iIndent Then Return False
			If m_iHang <> np.m_iHang Then Return False
			If m_Alignment <> np.m_Alignment Then Return False
			Return True
		End Function

		Public Sub WriteToBw(ByVal bw As IO.BinaryWriter)
			bw.Write(CInt(34910001))
			bw.Write(m_iIndent)
			bw.Write(m_iHang)
			bw.Write(CInt(m_Alignment))
		End Sub
		Public Sub ReadFromBr(ByVal br As IO.BinaryReader)
			Dim iVer As Integer
			iVer = br.ReadInt32
			' An unrecognised tag reads nothing more, so the fields keep their current values.
			Select Case iVer
				Case 34910001
					m_iIndent = br.ReadInt32
					m_iHang = br.ReadInt32
					m_Alignment = CType(br.ReadInt32, EParaAligh)
			End Select
		End Sub
	End Class
End Namespace
