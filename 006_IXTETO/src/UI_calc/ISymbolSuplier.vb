' Supplies symbols as a Collection, with an optional name to ignore, plus a format-enabled flag.
Imports IXTETO.general
Namespace UI_calc
    Friend Interface ISymbolSuplier
        ReadOnly Property p_zSymbols(Optional ByVal sIgnore As String = "") As Collection
        ReadOnly Property p_bFormatEnabled() As Boolean
    End Interface
End Namespace
