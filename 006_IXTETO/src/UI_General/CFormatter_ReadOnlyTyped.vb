Namespace UI_General
   ''' <summary>
   ''' Pairs the base formatter's typed-format string with the environment given at construction, so
   ''' display text comes from the shared format routine.
   ''' </summary>
   Friend Class CFormatter_ReadOnlyTyped
      Inherits general.CFormatter

      ''' <summary>
      ''' Set once in the constructor and passed on each format call.
      ''' </summary>
      Private m_env As calc.IEnv
      Public Overrides Property p_sTypedFormat() As String
         Get
            Return MyBase.p_sTypedFormat
         End Get
         Set(ByVal Value As String)
            MyBase.p_sTypedFormat = Value
         End Set
      End Property
      Public Sub New(ByVal env As calc.IEnv)
         m_env = env
      End Sub

      Friend Sub SetTypedFormatString(ByVal sTypedFormat As String)
         p_sTypedFormat = sTypedFormat
      End Sub
      ''' <summary>
      ''' Always reports OK; whatever the format function returns is shown.
      ''' </summary>
      Friend Overrides Function GetFormattedDisplayTextFromObject_try(ByVal value As Object, ByRef sRet As String) As general.ETryOpenResult
         ' The format string is read at call time, so a later SetTypedFormatString affects the
         ' next call.
         sRet = IXTETO.UI_Format.modFormat.Format_ObjectToString(m_env, value, p_sTypedFormat)
         Return general.ETryOpenResult.OK
      End Function
   End Class
End Namespace
