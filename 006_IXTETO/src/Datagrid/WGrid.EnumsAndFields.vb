Imports System.Drawing
Imports System.Windows.Forms
Imports IXTETO.UI_Page

Namespace Datagrid
    Partial Friend Class WGrid

        ''' <summary>
        ''' ColWidthReszeable is read where ResizeableColumns is set, so both name one bit.
        ''' </summary>
        <FlagsAttribute()> _
        Friend Enum EGridFlags
            IsReadonly = 1
            ResizeableColumns = 2
            ''' <summary>
            ''' Same value as ResizeableColumns (2), so testing either name tests one bit. With
            ''' IsReadonly as 1, a flags value of 3 means read-only and resizable.
            ''' </summary>
            ColWidthReszeable = ResizeableColumns
        End Enum

        ''' <summary>
        ''' Outcomes of testing a point against the grid's rows.
        ''' </summary>
        Private Enum ERowHitType
            PointOnARow
            NoVisibileRows
            PointAboveRows
            PointBelowRows
            InvalidRows
        End Enum

        Private m_datagridParent As CDataGrid
        Friend m_SessionManager As IXTETO.general.ISessionManager
        ''' <summary>
        ''' EGridFlags bits stored as a plain Integer. Starting at 0 means the grid is neither
        ''' read-only nor resizable until a flag is set.
        ''' </summary>
        Private m_i32Flags As Integer = 0
        Friend m_graphics As Graphics
        Private m_ptMoveableDataTL As Point
        Private m_colEdit As CColumn
        Private m_mousestateLast As IXTETO.general.CMouseState

        Private c_btnRow As CFlatButton
        Private c_btnColumn As CFlatButton
        Private c_btnFloater As CFlatButton
        Private m_cHlpPanel As Control
        Private m_imgSpot As Image
        Private m_imagelistRow As ImageList

    End Class
End Namespace
