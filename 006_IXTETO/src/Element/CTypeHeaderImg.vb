Imports IXTETO.general

Namespace Element

    ''' <summary>
    ''' this class holds all the inforamtion hat we want to persist for a specif type either in the open instance buffer Of on disk
    ''' 
    ''' For one instance of one type with one type in one buffer.
    ''' </summary>
    ''' <remarks></remarks>
    Friend Class CTypeHeaderImg
        Inherits IXTETO.tags.CTagContainer
        Public m_iNumberOfRecords As Integer = 0
        Friend m_iNextFreeUniqueID As Integer = 0
        ''' <summary>
        ''' -1 is the value before any free record is known or read.
        ''' </summary>
        Friend m_irecYoungestFree As Integer = -1
        Friend m_irecOldestFree As Integer = -1

        'not an independent memeber. only the instance file header can set this. the typeHeaderImg does not have Initcounterpart
        Dim m_iNumFreeRecs As Integer = 0
        Property m_iNumFreeRecords() As Integer
            Get
                m_iNumFreeRecords = m_iNumFreeRecs
            End Get
            Set(ByVal Value As Integer)
                m_iNumFreeRecs = Value
            End Set
        End Property
        'instance file save information
        Public Sub io_ReadInstanceFileHeader(ByVal file As CAccessor)
            ' The read order is fixed: youngest free, oldest free, record count, next unique id,
            ' free count.
            file.Read_io(m_irecYoungestFree)
            file.Read_io(m_irecOldestFree)
            file.Read_io(m_iNumberOfRecords)
            file.Read_io(m_iNextFreeUniqueID)
            file.Read_io(m_iNumFreeRecs)
        End Sub

        Friend Overrides Sub OnTagsDirty()
        End Sub
    End Class
End Namespace
