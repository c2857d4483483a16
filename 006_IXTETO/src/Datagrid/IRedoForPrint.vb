Namespace Datagrid
    ''' <summary>
    ''' A rider control that lays itself out again for a printed page.
    ''' </summary>
    Friend Interface IRedoForPrint
        Function RedoToPrintability(ByVal PageTop As IXTETO.general.EPageTop, ByVal pra As CPrintRedoArgs, ByVal iHeightRemaining As Integer, ByVal SubTable As CDataGrid.ESubTable, ByRef iDesiredHeight As Integer) As CPrintRes
    End Interface
End Namespace
