Namespace UI_Spin
    Partial Friend MustInherit Class CProperties_NameHintAndCondition
        ''' <summary>
        ''' Both fields are Private, so subclasses of this MustInherit class cannot reach them
        ''' directly.
        ''' </summary>
        Private m_PropsTerm As IXTETO.UI_calc.WProps_Term
        Private m_PropsNameAndHint As IXTETO.UI_Page.WProps_NameAndHint
    End Class
End Namespace
