Imports IXTETO.calc
Imports IXTETO.general
Imports IXTETO.UI_calc
Imports Xunit

Public Class CalcTests

    Public Sub New()
        modTestApp.InitAppData()
        PubGen.p_AppData.StartupPath = IO.Path.GetDirectoryName(New Uri(GetType(CalcTests).Assembly.CodeBase).LocalPath) 'TEMP
    End Sub

    Private Function Calc(ByVal env As IEnv, ByVal sExp As String, ByRef sError As String) As Object
        Dim term As CTerm = modUICalc.gMakeTermFromString(env, sExp, New CDataType(EDataType.Simple), IXTETO.Parser.ESyntaxType.Mathematical, sError, Nothing, New CDataType(EDataType.Simple), 0)
        If term Is Nothing Then Return Nothing
        If sError = "" Then sError = modUICalc.ReviewTermForError(env, term, New CDataType(EDataType.Simple), True, New CDataType(EDataType.Simple))
        If sError <> "" Then Return Nothing
        Dim value As Object = Nothing
        Dim tor As ETryOpenResult = term.Resolve_try(Nothing, New CResAssist(Nothing), New CUpdateArgs(modCalc.GetResolveCycleId(), EUpdateFlags.OpAlloc_Calc_Bind, Nothing), sError, value)
        Return value
    End Function

    <Fact>
    Public Sub Explore()
        Dim env As New CNullEnv
        For Each s As String In {"(2.3 + 3.7)*2.5/3+-2.8", "2+3*4", "Left(""abcdef"", 2)", "Len(""abc"")", "ToUpper(""abc"")", "#1/July/03# + 1d", "1d=24h", "2 > 1", "1 +", """a"" - 1", "Sqrt(16)", "fromhours(25) > fromdays(1)", """a"" + 1", "GetYear(#1/July/03#)"}
            Dim sError As String = ""
            Dim v As Object = Nothing
            Try
                v = Calc(env, s, sError)
                Console.WriteLine(s & " => " & If(v Is Nothing, "<nothing>", v.ToString & " : " & v.GetType.Name) & " err=" & sError)
            Catch ex As Exception
                Console.WriteLine(s & " => EXC " & ex.ToString)
            End Try
        Next
    End Sub
End Class
