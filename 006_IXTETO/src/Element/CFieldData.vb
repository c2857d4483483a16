' Reads one field's stored value from a record accessor. It checks a 16-bit marker, then
' dispatches on the storage type of the field definition (m_pd) to fill exactly one of the typed
' slots or the reference.
Imports System.Math
Imports IXTETO.Store
Imports IXTETO.general.CMultiSafe
Imports IXTETO.general.modGeneral
Imports IXTETO.general.CAccessor
Namespace Element
Friend Class CFieldData

#Region "Variables and Constants"
#End Region
#Region "Create, Read and Write"
  Public m_eiidParent As CEIID
  Public m_pd As CFieldDef
  Public m_iCompVerCounter As Integer
  Protected m_buffer() As Byte
#End Region
#Region "Properties"
  Protected WithEvents m_eiidRef As CEIID
#End Region
#Region "Methods"
#End Region
#Region "Private"
  Protected m_i64 As Int64
  Protected m_date As Date
  Protected m_f As Double
  Protected m_s As String
#End Region
#Region "Methods and Properties"
  Public Overridable Sub ReadFromDisk_io(ByVal EiidManager As IEiidManager, ByVal file As IXTETO.general.CAccessor, ByVal zeCompromized As Collection, ByVal Verify As EVerify)
    Dim iortid As Short
    file.Read_io(iortid)
    ' Every field record starts with a 16-bit marker, and a mismatch is treated as corruption
    ' before any value is read.
    gAssert(iortid = k_i16RecordFieldCorruptionCheck, "FileCorruption")
    Dim eiidOLD As CEIID = m_eiidRef
    Select Case m_pd.p_st
      ' Aggregate references are only an identifier resolved through the manager. Composition
      ' references first carry an integer version counter, which is stored here.
      Case EStorageType.EiidAgrRef : m_eiidRef = EiidManager.io_gGetEiidFromFile(file)
      Case EStorageType.EiidCompRef
        Dim iCompVerCounter As Integer
        file.Read_io(iCompVerCounter)
        If m_iCompVerCounter <> iCompVerCounter Then
          m_iCompVerCounter = iCompVerCounter
        End If
        m_eiidRef = EiidManager.io_gGetEiidFromFile(file)
      Case EStorageType.FixedLengthString
        file.Read_io(m_s)
        m_s = EnsureEndWithNothing(m_s)
      Case EStorageType.Float : file.Read_io(m_f)
      Case EStorageType.Int : file.Read_io(m_i64)
      ' Fills the existing buffer to its current length, so the buffer must already be sized for
      ' this field before the call.
      Case EStorageType.Blob : file.Read_io(m_buffer, 0, m_buffer.Length)
      Case EStorageType.D8 : file.Read_io(m_date)
      Case Else : gStop()
    End Select
  End Sub
#End Region
End Class
End Namespace
