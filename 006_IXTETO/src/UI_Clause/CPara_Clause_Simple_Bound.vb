' Provides a paragraph clause bound to one property definition, plus a small picture panel. The
' clause gets its bound definition and its bound edit control in SetFieldDef, which must run
' before the clause is usable. Updating, design updates, validation, rendering, printing and
' teardown are mostly handed on to that edit control, and the clause adds its name and hint around
' it. The bound edit control takes the display style from the parent page, whichever of
' SetFieldDef or the parent assignment happens first. CPic paints one image in one of three size
' modes and repaints whenever the image, the mode or its size changes.
Imports Ixteto.calc.CPropDef
Imports IXTETO.calc
Imports IXTETO.general
Imports IXTETO.GenericUI
#Const d_checkstates = True

Namespace UI_Clause
Friend MustInherit Class CPara_Clause_Simple_Bound
    Inherits CPara_Clause_Simple
    ''' <summary>
    ''' Set only by SetFieldDef. While it is Nothing, p_bIsVallid returns False, p_sPropertyName
    ''' stops with an empty name and p_bmiIcon returns -1.
    ''' </summary>
    Friend m_pdBound As calc.IPropDef
    ''' <summary>
    ''' Cleared by SetFieldDef and ClearHost. When it is set, it must report itself valid for the
    ''' clause to count as valid.
    ''' </summary>
    Protected m_field As Element.IField

    Public Overrides Sub Event_PageParentSet()
        MyBase.Event_PageParentSet()
        ' The edit control may not exist yet, because SetFieldDef creates it. SetFieldDef copies
        ' the style itself when the parent already exists, so the control gets the page's style in
        ' either call order. The cast assumes the parent is a WPage_Paras.
        If m_mycontrolBoundEdit IsNot Nothing Then
            m_mycontrolBoundEdit.p_DisplayStyle = CType(Me.p_ppeParent, IXTETO.UI_Page.WPage_Paras).p_DisplayStyle
        End If
    End Sub

    Public Overrides ReadOnly Property p_imgindIcon() As Integer
        Get
            ' Uses p_bmiIcon, so the icon follows the bound definition, including its special
            ' cases.
            Return p_bmiIcon
        End Get
    End Property

    Public Overrides ReadOnly Property p_pdHardBoundChild() As calc.IPropDef
        Get
            Return m_pdBound
        End Get
    End Property

#If d_checkstates Then
    Friend Overrides Function MakeCheckState(ByVal PageStateBit As UI_Page.EPageStateBit) As TestScript.CCheckState
        Dim cs As TestScript.CCheckState = MyBase.MakeCheckState(PageStateBit)
        ' Bit test: the edit control's text goes into the check state only when the ParaValues
        ' flag is among the requested bits.
        If (PageStateBit And UI_Page.EPageStateBit.ParaValues) <> 0 Then
            cs.AddSubState(m_mycontrolBoundEdit.p_sCheckStateText, 0)
        End If
        Return cs
    End Function
