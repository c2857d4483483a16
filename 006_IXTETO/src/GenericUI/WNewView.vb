' Builds a small panel for naming a new view, with a name text box, a checkbox that makes the view
' global and a checkbox for auto-recalculation, each checkbox paired with a help button. The
' constructor creates and adds the controls, and it disables the global option when the store
' refuses global-view write permission. Reformat then lays the controls out row by row from the
' panel's running left and top edges. Callers read and set the choices through the properties,
' which translate control state: the name is trimmed and the global checkbox maps to EGlobality.
Option Strict On
Option Explicit On
Imports IXTETO.general
Imports IXTETO.UI_General
Imports System.Drawing
Imports IXTETO.Store
Imports IXTETO.UI_Page
Imports IXTETO.UI_Help
Imports IXTETO.UI_User
Imports IXTETO.Reports
Namespace GenericUI
Friend Class WNewView
    Inherits CNamed
    Private c_lblViewName As New CLabel
    Private c_tbViewName As New CTextBox(BorderStyle.None)
    Private c_cbGlobal As New CCheckBox
    Private m_zMarkers As New Collection
    Private c_cbAutoRecalculate As New CCheckBox
    Private c_hlpbtnGlobal As CHelpBtn
    Private c_hlpbtnAutorecalc As CHelpBtn
    ''' <summary>
    ''' Each child gets a window name built by appending a fixed suffix to the panel's name, so the
    ''' child names stay unique under the panel and change when the panel is renamed.
    ''' </summary>
    Public Overrides Sub SetWinName(ByVal sWinName As String)
        MyBase.SetWinName(sWinName)
        Me.c_lblViewName.SetWinName(sWinName & ".label")
        Me.c_tbViewName.SetWinName(sWinName & ".tbViewName")
        Me.c_cbGlobal.SetWinName(sWinName & ".cbGlobal")
        Me.c_cbAutoRecalculate.SetWinName(sWinName & ".AutoReclaculate")
    End Sub
    ''' <summary>
    ''' Mirrors SetWinName, so the same child controls lose their names together with the panel.
    ''' </summary>
    Public Overrides Sub ClearWinName()
        MyBase.ClearWinName()
        Me.c_lblViewName.ClearWinName()
        Me.c_tbViewName.ClearWinName()
        Me.c_cbGlobal.ClearWinName()
        Me.c_cbAutoRecalculate.ClearWinName()
    End Sub
    Public Sub New(ByVal store As CStore, ByVal zMarkers As Collection)
        MyBase.new(store, 1.0, FontStyle.Regular)
        m_zMarkers = zMarkers
        With c_lblViewName
            .Text = "View Name"
        End With
        With c_cbGlobal
            .Text = "Global - (The view is available to everyone who uses the database.)"
        End With
        With Me.c_cbAutoRecalculate
            .Text = "Auto-recalculation - calculations in the view update automatically as needed."
        End With
        With c_lblViewName
            .AutoSize = True
        End With
        Me.Controls.Add(c_lblViewName)
        Me.Controls.Add(c_tbViewName)
        Me.Controls.Add(c_cbGlobal)
        Me.Controls.Add(c_cbAutoRecalculate)
        c_hlpbtnGlobal = New CHelpBtn(store, modHelp.k_linkdesc_ViewDlg_Global)
        c_hlpbtnAutorecalc = New CHelpBtn(store, modHelp.k_linkdesc_ViewDlg_Autorecalc)
        Me.Controls.Add(c_hlpbtnGlobal)
        Me.Controls.Add(c_hlpbtnAutorecalc)
        Me.Size = New Size(400, 200)
        ' The permission check runs without reviewing with the user. Without GlobalViews rights
        ' the checkbox is greyed out, but p_Globality can still set its checked state in code.
        If Not store.AffirmWritePermissions(EUserPermissions.GlobalViews, CStore.EReviewWithUser.No) Then
            Me.c_cbGlobal.Enabled = False
        End If
    End Sub
    Public Sub FocusOnTheNameTextBox()
        modGeneral.FocusOn(Me.c_tbViewName)
    End Sub
    Friend Overrides Sub Reformat()
        ' kdyVert is the gap between rows, and it is also reused as the horizontal gap between the
        ' label and the text box.
        Const kdyVert As Int32 = 3
        ReformatHintAndNameToTop()
        c_lblViewName.Location = New Point(p_LeftEdge, p_TopEdge)
        c_tbViewName.Location = New Point(c_lblViewName.Right + kdyVert, p_TopEdge)
        c_tbViewName.Width = 150
        ' Advances the running top edge so the checkbox row starts 3 pixels below the text box.
        Me.SetTopEdge(Me.c_tbViewName.Bottom + kdyVert)
        c_cbGlobal.Location = New Point(p_LeftEdge, p_TopEdge)
        c_cbGlobal.Size = New Size(370, 20)
        ' Help buttons sit 20 pixels in from the panel's right edge and 1 pixel below the top of
        ' their checkbox, so their position depends on Me.Width at the moment Reformat runs.
        c_hlpbtnGlobal.Location = New Point(Me.Width - 20, c_cbGlobal.Top + 1)
        Me.SetTopEdge(Me.btm(c_cbGlobal) + kdyVert)
        Me.c_cbAutoRecalculate.Location = New Point(Me.p_LeftEdge, p_TopEdge)

        c_cbAutoRecalculate.Size = New Size(400, 20)
        c_hlpbtnAutorecalc.Location = New Point(Me.Width - 20, c_cbAutoRecalculate.Top + 1)

    End Sub
    Public Property p_sViewName() As String
        Get
            ' The getter trims, so a name made only of spaces reads back as an empty string. The
            ' setter stores the value untrimmed.
            Return Me.c_tbViewName.Text.Trim
        End Get
        Set(ByVal Value As String)
            Me.c_tbViewName.Text = Value
        End Set
    End Property
    Public Property p_bAutoRecalc() As Boolean
        Get
            Return Me.c_cbAutoRecalculate.p_checked
        End Get
        Set(ByVal Value As Boolean)
            Me.c_cbAutoRecalculate.p_checked = Value
        End Set
    End Property

    ''' <summary>
    ''' A checked box reads as Global and an unchecked one as Local. Setting any value other than
    ''' Global unchecks the box.
    ''' </summary>
    Public Property p_Globality() As EGlobality
        Get
            If Me.c_cbGlobal.Checked Then
                Return EGlobality.Global
            Else
                Return EGlobality.Local
            End If
        End Get
        Set(ByVal Value As EGlobality)
            Me.c_cbGlobal.Checked = (Value = EGlobality.Global)
        End Set
    End Property
    Public Sub DisableGlobalitySelection()
        Me.c_cbGlobal.Enabled = False
    End Sub
End Class
End Namespace
