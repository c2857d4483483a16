Namespace UI_calc
    Partial Friend Class CTermEdit2
        ''' <summary>
        ''' Typed as Object, so it can hold any value; m_odContext holds a typed object definition.
        ''' </summary>
        Private m_context As Object
        Private m_env As calc.IEnv
        Private m_term As calc.CTerm
        Private m_odContext As calc.IObjDef
        ''' <summary>
        ''' Held through the ITermEdit interface, so any type that implements it fits here.
        ''' </summary>
        Private m_EditExpression As ITermEdit
        Private m_CmdManagerRepository As UI_Commands.CCmdManager_Repository
    End Class
End Namespace
