' A fixed integer property for a row's index within its grid, using the grid row-context field id,
' marked hard, read-only and not persisted.
Option Strict Off
Option Explicit On
Imports IXTETO.calc
Imports IXTETO.general

Namespace UI_Table
Friend Class CPropDef_Index
    Inherits CPropDef

    Public Sub New()
        MyBase.New(Nothing, Element.modElement.k_fid_Grid_RowContext_Index, "RowIndex", New CDataType(EDataType.Int), "Index of the row within its grid.", EPropertyHardness.Hard, EPropDefFlags.NonPersist Or EPropDefFlags.ReadOnly)
    End Sub
End Class
End Namespace
