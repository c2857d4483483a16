' Stands in for RegVerLib's CFeedbackInstrumentation (the maker's usage feedback and
' registration prompt at startup).

Public Class CFeedbackInstrumentation
    Public m_timeStarted As Date = Now
    Private m_idProduct As Integer
    Private m_sProductName As String
    Private m_idEdition As Integer
    Private m_sVersion As String

    Public Sub New(ByVal idProduct As Integer, ByVal sProductName As String, ByVal idEdition As Integer, ByVal sVersion As String)
        m_idProduct = idProduct
        m_sProductName = sProductName
        m_idEdition = idEdition
        m_sVersion = sVersion
    End Sub

    ''' <summary>
    ''' Offers registration (formRegister, owned by formMain) to an unregistered user once the
    ''' next check date has come, then moves that date on by iNumDaysBeforeNextCheck days.
    ''' </summary>
    Public Sub StartupInstrumentaion(ByVal formMain As Form, ByVal formRegister As Form)
        If g_RegVerLibReg.ReadSetting_bool(ERegVerLib.bIsRegistered, False) Then Exit Sub
        If Now < g_RegVerLibReg.ReadSetting_date(ERegVerLib.dtNextCheck, Date.MinValue) Then Exit Sub

        g_RegVerLibReg.WriteSetting(ERegVerLib.dtNextCheck, Now.Date.AddDays(g_RegVerLibReg.ReadSetting_int32(ERegVerLib.iNumDaysBeforeNextCheck, 0)))
        formRegister.Show(formMain)
    End Sub
End Class
