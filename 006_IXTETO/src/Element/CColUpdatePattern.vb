' Holds a keyed Collection of datagrid columns, keyed by each column's p_sidPermanent; the
' collection constructor keeps only columns whose p_bIsVallid is true.
Option Strict Off
Option Explicit On
Namespace Element
Friend Class CColUpdatePattern
	
	Friend m_xDos As New Collection 'IXTETO.Datagrid.ColumnUpdate
	
    Public Sub AddCol(ByVal col As IXTETO.Datagrid.CColumn)
        ' A VB Collection throws ArgumentException on a duplicate key, so two columns with the
        ' same p_sidPermanent cannot both be added.
        m_xDos.Add(col, col.p_sidPermanent)
    End Sub

    Public Sub New()
    End Sub
	
	Public Sub New(ByVal zCols As Collection)
		Dim Col As IXTETO.Datagrid.CColumn
        For Each Col In zCols
            If Col.p_bIsVallid Then m_xDos.Add(Col, Col.p_sidPermanent)
		Next 
	End Sub
	
End Class
End Namespace
