' Lays out one sublist entry of a reference menu specification: a name text box, a term editor for
' the list expression, a close button and two captions. The first constructor builds the term
' editor, which must yield an object collection of type uidTarget, and the second then fills the
' name and term through the properties. Size changes lay every control out on a single row, and
' the close button removes the paragraph from its parent with teardown.
Imports IXTETO.Store
Imports IXTETO.general

Namespace UI_Ref
    Friend Class CPara_MenuSpecification
        Inherits UI_Page.CPara

        Private WithEvents c_tbName As New UI_General.CText
        Private WithEvents c_ExpList As UI_calc.CTermEdit2
        Private WithEvents c_btnClose As New UI_General.CBtn_SmallClose
        Friend c_lblSublistName As New CLabel
        Friend c_lblExp As New CLabel
        Private m_idWinName As Integer = 0
        Private m_env As calc.IEnv
        Private m_odContext As calc.IObjDef

        Public Property p_sMenuName() As String
            Get
                Return c_tbName.Text
            End Get
            Set(ByVal sName As String)
                c_tbName.Text = sName
            End Set
        End Property


        ''' <summary>
        ''' Returns Nothing when the term editor does not exist; setting it stores the term with an
        ''' empty format and without recalculation.
        ''' </summary>
        Public Property p_termList() As calc.CTerm
            Get
                If c_ExpList IsNot Nothing Then
                    Return c_ExpList.p_term
                Else
                    Return Nothing
                End If
            End Get
            Set(ByVal term As calc.CTerm)
                If c_ExpList IsNot Nothing Then
                    c_ExpList.SetTermAndFormatWithoutRecalc(term, "")
                End If
            End Set
        End Property

        Public Overrides Sub SetWinName(ByVal sWinName As String)

            MyBase.SetWinName(sWinName)
            c_tbName.SetWinName(sWinName + ".Namee")
            ' Each child name is the given name plus a suffix, e.g. "p" gives "p.ExpList".
            c_ExpList.SetWinName(sWinName + ".ExpList")
            c_btnClose.SetWinName(sWinName + ".Close")

            c_lblSublistName.SetWinName(sWinName + ".lblName")
            c_lblExp.SetWinName(sWinName + ".lblExp")

        End Sub

        Public Overrides Sub ClearWinName()
            MyBase.ClearWinName()

            c_tbName.ClearWinName()
            c_ExpList.ClearWinName()
            c_btnClose.ClearWinName()
            c_lblSublistName.ClearWinName()
            c_lblExp.ClearWinName()

        End Sub

        Public Sub New(ByVal store As CStore, ByVal env As calc.IEnv, ByVal odContext As calc.IObjDef, ByVal idWinName As Integer, ByVal uidTarget As Int64)
            MyBase.New(store, 1, FontStyle.Regular)

            m_env = env
            m_idWinName = idWinName
            m_odContext = odContext
            p_IsNameVisible = False
            p_IsHintVisible = False

            c_lblSublistName.Text = "Sublist Name"
            c_lblSublistName.AutoSize = True

            c_lblExp.Text = "List expression"
            c_lblExp.AutoSize = True

            ' Create and add the controls
            '- an expression control
            c_ExpList = New UI_calc.CTermEdit2(store, env, odContext, BorderStyle.FixedSingle)
            ' The expression must produce an ObjCollection of the target type identified by
            ' uidTarget.
            c_ExpList.p_dtRequired = New calc.CDataType(calc.EDataType.ObjCollection, uidTarget)
            c_ExpList.SetBorder(1, Color.Black)
            c_ExpList.BackColor = Color.White
            c_ExpList.p_iLeftMargin = 2
            c_ExpList.p_ExpEditType = UI_calc.EExpEditType.Wizard


            '- a name tb for the sublist
            c_tbName.BorderStyle = BorderStyle.FixedSingle

            ' Add these controls
            Me.Controls.Add(c_tbName)
            Me.Controls.Add(c_ExpList)
            Me.Controls.Add(c_btnClose)
            Me.Controls.Add(c_lblSublistName)
            Me.Controls.Add(c_lblExp)

            Me.SetAllMargins(4)
            Me.p_bResizable = False

        End Sub

        ''' <summary>
        ''' With the specification of the sublist.
        ''' </summary>
        ''' <param name="uidTarget"></param>
        ''' <param name="sName"></param>
        ''' <param name="termList"></param>
        ''' <remarks></remarks>
        Public Sub New(ByVal store As CStore, ByVal env As calc.IEnv, ByVal odContext As calc.IObjDef, ByVal idWinName As Integer, ByVal uidTarget As Int64, ByVal sName As String, ByVal termList As calc.CTerm)
            ' Chaining first creates the term editor, so the p_termList setter below has an editor
            ' to fill.
            Me.New(store, env, odContext, idWinName, uidTarget)
            p_sMenuName = sName
            p_termList = termList
        End Sub


        ''' <summary>
        ''' The row starts at the top edge: the caption, a 120 px name box, a 10 px gap, the
        ''' expression caption, then the editor reaching to 4 px before the close button at the
        ''' right edge. E.g. with the close button at left 300 and the editor at left 200, the
        ''' editor is 96 px wide.
        ''' </summary>
        Protected Overrides Sub OnSizeChanged(ByVal e As System.EventArgs)
            MyBase.OnSizeChanged(e)

            c_lblSublistName.Location = New System.Drawing.Point(p_LeftEdge, Me.p_TopEdge)
            c_lblSublistName.Height = c_lblSublistName.PreferredHeight


            c_tbName.Location = New System.Drawing.Point(c_lblSublistName.Right, Me.p_TopEdge)
            c_tbName.Width = 120
            c_lblExp.Location = New System.Drawing.Point(c_tbName.Right + 10, Me.p_TopEdge)
            c_lblExp.Width = c_lblExp.PreferredWidth

            c_btnClose.Location = New System.Drawing.Point(p_RightEdge - c_btnClose.Width, Me.p_TopEdge)


            c_ExpList.Location = New System.Drawing.Point(c_lblExp.Right, Me.p_TopEdge)
            c_ExpList.Width = c_btnClose.Left - 4 - c_ExpList.Left
            ' The editor matches the name box's height, so the row has one line height.
            c_ExpList.Height = c_tbName.Height


        End Sub


        Private Sub c_btnClose_Evant_Clicked(ByVal sender As Object, ByVal e As EventArgs) Handles c_btnClose.Evant_Clicked
            ' Removes this paragraph from its parent and tears it down.
            p_parasParent.DeletePara(Me, UI_Clause.ETearDown.Yes)
        End Sub

        Public Overrides Sub Test_Validate(ByVal ua As calc.CUpdateArgs)

            MyBase.Test_Validate(ua)
        End Sub

        Friend Overrides Sub ReformatToPosition(ByVal iWidth As Integer)

            MyBase.ReformatToPosition(iWidth)

            'Note the order of the following statements. The width property must be set first, 
            'otherwise the set will be clamped by the currently set with.
            Me.Width = Me.Width
            ' The paragraph ends at the bottom of the expression editor plus the bottom gap.
            Me.Height = c_ExpList.Bottom + p_BottomGap
        End Sub

    End Class

End Namespace
