Imports IXTETO.Element
Imports IXTETO.general
Imports IXTETO.GenericUI.ViewManagement
Imports IXTETO.calc


Namespace GenericUI


End Namespace
