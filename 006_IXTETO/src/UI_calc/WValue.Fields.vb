Namespace UI_calc
    Partial Friend Class WValue
        Private c_wlblErrorr As general.WLabel
        ''' <summary>
        ''' Starts at 0 until something sets a preferred height.
        ''' </summary>
        Friend m_iPrefredHeight As Integer = 0
    End Class
End Namespace
