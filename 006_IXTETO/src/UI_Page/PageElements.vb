' Small UI helper and data-holder classes used by the page code. The tooltip subclass and the
' count classes adjust shared instance counters that are declared elsewhere. CToolTip.DeRef calls
' DecRef, so each tooltip needs a matching IncRef to keep its counter balanced. The remaining
' classes carry data from one place to another: a control anchored to origin edges with an offset,
' field-change and paragraph event details, and a paragraph's index, height and minimized state.
' CCFieldViewDragHandler stretches a control's height to follow vertical pointer movement.
Imports IXTETO.Generic
Imports IXTETO.Element
Imports IXTETO.RenderBase
Imports IXTETO.UI_Events
Imports IXTETO.UI_General
Imports IXTETO.backup

Namespace UI_Page
    Class CToolTip : Inherits System.Windows.Forms.ToolTip

        ''' <summary>
        ''' Takes the reference ByRef so the caller's variable is set to Nothing at the end. Tips
        ''' are removed and the counter lowered before Dispose, so the object is still usable at
        ''' each step. A Nothing argument throws at the first call.
        ''' </summary>
        Shared Sub DeRef(ByRef TT As CToolTip)

            TT.RemoveAll()
            TT.DecRef()
            TT.Dispose()
            TT = Nothing

        End Sub

        Sub New()
        End Sub
        Sub IncRef()
            m_iNumberOfToolTipsInstanciated += 1
        End Sub
        Sub DecRef()
            m_iNumberOfToolTipsInstanciated -= 1
        End Sub

    End Class
	
#Region "Enums"
#End Region

#Region "Classes"


    ''' <summary>
    ''' The shared counter rises on each construction, and no code shown here lowers it.
    ''' </summary>
    Class CMarginedCount

        Sub New()
            m_iNumberMarginedInstanciated += 1

        End Sub
    End Class

    ''' <summary>
    ''' The Left and Top defaults on the fields are always overwritten by the only constructor.
    ''' </summary>
    Class CPositionable
        Friend m_XOrigin As EXOrigin = EXOrigin.Left
        Friend m_yOrigin As EYOrigin = EYOrigin.Top
        Friend m_ptOffset As Point
        Friend m_control As Control

        Sub New(ByVal c As Control, ByVal XOrigin As EXOrigin, ByVal YOrigin As EYOrigin, ByVal ptOffset As Point)

            Me.m_control = c
            Me.m_XOrigin = XOrigin
            Me.m_yOrigin = YOrigin
            Me.m_ptOffset = ptOffset
        End Sub
    End Class

    Class WCabinet


    End Class

    Class CParaCount

        Sub New()
            m_iNumberOfParasInstanciated += 1

        End Sub
    End Class


    Class CResizeDrag
        Private m_para As CPara

        Sub New(ByVal para As CPara)
            m_para = para

        End Sub

    End Class
 
    ''' <summary>
    ''' m_bCancel starts False and no constructor sets it, so only a receiver of the arguments can
    ''' change it.
    ''' </summary>
    Class CFields_EventArgs
        Friend m_eiidChanged As CEIID
        Friend m_sFieldChanged As String
        Friend m_NewValue As Object
        Friend m_bCancel As Boolean = False

        Sub New(ByVal eiidChanged As CEIID, ByVal sFieldChanged As String, ByVal NewValue As Object)

            Me.m_eiidChanged = eiidChanged
            Me.m_sFieldChanged = sFieldChanged
            Me.m_NewValue = NewValue
        End Sub
    End Class

    ''' <summary>
    ''' Each constructor fills only the paragraph plus at most one extra field, and the field not
    ''' given stays Nothing, so readers must check for Nothing before use.
    ''' </summary>
    Class CEventArgs_Para

        Friend m_para As CPara
        Friend m_mouseargs As System.Windows.Forms.MouseEventArgs
        Friend m_toolbar As Windows.Forms.ToolBar

        Sub New(ByVal para As CPara)
            m_para = para
        End Sub
        Sub New(ByVal para As CPara, ByVal mouseargs As System.Windows.Forms.MouseEventArgs)
            m_para = para
            m_mouseargs = mouseargs
        End Sub
        Sub New(ByVal para As CPara, ByVal tb As Windows.Forms.ToolBar)
            m_para = para
            m_toolbar = tb
        End Sub


    End Class
    ''' <summary>
    ''' The height and pointer position are captured once, at the press, so each DoDrag works from
    ''' that starting state and not from the previous step.
    ''' </summary>
    Class CCFieldViewDragHandler
        Private m_c As Control
        Private m_xDown As Integer
        Private m_ydown As Integer
        Private m_heightDown As Integer

        Private m_x As Integer


        Sub New(ByVal c As Control, ByVal x As Integer, ByVal y As Integer)
            m_c = c
            m_heightDown = c.Height
            m_xDown = x
            m_ydown = y
        End Sub

        ''' <summary>
        ''' Only vertical movement counts. For example, with a starting height of 100 and a press at
        ''' y=40, a drag to y=65 sets the height to 125, and a drag to y=30 sets it to 90.
        ''' </summary>
        Sub DoDrag(ByVal x As Integer, ByVal y As Integer)

            m_c.Height = m_heightDown + (y - m_ydown)

        End Sub

    End Class


    ''' <summary>
    ''' An index and height of -1 mean the value was never taken from a paragraph. This is the state
    ''' left by the parameterless constructor, and the height stays -1 after the index-only
    ''' constructor.
    ''' </summary>
    Class CParaCondition

        Friend m_index As Integer = -1
        Friend m_iHeight As Integer = -1
        Friend m_MinimizedState As EMinimizedState = EMinimizedState.MAximized

        Sub New()

        End Sub
        Sub New(ByVal p As CPara)
            m_index = p.GetIndex
            m_iHeight = p.Height

            m_MinimizedState = p.p_MinimizedState


        End Sub

        Sub New(ByVal index As Integer)

            m_index = index
        End Sub

    End Class
#End Region

''' <summary>
''' Bundles a named value with its display hint and the formatter meant to render it.
''' </summary>
Class CValueHost
    Friend m_value As Object = Nothing
    Friend m_sHint As String = ""
    Friend m_sName As String = ""
    Friend m_formatter As general.CFormatter
    Friend Sub New(ByVal sName As String, ByVal formatter As general.CFormatter, ByVal value As Object, ByVal sHint As String)
        m_sName = sName
        m_sHint = sHint
        m_formatter = formatter
        m_value = value
    End Sub

End Class
Class CString
    Friend m_s As String = ""
    Friend m_sHint As String = ""
    Friend m_sName As String = ""
End Class

Class CEventArgs_InsituEdit : Inherits System.EventArgs
    Friend m_InSituEditEventtype As EInSituEditEventType

    Sub New(ByVal InSituEditEventtype As EInSituEditEventType)
        m_InSituEditEventtype = InSituEditEventtype
    End Sub

End Class
End Namespace
