' Builds a test form that puts a CComboBox, holding plain integers mixed with two popup items,
' next to a custom control whose button opens a WDropDown window. CDtExpected checks a produced
' value against an optional expected value, choosing the comparison from a data type, and asserts
' the outcome. CTestItem meets the IPopupItem contract with the extender style and a nested list
' that again contains CTestItem instances, so each level can be opened further. CTestProp only
' stores a value.
Imports IXTETO.general
Imports IXTETO.UI_General
Imports IXTETO.UI_Format
Imports IXTETO.calc

Imports System.Windows.Forms
Namespace test
Public Class WTest_AltedorCombo

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    Private Sub WTest_AltedorCombo_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim c_combo As CComboBox = New CComboBox
        Me.Controls.Add(c_combo)
        ' The DropDown style lets the user type free text as well as pick one of the items.
        c_combo.DropDownStyle = ComboBoxStyle.DropDown
        Dim i As Integer = 1
        Do While i <= 3
            c_combo.Items.Add(i)
            i += 1
        Loop
        ' The two popup items sit between 3 and 4, so the list reads 1, 2, 3, TestItem, TestItem,
        ' 4, 5, 6, 7, which is nine items in all.
        c_combo.Items.Add(New CTestItem)
        c_combo.Items.Add(New CTestItem)
        i = 4
        Do While i <= 7
            c_combo.Items.Add(i)
            i += 1
        Loop
        c_combo.Left = 50
        c_combo.Top = 50
        c_combo.Width = 150

        ' The custom control is placed below the combo, and its green background makes its bounds
        ' visible.
        Dim ctest As New CTestC
        ctest.Left = 50
        ctest.Top = 100
        ctest.Width = 200
        ctest.Height = 200
        ctest.BackColor = Drawing.Color.Green
        Me.Controls.Add(ctest)

    End Sub

End Class

Friend Class CTestProp
    Private m_valueResolve As Object

    Public Sub SetResolutionValue(ByVal value As Object)
        m_valueResolve = value
    End Sub
End Class

Friend Class CDtExpected
    Friend m_dt As EDataType
    Friend m_bExpectedValue As Boolean = False
    Friend m_ExpectedValue As Object
    Friend m_bParseOK As Boolean = True

    Public Sub New(ByVal dtExpected As EDataType)
        m_dt = dtExpected
    End Sub

    ''' <summary>
    ''' Sets the flag that makes IsExpectedValueOk compare at all; the one-argument constructor
    ''' leaves it False.
    ''' </summary>
    Public Sub New(ByVal dtExpected As EDataType, ByVal ExpectedValue As Object)
        Me.New(dtExpected)
        m_bExpectedValue = True
        m_ExpectedValue = ExpectedValue
    End Sub
    ''' <summary>
    ''' Returns True without checking when no expected value was given. Otherwise it picks a
    ''' comparison from m_dt and passes the result to gAssert before returning it. Types with no
    ''' listed case reach gStop and leave b False.
    ''' </summary>
    Friend Function IsExpectedValueOk(ByVal env As IEnv, ByVal value As Object) As Boolean
        If m_bExpectedValue = False Then Return True
        Dim b As Boolean = False
        Select Case m_dt
            'REFERENCE***************************************************************************************************88
            Case EDataType.AggReference, EDataType.CompRefSolo, EDataType.Obj
                ' Reference kinds compare by identity, so an equal but distinct object fails.
                b = (m_ExpectedValue Is value)

            Case EDataType.Any
                ' For Any the expected value is ignored and only Nothing passes.
                b = (value Is Nothing)

            Case EDataType.Bool
                b = (CType(m_ExpectedValue, Boolean) = CType(value, Boolean))

            Case EDataType.CompRefCol, EDataType.ObjCollection, EDataType.ValueCollection
                ' Collections compare as default-formatted text, so the expected value must be
                ' given as that string.
                b = (Format_ObjectToDefaultString(env, value) = m_ExpectedValue.ToString)

            Case EDataType.D8
                b = (CDate(m_ExpectedValue) = CDate(value))

            Case EDataType.Duration
                b = (m_ExpectedValue.ToString = Format_ObjectToDefaultString(env, value))

            Case EDataType.Enumeration
                b = (Format_ObjectToDefaultString(env, m_ExpectedValue) = Format_ObjectToDefaultString(env, value))

            Case EDataType.Float, EDataType.Int
                ' Both sides convert to Double, so an expected Integer 3 matches a value of 3.0.
                b = (CDbl(m_ExpectedValue) = CDbl(value))

            Case EDataType.Str
                b = (CStr(m_ExpectedValue) = CStr(value))

            Case Else
                gStop()

        End Select
        gAssert(b, "")
        Return b
    End Function
End Class

Friend Class CTestItem
    Implements general.IPopupItem
    Public ReadOnly Property p_ExtenderToolTip() As CToolTipDesc Implements general.IPopupItem.p_ExtenderToolTip
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property p_PopupStyle As EPopupStyle Implements IPopupItem.p_PopupStyle
        Get
            Return EPopupStyle.Extender
        End Get
    End Property
    Public Overrides Function ToString() As String
        Return "TestItem"
    End Function
    ''' <summary>
    ''' Each read builds a new collection with two fresh CTestItem objects, so opening an item
    ''' always offers two more items that can be opened in turn.
    ''' </summary>
    Public ReadOnly Property p_zItems() As Collection Implements general.IPopupItem.p_zItems
        Get
            Dim z As New Collection
            z.Add("AAAA")
            z.Add(New CTestItem)
            z.Add(New CTestItem)
            z.Add("CCCC")
            Return z
        End Get
    End Property
End Class

Friend Class CTestC
    Inherits Control

    Public Sub New()
        c_btn = New Button
        Me.Controls.Add(c_btn)
        c_btn.Left = 100
        c_btn.Top = 100
        c_btn.Text = "Test"
    End Sub

    Private WithEvents c_btn As Button

    ''' <summary>
    ''' Each click creates and shows a new WDropDown, sets its back colour after it is shown, then
    ''' calls FocusOn on this control.
    ''' </summary>
    Private Sub c_btn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btn.Click
        Dim w As New WDropDown(Nothing)
        w.Show()
        w.BackColor = Drawing.Color.White
        modGeneral.FocusOn(Me)
    End Sub
End Class
End Namespace
