' A grid whose rows cannot be resized by the user: the constructor turns off row-height dragging
' and the resizable-rows property always returns False.
Option Explicit On

Imports IXTETO.general
Namespace Datagrid
Friend Class WGrid_Main
    Inherits WGrid

    Sub New(ByVal datagridparent As CDataGrid, ByVal i32Flags As EGridFlags, ByVal SessionManager As ISessionManager)
        MyBase.new(datagridparent, i32Flags, SessionManager)
        m_bRowHeightsDraggable = False
    End Sub
    Public Overrides ReadOnly Property p_bIsResizableRows() As Boolean
        Get
            Return False
        End Get
    End Property
End Class
End Namespace
