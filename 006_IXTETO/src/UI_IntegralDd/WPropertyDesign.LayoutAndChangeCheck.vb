' Lays out the property design panel and works out whether the user has edited anything. SetupView
' turns the item's presentation (m_VisibleAs) and weight (m_Weight) into a set of EPanels bits.
' FormatPanels then stacks the left-hand groups with AddControl, fills the type group on the right
' from those bits and sizes the whole control. Every layout ends by reloading the saved
' basic/advanced row-type choice and applying it, so SwitchRowDisplayState has to save before it
' applies. HasUserChanged compares the current edits with the originals held in
' m_ViewItemProperties and stops at the first difference it finds.
Imports IXTETO.general
Imports IXTETO.UI_General
Imports IXTETO.Element
Imports IXTETO.calc
Imports IXTETO.UI_Clause
Imports IXTETO.UI_calc
Imports IXTETO.UI_Sparse

Namespace UI_IntegralDd
Partial Friend Class WPropertyDesign

    ' Stuff...
    Public Sub SetupView()
        Dim ePanelSet As EPanels

        ' The set starts empty and gains bits from presentation and weight. A Tab gets the
        ' row-type bits, plus visibility for storage weight. Any other presentation gets help. On
        ' top of that, storage weight adds freeze, visibility and the simple, extra-storage and
        ' calculation subtypes, while view weight adds calculation and, for a paragraph, spin.
        ' Weights other than storage and view add nothing more.
        ePanelSet = EPanels.None
        ' Adding the stuff common to all...
        ' 
        If m_VisibleAs = EVisibleAs.Tab Then
            ePanelSet = ePanelSet Or EPanels.RowTypeBits
            Select Case m_Weight
                Case EWeight.Storage
                    ePanelSet = ePanelSet Or EPanels.Visbility
                Case EWeight.View

                Case Else
            End Select
        Else
            ePanelSet = ePanelSet Or EPanels.Help

            ' ...then the specifics
            Select Case m_Weight
                Case EWeight.Storage
                    If m_VisibleAs <> EVisibleAs.Tab Then
                        ePanelSet = ePanelSet Or EPanels.FreezeOnCommit
                    End If

                    ePanelSet = ePanelSet Or EPanels.SubTypes_Simple
                    ePanelSet = ePanelSet Or EPanels.SubTypes_ExtraStorage
                    ePanelSet = ePanelSet Or EPanels.SubTypes_Calculation
                    ePanelSet = ePanelSet Or EPanels.Visbility
                Case EWeight.View
                    ' Spin is set only here, and ExtraStorage only for storage weight, so
                    ' FormatPanels always meets spin on its branch without extra storage.
                    If m_VisibleAs = EVisibleAs.Paragraph Then
                        ePanelSet = ePanelSet Or EPanels.SubTypes_Spin
                    End If

                    ePanelSet = ePanelSet Or EPanels.SubTypes_Calculation
            End Select
        End If
        ' FormatPanels also reloads and applies the row display state, so calling SetupView is
        ' enough to refresh the whole panel.
        FormatPanels(ePanelSet)

    End Sub

    ''' <summary>
    ''' Puts c at (iLeft, iTop) with width iWidth and takes its bottom as top plus height plus a
    ''' 5-pixel gap. Only a shown control moves iTop down, so a hidden one shares its slot with the
    ''' next control. iBottom is raised to that bottom whether or not the control shows. Example:
    ''' iTop 5 and a 40-high control give a bottom of 50. If shown, iTop becomes 50; if hidden, iTop
    ''' stays 5, and iBottom is at least 50 either way. Returns bShows unchanged.
    ''' </summary>
    Public Function AddControl(ByVal iWidth As Integer, ByVal c As Control, ByRef iLeft As Integer, ByRef iTop As Integer, ByVal bShows As Boolean, Optional ByRef iBottom As Integer = 0) As Boolean
        Dim iLocalbottom As Integer

        c.Location = New Drawing.Point(iLeft, iTop)
        c.Width = iWidth
        iLocalbottom = iTop + c.Height + 5
        If bShows Then
            iTop = iLocalbottom
            c.Visible = True
        Else
            c.Visible = False
        End If
        If iBottom < iLocalbottom Then
            iBottom = iLocalbottom
        End If

        Return bShows

    End Function

    ''' <summary>
    ''' True when the two flag sets share any bit. For example, a set of Help Or Visbility checked
    ''' against Visbility gives True, and against FreezeOnCommit gives False.
    ''' </summary>
    Private Function IsPanel(ByVal PanelsOne As EPanels, ByVal PanelsTwo As EPanels) As Boolean
        Return ((PanelsOne And PanelsTwo) <> 0)
    End Function

    ' Advanced...
    Public Sub GetRowTypeDisplayFromRegistry()
        ' Any non-empty stored value selects Advanced. A missing setting comes back as the
        ' supplied default and selects Basic.
        Dim sSetting As String

        sSetting = GetSetting("Intel_686", "General", "Frequency", "")
        If sSetting <> "" Then
            m_RowTypeDisplay = ERowTypeDisplay.Advanced
        Else
            m_RowTypeDisplay = ERowTypeDisplay.Basic
        End If
    End Sub


    Public Sub PutRowTypeDisplayToRegistry()
        Dim sSetting As String

        ' Advanced writes a non-empty value and Basic writes the same default that
        ' GetRowTypeDisplayFromRegistry tests for, so the choice survives the reload done by every
        ' layout.
        sSetting = ""
        If m_RowTypeDisplay = ERowTypeDisplay.Advanced Then
            sSetting = ("Advance")
        End If
        SaveSetting("Intel_686", "General", "Frequency", sSetting)
    End Sub

    ''' <summary>
    ''' In advanced mode the row-type group reaches down to c_TermRow, and each table-specific part
    ''' shows only for its kind of table: committable for Normal, the managed editor for Managed,
    ''' and the list group, term row, self-population box and their help for RefList. In basic mode
    ''' the group ends just under the toggle button, and all of these parts are hidden.
    ''' </summary>
    Public Sub ApplyRowDisplayState()
        If m_RowTypeDisplay = ERowTypeDisplay.Advanced Then
            ' Ending 6 pixels below the term row keeps the last advanced control inside the group,
            ' even when that row is hidden for non-RefList tables.
            c_gbTableRowType.Height = c_TermRow.Bottom + 6
            c_btnAdvancedRowType.Text = "<< Advanced"

            ' Committable is only used by normal tables...
            c_cbCommittableRow.Visible = (p_TableType = EKindOfTable.Normal)

            ' Is it a managed table?
            c_ManProp.Visible = (p_TableType = EKindOfTable.Managed)

            ' Self populating...
            c_gbRefListType.Visible = (p_TableType = EKindOfTable.RefList)

            ' Row calc?
            c_TermRow.Visible = (p_TableType = EKindOfTable.RefList)
            ' The population term can only be edited while self-population is ticked.
            c_TermRow.Enabled = c_cbTermRefPop.p_checked
            c_cbTermRefPop.Visible = (p_TableType = EKindOfTable.RefList)

            ' Kinds of tables?
            c_gbTableTypes.Visible = True
            c_cbRestrictedEdit.Visible = True
            c_hlpBtnRestrictedEdit.Visible = True

            ' Help's here
            Me.c_hlpTableTypes.Visible = True
            Me.c_hlpRefListType.Visible = p_TableType = EKindOfTable.RefList

            c_ManProp.Enabled = True

            Me.c_hlpRefTablePopulationTerm.Visible = p_TableType = EKindOfTable.RefList
        Else
            Me.c_hlpRefListType.Visible = False
            Me.c_hlpRefTablePopulationTerm.Visible = False

            ' Help's here
            Me.c_hlpTableTypes.Visible = False

            Me.c_gbTableRowType.Height = c_btnAdvancedRowType.Bottom + 6

            c_cbCommittableRow.Visible = False
            c_cbRestrictedEdit.Visible = False
            c_hlpBtnRestrictedEdit.Visible = False
            c_btnAdvancedRowType.Text = "Advanced >>"

            ' Is it a managed table?
            c_ManProp.Visible = False

            ' Self populating...
            c_gbRefListType.Visible = False
            c_cbTermRefPop.Visible = False

            ' Kinds of tables?
            '
            c_gbTableTypes.Visible = False

            ' Row calc?
            '
            c_TermRow.Visible = False
        End If

        m_RowTypeDisplay = m_RowTypeDisplay    ' Trigger stuff that depends on changes...
    End Sub

    ''' <summary>
    ''' Order matters here: the new choice is saved before it is applied. Every FormatPanels run
    ''' reloads the saved value, and without the save it would restore the old one.
    ''' </summary>
    Public Sub SwitchRowDisplayState()
        If m_RowTypeDisplay = ERowTypeDisplay.Advanced Then
            m_RowTypeDisplay = ERowTypeDisplay.Basic
        Else
            m_RowTypeDisplay = ERowTypeDisplay.Advanced
        End If
        PutRowTypeDisplayToRegistry()

        ApplyRowDisplayState()
    End Sub

    ''' <summary>
    ''' Lays out two columns. The left column stacks name, hint, visibility and the freeze and sort
    ''' boxes, then puts the row-type group and the data-type detail groups in one shared slot below
    ''' them. The right column is the type group, filled by the subtype initialisers that Panels
    ''' selects. The control's size takes the right edge of the rightmost column and the larger of
    ''' the two column bottoms.
    ''' </summary>
    Private Sub FormatPanels(ByVal Panels As EPanels)
        Dim SubRight As Integer
        Dim SubBottom As Integer
        Dim SubTypesPresent As Boolean
        Dim SubTypeLeft As Integer
        Dim SubTypeTop As Integer
        Dim SubTypeBottom As Integer


        Dim iLeft As Integer
        Dim iTop As Integer
        Dim iRows As Integer
        Dim iBottom As Integer
        Dim iRight As Integer
        Dim iTopRight As Integer
        Dim iTopBottom As Integer

        iLeft = 0
        iTop = 5

        Dim sTitle As String
        Dim sTypeName As String
        sTitle = "Display"
        If m_Weight = EWeight.Storage Then
            sTitle = "Storage"
        End If

        ' Presentation
        Select Case m_VisibleAs
            Case EVisibleAs.Column
                sTypeName = "Column"
            Case EVisibleAs.Paragraph
                sTypeName = "View Item"
            Case EVisibleAs.Tab
                sTypeName = "Table"
            ' An unknown presentation leaves the name caption as just " Name".
            Case Else
                sTypeName = ""
        End Select

        ' A few adjustments....
        '
        c_gbName.Text = sTypeName & " Name"

        ' Name is there regardless
        iRows = 300
        ' Every left-column group is 300 wide. The name and hint groups always show and push iTop
        ' down.
        AddControl(iRows, c_gbName, iLeft, iTop, True)
        AddControl(iRows, c_gbHint, iLeft, iTop, True)
        AddControl(iRows, c_pnlVisibility, iLeft, iTop, (IsPanel(Panels, EPanels.Visbility)))
        ' The freeze and sort-by boxes are 20 narrower, and both boxes and their help buttons
        ' follow the FreezeOnCommit bit.
        AddControl(iRows - 20, c_cbFreezableField, iLeft, iTop, (IsPanel(Panels, EPanels.FreezeOnCommit)))

        AddControl(iRows - 20, c_cbSortBy, iLeft, iTop, (IsPanel(Panels, EPanels.FreezeOnCommit)))

        c_hbFreezableField.Visible = IsPanel(Panels, EPanels.FreezeOnCommit)
        c_hbSortedBy.Visible = IsPanel(Panels, EPanels.FreezeOnCommit)

        ' Subtypes first...
        '
        iTopRight = 0
        ' iTopBottom keeps the top reached so far, so the row-type group and the detail groups all
        ' start at the same height and overlay one another. iTopRight collects the lowest bottom
        ' among them.
        iTopBottom = iTop
        AddControl(iRows, c_gbTableRowType, iLeft, iTop, (m_VisibleAs = EVisibleAs.Tab), iTopRight)
        ' These groups are always laid out hidden, and a hidden control does not advance
        ' iTopBottom, so each one lands at the same top. Their heights still count towards
        ' iTopRight, and so towards the panel's height.
        AddControl(iRows, c_gbFixedTextLength, iLeft, iTopBottom, False, iTopRight)
        AddControl(iRows, c_pnlDefaultValue, iLeft, iTopBottom, False, iTopRight)
        AddControl(iRows, c_gbRefElementType, iLeft, iTopBottom, False, iTopRight)
        AddControl(iRows, c_gbExpression, iLeft, iTopBottom, False, iTopRight)
        AddControl(iRows, c_gbInputTypes, iLeft, iTopBottom, False, iTopRight)
        AddControl(iRows, c_gbManagedFields, iLeft, iTopBottom, False, iTopRight)
        AddControl(iRows, c_GridCalcs, iLeft, iTopBottom, False, iTopRight)

        ' The back-adder button goes 4 pixels under the expression group rather than into the
        ' shared slot.
        SubTypeBottom = c_gbExpression.Bottom + 4
        AddControl(iRows, c_pnlBackAdderButton, iLeft, SubTypeBottom, False, iTopRight)

        ' iBottom is the left column's bottom: the tallest of the overlaid groups plus 5. Example:
        ' if name and hint end at 85, a 120-high row-type group ends at 85 + 120 + 5 = 210, so
        ' iBottom becomes 215.
        iBottom = iTopRight + 5

        iTop = 0
        iLeft = 300

        ' Subtypes here
        '
        SubTypesPresent = False
        ' The type group shows as soon as any bit in SubTypesMask is requested. SubTypeTop starts
        ' at the top of the group's client area and is handed to each initialiser in turn, so the
        ' call order decides the order of the lists.
        If (Panels And EPanels.SubTypesMask) <> 0 Then
            SubTypesPresent = True
            SubTypeTop = c_gbType.DisplayRectangle.Top
            SubTypeLeft = c_gbType.DisplayRectangle.Left
            SubBottom = c_gbType.DisplayRectangle.Top

            ' Exotic types ?
            If IsPanel(Panels, EPanels.SubTypes_ExtraStorage) Then
                ' Yes the type list is as follows:
                ' Simple types
                ' Ext storage
                ' Calculation

                If IsPanel(Panels, EPanels.SubTypes_Simple) Then InitializeTypeSubPanels_Simple(SubTypeTop)
                ' Extra storage is always added in this branch, because that bit is what chose the
                ' branch.
                InitializeTypeSubPanels_ExtraStorage(SubTypeTop)

                ' Spin is not passed here. SetupView sets spin only with view weight, and view
                ' weight never brings extra storage.
                If IsPanel(Panels, EPanels.SubTypes_Calculation) Then InitializeTypeSubPanels_Calculation(SubTypeTop, False)
            Else
                ' The type list is as follows:
                ' Calculation (with spin for paragraph views)
                ' Simple types

                If IsPanel(Panels, EPanels.SubTypes_Calculation) Then InitializeTypeSubPanels_Calculation(SubTypeTop, IsPanel(Panels, EPanels.SubTypes_Spin))
                ' Calculation comes before simple types here, the reverse of the storage order.
                If IsPanel(Panels, EPanels.SubTypes_Simple) Then InitializeTypeSubPanels_Simple(SubTypeTop)
            End If

            ' SubTypeTop is taken as the bottom of the stacked content, and the frame around the
            ' client area (Height minus DisplayRectangle.Height) is added back. Example: a
            ' 200-high box with a 180-high client area and content ending at 150 becomes 170 high.
            c_gbType.Height = SubTypeTop + (c_gbType.Height - c_gbType.DisplayRectangle.Height)

            c_gbType.Visible = True

            ' The panel must be tall enough for the type group as well as for the left column.
            SubBottom = c_gbType.Bottom + 5
            If iBottom < SubBottom Then iBottom = SubBottom
        Else
            c_gbType.Visible = False
        End If

        ' Setting overall bounds
        '
        If SubTypesPresent Then
            ' Width comes from the type group's right edge, or from the name group's right edge
            ' when there is no type group.
            iRight = c_gbType.Right
        Else
            iRight = c_gbName.Right
        End If
        ' The left column starts at 0, so the rightmost edge is also the width of this control.
        Size = New Size(iRight, iBottom)
        ' Reapplying the saved row display choice also resizes the row-type group that was placed
        ' above, after its position was fixed.
        GetRowTypeDisplayFromRegistry()
        ApplyRowDisplayState()
    End Sub

    ''' <summary>
    ''' Returns True at the first difference found, so the checks run from text comparisons through
    ''' to per-type details. Inside the With blocks, a leading dot refers to the original
    ''' (m_ViewItemProperties, then its original field or calculation definition) and a bare name
    ''' refers to this window's current value. Any path that reaches the end without returning
    ''' yields False, the Boolean default.
    ''' </summary>
    Friend Function HasUserChanged() As Boolean
        With m_ViewItemProperties
            ' Has displayed or entered text changed (caption, initial prompt or not)
            If p_sFieldMarker <> .p_sOriginalMarker _
              Or p_sFieldHint <> .p_sOriginalHint Then
                Return True
            End If

            ' Does field represent the same type of entity?
            If p_PropertyType <> m_OriginalPropertyType Then
                Return True
            End If

            Select Case m_ViewItemProperties.p_PropertyType
                Case EPropertyType.FieldDef
                    ' Check against work fd...
                    '
                    If Not .p_fdOriginal Is Nothing Then
                        With .p_fdOriginal
                            ' An original plain field that has become a calculated one is always a
                            ' change.
                            If p_bIsCalcField Then
                                Return True
                            End If

                            If .m_edt <> p_edt Then
                                ' Different data types. Stop checking.
                                '
                                Return True
                            End If

                            If .p_eViewability <> p_eViewability Then
                                Return True
                            End If

                            If .p_bFreezable <> p_bFreezable Then
                                Return True
                            End If

                            If .p_bRestrictedEdit <> p_bRestrictedEdit Then
                                Return True
                            End If

                            ' Depending on edt s checks are different...
                            '
                            Select Case p_edt
                                ' The length is compared first, and then the caption choice
                                ' decides the result. Because the original field is known to exist
                                ' here, this path always returns. With caption ticked, it is a
                                ' change unless the original field was the caption-value field;
                                ' with caption unticked, it is a change only if the original was
                                ' that field.
                                Case EDataType.Str
                                    ' Strings have text length...
                                    If p_iStringLength <> .m_iFixedDataLen Then
                                        Return True
                                    End If
                                    If Not m_ViewItemProperties.p_fdOriginal Is Nothing Then
                                        If p_bIsCaption Then
                                            Return (m_ViewItemProperties.p_fdOriginal.m_fid <> CType(EWksFieldIds.kidTable_CaptionValueFd, Integer))
                                        Else
                                            Return (m_ViewItemProperties.p_fdOriginal.m_fid = CType(EWksFieldIds.kidTable_CaptionValueFd, Integer))
                                        End If
                                    End If
                                ' When there is an original shortcut reference, only its name is
                                ' compared with p_sMetaRefType. When there is none, any meta
                                ' reference type now set is a change. After that, the new row
                                ' type's name, colours and committable flag are compared with the
                                ' original field's reference type.
                                Case EDataType.AggReference, EDataType.CompRefCol, _
                                     EDataType.CompRefSolo, EDataType.Obj, EDataType.ObjCollection

                                    ' Ref's have group name
                                    '
                                    ' Has the reference type been changed?
                                    '
                                    If Not m_etOrginalShortcutRef Is Nothing Then
                                        ' There was an original reference type...
                                        '
                                        If Not m_etOrginalShortcutRef.p_sName = p_sMetaRefType Then
                                            Return True
                                        End If
                                    Else
                                        ' There was a new reference type...
                                        '
                                        If p_sMetaRefType <> "" Then
                                            Return True
                                        End If

                                        Dim sNewName As String
                                        Dim Color_Grid As Color
                                        Dim Color_GridBack As Color
                                        Dim bCommitable As Boolean

                                        ' These are the values expected when the original field
                                        ' has no reference type: an empty name, the default grid
                                        ' colours and not committable.
                                        Color_Grid = k_colorDefaultProperty_Grid
                                        Color_GridBack = k_colorDefaultProperty_Gridbackground
                                        bCommitable = False

                                        sNewName = ""
                                        If Not .p_etRefType Is Nothing Then
                                            ' There is an existing reference
                                            '
                                            sNewName = .p_etRefType.p_sName
                                            Color_Grid = .p_etRefType.m_colorGrid
                                            Color_GridBack = .p_etRefType.m_colorBack
                                            bCommitable = .p_etRefType.p_bCommitable
                                        End If
                                        If p_sNewRefTypeName <> sNewName Then
                                            Return True
                                        End If
                                        If p_colorGrid <> Color_Grid Then
                                            Return True
                                        End If
                                        If p_colorBack <> Color_GridBack Then
                                            Return True
                                        End If
                                        If p_bRowTypeCommittable <> bCommitable Then
                                            Return True
                                        End If
                                    End If
                                    ' Only CompRefCol goes on to the table checks below: table
                                    ' type, the term (compared with modCalc.CompareTerms rather
                                    ' than by identity), the enumeration flag, the managed flag
                                    ' and the managed descriptor.
                                    If Not p_edt = EDataType.CompRefCol Then
                                        ' Nothing else to check
                                    Else
                                        ' Compares the table type, table term, whether the table is
                                        ' an enumeration table and whether the reference
                                        ' type is managed or not.
                                        '

                                        ' Compare table type...
                                        '
                                        If p_TableType <> .GetTableType Then
                                            Return True
                                        End If

                                        ' Compare table term...
                                        '
                                        If Not modCalc.CompareTerms(p_term, .p_termHelper) Then
                                            Return True
                                        End If

                                        ' Compare whether it is an enumeration table or not...
                                        '
                                        Dim odRefType As IObjDef
                                        ' The enumeration flag of the referenced object definition
                                        ' is compared with the current table type. If the
                                        ' definition cannot be found, this check is skipped.
                                        odRefType = p_envInUse.GetObjDef(p_sRefType)
                                        If Not odRefType Is Nothing AndAlso ((odRefType.p_Flags And EObjDefFlags.Enumeration) <> 0) <> p_bEnumerationTable Then
                                            ' We switched between enumeration table and 
                                            ' non-enumeration table.
                                            '
                                            Return True
                                        End If

                                        ' Compare whether the table is managed or not.
                                        '
                                        If .p_bIsManaged <> p_bIsManaged Then
                                            Return True
                                        End If

                                        ' Is the original field managed?
                                        '
                                        If p_bIsManaged Then
                                            ' Both managed descriptors must exist and match. The
                                            ' current one is built from the managed editor by
                                            ' GetManagedFieldDesc, and a missing descriptor on
                                            ' either side counts as a change.
                                            Dim manOriginal As CManDesc
                                            Dim manCurrent As CManDesc

                                            manOriginal = CManDesc.MakeManDescFromFd(m_ViewItemProperties.p_fdOriginal)

                                            ' Get the managed desc from the property design window...
                                            '
                                            manCurrent = GetManagedFieldDesc()
                                            If Not manOriginal Is Nothing And Not manCurrent Is Nothing Then

                                                ' Compare managed descriptors
                                                '
                                                If Not manOriginal.IsSameAs(manCurrent) Then
                                                    ' Managed types changed.
                                                    '
                                                    Return True
                                                End If
                                            Else
                                                Return True
                                            End If
                                        End If
                                    End If

                                ' An original enumeration field is always reported as changed.
                                Case EDataType.Enumeration
                                    ' Enum's used to be...
                                    Return True

                                ' Other data types have no further checks, so they end as
                                ' unchanged.
                                Case Else
                                    ' Apparently don't need checking.

                            End Select
                        End With
                    ElseIf Not .p_CalculationPropertyDef Is Nothing Then
                        ' For an original calculation property, the field must still be a
                        ' calculation. The term is compared by reference, so any new term object
                        ' counts as a change even if it reads the same.
                        With .p_CalculationPropertyDef
                            If Not p_bIsCalcField Then
                                Return True
                            End If

                            If .p_eViewability <> p_eViewability Then
                                Return True
                            End If
                            If p_term Is m_termOriginal Then
                                ' nothing changed
                            Else
                                Return True
                            End If
                            If .p_bFreezable <> p_bFreezable Then
                                Return True
                            End If
                            If p_bDisplayAsTable_Original <> p_bCalcTabled Then
                                Return True
                            End If
                        End With
                    End If

                ' Calculated views compare only the term reference, since marker, hint and
                ' property type were already checked.
                Case EPropertyType.view_Calc_value, EPropertyType.view_Calc_table, _
                  EPropertyType.SpinTable_View

                    ' Has calculated view status changed 
                    '
                    Return Not (p_term Is m_termOriginal)

                Case EPropertyType.None
                    ' nothing to check
                    Return False

                ' Bound field ids are compared only when the original and both current fields
                ' exist; otherwise this falls through to False.
                Case EPropertyType.SparseEdit
                    Dim sdeOriginal As CSparseDesc_Edit
                    sdeOriginal = m_ViewItemProperties.p_sdeOriginal
                    If Not sdeOriginal Is Nothing And Not p_fdBoundManagedField Is Nothing And Not p_fdBoundManagedCell Is Nothing Then
                        If sdeOriginal.m_fidTarget <> p_fdBoundManagedField.p_id Or sdeOriginal.m_fidCell <> p_fdBoundManagedCell.p_id Then
                            ' Grid fields have changed...
                            '
                            Return True
                        End If
                    End If

                ' Unlike the sparse edit case, a missing descriptor on either side counts as a
                ' change here.
                Case EPropertyType.CalcGrid
                    Dim sdcOriginal As CSparseDesc_Calc
                    Dim sdcCurrent As CSparseDesc_Calc
                    sdcOriginal = m_ViewItemProperties.p_sdcOriginal
                    sdcCurrent = MakeCalcGridDesc()

                    If Not sdcOriginal Is Nothing And Not sdcCurrent Is Nothing Then
                        If Not sdcOriginal.IsSameAs(sdcCurrent) Then
                            Return True
                        End If
                    Else
                        Return True
                    End If

                ' Input items compare the control type first, then the enum or referenced element
                ' type that goes with it. A missing descriptor on either side is treated as
                ' unchanged.
                Case EPropertyType.Input
                    Dim idOriginal As CInputDesc
                    Dim idCurrent As CInputDesc
                    idCurrent = p_InputDesc
                    idOriginal = p_idOriginal
                    If Not idCurrent Is Nothing And Not idOriginal Is Nothing Then
                        If idCurrent.m_type <> idOriginal.m_type Then
                            Return True
                        Else
                            Select Case idCurrent.m_type
                                Case EInputControlType.Enum
                                    If idCurrent.p_uidEnum <> idOriginal.p_uidEnum Then
                                        Return True
                                    End If
                                Case EInputControlType.Ref
                                    If idCurrent.m_uidEtRef <> idOriginal.m_uidEtRef Then
                                        Return True
                                    End If
                            End Select
                        End If
                    Else
                        Return False
                    End If
                Case Else
                    ' Not handled changed...
                    Return False
            End Select

        End With
    End Function

End Class
End Namespace
