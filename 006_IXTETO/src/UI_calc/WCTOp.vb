' Small types for expression editing. CDataTypeDisplay pairs an EDataType with display text. COp
' describes one maths operator with display text, word name, precedence and icon index.
' CTextBoxExp turns Enter into a move of focus to its parent. CTOpT holds one left-term, operator,
' right-term triple.
Imports IXTETO.Store
Imports IXTETO.UI_calc
Imports IXTETO.calc
Imports IXTETO.general

Namespace UI_calc
Friend Class CDataTypeDisplay
    Friend m_dt As EDataType
    Friend m_sDisplay As String

    Public Sub New(ByVal dt As EDataType, ByVal sDisplay As String)
        m_dt = dt
        m_sDisplay = sDisplay
    End Sub
    Public ReadOnly Property p_sDisplay() As String
        Get
            Return m_sDisplay
        End Get
    End Property
End Class

Friend Class COp
    Implements general.IItemIcon

    Friend m_op As EMathsOp
    Friend m_sDisplay As String
    Friend m_sWordName As String
    Friend m_iPrecedence As Integer
    Friend m_ImgInd As Integer = -1
    Public ReadOnly Property p_OpClass() As FOpClass
        Get
            ' Derived from m_op on every read, so it cannot fall out of step with the operator.
            Return GetOpClass(m_op)
        End Get
    End Property

    Public Sub New(ByVal op As EMathsOp, ByVal sDisplay As String, ByVal sWord As String, ByVal iPrecedence As Integer, ByVal imgind As Integer)
        m_op = op
        m_sDisplay = sDisplay
        m_sWordName = sWord
        m_iPrecedence = iPrecedence
        m_ImgInd = imgind

    End Sub

    Public ReadOnly Property p_sDisplay() As String
        Get
            Return m_sDisplay
        End Get
    End Property

    Public Overrides Function ToString() As String
        ' Returns the word name, not the display text, so any list that shows COp items by
        ' ToString shows the word.
        Return m_sWordName
    End Function

    Public ReadOnly Property p_imgindIcon() As Integer Implements IItemIcon.p_imgindIcon
        Get
            Return m_ImgInd
        End Get
    End Property
End Class

Friend Class CTextBoxExp
    Inherits UI_General.CText

    Protected Overloads Overrides Sub OnKeyPress(ByVal e As System.Windows.Forms.KeyPressEventArgs)
        If e.KeyChar = Microsoft.VisualBasic.ChrW(Keys.Enter) Then
            ' Marking the key handled keeps the carriage return out of the text before focus moves
            ' to the parent.
            e.Handled = True

            FocusOn(Me.Parent)
        End If
    End Sub

End Class

Friend Class CTOpT
    Friend m_termLeft As CTerm = Nothing
    Friend m_op As EMathsOp = EMathsOp.None
    Friend m_termRight As CTerm = Nothing
End Class

End Namespace
