' Keeps one drop-down filter control for each grid column in a keyed Collection, in column order,
' and lays them out on two stripe panels: one for frozen columns at the left and one for the
' scrolling rest. The row is built from the grid's columns. SetDataPositions then places, sizes or
' detaches each filter from the column list it is given, matching filters to columns by position.
' Selection colouring, window names and back colour are pushed from the row down to the filters.
' Columns can be inserted, removed or reordered by their permanent id.
Imports IXTETO.general
Imports IXTETO.general.modGeneral
Imports IXTETO.general.modGenerlPublic
Imports IXTETO.calc
Imports IXTETO.UI_General
Imports IXTETO.UI_Page

Namespace Datagrid

    Friend Class WColFilterRow
        Inherits CMargined

        ''' <summary>
        ''' The owning grid, handed to each filter that InsertColumn creates.
        ''' </summary>
        Private WithEvents m_datagridParent As CDataGrid
        Private m_Env As IEnv
        ''' <summary>
        ''' Filters keyed by each column's p_sidPermanent; the Collection is 1-based, and its order
        ''' must match the column order that SetDataPositions walks.
        ''' </summary>
        Private m_zFilters As New Collection
        Private m_colorSelected As Color = Color.FromKnownColor(KnownColor.ActiveCaption)
        ''' <summary>
        ''' Frozen filters are parented to c_pnlFrozen and the others to c_pnlUnfrozen, so unfrozen
        ''' filters can be shifted and clipped by their panel without moving the frozen ones.
        ''' </summary>
        Private c_pnlUnfrozen As New CPanel_stripe
        Private c_pnlFrozen As New CPanel_stripe

        ''' <summary>
        ''' Moves a column's filter one step or to an end and returns its new 1-based position, or
        ''' -1 when the id is absent or the row holds a single filter. For A,B,C, moving C left
        ''' removes it (A,B), adds it before position 2 (A,C,B) and returns 2. Moving A right
        ''' removes it (B,C), adds it after position 1 (B,A,C) and returns 2.
        ''' </summary>
        Friend Function MoveColumnRel(ByVal spid As String, ByVal d As EMoveColumnDirection) As Integer
            Dim cf As WComboBox_DropDownFilter
            Dim iPos As Integer = -1
            If m_zFilters.Contains(spid) And m_zFilters.Count > 1 Then
                iPos = 1
                Dim cfMoved As WComboBox_DropDownFilter = DirectCast(m_zFilters(spid), WComboBox_DropDownFilter)
                ' Counts up from 1 until the moved filter is reached; after Exit For, cf is the
                ' moved filter, which the Add calls below put back.
                For Each cf In m_zFilters
                    If cf Is cfMoved Then Exit For
                    iPos += 1
                Next
                Select Case d
                    Case EMoveColumnDirection.Left
                        ' A filter already first stays put, and its position 1 is returned.
                        If iPos > 1 Then
                            m_zFilters.Remove(spid)
                            m_zFilters.Add(cf, spid, iPos - 1)
                            iPos -= 1
                        End If
                    Case EMoveColumnDirection.Right
                        If iPos < m_zFilters.Count Then
                            m_zFilters.Remove(spid)
                            m_zFilters.Add(cf, spid, , iPos)
                            iPos += 1
                        End If
                    Case EMoveColumnDirection.ToEnd
                        If iPos < m_zFilters.Count Then
                            m_zFilters.Remove(spid)
                            m_zFilters.Add(cf, spid)
                            iPos = m_zFilters.Count
                        End If
                    Case EMoveColumnDirection.ToStart
                        ' iPos is at least 1 here, so a filter already first is still removed and
                        ' put back at position 1.
                        If iPos > 0 Then
                            m_zFilters.Remove(spid)
                            m_zFilters.Add(cf, spid, 1)
                            iPos = 1
                        End If
                    Case Else
                        ' Any other direction reaches gStop; the collection is left as it was and
                        ' the found position is returned.
                        gStop()
                End Select
            End If
            Return iPos
        End Function

        ''' <summary>
        ''' Only filters already marked selected are recoloured; unselected ones keep their colour.
        ''' </summary>
        Friend Sub SetSelectedColor(ByVal colorSelected As Color)
            m_colorSelected = colorSelected
            Dim cf As WComboBox_DropDownFilter
            For Each cf In m_zFilters
                If cf.p_bSelected Then
                    DirectCast(cf, CComboBox).BackColor = m_colorSelected
                End If
            Next
        End Sub

        ''' <summary>
        ''' A filter is marked selected when its host column's p_sidPermanent is in zspidSelected
        ''' and gets the selection colour; all others get the row's back colour. Nothing deselects
        ''' every filter. Each filter is updated so the new colour shows at once.
        ''' </summary>
        Friend Sub SetSelectedCols(ByVal zspidSelected As Collection)
            If zspidSelected IsNot Nothing Then
                Dim bFound As Boolean = False
                For Each cf As WComboBox_DropDownFilter In m_zFilters
                    bFound = False
                    For Each sSpid As String In zspidSelected
                        If sSpid = cf.m_colHost.p_sidPermanent Then
                            bFound = True
                            Exit For
                        End If
                    Next
                    If bFound Then
                        DirectCast(cf, CComboBox).BackColor = m_colorSelected
                        cf.p_bSelected = True
                    Else
                        DirectCast(cf, CComboBox).BackColor = BackColor
                        cf.p_bSelected = False
                    End If
                    cf.Update()
                Next
            Else
                For Each cf As WComboBox_DropDownFilter In m_zFilters
                    DirectCast(cf, CComboBox).BackColor = BackColor
                    cf.p_bSelected = False
                    cf.Update()
                Next
            End If
        End Sub

        ''' <summary>
        ''' Renames each filter from the row's new name through GetCfName, so child names follow the
        ''' row.
        ''' </summary>
        Public Overrides Sub SetWinName(ByVal sWinName As String)
            MyBase.SetWinName(sWinName)
            Dim cf As WComboBox_DropDownFilter
            For Each cf In m_zFilters
                DirectCast(cf, CComboBox).SetWinName(GetCfName(cf))
            Next
        End Sub

        Public Overrides Sub ClearWinName()
            MyBase.ClearWinName()
            Dim cf As WComboBox_DropDownFilter
            For Each cf In m_zFilters
                DirectCast(cf, CComboBox).ClearWinName()
            Next
        End Sub

        ''' <summary>
        ''' Unnames and tears down every filter, then starts an empty collection and empties both
        ''' panels so no torn-down control stays parented.
        ''' </summary>
        Friend Sub ClearColumns()
            Dim cf As WComboBox_DropDownFilter
            For Each cf In m_zFilters
                DirectCast(cf, CComboBox).ClearWinName()
                TearDownAndDispose_ControlTree(cf)
            Next
            m_zFilters = New Collection
            c_pnlFrozen.Controls.Clear()
            c_pnlUnfrozen.Controls.Clear()
        End Sub

        ''' <summary>
        ''' Default indexer by 1-based position; an index beyond Count gives Nothing instead of
        ''' throwing.
        ''' </summary>
        Default Public ReadOnly Property p_ColFilter(ByVal index As Integer) As WComboBox_DropDownFilter
            Get
                If m_zFilters.Count >= index Then
                    Return DirectCast(m_zFilters(index), WComboBox_DropDownFilter)
                End If
                Return Nothing
            End Get
        End Property

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            MyBase.OnPaint(e)
        End Sub

        ''' <summary>
        ''' Font height plus 3 pixels; SetDataPositions uses it as the height of both panels.
        ''' </summary>
        Public ReadOnly Property p_iPreferedHeight() As Integer
            Get
                Return Font.Height + 3
            End Get
        End Property

        ''' <summary>
        ''' Filters are created for the grid's columns first. Setting BackColor afterwards fires
        ''' OnBackColorChanged, which recolours each of them to the grid colour.
        ''' </summary>
        Public Sub New(ByVal Env As IEnv, ByVal grid As WGrid, ByVal datagridParent As CDataGrid)
            m_datagridParent = datagridParent
            m_Env = Env
            Dim col As CColumn
            For Each col In grid.m_zColumns
                InsertColumn(col)
            Next
            BackColor = datagridParent.p_colorGrid
            p_bPaintBackground = True
            Controls.Add(c_pnlFrozen)
            Controls.Add(c_pnlUnfrozen)
            SetAllMargins(0)
        End Sub

        ''' <summary>
        ''' The border colour is also set on both panels, so the stripes match the row.
        ''' </summary>
        Public Overrides Property p_colorBorder() As Color
            Get
                Return MyBase.p_colorBorder
            End Get
            Set(ByVal value As Color)
                c_pnlFrozen.p_colorBorder = value
                c_pnlUnfrozen.p_colorBorder = value
                MyBase.p_colorBorder = value
            End Set
        End Property

        ''' <summary>
        ''' Walks zCols and m_zFilters in step, so zCols must list the columns in the same order and
        ''' have at least as many entries. Filters of minimised columns get no parent. Frozen
        ''' filters are placed left to right from 0, and the others from iMDataLeft - iFrozendWidth
        ''' inside a panel that starts at iFrozendWidth. With frozen widths 50 and 60, the filters
        ''' land at Left 1 width 49 and Left 51 width 59, leaving a 1-pixel gap before each.
        ''' </summary>
        Friend Sub SetDataPositions(ByVal zCols As Collection, ByVal iFrozendWidth As Integer, ByVal iMDataLeft As Integer)
            Dim cf As WComboBox_DropDownFilter
            Dim col As CColumn
            Dim eCols As IEnumerator
            Dim iUnfrozenLeft As Integer
            Dim iFrozenLeft As Integer
            If zCols IsNot Nothing Then
                eCols = zCols.GetEnumerator()
                ' Puts the enumerator on the first column before the loop reads Current.
                eCols.MoveNext()
                iFrozenLeft = 0
                ' Example: iMDataLeft 80 with iFrozendWidth 110 starts unfrozen filters at -30, so
                ' the first is drawn at Left -29 and partly cut off by its panel's left edge.
                iUnfrozenLeft = iMDataLeft - iFrozendWidth
                For Each cf In m_zFilters
                    col = DirectCast(eCols.Current, CColumn)
                    If col.p_bIsMinized Then
                        cf.Parent = Nothing
                    ElseIf col.m_bFrozen Then
                        If cf.Parent IsNot c_pnlFrozen Then
                            cf.Parent = c_pnlFrozen
                        End If
                        cf.Top = 0
                        cf.Left = iFrozenLeft + 1
                        cf.Width = col(CColumn.EWidthType.Aparrant) - 1
                        iFrozenLeft += col(CColumn.EWidthType.Aparrant)
                    Else
                        If cf.Parent IsNot c_pnlUnfrozen Then
                            cf.Parent = c_pnlUnfrozen
                        End If
                        cf.Top = 0
                        cf.Left = iUnfrozenLeft + 1
                        cf.Width = col(CColumn.EWidthType.Aparrant) - 1
                        iUnfrozenLeft += col(CColumn.EWidthType.Aparrant)
                    End If
                    eCols.MoveNext()
                Next
                c_pnlFrozen.Location = New Point(0, 0)
                ' The frozen panel is one pixel wider than the frozen columns, so it overlaps the
                ' unfrozen panel's first pixel.
                c_pnlFrozen.Size = New Size(iFrozendWidth + 1, p_iPreferedHeight)
                c_pnlUnfrozen.Location = New Point(iFrozendWidth, 0)
                ' The unfrozen panel fills the space from the frozen edge up to p_HGap.
                c_pnlUnfrozen.Size = New Size(p_HGap - iFrozendWidth, p_iPreferedHeight)
                ' The unfrozen panel's left-most line flag is set only when frozen columns take up
                ' space.
                If iFrozendWidth > 0 Then
                    c_pnlUnfrozen.m_bDrawLeftMostLine = True
                    c_pnlFrozen.m_bDrawLeftMostLine = False
                Else
                    c_pnlUnfrozen.m_bDrawLeftMostLine = False
                End If
            End If
            ' Refresh runs even when zCols is Nothing and no filter moved.
            Refresh()
        End Sub

        ''' <summary>
        ''' Looks up a filter by permanent id; a missing key makes the Collection indexer throw.
        ''' </summary>
        Friend ReadOnly Property p_sColFilter(ByVal spidColumn As String) As WComboBox_DropDownFilter
            Get
                Return DirectCast(m_zFilters(spidColumn), WComboBox_DropDownFilter)
            End Get
        End Property

        ''' <summary>
        ''' Unnames and tears down the filter, detaches it from whichever panel holds it, then drops
        ''' its key. The id must exist, since the lookup throws otherwise.
        ''' </summary>
        Friend Sub RemoveColumn(ByVal spidColumn As String)
            Dim cf As WComboBox_DropDownFilter = p_sColFilter(spidColumn)
            DirectCast(cf, CComboBox).ClearWinName()
            TearDownAndDispose_ControlTree(cf)
            If cf.Parent IsNot Nothing Then
                cf.Parent.Controls.Remove(cf)
            End If
            m_zFilters.Remove(spidColumn)
        End Sub

        ''' <summary>
        ''' The child name is the row's name, then ".Cf", then the column's p_idPermanent; a row
        ''' named R with column id 7 gives R.Cf7.
        ''' </summary>
        Friend Function GetCfName(ByVal cf As WComboBox_DropDownFilter) As String
            Return p_sWinName & ".Cf" & cf.m_colHost.p_idPermanent.ToString()
        End Function

        ''' <summary>
        ''' Every filter, selected or not, takes the new back colour; p_bSelected is not touched.
        ''' </summary>
        Protected Overrides Sub OnBackColorChanged(ByVal e As EventArgs)
            MyBase.OnBackColorChanged(e)
            Dim cf As WComboBox_DropDownFilter
            For Each cf In m_zFilters
                DirectCast(cf, CComboBox).BackColor = BackColor
            Next
        End Sub

        ''' <summary>
        ''' Creates a filter for the column whose text can't be typed in, with no border, at its
        ''' preferred height and in the row's current back colour. It is named only if the row
        ''' already has a name; otherwise SetWinName names it later.
        ''' </summary>
        Friend Sub InsertColumn(ByVal col As CColumn)
            Dim cf As WComboBox_DropDownFilter
            Dim iInd As Integer = col.m_ind
            cf = New WComboBox_DropDownFilter(m_Env, col, m_datagridParent)
            DirectCast(cf, CComboBox).BackColor = BackColor
            cf.p_bIsTextEditable = False
            g_Log.Log("General", ell.Verbose, "cf.p_iPreferredHeight = " & DirectCast(cf, CComboBox).p_iPreferredHeight.ToString())
            cf.Height = DirectCast(cf, CComboBox).p_iPreferredHeight
            DirectCast(cf, CMargined).p_BorderStyle = BorderStyle.None
            ' col.m_ind is the column's zero-based index. An empty row or an index past the end
            ' appends. Otherwise the filter is added after that 1-based position, so it sits at
            ' the column's index. A duplicate p_sidPermanent makes Add throw.
            If m_zFilters.Count = 0 Or iInd > m_zFilters.Count Then
                m_zFilters.Add(cf, col.p_sidPermanent)
            Else
                m_zFilters.Add(cf, col.p_sidPermanent, , iInd)
            End If
            If p_sWinName IsNot Nothing Then
                DirectCast(cf, CComboBox).SetWinName(GetCfName(cf))
            End If
        End Sub

    End Class

End Namespace
