' Abstract base for terms that pass Nothing to the CTerm constructor; the data-type and
' loop-detection hook does nothing unless overridden.
Imports IXTETO.general
Imports IXTETO.general.modGeneral
Imports IXTETO.general.CSOSCollector_TermResolutionError


Namespace calc
Friend MustInherit Class CTermSolo
    Inherits CTerm

    Protected Sub New()
        MyBase.New(Nothing)
    End Sub

    Friend Overridable Sub SetDataTypeAndDetectLoop(ByVal locus As ILocus, ByVal uidctLastFx As Long, ByVal LoopDetection As CLoopDetection)

    End Sub

End Class
End Namespace
