Imports System.Drawing

Namespace modRtf
    Friend Module modDebuging
        ''' <summary>
        ''' Marks a state the code should never reach; breaks into an attached debugger.
        ''' </summary>
        Friend Sub gStop()
            If Debugger.IsAttached Then Debugger.Break()
        End Sub
    End Module

    Friend Module modMeasureText
        Friend Function SubtractPt(ByVal pt1 As Point, ByVal pt2 As Point) As Point
            Return New Point(pt1.X - pt2.X, pt1.Y - pt2.Y)
        End Function
    End Module

    Friend Module modFocus
        ''' <summary>
        ''' Moves the input focus to the control; False when it cannot take it.
        ''' </summary>
        Friend Function FocusOn(ByVal c As Control) As Boolean
            Return c IsNot Nothing AndAlso c.Focus()
        End Function
    End Module
End Namespace