#End If

    Friend Overrides Function PrintPage(ByVal PageContext As CPageContext, ByVal PrintPos As CPrintPos) As EPrintPrepState
        ' When the edit control offers printable content, that content is printed in the height
        ' left below the control. For example, a clause 120 high with the control's bottom at 80
        ' gives 40. Otherwise the base class prints.
        Dim p = m_mycontrolBoundEdit.GetPrintableInterface
        If p IsNot Nothing Then
            Return PrintPrintableContent(PageContext, PrintPos, p, Me.Height - m_mycontrolBoundEdit.Bottom)
        Else
            Return MyBase.PrintPage(PageContext, PrintPos)
        End If
    End Function

    Public Overrides Sub Test_Validate(ByVal ua As calc.CUpdateArgs)
        ' Checks the field first, then the edit control, then the base class.
        If m_field IsNot Nothing Then
            IXTETO.general.modGeneral.gAssert([m_field].p_bIsVallid, "")
        End If
        If m_mycontrolBoundEdit IsNot Nothing Then
            m_mycontrolBoundEdit.Test_Validate(ua)
        End If
        MyBase.Test_Validate(ua)
    End Sub
    Protected WithEvents m_mycontrolBoundEdit As IXTETO.GenericUI.CEditControl_BoundRef
    ''' <summary>
    ''' Always read-write. No edit control is made here, so SetFieldDef must follow before
    ''' rendering, garbage marking or printing.
    ''' </summary>
    Public Sub New(ByVal store As Store.CStore, ByVal etContext As Element.CElementType, ByVal idPropDef As Integer, ByVal sName As String, ByVal sHint As String, ByVal DisplayStyle As UI_General.EDisplayStyle)
        MyBase.New(store, sName, sHint, idPropDef, etContext _
                   , EAccessMode.AccessReadWrite, DisplayStyle)
        SetNameAndHint(sName, sHint)

    End Sub
    Friend Overrides Function p_bIsVallid(ByVal [RequireParent] As ERequireParent) As Boolean
        ' The clause is invalid when its field is invalid, when it has no bound definition, or
        ' when the bound definition's exact runtime type is CCalculationPropertyDef and it is
        ' shown as a table.
        If m_field IsNot Nothing AndAlso Not [m_field].p_bIsVallid Then Return False

        If Not m_pdBound Is Nothing Then
            If m_pdBound.GetType() Is GetType(Element.CCalculationPropertyDef) Then
                If CType(m_pdBound, Element.CCalculationPropertyDef).p_bDisplayAsTable Then Return False
            End If
        Else
            Return False
        End If

        Return MyBase.p_bIsVallid([RequireParent])
    End Function

    Public Overrides Sub MarkNonGarbage(ByVal idGarbageCollectionCycle As calc.CUpdateArgs)
        ' Calls the edit control without a null check, so this relies on SetFieldDef having run
        ' and teardown not having run yet.
        p_eiidHost.MarkAsNonGarbage(idGarbageCollectionCycle)
        m_mycontrolBoundEdit.MarkNonGarbage(idGarbageCollectionCycle)
    End Sub

    Friend Overrides Sub OnCmdManagementChanged()
        If m_mycontrolBoundEdit IsNot Nothing Then
            m_mycontrolBoundEdit.SetCmdManamgerReposotory(p_CmdMngr_Reposatory)
        End If
    End Sub

    Friend Overrides ReadOnly Property p_IsVallid() As Boolean
        Get
            If m_mycontrolBoundEdit Is Nothing Then Return False
            If Not (m_field Is Nothing OrElse [m_field].p_bIsVallid) Then Return False
            Return MyBase.p_IsVallid
        End Get
    End Property

    Friend Overrides Sub Rennder(ByVal g As Graphics, ByVal offset As EOffset)
        MyBase.Rennder(g, offset)

        ' With the Location offset, the origin moves to this clause's position. The name, hint and
        ' child are then drawn in local coordinates, and the reverse translate after them leaves
        ' the caller's Graphics as it was.
        If offset = EOffset.Location Then g.TranslateTransform(Me.Location.X, Me.Location.Y, Drawing2D.MatrixOrder.Prepend)
        RenderNameAndHint(g, EOffset.None)
        m_mycontrolBoundEdit.Rennder(g, EOffset.Location)
        If offset = EOffset.Location Then g.TranslateTransform(-Me.Location.X, -Me.Location.Y, Drawing2D.MatrixOrder.Prepend)
    End Sub

    Public Overrides ReadOnly Property p_sTypedFormat() As String
        Get
            If Me.m_pdBound IsNot Nothing Then
                Return Me.m_pdBound.p_sTypedFormat
            Else
                Return ""
            End If
        End Get
    End Property

    Friend Function SetFieldDef(ByVal env As calc.IEnv, ByVal pdBound As calc.IPropDef, ByVal sEditControlType As String) As ETryOpenResult
        ' Always returns OK. The definition is stored before the control is built because
        ' p_sTypedFormat, which is passed to the factory, reads m_pdBound. A null pdBound still
        ' reaches the factory, but the marker and hint are left unchanged.
        SetFieldDef = ETryOpenResult.OK
        m_pdBound = pdBound
        If Not pdBound Is Nothing Then
            p_sPropertyMarker = pdBound.p_sMarker
            p_sHint = pdBound.p_sHint
        End If
        m_mycontrolBoundEdit = IXTETO.GenericUI.modGenericUI.MakeBindableEditControl(m_store, env, pdBound, p_sTypedFormat, BorderStyle.None, EEditContext.Para, sEditControlType)

        If Not p_ppeParent Is Nothing Then m_mycontrolBoundEdit.p_DisplayStyle = CType(Me.p_ppeParent, IXTETO.UI_Page.WPage_Paras).p_DisplayStyle

        ' The simple-control layout is sized from the field size the new control reports.
        MyBase.SetUpSimpleControl(m_mycontrolBoundEdit, m_mycontrolBoundEdit.p_FieldSize)
        m_field = Nothing
    End Function

    Public Overloads Overrides Function Update_try(ByVal ua As IXTETO.calc.CUpdateArgs) As ETryOpenResult
        Update_try = ETryOpenResult.OK
        If Not m_mycontrolBoundEdit Is Nothing Then
            ' The result comes from the edit control. Without a control the clause reports
            ' Invallid rather than OK.
            Update_try = m_mycontrolBoundEdit.Update_try(ua)
        Else
            Update_try = ETryOpenResult.Invallid
        End If
    End Function

    Public Overrides Function UpdateDesign_try(ByVal ua As IXTETO.calc.CUpdateArgs, ByRef Changed As IXTETO.UI_Page.EChanged) As IXTETO.general.ETryOpenResult
        UpdateDesign_try = IXTETO.general.ETryOpenResult.OK
        If Not m_mycontrolBoundEdit Is Nothing Then
            ' Without a control, the design update is a no-op that reports OK.
            UpdateDesign_try = m_mycontrolBoundEdit.UpdateDesign_try(ua, Changed)
        End If
    End Function
    Public Overrides Sub DoTearDown()
        MyBase.DoTearDown()
        ' The reference is dropped after disposal so the null-checking members, such as Update_try
        ' and ClearHost, take their empty branches afterwards.
        IXTETO.general.modGenerlPublic.TearDownAndDispose_ControlTree(m_mycontrolBoundEdit)
        m_mycontrolBoundEdit = Nothing
    End Sub
    Public Overrides Sub ClearHost()
        m_field = Nothing
        If Not m_mycontrolBoundEdit Is Nothing Then
            m_mycontrolBoundEdit.ClearHost()
        End If
    End Sub

    Private Sub m_Control_BoundEdit_EditStarted(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_mycontrolBoundEdit.EditStarted
        If Not Me.m_pageParent Is Nothing Then
            ' Forwards the start of an edit to the page as an in-situ edit Started event, when the
            ' clause is on a page.
            Me.m_pageParent.OnInSituEditStarted(New IXTETO.UI_Page.CEventArgs_InsituEdit(IXTETO.UI_Page.EInSituEditEventType.Started))
        End If
    End Sub

    Public Overrides ReadOnly Property p_sPropertyName() As String
        Get
            If m_pdBound IsNot Nothing Then
                Return m_pdBound.p_sName
            Else
                modGeneral.gStop()
                Return ""
            End If
        End Get
    End Property
    ''' <summary>
    ''' Returns -1 when unbound. A solo component reference whose referenced object definition has
    ''' either of two fixed ids gets the fixed index 15. Any other definition supplies its own icon
    ''' index.
    ''' </summary>
    Public Overrides ReadOnly Property p_bmiIcon() As Integer
        Get
            If m_pdBound IsNot Nothing Then
                If m_pdBound.p_dt = calc.EDataType.CompRefSolo Then
                    Dim od = m_pdBound.p_RefObjDef
                    If od IsNot Nothing Then
                        If (od.p_id = 11123563769849) Or (od.p_id = 2200438839020) Then
                            Return 15
                        End If
                    End If
                End If
                Return m_pdBound.p_imgindIcon
            Else
                Return -1
            End If

        End Get
    End Property

End Class

Friend Class CPic
    Inherits IXTETO.UI_Page.CMargined

    Friend Enum ESizeMode As Integer
        None
        Stretch
        Center

    End Enum

    Private m_sizeMode As ESizeMode = ESizeMode.None
    Private m_image As Image
    Private m_CompositingMode As Drawing2D.CompositingMode = Drawing2D.CompositingMode.SourceCopy

    Public Property p_CompositingMode() As Drawing2D.CompositingMode
        Get
            Return m_CompositingMode
        End Get
        Set(ByVal Value As Drawing2D.CompositingMode)
            m_CompositingMode = Value
        End Set
    End Property

    Public Property p_SizeMode() As ESizeMode
        Get
            Return m_sizeMode
        End Get
        Set(ByVal Value As ESizeMode)
            m_sizeMode = Value
            Invalidate()
        End Set
    End Property

    Public Property p_image() As Image
        Get
            Return m_image
        End Get
        Set(ByVal Value As Image)
            m_image = Value
            Invalidate()
        End Set
    End Property

    Public Sub New()
        MyBase.New()
        ' ResizeRedraw is needed because the Stretch and Center layouts depend on the control's
        ' size.
        SetStyle(ControlStyles.UserPaint _
                 Or ControlStyles.ResizeRedraw, True)
        SetAllMargins(0)
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        ' The whole client area is cleared with the back colour first, so an earlier image or an
        ' area the image doesn't cover never shows through.
        Using brBack As New SolidBrush(Me.BackColor)
            e.Graphics.FillRectangle(brBack, 0, 0, Me.Width, Me.Height)
        End Using
        If Not m_image Is Nothing Then
            e.Graphics.CompositingMode = Drawing2D.CompositingMode.SourceOver
            e.Graphics.CompositingQuality = Drawing2D.CompositingQuality.HighQuality
            e.Graphics.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality

            ' None draws at natural size from the margin's top-left corner. Stretch scales the
            ' image into the area inside the margins. Center centres the image on the whole
            ' control and ignores the margins: a 200×100 control with a 50×40 image draws at
            ' (75,30). An image larger than the control gets negative coordinates and is cropped.
            Select Case m_sizeMode
            Case ESizeMode.None
                e.Graphics.DrawImage(m_image, Me.p_LeftEdge, Me.p_TopEdge)
            Case ESizeMode.Stretch
                e.Graphics.DrawImage(m_image, New Rectangle(Me.p_LeftEdge, Me.p_TopEdge, Me.p_HGap, Me.p_VGap))
            Case ESizeMode.Center
                e.Graphics.DrawImage(m_image, New Point(CInt(Me.Width / 2 - m_image.Width / 2), CInt(Me.Height / 2 - m_image.Height / 2)))
            End Select
        End If

    End Sub
End Class

End Namespace
