' Carries the record values returned for GetFieldValues. Loading needs a database and a field
' index list that the stream does not hold. Load_Cached_io stores these in the cache fields before
' calling Load_io, and LoadRestOfRet_io hands them to the CRecValues constructor.
Namespace Storage
''' <summary>
''' Contains info specific to the return of a cmd 'GetFieldValues'. 
''' </summary>
''' <remarks></remarks>
Friend Class CInfo_GetFieldValues_Ret : Inherits CInfo_Ret

    Friend m_RecValues As Element.CRecValues

    ''' <summary>
    ''' Set only by Load_Cached_io; a new instance holds Nothing here.
    ''' </summary>
    Friend m_zFieldIndexes_LoadCache As collection
    Friend m_db_loadCache As element.CDataBase

    Sub New()
    End Sub
    Sub New(envContext As calc.IEnv, br As System.IO.BinaryReader)
        MyBase.new(envContext, br)
    End Sub

    Sub New(RecValues As Element.CRecValues)
        MyBase.New("")
        m_RecValues = RecValues
    End Sub
    Friend Overrides Sub WriteRestOfREetToBw_io(ByVal bw As System.IO.BinaryWriter)
        MyBase.WriteRestOfREetToBw_io(bw)

        m_RecValues.WriteToBw_io(bw)
    End Sub

    Sub Load_Cached_io(envContext As calc.IEnv, db As Element.CDataBase, zFieldIndexes As Collection, br As System.IO.BinaryReader)
        m_zFieldIndexes_LoadCache = zFieldIndexes
        m_db_loadCache = db
        ' The cache fields must be assigned before this call, because loading reads them.
        Load_io(envContext, br)
    End Sub

    Public Overrides Sub LoadRestOfRet_io(envContext As calc.IEnv, br As System.IO.BinaryReader)
        MyBase.LoadRestOfRet_io(envContext, br)
        m_RecValues = New Element.CRecValues(m_db_loadCache, m_zFieldIndexes_LoadCache, br)
    End Sub


End Class
End Namespace
