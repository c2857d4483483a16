' Keeps one private CEIID field and offers only a parameterless constructor.
Option Strict On
Option Explicit On


Imports IXTETO.general
Imports IXTETO.UI_General
Imports IXTETO.Element
Namespace UI_General


Friend Class CBrowseState

  Private m_eiidTarget As CEIID

  Sub New()
  End Sub


End Class

End Namespace
