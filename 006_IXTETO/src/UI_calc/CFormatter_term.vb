' Adapts CTerm values to the CFormatter contract. Terms display as their p_syntax text and compare
' by that text. They are edited through a CTermEdit built from the store, environment and
' object-definition context given to the constructor.
Imports IXTETO.Store
Imports IXTETO.general
Imports IXTETO.calc

Namespace UI_calc
Friend Class CFormatter_term
    Inherits CFormatter
    Private m_env As calc.IEnv
    Private m_store As CStore
    Private m_odContext As IObjDef

    Public Overrides Function IsSameAs(ByVal f As IXTETO.general.CFormatter) As Boolean
        ' Two formatters count as the same only when they hold the identical context object; the
        ' cast throws if f is some other CFormatter type.
        Return DirectCast(f, CFormatter_term).m_odContext Is m_odContext
    End Function
    Public Sub New(ByVal env As IEnv, ByVal store As CStore, ByVal odContext As IObjDef)


        m_env = env
        m_store = store
        m_odContext = odContext

    End Sub


    Friend Overrides Function GetFormattedDisplayTextFromObject_try(ByVal value As Object, ByRef sRet As String) As general.ETryOpenResult
        ' A missing term shows as the word "Empty" rather than blank, and the result is OK in both
        ' cases.
        If value Is Nothing Then
            sRet = "Empty"
        Else
            sRet = DirectCast(value, calc.CTerm).p_syntax
        End If
        Return general.ETryOpenResult.OK
    End Function

    Friend Overrides Function GetObjectFromStringValue(ByVal value As String, ByRef sError As String) As Object
        gStop()
        Return Nothing
    End Function

    Friend Overrides Function GetEmptyEditControl(ByVal AccessMode As general.EAccessMode) As UI_General.IMyControl
        Dim exp As New CTermEdit(m_store, m_env, m_odContext, BorderStyle.None)
        exp.BackColor = System.Drawing.Color.Empty
        Return exp
    End Function

    Friend Overrides Function DoIsSame(ByVal v1 As Object, v2 As Object) As Boolean
        Try
            ' Any exception, such as a Nothing argument whose p_syntax cannot be read, falls
            ' through to the function's default result of False.
            Return (DirectCast(v1, calc.CTerm).p_syntax = DirectCast(v2, calc.CTerm).p_syntax)
        Catch ex As Exception
        End Try
    End Function

End Class
End Namespace
