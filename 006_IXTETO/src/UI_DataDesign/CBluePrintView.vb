' Declares the fields of the two nested types: CElementView groups view images by element type
' uid, and CViewImg holds one serialized view.
Namespace UI_DataDesign
Partial Friend Class CBluePrint

#Region "        ========================================================================================================> CElementView"

    Partial Public Class CElementView
        ''' <summary>
        ''' Apply_AW resolves the type through store.p_dd.
        ''' </summary>
        Friend m_uidEt As Long
        Friend m_zViewImgs As New List(Of CViewImg)
    End Class

#End Region

#Region "        ========================================================================================================> CViewImg"

    Partial Public Class CViewImg
        Friend m_sName As String
        Friend m_Globality As Reports.EGlobality
        ''' <summary>
        ''' Stays None until a constructor fills it.
        ''' </summary>
        Friend m_ViewType As Reports.EViewType = Reports.EViewType.None
        ''' <summary>
        ''' Opaque bytes handed to CViewCarrier.
        ''' </summary>
        Friend m_buffer() As Byte
    End Class

#End Region

End Class
End Namespace
