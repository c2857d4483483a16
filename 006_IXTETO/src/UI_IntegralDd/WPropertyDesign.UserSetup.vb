' Holds the property design window's events, the links to the original item it edits, and
' properties that read the user's current choices straight from its controls. Getters such as
' p_TableType, p_InputDesc and p_eViewability rebuild their value from control state on every
' call. HasUserChanged compares these current values with the original-value properties here,
' which pass through to m_ViewItemProperties. Typing a field marker can also fill in the new row
' type name.
Imports IXTETO.general
Imports IXTETO.UI_General
Imports IXTETO.Element
Imports IXTETO.calc
Imports IXTETO.UI_Clause
Imports IXTETO.UI_calc
Imports IXTETO.UI_Sparse

Namespace UI_IntegralDd
Partial Friend Class WPropertyDesign

    ' Events...
    '
    Public Event Event_DataTypeChanged As EventType_NoArgs


    ' Storage 
    '
    Private WithEvents c_TermEdit As WDualExpEditor


    Public Event Event_FormatAssumptionsCompromized As EventType_NoArgs
    ''' <summary>
    ''' Both events are raised with an empty EventArgs and carry no data of their own.
    ''' </summary>
    Friend Sub OnDataTypeChanged()
        RaiseEvent Event_DataTypeChanged(Me, New System.EventArgs())
    End Sub
    Friend Sub OnFormatAssumptionsCompromized()
        RaiseEvent Event_FormatAssumptionsCompromized(Me, New System.EventArgs())
    End Sub

    ''' <summary>
    ''' These captions are the only values p_eViewability maps; any other text reaches its Case Else
    ''' branch.
    ''' </summary>
    Private Const k_sVisibility_Normal As String = "Normal"
    Private Const k_sVisibility_Hidden_V As String = "Hidden in views"
    Private Const k_sVisibility_Hidden_VC As String = "Hidden in views and calcs"
    ''' <summary>
    ''' HasUserChanged compares this reference's name with p_sMetaRefType. When it is Nothing, the
    ''' new row type's name, colours and committable flag are compared instead.
    ''' </summary>
    Private m_etOrginalShortcutRef As CElementType
    Private c_hbFreezableField As UI_Help.CHelpBtn
    Private c_hbSortedBy As UI_Help.CHelpBtn
    Private c_hlpTableTypes As UI_Help.CHelpBtn
    Private c_hlpRefListType As UI_Help.CHelpBtn
    Private c_hlpRefTablePopulationTerm As UI_Help.CHelpBtn
    Private c_hlpBtnFreezable As UI_Help.CHelpBtn
    Private c_hlpBtnRestrictedEdit As UI_Help.CHelpBtn

    ''' <summary>
    ''' While a new column's row type has not been named by hand, the row type takes the column's
    ''' name. Once the user types a row type name of his own, it is left alone.
    ''' </summary>
    Private Sub c_tbFieldMarker_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_tbFieldMarker.TextChanged
        ' Runs only once the properties object exists and only while the edit type is None.
        If m_ViewItemProperties Is Nothing OrElse m_ViewItemProperties.p_PropertyEditType <> EPropertyEditType.None Then Return
        ' The row type counts as hand-named when it is non-empty and differs from the last value
        ' filled in here. Once m_bSuspendAutoTypeGeneration is set, this handler never clears it.
        ' Example: marker "Cost" fills in "Cost"; if the user then edits that to "Costs", the next
        ' marker change stops the copying.
        If c_tbNewRowType.Text <> "" And c_tbNewRowType.Text <> m_sAutoRowType Then m_bSuspendAutoTypeGeneration = True
        If m_bSuspendAutoTypeGeneration Then Return
        ' Remembering the value written here lets the next keystroke tell an automatic value from
        ' the user's own.
        m_sAutoRowType = p_sFieldMarker
        c_tbNewRowType.Text = m_sAutoRowType
    End Sub
    Private m_sAutoRowType As String = ""

    Public Sub EnsureInitialFocus()
        c_tbFieldMarker.Focus()
    End Sub

    ''' <summary>
    ''' The virtual table's list: the expression read against the calculation context.
    ''' </summary>
    Public ReadOnly Property p_Eld() As UI_Table.CListDef_Term
        Get
            Return New UI_Table.CListDef_Term(p_odCalcContext, p_term, p_bBackAdder)
        End Get
    End Property

    ''' <summary>
    ''' Current colour picker selections, which HasUserChanged compares with the original reference
    ''' type's colours.
    ''' </summary>
    Public ReadOnly Property p_colorBack() As System.Drawing.Color
        Get
            Return c_cmBackColor.p_SelectedColor
        End Get
    End Property
    Public ReadOnly Property p_colorGrid() As System.Drawing.Color
        Get
            Return c_cmGridColor.p_SelectedColor
        End Get
    End Property

    ' The original item, as the view item properties hold it.
    Public ReadOnly Property p_fdOriginal() As CFieldDef
        Get
            Return m_ViewItemProperties.p_fdOriginal
        End Get
    End Property
    Public ReadOnly Property p_cpdOriginal() As CCalculationPropertyDef
        Get
            Return m_ViewItemProperties.p_cpdOriginal
        End Get
    End Property
    Public ReadOnly Property p_idOriginal() As CInputDesc
        Get
            Return m_ViewItemProperties.p_idOriginal
        End Get
    End Property
    Public ReadOnly Property p_sOriginalMarker() As String
        Get
            Return m_ViewItemProperties.p_sOriginalMarker
        End Get
    End Property
    Public ReadOnly Property p_sOriginalHint() As String
        Get
            Return m_ViewItemProperties.p_sOriginalHint
        End Get
    End Property
    Public ReadOnly Property p_bDisplayAsTable_Original() As Boolean
        Get
            Return m_ViewItemProperties.p_bDisplayAsTable_Original
        End Get
    End Property



    ' Functions...
    '

    Public Function MakeCalcGridDesc() As CSparseDesc_Calc
        MakeCalcGridDesc = c_GridCalcs.GetSparseDescCalcWithoutFormat()
    End Function

    Public ReadOnly Property p_bIsRefListSelfPopulating() As Boolean
        Get
            Return c_cbTermRefPop.p_checked
        End Get
    End Property

    ''' <summary>
    ''' Returns a new descriptor on each call, filled by the managed-field editor and then marked
    ''' with the current managed flag.
    ''' </summary>
    Public Function GetManagedFieldDesc() As CManDesc
        GetManagedFieldDesc = New CManDesc
        c_ManProp.SetManDesc(GetManagedFieldDesc)
        GetManagedFieldDesc.m_bManaged = p_bIsManaged
    End Function

    ' Properties...
    '
    Public Property p_TableType() As EKindOfTable
        Get
            ' Without the table radio the kind is None. With the radio set but no kind chosen,
            ' Normal is assumed.
            If c_rbTable.p_Checked Then
                If c_cbTableType.SelectedItem Is Nothing Then
                    Return EKindOfTable.Normal
                Else
                    Return CType(c_cbTableType.SelectedItem, CTableType).m_kind
                End If
            Else
                Return EKindOfTable.None
            End If
        End Get
        Set(ByVal Value As EKindOfTable)
            ' Table type radio...
            '
            c_rbTable.p_Checked = (Value <> EKindOfTable.None)
            ' Indexes m_aKindsOfTable by the enum's integer value, so that array has to be ordered
            ' like EKindOfTable.
            c_cbTableType.SelectedItem = m_aKindsOfTable(CInt(Value))
        End Set
    End Property

    Public ReadOnly Property p_bEnumerationTable() As Boolean
        Get
            p_bEnumerationTable = (p_TableType = EKindOfTable.Enumeration)

        End Get
    End Property

    '
    ' Input type controls...
    '
    Public ReadOnly Property p_InputDesc() As CInputDesc
        Get
            ' Built fresh on each read from the marker, the hint and the input type. Only Ref
            ' inputs also record the chosen element type's id.
            p_InputDesc = New CInputDesc(p_sFieldMarker, p_sFieldHint, p_InputControlType, "")
            Select Case p_InputControlType
                Case EInputControlType.Ref
                    If Not c_cbInputTypes.SelectedItem Is Nothing Then
                        p_InputDesc.m_uidEtRef = CType(c_cbInputTypes.SelectedItem, CInputType).m_dt.p_uidElementType
                    End If
                Case Else
                    ' No additional members are assigned.
            End Select
        End Get
    End Property

    Public Shared Function DataTypeToInputControlType(ByVal dt As EDataType) As EInputControlType
        ' Searches for an input type matching the passed data type
        '
        Select Case dt
            ' Single references map to a Ref input. Other reference kinds such as CompRefCol and
            ' ObjCollection fall through both blocks to None.
            Case EDataType.AggReference, EDataType.CompRefSolo, EDataType.Obj
                Return EInputControlType.Ref
        End Select

        Select Case dt
            Case EDataType.Bool
                Return EInputControlType.Boolean
            Case EDataType.D8
                Return EInputControlType.Date
            Case EDataType.Duration
                Return EInputControlType.Duration
            Case EDataType.Enumeration
                Return EInputControlType.Enum
            Case EDataType.Float
                Return EInputControlType.Float
            Case EDataType.Int
                Return EInputControlType.Int
            Case EDataType.Str
                Return EInputControlType.Text
        End Select

        Return EInputControlType.None
    End Function

    Public Property p_InputControlType() As EInputControlType
        Get
            If Not c_cbInputTypes.SelectedItem Is Nothing Then
                ' The input type is derived from the data type of the selected list entry.
                Return DataTypeToInputControlType(CType(c_cbInputTypes.SelectedItem, CInputType).m_dt.m_dt)
            End If
            Return EInputControlType.None
        End Get
        Set(ByVal Value As EInputControlType)
            gStop()
        End Set
    End Property

    Public ReadOnly Property p_bIsCaption() As Boolean
        Get
            Return c_rbCaption.p_Checked
        End Get
    End Property

    Friend ReadOnly Property p_sFieldMarker() As String
        Get
            ' Trimmed, so leading and trailing spaces are ignored in comparisons and in the
            ' derived name.
            Return c_tbFieldMarker.Text.Trim
        End Get
    End Property

    Public ReadOnly Property p_sFieldName() As String
        Get
            Return MarkerToName(p_sFieldMarker)
        End Get
    End Property

    Friend Sub Event_AboutToOk()
    End Sub

    Public ReadOnly Property p_bIsFreezable() As Boolean
        Get
            ' A ticked box that is disabled still reads as not freezable.
            Return c_cbFreezableField.p_checked And c_cbFreezableField.Enabled
        End Get
    End Property

    Public ReadOnly Property p_eViewability() As EViewability
        Get
            Dim sCurrentName As String
            ' The last visibility caption chosen is mapped back to the enum. An unmatched caption
            ' returns All after calling gStop.
            sCurrentName = m_sVisibilityLastSet

            Select Case sCurrentName
                Case k_sVisibility_Hidden_VC
                    Return EViewability.HiddenInViewsAndCalcs
                Case k_sVisibility_Hidden_V
                    Return EViewability.HiddenInViews
                Case k_sVisibility_Normal
                    Return EViewability.All
                Case Else
                    gStop()
            End Select

            Return EViewability.All
        End Get
    End Property
End Class
End Namespace
