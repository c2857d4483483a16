' Defines an abstract sheet control that serves the expression environment, switches views,
' refreshes itself and prints. It implements IEnv mostly by forwarding to the shared CStore, and
' falls back to subclass hooks for object definitions. Views pass through carriers in both
' directions: setting one records it and restores the object-definition id counter, and reading
' one stamps that counter and an auto-recalc flag back on. Printing builds a duplicate sheet,
' gives it the same root, view and update, then drives it through PrintDocument events page by
' page. Focus changes and selection changes re-run command enabling, and that work happens only
' while focus is inside the sheet.
Imports TestScript
Imports RegVerLib

Imports IXTETO.UI_Commands
Imports IXTETO.UI_Page
Imports IXTETO.UI_General
Imports IXTETO.UI_calc
Imports IXTETO.general
Imports IXTETO.calc
Imports IXTETO.Reports
Imports IXTETO.Store
Imports IXTETO.Element
Imports IXTETO.GenericUI
Imports System.Drawing.Printing
Imports System.Drawing.Drawing2D
Imports IXTETO.UI_calc.clsUI_Calc
Imports IXTETO.UI_Commands.ICmdSource

Namespace UI_Clause
    Partial Friend MustInherit Class WSheet
        Inherits CNamed
        Implements IEnv
        Implements IBrowsableSheetControl
        Implements ICmdHandler

        ''' <summary>
        ''' Set by both constructors. The IEnv members, updates, view registry access and read
        ''' sessions all go through this store.
        ''' </summary>
        Protected m_store As CStore
        ''' <summary>
        ''' MakeDocumentForPrinting_try prints this duplicate, not the visible sheet. It gives the
        ''' duplicate a root, name, view and update before setting it up for the page.
        ''' </summary>
        Protected MustOverride Function MakeDuplicateForPrinting() As WSheet
        Public MustOverride ReadOnly Property p_SheetType() As EViewType
        ''' <summary>
        ''' SetView_try turns a carrier into a view through this. Returning Nothing leaves the sheet
        ''' as it is, and the caller still gets OK.
        ''' </summary>
        Public MustOverride Function MakeView(ByVal vc As CViewCarrier) As CView
        ''' <summary>
        ''' SetRoot__try calls this and resets the name and hint only when it returns OK.
        ''' </summary>
        Protected MustOverride Function DoSetRoot_Try(ByVal eiidRoot As CEIID, ByVal ua As CUpdateArgs) As ETryOpenResult
        ''' <summary>
        ''' GetView and GetUnCarriedView call this and stamp the auto-recalc flag and the lowest
        ''' used object-definition id onto the result.
        ''' </summary>
        Protected MustOverride Function DoGetView() As CView

        ''' <summary>
        ''' Sets only the store. The context stays Nothing, so p_bIsVallid is False, and no
        ''' furniture parent is set, so the out-of-date warning cannot appear.
        ''' </summary>
        Public Sub New(ByVal store As CStore)
            MyBase.New(store, 3.0!, FontStyle.Regular)
            m_store = store
        End Sub

        ''' <summary>
        ''' idObjDef_LowestUsed seeds the counter that GetNextFreeDinamicObjDefIdGroup counts down
        ''' from.
        ''' </summary>
        Public Sub New(ByVal store As CStore,
                       ByVal idObjDef_LowestUsed As Int64,
                       ByVal etContext As CElementType,
                       ByVal DisplayStyle As EDisplayStyle)
            MyBase.New(store, 3.0!, FontStyle.Regular)
            m_store = store
            m_etContext = etContext
            p_DisplayStyle = DisplayStyle
            ' Overridable members such as p_imgSheetIcon and p_bIsSheetHintVisble are read here.
            ' This runs before the subclass's own field initializers and constructor body, so
            ' those overrides must not depend on subclass state.
            SetIcon(g_imagelistCalc, p_imgSheetIcon, 16, 16)
            m_ViewType = EViewType.Instance
            p_ContextMenuStrip = g_contextmenustripSheet
            m_idLowestObjDefIdUsedSoFar = idObjDef_LowestUsed
            p_IsHintVisible = p_bIsSheetHintVisble
            ' The calculations-out-of-date warning is added to this control's children and
            ' right-aligned against its width.
            c_FurniatureParent = c_lblName
            SetAllMargins(0)
        End Sub

        Public Overridable ReadOnly Property p_sSheetName As String
            Get
                Return "Sheet"
            End Get
        End Property
        Public Overridable ReadOnly Property p_sSheetHint As String
            Get
                Return ""
            End Get
        End Property
        ''' <summary>
        ''' Called after a successful root set and on every valid Update_try, so subclass overrides
        ''' of the name and hint are re-applied each time.
        ''' </summary>
        Public Sub ResetNameAndHint()
            SetNameAndHint(p_sSheetName, p_sSheetHint)
        End Sub

        Public ReadOnly Property p_iPreferredHeight As Integer
            Get
                Return m_iPreferredHeight
            End Get
        End Property

        Public Overridable Sub ClearSelections()
        End Sub

        Public Overrides Sub SetWinName(ByVal sWinName As String)
            MyBase.SetWinName(sWinName)
        End Sub

        Public Overrides Sub ClearWinName()
            MyBase.ClearWinName()
        End Sub

        Public Overrides Sub DoTearDown()
            MyBase.DoTearDown()
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            MyBase.Dispose(disposing)
        End Sub

        ''' <summary>
        ''' Focuses the sheet only while it is not disposed, so a click that arrives during teardown
        ''' does nothing.
        ''' </summary>
        Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
            MyBase.OnMouseDown(e)
            If Not m_bDisposed Then
                FocusOn(Me)
            End If
        End Sub

        Protected Overrides Sub Event_c_lblHint_MouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
            MyBase.Event_c_lblHint_MouseDown(e)
            FocusOn(Me)
        End Sub

        Protected Overrides Sub Event_c_lblName_MouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
            MyBase.Event_c_lblName_MouseDown(e)
            FocusOn(Me)
        End Sub

        ''' <summary>
        ''' Hook fired by the p_bAnyFurniatureSelected setter. By default it only re-evaluates
        ''' command enablings.
        ''' </summary>
        Public Overridable Sub Event_AnyFurniatureSelected()
            ReviewCmdEnablings("WSheet:Event_AnyFurniatureSelected")
        End Sub
        Public Overridable Sub Event_AnyFurniatureDeSelected()
            ReviewCmdEnablings("WSheet:Event_AnyFurniatureDeSelected")
        End Sub

        ''' <summary>
        ''' Focus gain sets this flag and focus loss clears it. The setter fires the selected or
        ''' deselected hook only on a real change, so setting the same value twice runs no hook.
        ''' </summary>
        Protected Property p_bAnyFurniatureSelected As Boolean
            Get
                Return m_bAnyFurniatureSelected
            End Get
            Set(ByVal bValue As Boolean)
                If bValue = m_bAnyFurniatureSelected Then Exit Property
                m_bAnyFurniatureSelected = bValue
                If m_bAnyFurniatureSelected Then
                    Event_AnyFurniatureSelected()
                Else
                    Event_AnyFurniatureDeSelected()
                End If
            End Set
        End Property

        ''' <summary>
        ''' The interface method forwards to the overridable MakeCheckState, so a subclass override
        ''' is also reached through IBrowsableSheetControl.
        ''' </summary>
        Friend Function MakeCheckState1() As CCheckState Implements IBrowsableSheetControl.MakeCheckState
            Return MakeCheckState()
        End Function
        ''' <summary>
        ''' Builds a tree named "Sheet". It adds an out-of-date entry only while the warning box
        ''' exists, then the base class state, then the subclass part from DoMakeChckeState, in that
        ''' order.
        ''' </summary>
        Friend Overrides Function MakeCheckState() As CCheckState
            Dim cs1 As New CCheckState("Sheet", Nothing)

            If Not c_tbCalcOutOfDate Is Nothing Then
                cs1.AddSubState("Calculations Out Of Date", 0)
            End If
            cs1.AddSubState(MyBase.MakeCheckState, 0)
            cs1.AddSubState(DoMakeChckeState, 0)
            Return cs1
        End Function
        Public Overridable Function DoMakeChckeState() As CCheckState
            Return New CCheckState("Empty", Nothing)
        End Function
        ''' <summary>
        ''' Base version returns an empty node. DoAct serialises it when the requested text is
        ''' "CmdMngrReposatry".
        ''' </summary>
        Public Overridable Function MakeCmdCheckstate() As CCheckState
            Dim Cs = New CCheckState("WSheetCmds", Nothing)


            Return Cs
        End Function

        ''' <summary>
        ''' The base class gets the key first. The Ctrl+Tab case does nothing, so that key still
        ''' returns False and is not consumed here.
        ''' </summary>
        Protected Overrides Function ProcessDialogKey(ByVal keyData As System.Windows.Forms.Keys) As Boolean
            If MyBase.ProcessDialogKey(keyData) Then Return True
            Select Case keyData
                Case Keys.Tab + Keys.Control

            End Select
            Return False
        End Function

        ''' <summary>
        ''' For "CheckState", arg must be a CActArg_Text. Its text picks which check-state tree is
        ''' serialised into bufferAck, and the method returns an empty string. Every other action id
        ''' goes to the base class.
        ''' </summary>
        Friend Overrides Function DoAct(ByVal idAct As String, ByVal arg As CActArg, ByRef bufferAck() As Byte) As String
            DoAct = ""
            Select Case idAct
                Case "CheckState"
                    Dim arg1 As CActArg_Text = arg
                    Select Case arg1.p_sText
                        Case "CmdMngrReposatry"
                            bufferAck = MakeCmdCheckstate.MakeBuffer
                        Case Else
                            bufferAck = MakeCheckState.MakeBuffer
                    End Select

                Case Else
                    DoAct = MyBase.DoAct(idAct, arg, bufferAck)
            End Select
        End Function

        Public ReadOnly Property p_bIsPrintable() As Boolean Implements ISheetControl.p_bIsPrintable
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' One property serves both interfaces and returns the base class's window name.
        ''' </summary>
        Public ReadOnly Property p_sWinName As String Implements IBrowsableSheetControl.p_sWinName, ICmdHandler.p_sWinName
            Get
                Return MyBase.p_sWinName
            End Get
        End Property

        ''' <summary>
        ''' ReviewCmdEnablings acts only while ContainsFocus is true. On focus loss it therefore
        ''' rebuilds commands only if focus is still within the sheet's child controls.
        ''' </summary>
        Protected Overrides Sub OnGotFocus(ByVal e As System.EventArgs)
            MyBase.OnGotFocus(e)
            ReviewCmdEnablings("WSeet:OnGotFocus")
            p_bAnyFurniatureSelected = True
        End Sub
        Protected Overrides Sub OnLostFocus(ByVal e As System.EventArgs)
            MyBase.OnLostFocus(e)
            ReviewCmdEnablings("WSheet:OnLostFocus")
            p_bAnyFurniatureSelected = False
        End Sub

        ''' <summary>
        ''' Runs three steps: set the view, update the store, review commands. Each step runs only
        ''' if the previous one returned OK, and the first non-OK result is what comes back.
        ''' </summary>
        Public Function SetViewAndUpdate_try(ByVal vc As CViewCarrier) As ETryOpenResult
            SetViewAndUpdate_try = ETryOpenResult.OK

            'do it:

            'Set the view:
            SetViewAndUpdate_try = SetView_try(vc, False)
            '(this is TRY since it may invallidate the view)

            'recalculate:

            Dim ua As New CUpdateArgs(p_db.GetUpdateCycleId(EWithRecalculation.Yes), m_store.GetAutoRecalcWithSuspensionAsUpdateFlag Or EUpdateFlags.Update Or EUpdateFlags.RefreshDependentProps, Nothing)
            ' The update uses a fresh recalculating cycle id. Its flags combine the store's
            ' auto-recalc-with-suspension flag with Update and RefreshDependentProps. It goes
            ' through the store, not the sheet's own Update_try.
            If SetViewAndUpdate_try = ETryOpenResult.OK Then SetViewAndUpdate_try = m_store.Update_try(ua)

            'set commands:
            If SetViewAndUpdate_try = ETryOpenResult.OK Then
                ReviewCmdEnablings("WSheet:SetViewAndRecalculate_try")
            End If

        End Function

        Friend ReadOnly Property p_etContexxt() As CElementType
            Get
                Return m_etContext
            End Get
        End Property

        ''' <summary>
        ''' Name and hint are reset only after the subclass accepts the new root, so a failed root
        ''' leaves the old title.
        ''' </summary>
        Friend Overridable Function SetRoot__try(ByVal eiidRoot As CEIID, ByVal ua As CUpdateArgs) As ETryOpenResult
            SetRoot__try = ETryOpenResult.OK
            'action
            SetRoot__try = DoSetRoot_Try(eiidRoot, ua)

            If SetRoot__try = ETryOpenResult.OK Then ResetNameAndHint()

        End Function

        ''' <summary>
        ''' From here on, the IEnv members mostly pass straight through to m_store and return its
        ''' answers unchanged.
        ''' </summary>
        Friend Function QueryUserForObjectRefAddress(ByVal formModalParent As Form) As String Implements IEnv.QueryUserForObjectRefAddress
            Return m_store.QueryUserForObjectRefAddress(formModalParent)
        End Function

        Friend Function GetInstance_try_tr(ByVal uidObjDef As Int64, ByVal idInstance As Int64, ByRef objRet As IObj) As ETryOpenResult Implements IEnv.GetInstance_try_tr
            Return m_store.Env_GetInstance_try_tr(uidObjDef, idInstance, objRet)
        End Function

        Public Function GetEnumRefFromEnumKey_try_tr(ByVal sObjDef As String, ByVal sKey As String, ByRef idOriginal As Int32, ByRef sidDbOriginal As String) As ETryOpenResult Implements IEnv.GetEnumRefFromEnumKey_try_tr
            ' Without a store, this returns ETryOpenResult's default value and leaves the ByRef
            ' outputs untouched. The other forwarders do not make this check.
            If m_store Is Nothing Then Exit Function
            Return m_store.GetEnumRefFromEnumKey_try_tr(sObjDef, sKey, idOriginal, sidDbOriginal)
        End Function

        Public Function GetRefAddressFromEnumKey_try_tr(ByVal sObjDef As String, ByVal sKey As String, ByRef sRefAddress As String) As ETryOpenResult Implements IEnv.GetRefAddressFromEnumKey_try_tr
            Return m_store.GetRefAddressFromEnumKey_try_tr(sObjDef, sKey, sRefAddress)
        End Function

        Public Function p_EnumTypes() As Collection Implements IEnv.p_EnumTypes
            Return m_store.p_EnumTypes
        End Function

        Public Function IsReservedWord(ByVal sLabel As String) As Boolean Implements IEnv.IsReservedWord
            Return m_store.IsReservedWord(sLabel)
        End Function
        Public Function BrGetValue(ByVal br As System.IO.BinaryReader) As Object Implements IEnv.BrGetValue
            Return m_store.BrGetValue(br)
        End Function
        Public Sub BwPutValue(ByVal bw As System.IO.BinaryWriter, ByVal value As Object) Implements IEnv.BwPutValue
            m_store.BwPutValue(bw, value)
        End Sub

        ''' <summary>
        ''' The store is asked first, with the ghost flag passed through. Only a definition found by
        ''' the subclass fallback is converted here to its p_odGhost when Ghost is Yes.
        ''' </summary>
        Public Function GetObjDef(ByVal idObjDef As Int64, Optional ByVal Ghost As EGhost = EGhost.No) As IObjDef Implements IEnv.GetObjDef
            GetObjDef = m_store.Env_GetObjDef(idObjDef, Ghost)
            If GetObjDef Is Nothing Then
                GetObjDef = DoGetObjDef(idObjDef)
                If Not GetObjDef Is Nothing And Ghost = EGhost.Yes Then GetObjDef = GetObjDef.p_odGhost
            End If
        End Function
        ''' <summary>
        ''' Same store-then-subclass order as the id overload, without ghost handling.
        ''' </summary>
        Public Function GetObjDef(ByVal sName As String) As IObjDef Implements IEnv.GetObjDef
            GetObjDef = m_store.Env_GetObjDef(sName)
            If GetObjDef Is Nothing Then GetObjDef = DoGetObjDef(sName)
        End Function

        Public Function p_EnumType(ByVal uid As Int64) As CEnumTypeDefId Implements IEnv.p_EnumType
            Return m_store.p_EnumType(uid)
        End Function
        Public Function p_EnumType(ByVal sName As String) As CEnumTypeDefId Implements IEnv.p_EnumType
            Return m_store.p_Env_EnumType(sName)
        End Function

        ''' <summary>
        ''' Ids run downward. The result is one below the lowest id used so far, and the mark then
        ''' drops by the group size. For example, with a mark of -10000 and a group of 3, the call
        ''' returns -10001 and the mark becomes -10003, which reserves -10001 to -10003; the next
        ''' call returns -10004.
        ''' </summary>
        Public Function GetNextFreeDinamicObjDefIdGroup(Optional ByVal iGroupSize As Int32 = 1) As Int64 Implements IEnv.GetNextFreeDinamicObjDefIdGroup
            GetNextFreeDinamicObjDefIdGroup = m_idLowestObjDefIdUsedSoFar - 1
            m_idLowestObjDefIdUsedSoFar -= iGroupSize
        End Function

        Public Overridable Function p_zEnvProps() As Collection Implements IEnv.p_zEnvProps
            Return m_store.p_zEnvProps
        End Function

        Friend Overridable Function Env_GetGetEnvValue_try(ByVal ua As CUpdateArgs, ByVal pid As Int32, ByRef result As Object) As ETryOpenResult Implements IEnv.GetGetEnvValue_try
            Return m_store.Env_GetEnvValue_try(ua, pid, result)
        End Function

        Public Function GetEnumRef(ByVal uidObjDef As Int64, ByVal idOriginal As Int32, ByVal sidOriginalDb As String) As IObj Implements IEnv.GetEnumRef
            Return m_store.GetEnumRef(uidObjDef, idOriginal, sidOriginalDb)
        End Function
        Friend Overridable Function Env_GetEnvProp(ByVal pidEnvProp As Int32) As IPropDef Implements IEnv.GetEnvProp
            Return m_store.GetEnvProp(pidEnvProp)
        End Function
        Friend Overridable Function Env_GetEnvProp(ByVal sEnvProp As String) As IPropDef Implements IEnv.GetEnvProp
            Return m_store.GetEnvProp(sEnvProp)
        End Function

        ''' <summary>
        ''' Rewinds to the first requested page with a fresh position. It runs at BeginPrint and
        ''' again when one copy finishes and another follows.
        ''' </summary>
        Public Sub SetPrintToTop()
            m_Print_iPrintingPage = m_Print_iPageFrom
            m_Print_PrintingPos = New CPrintPos
        End Sub

        ''' <summary>
        ''' Attached through WithEvents once SetUpForPrint assigns the document, which happens on
        ''' the print duplicate.
        ''' </summary>
        Protected Sub m_PrintDocument_BeginPrint(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintEventArgs) Handles m_Print_PrintDocument.BeginPrint
            SetPrintToTop()
        End Sub
        Protected Sub m_PrintDocument_EndPrint(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintEventArgs) Handles m_Print_PrintDocument.EndPrint

        End Sub
        ''' <summary>
        ''' Mono's printer graphics place and size text in points but the rest in hundredths of an
        ''' inch, so the page is drawn on a bitmap of hundredths of an inch and that is printed.
        ''' </summary>
        Private Sub m_PrintDocument_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs) Handles m_Print_PrintDocument.PrintPage
            ' The bitmap reaches to the right and bottom margin edges, so the whole margin
            ' rectangle fits at its own coordinates. The bitmap and its graphics are disposed when
            ' the page is done.
            Using bmpPage As New Bitmap(e.MarginBounds.Right, e.MarginBounds.Bottom), g As Graphics = Graphics.FromImage(bmpPage)
                Dim ePage As New System.Drawing.Printing.PrintPageEventArgs(g, e.MarginBounds, e.PageBounds, e.PageSettings)
                PrintPageOn(ePage)
                ' PrintPageOn decides more pages on the private event args, so the answer is
                ' copied back to the printer's args.
                e.HasMorePages = ePage.HasMorePages
                e.Graphics.DrawImage(bmpPage, New Rectangle(0, 0, bmpPage.Width, bmpPage.Height))
            End Using
        End Sub

        ''' <summary>
        ''' Lays out one page. It clips the margin rectangle to the printable area, reserves a
        ''' header band, draws the header, positions the sheet on the page, draws the title on page
        ''' 1, and then lets Do_PrintPage draw content. Finally it decides whether more pages
        ''' follow.
        ''' </summary>
        Private Sub PrintPageOn(ByVal e As System.Drawing.Printing.PrintPageEventArgs)
            Dim bReportFinished As Boolean = False

            Dim top As Integer
            Dim left As Integer
            Dim right As Integer
            Dim bottom As Integer

            Dim PageContext As CPageContext = New CPageContext
            PageContext.m_iPrintPageNextY = 0
            PageContext.m_rectPage = e.MarginBounds

            Dim rectPrintable As RectangleF = GetPrintableArea(e.PageSettings)
            left = CInt(rectPrintable.Left)
            top = CInt(rectPrintable.Top)
            ' Right and bottom become the last usable pixel, not the first pixel past the area.
            right = CInt(rectPrintable.Right) - 1
            bottom = CInt(rectPrintable.Bottom) - 1

            If e.PageSettings.Landscape Then
                'Ugly Swap due to bug in .NET Version 1.0.0.0..
                Dim temp As Integer = right
                right = bottom
                bottom = temp
                temp = top
                top = left
                left = temp
            End If

            ' Moves the page top down to the printable top but keeps its bottom edge. For example,
            ' a margin Y of 10 with a printable top of 25 gives Y 25, and the height shrinks by
            ' 15.
            If PageContext.m_rectPage.Y < top Then
                Dim iYEnd As Int32 = PageContext.m_rectPage.Bottom
                PageContext.m_rectPage.Y = top
                PageContext.m_rectPage.Height = iYEnd - PageContext.m_rectPage.Y
            End If
            If PageContext.m_rectPage.X < left Then
                Dim iXEnd As Int32 = PageContext.m_rectPage.Right
                PageContext.m_rectPage.X = left
                PageContext.m_rectPage.Width = iXEnd - PageContext.m_rectPage.Left
            End If
            ' Right and bottom are clamped by shrinking width and height, after the left and top
            ' have already been moved.
            If PageContext.m_rectPage.Right > right Then
                PageContext.m_rectPage.Width = right - PageContext.m_rectPage.Left
            End If
            If PageContext.m_rectPage.Bottom > bottom Then
                PageContext.m_rectPage.Height = bottom - PageContext.m_rectPage.Top
            End If

            PageContext.m_PageTop = EPageTop.Yes
            PageContext.m_iPageNum = m_Print_iPrintingPage
            PageContext.m_graphics = e.Graphics

            ' A header band one font height plus 4 pixels tall, measured from the printable top.
            Dim iHorizontalSpacing As Int32 = Font.Height + 4

            ' Content starts below the header band. For example, with top 25 and a font height of
            ' 13, the band ends at 42, so a page Y of 30 moves to 42 and the bottom stays fixed.
            If top + iHorizontalSpacing > PageContext.m_rectPage.Top Then
                Dim iYEnd As Int32 = PageContext.m_rectPage.Bottom
                PageContext.m_rectPage.Y = top + iHorizontalSpacing
                PageContext.m_rectPage.Height = iYEnd - PageContext.m_rectPage.Y
            End If

            ' The sheet takes the page width, and the header text is laid out against that width.
            Me.Width = PageContext.m_rectPage.Width
            Dim x As New CTextLayout
            ' The header is the database name and page number, drawn at the page's left edge and
            ' printable top in a box 200 wide and one font height tall.
            x.SetText(m_store.m_dbs.m_sName & ". Page " & m_Print_iPrintingPage.ToString, e.Graphics, Font, Font.Height, Width)
            x.Rennder(e.Graphics, New Point(PageContext.m_rectPage.X, top), New Size(200, Font.Height), New CRenderInfo(
                      Font,
                      System.Drawing.Color.Black,
                      System.Drawing.Color.White))

            ' Content is drawn relative to the sheet's location. Setting it to the page origin and
            ' applying it to the transform shifts all following drawing onto the page, and this is
            ' undone at the end.
            Location = PageContext.m_rectPage.Location

            PageContext.m_graphics.ResetTransform()
            ApplyLocationToGraphicsTransform(PageContext.m_graphics)

            'Sheet Title:
            If PageContext.m_iPageNum = 1 Then
                ' The title appears only on page number 1. Numbering starts from
                ' m_Print_iPageFrom, so a print beginning at a later page has no title. The next
                ' print Y moves past the name label's height.
                RenderNameAndHint(PageContext.m_graphics, EOffset.None)
                PageContext.MoveNextPrintY(c_lblName.Height)
            End If

            'ALL DO-PRINT:
            If Do_PrintPage(PageContext, m_Print_PrintingPos) Then
                'End of Printing
                m_Print_iNumCopies -= 1
                ' The copy count starts at 1. When Do_PrintPage reports the end, it drops to 0 and
                ' printing stops; a higher count rewinds and prints again.
                If m_Print_iNumCopies <= 0 Then
                    e.HasMorePages = False
                Else
                    e.HasMorePages = True
                    SetPrintToTop()
                End If
            Else
                'More pages... 
                m_Print_iPrintingPage += 1
                Dim HasMorePages As Boolean = True
                ' A ToPage of 0 means no upper limit. For example, with pages 2 to 3, the number
                ' becomes 4 after page 3, and 4 > 3 ends the job.
                If m_Print_iPageTo > 0 Then
                    HasMorePages = m_Print_iPrintingPage <= m_Print_iPageTo
                End If
                e.HasMorePages = HasMorePages
            End If

            ' Removes the location translation added before drawing.
            UnApplyLocationToGraphicsTransform(PageContext.m_graphics)
        End Sub

        ''' <summary>
        ''' Subclasses draw one page from PrintPos, advancing it, and return True when the content
        ''' is finished. False asks for another page.
        ''' </summary>
        Protected Overridable Function Do_PrintPage(ByVal PageContext As CPageContext, ByVal PrintPos As CPrintPos) As Boolean
            Do_PrintPage = False
        End Function

        ''' <summary>
        ''' Maps rS onto rD by appending three transforms: the source centre moves to the origin,
        ''' the result is scaled by the size ratio, and it moves to the destination centre. For
        ''' example, rS 0,0,200,100 to rD 0,0,100,50 gives translate(-100,-50), scale 0.5,
        ''' translate(50,25). rS needs a non-zero width and height.
        ''' </summary>
        Friend Sub TransformPage(ByVal rS As Rectangle, ByVal rD As Rectangle, ByVal g As Graphics)
            'Source:
            g.TranslateTransform(CInt(-(rS.Right + rS.Left) / 2), CInt(-(rS.Bottom + rS.Top) / 2), MatrixOrder.Append)

            g.ScaleTransform(rD.Width / rS.Width, rD.Height / rS.Height, MatrixOrder.Append)

            g.TranslateTransform(CInt((rD.Right + rD.Left) / 2), CInt((rD.Bottom + rD.Top) / 2), MatrixOrder.Append)
        End Sub

        ''' <summary>
        ''' If the first try lacks a read session, this opens one and checks the carrier is still
        ''' valid, since opening may invalidate it. It then retries and closes the session. A failed
        ''' close turns any result into Disconnected, and the final answer is converted to
        ''' EOpenResult.
        ''' </summary>
        Public Function SetViewAndUpdate_Val(ByVal v As CViewCarrier) As EOpenResult
            Dim tor As ETryOpenResult = SetViewAndUpdate_try(v)
            If tor = ETryOpenResult.NoReadableSession Then
                Dim id As Int32 = m_store.m_dbs.StartReadSessionNow
                tor = idSessionToTor(id)
                If tor = ETryOpenResult.OK Then
                    If v.p_bIsVallid Then
                        tor = SetViewAndUpdate_try(v)
                    Else
                        tor = ETryOpenResult.Invallid
                    End If
                    If Not m_store.m_dbs.EndReadSession_att(id) Then tor = ETryOpenResult.Disconnected
                End If
            End If
            Return TorToEor(tor)
        End Function

        ''' <summary>
        ''' Key used with the context when views are stored in and read from the registry.
        ''' </summary>
        Public Overridable ReadOnly Property p_ViewRegistryType() As CStore.EViewRegistryType
            Get
                Return CStore.EViewRegistryType.None
            End Get
        End Property

        ''' <summary>
        ''' Saves the current view with auto-recalc off. Event_Closing calls this when closing by
        ''' instruction.
        ''' </summary>
        Friend Sub UpdateViewInRegistry()
            Store.CStore.PutViewToRegistry(m_store, GetView(False), m_etContext, p_ViewRegistryType, "")
        End Sub

        ''' <summary>
        ''' A Nothing repository fails the assertion and is then ignored, so the previous repository
        ''' stays. Otherwise the subclass hook is notified.
        ''' </summary>
        Public Sub SetCmdManamgerReposotory(ByVal cmr As IXTETO.UI_Commands.CCmdManager_Repository) Implements IBrowsableSheetControl.SetCmdManamgerReposotory
            gAssert(cmr IsNot Nothing, "")
            If cmr Is Nothing Then Exit Sub
            m_CmdManager_Reposatory = cmr
            CmdManagerReposatoryChanged()
        End Sub

        ''' <summary>
        ''' Keeps the out-of-date warning right-aligned after a resize.
        ''' </summary>
        Protected Overrides Sub OnSizeChanged(ByVal e As System.EventArgs)
            MyBase.OnSizeChanged(e)
            SetFurniaturePosition()
        End Sub

        Friend Function IsView(ByVal sView As String) As Boolean
            Return False
        End Function

        ''' <summary>
        ''' Buttons are appended, so the call order sets the order on the toolbar.
        ''' </summary>
        Public Sub SetToolBarButton(ByVal tb As ToolBar,
                                    ByVal btn As ToolBarButton,
                                    ByVal ImgInd As Int32,
                                    ByVal sTT As String,
                                    ByVal tag As Object)

            btn.ImageIndex = ImgInd
            btn.ToolTipText = sTT
            btn.Tag = tag
            tb.Buttons.Add(btn)
        End Sub

        Protected Sub OnUnableToContinue(ByVal e As EventArgs)
            RaiseEvent Event_UnableToContinue(Me, e)
        End Sub

        Public ReadOnly Property GetControl() As Control Implements IBrowsableSheetControl.GetControl
            Get
                Return Me
            End Get
        End Property

        ''' <summary>
        ''' Applies the view stored in the registry for this context and registry type, if there is
        ''' one, and returns that result. With no stored view, it returns OK and the current view
        ''' stays. Commands are reviewed on OK only while the sheet is entered.
        ''' </summary>
        Friend Function Try_SetDefaultViewAndRecalculate(ByVal ua As CUpdateArgs) As ETryOpenResult

            Try_SetDefaultViewAndRecalculate = ETryOpenResult.OK

            Dim sView As String = ""
            Dim bViewSetFromRegistry As Boolean = False
            Dim vc As CViewCarrier = Store.CStore.GetViewFromRegistry(m_store, m_etContext, p_ViewRegistryType, "")
            If Not vc Is Nothing Then
                Try_SetDefaultViewAndRecalculate = SetView_try(vc, False)
                bViewSetFromRegistry = True
            End If
            If Try_SetDefaultViewAndRecalculate = ETryOpenResult.OK Then
                If Not bViewSetFromRegistry Then 'Get default inst view
                    Dim sPropName As String = "Tag_DefaultInstanceView"
                    Dim sPropId As String = m_etContext.GetStringFromTagString(sPropName, tags.CTagContainer.EIfNotag.ReturnEmpty)
                End If
                If Not bViewSetFromRegistry And sView = "" Then sView = "Simple"
            End If
            If Try_SetDefaultViewAndRecalculate = ETryOpenResult.OK Then
                If p_bIsEntered Then ReviewCmdEnablings("WSheet:Try_SetDefaultViewAndRecalculate")
            End If
        End Function

        ''' <summary>
        ''' Collects views into one collection, global display manager first and local second.
        ''' Either manager may be missing.
        ''' </summary>
        Private Function GetViews() As Collection
            GetViews = New Collection
            Dim dm As CDisplayManager

            dm = m_store.GetDisplayManager(m_etContext, EGlobality.Global)
            If dm IsNot Nothing Then dm.GetViews(GetViews)
            dm = m_store.GetDisplayManager(m_etContext, EGlobality.Local)
            If dm IsNot Nothing Then dm.GetViews(GetViews)
        End Function

        Friend ReadOnly Property p_idLowestObjDefIdUsedSoFar As Int64
            Get
                Return m_idLowestObjDefIdUsedSoFar
            End Get
        End Property
        ''' <summary>
        ''' Restores the object-definition id counter that a view carries, so new dynamic ids
        ''' continue below those already in use.
        ''' </summary>
        Protected Sub SetFromBaseView(ByVal v As CView)
            m_idLowestObjDefIdUsedSoFar = v.p_idLowestObjDefIdUsedSoFar
        End Sub

        ''' <summary>
        ''' Commands are reviewed only if the store reports the toggle went through.
        ''' </summary>
        Private Sub Cmd_AutoRecalculationToggle()
            If m_store.ToggleAutoRecalcStateWithoutRecalcAndRecalcIfSet_val = EOpenResult.OK Then
                ReviewCmdEnablings("Auto recalc mode toglled")
            End If
        End Sub

        ''' <summary>
        ''' Nothing runs unless the sheet can take focus. Only "ViewSheet" is handled, and every
        ''' command id under it reaches gStop; other ids are ignored.
        ''' </summary>
        Public Sub DoCommand_Val(ByVal sID As String,
                                 ByVal CmdId As Int32,
                                 ByVal context As Object) Implements ICmdHandler.DoCommand_Val
            If Not FocusOn(Me) Then Exit Sub
            Select Case sID
                Case "ViewSheet"
                    Select Case CType(CmdId, ECmds_View)
                        Case Else : gStop()
                    End Select
            End Select
        End Sub

        ''' <summary>
        ''' Follows the same read-session retry as SetViewAndUpdate_Val, with a fresh cycle id for
        ''' the retry. The function's own return variable receives the print sheet by reference, and
        ''' it is set to Nothing on any failure.
        ''' </summary>
        Public Function MakeDocumentForPrinting(ByVal pd As PrintDocument, ByVal iWidth As Int32) As Object Implements ISheetControl.MakeDocumentForPrinting
            Dim tor As ETryOpenResult

            Dim ua As New CUpdateArgs(p_db.GetUpdateCycleId(EWithRecalculation.Yes), EUpdateFlags.Update Or EUpdateFlags.RefreshDependentProps Or EUpdateFlags.ActivateSystemActivities, Nothing)

            tor = MakeDocumentForPrinting_try(pd, iWidth, MakeDocumentForPrinting, ua)
            If tor = ETryOpenResult.NoReadableSession Then
                Dim id As Int32 = m_store.m_dbs.StartReadSessionNow
                tor = idSessionToTor(id)
                If tor = ETryOpenResult.OK Then
                    If p_bIsVallid Then 'this test is needed since the start of a read session could trigger troubles with disconnected objects that could make the page invallid.
                        ua = New CUpdateArgs(p_db.GetUpdateCycleId(EWithRecalculation.Yes), EUpdateFlags.Update Or EUpdateFlags.RefreshDependentProps Or EUpdateFlags.ActivateSystemActivities, Nothing)
                        tor = MakeDocumentForPrinting_try(pd, iWidth, MakeDocumentForPrinting, ua)
                    Else
                        tor = ETryOpenResult.Invallid
                    End If
                    If Not m_store.m_dbs.EndReadSession_att(id) Then tor = ETryOpenResult.Disconnected
                End If
            End If

            If tor <> ETryOpenResult.OK Then
                MakeDocumentForPrinting = Nothing
            End If
        End Function

        Public Enum ECmdsForced
            Yes
            No
        End Enum
        ''' <summary>
        ''' Subclasses rebuild the context-menu commands here. Yes is passed while the sheet is
        ''' locally entered.
        ''' </summary>
        Public Overridable Sub DoReviewAndAddCmdsToContextMenuStrip(ByVal CmdsForced As ECmdsForced)

        End Sub
        Public Overridable ReadOnly Property p_bLocallyEntered As Boolean
            Get
                Return False
            End Get
        End Property
        ''' <summary>
        ''' Acts only while focus is in the sheet or its children; sReason does not affect what
        ''' happens.
        ''' </summary>
        Protected Sub ReviewCmdEnablings(ByVal sReason As String)
            If ContainsFocus Then
                Dim cf As ECmdsForced = ECmdsForced.No
                If p_bLocallyEntered Then cf = ECmdsForced.Yes
                DoReviewAndAddCmdsToContextMenuStrip(cf)
            End If
        End Sub

        ''' <summary>
        ''' False for a sheet built without a context, and for one whose context has become invalid.
        ''' </summary>
        Public Overridable Function p_bIsVallid() As Boolean Implements IBrowsableSheetControl.p_bIsVallid
            Return Not m_etContext Is Nothing AndAlso m_etContext.p_bIsVallid
        End Function

        ''' <summary>
        ''' Default host is Nothing. It is used as the print duplicate's root and for the display
        ''' address.
        ''' </summary>
        Friend Overridable ReadOnly Property p_eiidHost() As CEIID
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Places the warning at the top right of the furniture parent. m_iTopEdge is set to -1
        ''' only while the warning exists.
        ''' </summary>
        Friend Sub SetFurniaturePosition()
            If Not c_tbCalcOutOfDate Is Nothing Then
                m_iTopEdge = -1
                c_tbCalcOutOfDate.Left = c_FurniatureParent.Width - c_tbCalcOutOfDate.Width
                c_tbCalcOutOfDate.Top = 0
            End If
        End Sub

        ''' <summary>
        ''' Creates the warning box on first True and removes it on False. Reformat runs only when
        ''' the box was added or removed, so repeated calls with the same state do no layout.
        ''' Without a furniture parent, nothing happens.
        ''' </summary>
        Private Sub SetMissedRecalcWarning(ByVal bState As Boolean)
            Dim bReformat As Boolean = False
            If Not c_FurniatureParent Is Nothing Then
                If bState Then
                    If c_tbCalcOutOfDate Is Nothing Then
                        c_tbCalcOutOfDate = New CText
                        c_tbCalcOutOfDate.ForeColor = Color.FromArgb(255, 128, 128)
                        c_tbCalcOutOfDate.BorderStyle = BorderStyle.None
                        c_tbCalcOutOfDate.Font = New Drawing.Font(c_lblName.Font.FontFamily, 13.0!, FontStyle.Regular, GraphicsUnit.Pixel)
                        c_tbCalcOutOfDate.Text = "Warning. Calculations are out of Date!"
                        ' Sized before positioning, because SetFurniaturePosition aligns by the
                        ' box's width.
                        c_tbCalcOutOfDate.Size = c_tbCalcOutOfDate.PreferredSize
                        c_FurniatureParent.Controls.Add(c_tbCalcOutOfDate)
                        Me.SetFurniaturePosition()
                        bReformat = True
                    End If
                ElseIf Not c_tbCalcOutOfDate Is Nothing Then
                    c_FurniatureParent.Controls.Remove(c_tbCalcOutOfDate)
                    c_tbCalcOutOfDate = Nothing
                    bReformat = True
                End If
            End If
            If bReformat Then Reformat()
        End Sub

        'Overiddables__________________________________________________________
        Public Overridable ReadOnly Property p_imgSheetIcon As EUICalcImgs
            Get
                Return EUICalcImgs.Member
            End Get
        End Property

        Public Overridable ReadOnly Property p_bIsSheetHintVisble As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Width is set before Reformat because layout depends on it. Height is read afterwards, so
        ''' any preferred height computed for the new width is used. A FromPage of 0 means page 1; a
        ''' ToPage of 0 is kept as no limit. Assigning pd attaches the Handles routines to this
        ''' instance.
        ''' </summary>
        Private Sub SetUpForPrint(ByVal pd As PrintDocument, ByVal iWidth As Int32)
            m_Print_PrintDocument = pd
            SetAllMargins(0)
            Width = iWidth
            Reformat()
            Height = p_iPreferredHeight
            If pd.PrinterSettings.FromPage > 0 Then
                m_Print_iPageFrom = pd.PrinterSettings.FromPage
            Else
                m_Print_iPageFrom = 1
            End If
            m_Print_iPageTo = pd.PrinterSettings.ToPage
        End Sub

        ''' <summary>
        ''' MakeDocumentForPrinting_try asks the visible sheet for GetDetail and then gives the same
        ''' CPrePrintDetail to the duplicate with SetDetail. This carries on-screen state to the
        ''' print copy.
        ''' </summary>
        Protected Overridable Sub PrePrint(ByVal PrePrintCmd As EPrePrintCmd, ByVal PrePrintDetail As CPrePrintDetail)

        End Sub

        ''' <summary>
        ''' The view is captured from the visible sheet before the duplicate exists. The duplicate
        ''' then gets the same root host, the label and hint with the name shown, that view and an
        ''' update, each only after the previous step succeeds. Set-up and pre-print run last.
        ''' </summary>
        Public Function MakeDocumentForPrinting_try(ByVal pd As PrintDocument, ByVal iWidth As Int32, ByRef objectPrintRet As Object, ByVal ua As CUpdateArgs) As ETryOpenResult
            Dim vc As CViewCarrier = GetView(False)
            ' The measurement graphics go into the global before the duplicate is made, since its
            ' grids take them when they are parented. Mono lacks
            ' PrinterSettings.CreateMeasurementGraphics, so a bitmap's serve.
            g_graphicsPrintMeasurement = Graphics.FromImage(New Bitmap(1, 1))
            Dim shtPrint As WSheet = MakeDuplicateForPrinting()
            MakeDocumentForPrinting_try = shtPrint.SetRoot__try(p_eiidHost, New CUpdateArgs(p_db.GetUpdateCycleId(EWithRecalculation.Yes), EUpdateFlags.Update Or EUpdateFlags.RefreshDependentProps Or EUpdateFlags.ActivateSystemActivities, Nothing))
            If MakeDocumentForPrinting_try = ETryOpenResult.OK Then
                shtPrint.SetNameAndHint(p_sLabel, p_Hint)
                shtPrint.p_IsNameVisible = True
                MakeDocumentForPrinting_try = shtPrint.SetView_try(vc, False)
            End If
            If MakeDocumentForPrinting_try = ETryOpenResult.OK Then
                MakeDocumentForPrinting_try = shtPrint.Update_try(New CUpdateArgs(p_db.GetUpdateCycleId(EWithRecalculation.Yes), EUpdateFlags.Update Or EUpdateFlags.RefreshDependentProps Or EUpdateFlags.ActivateSystemActivities, Nothing))
            End If
            If MakeDocumentForPrinting_try = ETryOpenResult.OK Then
                Dim ppd As New CPrePrintDetail
                shtPrint.SetUpForPrint(pd, iWidth)
                PrePrint(EPrePrintCmd.GetDetail, ppd)
                shtPrint.PrePrint(EPrePrintCmd.SetDetail, ppd)
                objectPrintRet = shtPrint
            End If
        End Function

        ''' <summary>
        ''' Changes v in place and returns the same instance; Nothing passes through.
        ''' </summary>
        Friend Shared Function AddSubClassBits(ByVal v As CView, ByVal bAutoRecalc As Boolean, ByVal idLowestObjDefIdUsedSoFar As Int64) As CView
            If v IsNot Nothing Then
                v.p_bAutoRecalculate = bAutoRecalc
                v.p_idLowestObjDefIdUsedSoFar = idLowestObjDefIdUsedSoFar
            End If
            Return v
        End Function

        ''' <summary>
        ''' Wraps the stamped view in a carrier with an empty name; Nothing stays Nothing.
        ''' </summary>
        Friend Shared Function AddSubClassBitsToView(ByVal v As CView, ByVal bAutoRecalc As Boolean, ByVal idLowestObjDefIdUsedSoFar As Int64) As CViewCarrier
            If v IsNot Nothing Then
                AddSubClassBits(v, bAutoRecalc, idLowestObjDefIdUsedSoFar)
                Return v.MakeViewCarrier("")
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Stamps the store's current auto-recalc mode, while GetView stamps whatever flag the
        ''' caller passes.
        ''' </summary>
        Public Function GetUnCarriedView() As CView
            Dim v As CView = DoGetView()
            If v IsNot Nothing Then
                Return AddSubClassBits(v, m_store.p_bAutoRecalcMode, m_idLowestObjDefIdUsedSoFar)
            End If
            Return Nothing
        End Function

        Public Function GetView(ByVal bAutoRecalcualte As Boolean) As CViewCarrier
            Dim v As CView = DoGetView()
            If v IsNot Nothing Then
                Return AddSubClassBitsToView(v, bAutoRecalcualte, m_idLowestObjDefIdUsedSoFar)
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' With a Location offset, the translation wraps both the name and hint and DoRender, and
        ''' the appended negative translation cancels it afterwards.
        ''' </summary>
        Friend Overrides Sub Rennder(ByVal g As Graphics, ByVal offset As EOffset)
            MyBase.Rennder(g, offset)
            If offset = EOffset.Location Then g.TranslateTransform(Location.X, Location.Y, MatrixOrder.Append)
            RenderNameAndHint(g, EOffset.None)
            DoRender(g, EOffset.Location)
            If offset = EOffset.Location Then g.TranslateTransform(-Location.X, -Location.Y, MatrixOrder.Append)
        End Sub

        Public Overridable Sub DoRender(ByVal g As Graphics, ByVal offset As EOffset)

        End Sub

        ''' <summary>
        ''' The carrier is recorded even if setting fails. bAutoRecalc receives the view's flag, and
        ''' callers that pass a literal discard it. The id counter is restored only on OK.
        ''' </summary>
        Public Function SetView_try(ByVal vc As CViewCarrier, ByRef bAutoRecalc As Boolean) As ETryOpenResult
            m_LastViewSet = vc
            SetView_try = ETryOpenResult.OK
            Dim v As CView = MakeView(vc)
            If v IsNot Nothing Then
                bAutoRecalc = v.p_bAutoRecalculate
                SetView_try = DoSetView_try(v)
                If SetView_try = ETryOpenResult.OK Then SetFromBaseView(v)
            End If
        End Function

        Protected Overridable Function DoSetView_try(ByVal v As CView) As ETryOpenResult
            Return ETryOpenResult.OK
        End Function

        ''' <summary>
        ''' Handlers report through ev.m_eor, which is read after all handlers have run. With no
        ''' handlers, the incoming value comes back.
        ''' </summary>
        Protected Function OnCalculationInvalidated_val(ByVal ev As CEventArgs_val) As EOpenResult
            RaiseEvent Event_CalculationInvalidated(Me, ev)
            Return ev.m_eor
        End Function

        Friend Overridable Sub CmdManagerReposatoryChanged()

        End Sub

        ''' <summary>
        ''' A sheet without a context opens with OK and does nothing. Otherwise the default view is
        ''' applied, and commands are reviewed if it succeeds.
        ''' </summary>
        Public Overridable Function Event_Try_Opening() As ETryOpenResult Implements ISheetControl.Event_Try_Opening
            Event_Try_Opening = ETryOpenResult.OK
            If m_etContext IsNot Nothing Then
                gAssert(m_CmdManager_Reposatory IsNot Nothing, "")
                If p_DisplayStyle = EDisplayStyle.Screen Then
                    Dim zViews As Collection = GetViews()
                End If
                Event_Try_Opening = Try_SetDefaultViewAndRecalculate(New CUpdateArgs(-p_db.GetUpdateCycleId(EWithRecalculation.Yes), EUpdateFlags.none, Nothing))
                If Event_Try_Opening = ETryOpenResult.OK Then ReviewCmdEnablings("Sheet Opening")
            End If
        End Function

        ''' <summary>
        ''' Fallback for object definitions the store does not know. The base version finds none.
        ''' </summary>
        Protected Overridable Function DoGetObjDef(ByVal idObjDef As Int64) As IObjDef
            Return Nothing
        End Function
        Protected Overridable Function DoGetObjDef(ByVal sObjDef As String) As IObjDef
            Return Nothing
        End Function

        ''' <summary>
        ''' Requires m_etContext to be set, since it is dereferenced without a check.
        ''' </summary>
        Public Overridable Sub Test_Validate(ByVal ua As CUpdateArgs) Implements IUpdateBubbleConsumer.Test_Validate
            gAssert(m_etContext.p_bIsVallid, "")
        End Sub

        ''' <summary>
        ''' An invalid sheet returns Invallid and changes nothing. Otherwise the warning is shown
        ''' when ua asks for no recalculation and cleared when it does, and then the name, hint and
        ''' icon are refreshed.
        ''' </summary>
        Public Overridable Function Update_try(ByVal ua As CUpdateArgs) As ETryOpenResult Implements IUpdateBubbleConsumer.Update_try
            Update_try = ETryOpenResult.OK
            If Not p_bIsVallid() Then Update_try = ETryOpenResult.Invallid
            If Update_try = ETryOpenResult.OK Then
                SetMissedRecalcWarning(Not ua.p_bRecalc)
                ResetNameAndHint()
                SetIconIndex(p_imgSheetIcon)
            End If
        End Function

        Public ReadOnly Property p_sDisplayAddress As String Implements IBrowsableSheetControl.p_sDisplayAddress
            Get
                Return EiidToEiidAddress(p_eiidHost)
            End Get
        End Property

        ''' <summary>
        ''' Only an instructed close saves the view to the registry; closing is never refused.
        ''' </summary>
        Public Overridable Function Event_Closing(ByVal ReasonForClosure As EReasonForClosure) As Boolean Implements ISheetControl.Event_Closing
            If ReasonForClosure = EReasonForClosure.Instruction Then UpdateViewInRegistry()
            Return True
        End Function

        Public Sub Event_MissedRecalc() Implements ISheetControl.Event_MissedRecalc
            SetMissedRecalcWarning(True)
        End Sub

        Public Overridable Sub MarkNonGarbage(ByVal idGarbageCollectionCycle As CUpdateArgs) Implements ISheetControl.MarkNonGarbage

        End Sub

        ''' <summary>
        ''' Nothing until the full constructor sets it. With Nothing, SetMissedRecalcWarning cannot
        ''' show the warning.
        ''' </summary>
        Private c_FurniatureParent As Control = Nothing
        ''' <summary>
        ''' Exists only while the out-of-date warning is shown. MakeCheckState and
        ''' SetFurniaturePosition test it for Nothing.
        ''' </summary>
        Private c_tbCalcOutOfDate As CText
        ''' <summary>
        ''' SetUpForPrint reads this as the print sheet's height.
        ''' </summary>
        Protected m_iPreferredHeight As Int32
        Private m_ViewType As EViewType

        'Locals for printing:
        Private m_Print_iPageFrom As Int32 = 0
        ''' <summary>
        ''' Zero means no last page; the value is set from PrinterSettings.ToPage.
        ''' </summary>
        Private m_Print_iPageTo As Int32 = 0
        ''' <summary>
        ''' Page number being printed. It starts at m_Print_iPageFrom and rises after each page that
        ''' is not the last.
        ''' </summary>
        Private m_Print_iPrintingPage As Int32
        Private m_Print_iNumCopies As Int32 = 1
        ''' <summary>
        ''' WithEvents, so the BeginPrint, EndPrint and PrintPage handlers follow whichever document
        ''' is assigned.
        ''' </summary>
        Protected WithEvents m_Print_PrintDocument As PrintDocument
        ''' <summary>
        ''' Carries Do_PrintPage's progress from one page to the next. SetPrintToTop replaces it.
        ''' </summary>
        Private m_Print_PrintingPos As CPrintPos

        ''' <summary>
        ''' Last carrier passed to SetView_try, whether or not setting it succeeded.
        ''' </summary>
        Friend m_LastViewSet As CViewCarrier
        ''' <summary>
        ''' Starts at -10000 unless the constructor or a view sets it, and only moves down as groups
        ''' are handed out.
        ''' </summary>
        Protected m_idLowestObjDefIdUsedSoFar As Int64 = -10000
        Private m_Garbage_MarkIncrement As Int32
        Friend m_etContext As CElementType
        ''' <summary>
        ''' Asserted present when a sheet with a context opens; set through
        ''' SetCmdManamgerReposotory.
        ''' </summary>
        Protected m_CmdManager_Reposatory As CCmdManager_Repository
        Public Event Event_UnableToContinue As EventType_NoArgs Implements ISheetControl.Event_UnableToContinue
        Public Event Event_CalculationInvalidated As EventType_CalculationInvalidated Implements ISheetControl.Event_CalculationInvalidated
        Public Event Event_SelectionChanged As EventType_NoArgs Implements IBrowsableSheetControl.Event_SelectionChanged
        Public Event Event_SavableViewChange As EventType_NoArgs Implements IBrowsableSheetControl.Event_SavableViewChange
        ''' <summary>
        ''' Lets subclasses announce a view change worth saving.
        ''' </summary>
        Protected Sub RaiseSavableViewChange()
            RaiseEvent Event_SavableViewChange(Me, New EventArgs())
        End Sub
        Private m_bAnyFurniatureSelected As Boolean = False

        Public Class CRenderPage
        End Class

    End Class

End Namespace
