' Stands in for RegVerLib's registry module (the maker's registration and licence-state library):
' g_RegVerLibReg keeps RegVerLib's values in the user's settings (GetSetting/SaveSetting),
' p_bIsPaidfor answers unpaid.

Public Enum ERegVerLib
    bIsRegistered
    bRegistered
    iRegistrationCode
    iEventFlags
    bIsNtoUsed
    dtNextCheck
    iNumDaysBeforeNextCheck
    sClickWrapId
    sMacroKey
    bNewsAvailable
    LastNewsCheckDate
    iNewsVersion
    sNewsUrl
    sNewsText
    BrabeVikFeatureFlags
    BrabeVikDocsCreated
    BrabeVikSecondsUsed
    BrabeVikNumTimesStarted
    iTerminalQuestionaireReason
    sTerminalQuestionaireComment
End Enum

Public Class CRegVerLibReg
    Private Const k_sRegSection As String = "RegVerLib"
    Private m_sAppName As String = "RegVerLib"

    Public Sub SetAppName(ByVal sAppName As String)
        m_sAppName = sAppName
    End Sub

    Public Sub WriteSetting(ByVal key As ERegVerLib, ByVal sValue As String)
        SaveSetting(m_sAppName, k_sRegSection, key.ToString, sValue)
    End Sub

    Public Sub WriteSetting(ByVal key As ERegVerLib, ByVal iValue As Integer)
        WriteSetting(key, iValue.ToString)
    End Sub

    Public Sub WriteSetting(ByVal key As ERegVerLib, ByVal bValue As Boolean)
        WriteSetting(key, CInt(bValue).ToString)
    End Sub

    Public Sub WriteSetting(ByVal key As ERegVerLib, ByVal dateValue As Date)
        WriteSetting(key, dateValue.ToBinary.ToString)
    End Sub

    Friend Function ReadSetting_string(ByVal key As ERegVerLib, ByVal sDefault As String) As String
        Return GetSetting(m_sAppName, k_sRegSection, key.ToString, sDefault)
    End Function

    Public Function ReadSetting_int32(ByVal key As ERegVerLib, ByVal iDefault As Int32) As Int32
        Dim iValue As Int32
        If Int32.TryParse(ReadSetting_string(key, ""), iValue) Then Return iValue
        Return iDefault
    End Function

    Friend Function ReadSetting_bool(ByVal key As ERegVerLib, ByVal bDefault As Boolean) As Boolean
        Return ReadSetting_int32(key, CInt(bDefault)) <> 0
    End Function

    Friend Function ReadSetting_date(ByVal key As ERegVerLib, ByVal dateDefault As Date) As Date
        Dim lValue As Long
        If Long.TryParse(ReadSetting_string(key, ""), lValue) Then Return Date.FromBinary(lValue)
        Return dateDefault
    End Function

    Public Sub IncrementSetting(ByVal key As ERegVerLib, ByVal iBy As Integer)
        WriteSetting(key, ReadSetting_int32(key, 0) + iBy)
    End Sub
End Class

Public Module modRegistry
    Public g_RegVerLibReg As New CRegVerLibReg

    Private m_bIsPaidfor As Boolean = False

    ''' <summary>
    ''' Held in memory only; unpaid until a caller sets it.
    ''' </summary>
    Public Property p_bIsPaidfor() As Boolean
        Get
            Return m_bIsPaidfor
        End Get
        Set(ByVal value As Boolean)
            m_bIsPaidfor = value
        End Set
    End Property
End Module
