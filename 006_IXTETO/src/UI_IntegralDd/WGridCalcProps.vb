Imports IXTETO.calc
Imports IXTETO.general
Imports IXTETO.UI_Sparse

Namespace UI_IntegralDd
''' <summary>
''' Edits the three expressions of a calculated grid: the list across the top, the list down the
''' side and the calculation of each cell. The cell expression is read against the grid cell, whose
''' "col" and "row" are items of the two lists.
''' </summary>
Friend Class WGridCalcProps
    Inherits IXTETO.UI_Page.CMargined

    ''' <summary>
    ''' Raised when the cell expression changes, and also when either list changes, because a list
    ''' change gives "col" or "row" a new type. A handler can then call GetCellDataType for the
    ''' current result.
    ''' </summary>
    Public Event Event_CellTypeChanged As EventType_NoArgs

    Private m_store As Store.CStore
    Private m_env As IEnv
    Private m_odContext As IObjDef
    ''' <summary>
    ''' Wraps m_env for the cell editor only. Its m_odCell is replaced each time ReviewCellContext
    ''' runs.
    ''' </summary>
    Private m_envCell As CCellEnv

    Private c_lblX As New System.Windows.Forms.Label
    Private c_lblY As New System.Windows.Forms.Label
    Private c_lblCell As New System.Windows.Forms.Label
    Private WithEvents c_TermX As UI_calc.WDualExpEditor
    Private WithEvents c_TermY As UI_calc.WDualExpEditor
    Private WithEvents c_TermCell As UI_calc.WDualExpEditor

    Public Sub New(ByVal store As Store.CStore, ByVal env As IEnv, ByVal odContext As IObjDef)
        MyBase.New()
        m_store = store
        m_env = env
        m_odContext = odContext
        m_envCell = New CCellEnv(env)
        c_TermX = New UI_calc.WDualExpEditor(store, env, odContext, BorderStyle.FixedSingle)
        c_TermY = New UI_calc.WDualExpEditor(store, env, odContext, BorderStyle.FixedSingle)
        ' The cell editor has no context object at first. It gets one only when ReviewCellContext
        ' runs, which Initialize and SetSparseDesc_Calc both do, so Initialize must be called
        ' after construction.
        c_TermCell = New UI_calc.WDualExpEditor(store, m_envCell, Nothing, BorderStyle.FixedSingle)
    End Sub

    ''' <summary>
    ''' Lays the three editors out one below the other, each under its label.
    ''' </summary>
    Public Sub Initialize()
        ' Running top, passed ByRef into each AddEditor call. Each call moves it past that editor
        ' plus a 4 px gap, so at the end it holds the total height.
        Dim iTop As Integer = 0
        AddEditor(c_lblX, "Columns (list across the top)", c_TermX, iTop)
        AddEditor(c_lblY, "Rows (list down the side)", c_TermY, iTop)
        AddEditor(c_lblCell, "Cell calculation (use 'col' and 'row')", c_TermCell, iTop)
        Size = New System.Drawing.Size(c_TermCell.Width, iTop)
        ' The cell editor gets its grid-cell context here, once all three editors are in place.
        ReviewCellContext()
    End Sub

    Private Sub AddEditor(ByVal lbl As System.Windows.Forms.Label, ByVal sText As String, ByVal ed As UI_calc.WDualExpEditor, ByRef iTop As Integer)
        lbl.Text = sText
        lbl.Location = New System.Drawing.Point(0, iTop)
        ' The label is as wide as its editor and one font line plus 4 px tall. For example, with a
        ' 13 px font and iTop 0, the label spans 0 to 17 and the editor starts at 17.
        lbl.Size = New System.Drawing.Size(ed.Width, Font.Height + 4)
        ed.Location = New System.Drawing.Point(0, lbl.Bottom)
        ' Continuing the example, an editor 100 px tall ends at 117, so the next label starts at
        ' 121.
        iTop = ed.Bottom + 4
        Controls.Add(lbl)
        Controls.Add(ed)
    End Sub

    Public Sub SetSparseDesc_Calc(ByVal sdc As CSparseDesc_Calc)
        ' A Nothing description leaves all three editors as they are.
        If sdc Is Nothing Then Return
        ' GetListTerm returns Nothing for any list that is not term based, so that editor is
        ' cleared.
        c_TermX.SetTermAndFormatWithoutRecalc(GetListTerm(sdc.m_listX), "")
        c_TermY.SetTermAndFormatWithoutRecalc(GetListTerm(sdc.m_listY), "")
        ' The lists are loaded first and the context is rebuilt before the cell term is set. This
        ' way the cell term is read against the new "col" and "row" types, not the ones left over
        ' from earlier lists.
        ReviewCellContext()
        c_TermCell.SetTermAndFormatWithoutRecalc(sdc.m_termCell, "")
    End Sub

    ''' <summary>
    ''' A new description on every call; a list or cell left empty stays Nothing.
    ''' </summary>
    Public Function GetSparseDescCalcWithoutFormat() As CSparseDesc_Calc
        Dim sdc As New CSparseDesc_Calc
        ' Each list is wrapped against the page's context object. An empty editor leaves its list
        ' as Nothing.
        If c_TermX.p_term IsNot Nothing Then sdc.m_listX = New UI_Table.CListDef_Term(m_odContext, c_TermX.p_term, False)
        If c_TermY.p_term IsNot Nothing Then sdc.m_listY = New UI_Table.CListDef_Term(m_odContext, c_TermY.p_term, False)
        ' The cell term is copied as it stands, Nothing included.
        sdc.m_termCell = c_TermCell.p_term
        Return sdc
    End Function

    ''' <summary>
    ''' Nothing while there is no cell calculation or its type cannot be worked out.
    ''' </summary>
    Public Function GetCellDataType() As CDataType
        If c_TermCell.p_term Is Nothing Then Return Nothing
        ' The grid-cell id is passed as the context type. While this editor's term is evaluated,
        ' m_envCell resolves that id to the current m_odCell.
        Return c_TermCell.p_term.GetReturnType(New CDataType(EDataType.Obj, k_uidCalcGridContext), "")
    End Function

    Private Function GetListTerm(ByVal ld As UI_Table.CListDef) As CTerm
        ' Any other kind of list definition, or Nothing, yields Nothing.
        If TypeOf ld Is UI_Table.CListDef_Term Then Return CType(ld, UI_Table.CListDef_Term).p_termList
        Return Nothing
    End Function

    ''' <summary>
    ''' The grid cell takes its "col" and "row" types from the two lists as they now stand.
    ''' </summary>
    Private Sub ReviewCellContext()
        ' Reads the lists back from the editors, so the context follows unsaved edits rather than
        ' the last description loaded.
        Dim sdc As CSparseDesc_Calc = GetSparseDescCalcWithoutFormat()
        Dim odX As IObjDef = Nothing
        Dim odY As IObjDef = Nothing
        ' A missing list gives Nothing for that axis, and the grid-cell definition is built with
        ' that Nothing.
        If sdc.m_listX IsNot Nothing Then odX = sdc.m_listX.GetListObjTypeWithCheck(m_env)
        If sdc.m_listY IsNot Nothing Then odY = sdc.m_listY.GetListObjTypeWithCheck(m_env)
        ' A fresh definition is built each time. It is stored in the environment for id lookups
        ' and is also set as the editor's own context on the next line.
        m_envCell.m_odCell = New CCalcGridContextObjDef(m_store, m_env, odX, odY)
        c_TermCell.p_odContext = m_envCell.m_odCell
    End Sub

    ''' <summary>
    ''' A list change alters the "col" or "row" type, so the context is rebuilt before listeners are
    ''' told. A handler that calls GetCellDataType then sees the new types.
    ''' </summary>
    Private Sub c_TermXY_Event_CalculationInvalidated1(ByVal sender As Object, ByVal ev As CEventArgs_val) Handles c_TermX.Event_CalculationInvalidated1, c_TermY.Event_CalculationInvalidated1
        ReviewCellContext()
        RaiseEvent Event_CellTypeChanged(Me, New System.EventArgs())
    End Sub

    ''' <summary>
    ''' A cell change leaves the lists alone, so only the notification is needed.
    ''' </summary>
    Private Sub c_TermCell_Event_CalculationInvalidated1(ByVal sender As Object, ByVal ev As CEventArgs_val) Handles c_TermCell.Event_CalculationInvalidated1
        RaiseEvent Event_CellTypeChanged(Me, New System.EventArgs())
    End Sub

    ''' <summary>
    ''' The page's environment, with the grid cell added under its fixed id.
    ''' </summary>
    Private Class CCellEnv
        Implements IEnv
        ''' <summary>
        ''' Every call except the grid-cell id lookup is passed on to this environment.
        ''' </summary>
        Private m_env As IEnv
        Friend m_odCell As IObjDef

        Public Sub New(ByVal env As IEnv)
            m_env = env
        End Sub

        Public Function GetObjDef(ByVal id As Long, Optional ByVal Ghost As EGhost = EGhost.No) As IObjDef Implements IEnv.GetObjDef
            ' Only this id is intercepted, and the Ghost argument is ignored for it. The name
            ' overload below passes the name straight through, so the grid cell cannot be found by
            ' name.
            If id = k_uidCalcGridContext Then Return m_odCell
            Return m_env.GetObjDef(id, Ghost)
        End Function
        Public Function GetObjDef(ByVal sName As String) As IObjDef Implements IEnv.GetObjDef
            Return m_env.GetObjDef(sName)
        End Function
        Public Function p_EnumType(ByVal uid As Long) As CEnumTypeDefId Implements IEnv.p_EnumType
            Return m_env.p_EnumType(uid)
        End Function
        Public Function p_EnumType(ByVal sName As String) As CEnumTypeDefId Implements IEnv.p_EnumType
            Return m_env.p_EnumType(sName)
        End Function
        ''' <summary>
        ''' This method and every member below forward to the wrapped environment unchanged.
        ''' </summary>
        Public Function BrGetValue(ByVal br As System.IO.BinaryReader) As Object Implements IEnv.BrGetValue
            Return m_env.BrGetValue(br)
        End Function
        Public Sub BwPutValue(ByVal bw As System.IO.BinaryWriter, ByVal value As Object) Implements IEnv.BwPutValue
            m_env.BwPutValue(bw, value)
        End Sub
        Public Function GetNextFreeDinamicObjDefIdGroup(Optional ByVal iGroupSize As Integer = 1) As Long Implements IEnv.GetNextFreeDinamicObjDefIdGroup
            Return m_env.GetNextFreeDinamicObjDefIdGroup(iGroupSize)
        End Function
        Public Function p_zEnvProps() As Collection Implements IEnv.p_zEnvProps
            Return m_env.p_zEnvProps
        End Function
        Public Function GetGetEnvValue_try(ByVal ua As CUpdateArgs, ByVal pid As Integer, ByRef result As Object) As ETryOpenResult Implements IEnv.GetGetEnvValue_try
            Return m_env.GetGetEnvValue_try(ua, pid, result)
        End Function
        Public Function GetEnvProp(ByVal pidEnvProp As Integer) As IPropDef Implements IEnv.GetEnvProp
            Return m_env.GetEnvProp(pidEnvProp)
        End Function
        Public Function GetEnvProp(ByVal sEnvProp As String) As IPropDef Implements IEnv.GetEnvProp
            Return m_env.GetEnvProp(sEnvProp)
        End Function
        Public Function IsReservedWord(ByVal sLabel As String) As Boolean Implements IEnv.IsReservedWord
            Return m_env.IsReservedWord(sLabel)
        End Function
        Public Function p_EnumTypes() As Collection Implements IEnv.p_EnumTypes
            Return m_env.p_EnumTypes
        End Function
        Public Function GetInstance_try_tr(ByVal uidObjDef As Long, ByVal idInstance As Long, ByRef objRet As IObj) As ETryOpenResult Implements IEnv.GetInstance_try_tr
            Return m_env.GetInstance_try_tr(uidObjDef, idInstance, objRet)
        End Function
        Public Function GetRefAddressFromEnumKey_try_tr(ByVal sObjDef As String, ByVal sKey As String, ByRef sRefAddress As String) As ETryOpenResult Implements IEnv.GetRefAddressFromEnumKey_try_tr
            Return m_env.GetRefAddressFromEnumKey_try_tr(sObjDef, sKey, sRefAddress)
        End Function
        Public Function GetEnumRefFromEnumKey_try_tr(ByVal sObjDef As String, ByVal sKey As String, ByRef idOriginal As Integer, ByRef sidDbOriginal As String) As ETryOpenResult Implements IEnv.GetEnumRefFromEnumKey_try_tr
            Return m_env.GetEnumRefFromEnumKey_try_tr(sObjDef, sKey, idOriginal, sidDbOriginal)
        End Function
        Public Function QueryUserForObjectRefAddress(ByVal formModalParent As System.Windows.Forms.Form) As String Implements IEnv.QueryUserForObjectRefAddress
            Return m_env.QueryUserForObjectRefAddress(formModalParent)
        End Function
        Public Function GetEnumRef(ByVal uidObjDef As Long, ByVal idOriginal As Integer, ByVal sidOriginalDb As String) As IObj Implements IEnv.GetEnumRef
            Return m_env.GetEnumRef(uidObjDef, idOriginal, sidOriginalDb)
        End Function
    End Class
End Class
End Namespace
