' Holds one backup's folder and creation date, and reads or writes them as a binary record.
' ToString shows both, as "folder (date)".
Option Strict On
Option Explicit On 

Imports System.IO
Imports IXTETO.general

Namespace backup
'''<summary>
''' Description of CBackup.
'''</summary>
Friend Class CBackup
	#Region "Class Data Declarations:"
	#End Region
	#Region "Constructors:"
	Public Sub New
	End Sub
	#End Region
	#Region "Tostring:"
	Public Overrides Function ToString() As String
		Return m_sFolder & " (" & m_datetimeCreationDate.ToString & ")"
	End Function
	#End Region
	#Region "Constructor for typeStore(BinaryReader):"
	''' <summary>
	''' Fields are read in the order WriteToBw_io writes them: folder string, then the date as an
	''' Int64 from DateTime.ToBinary. Both methods must change together.
	''' </summary>
	Public Sub New(ByVal br As BinaryReader)
		m_sFolder			= br.ReadString
		m_datetimeCreationDate = DateTime.FromBinary(br.ReadInt64)
	End Sub
	#End Region
	#Region "Store Method (WriteToBw_io):"
	'''<summary>
	'''WriteToBw_io implements Store.
	'''</summary>
	Public Sub WriteToBw_io(ByVal bw As BinaryWriter)
		bw.Write(m_sFolder)
		bw.Write(m_datetimeCreationDate.ToBinary)
	End Sub
	#End Region
	#Region "Class Property Declarations:"
	Friend m_sFolder As String = ""
	Friend m_datetimeCreationDate As DateTime
	#End Region
End Class

End Namespace
