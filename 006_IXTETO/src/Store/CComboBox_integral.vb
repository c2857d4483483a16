' Combo boxes that list the values of an enum type definition, one tooltip item per value,
' carrying its name and hint. CComboBox_enum fills the list at construction and refills it on
' every design update, but refuses the update when the definition is not valid.
' CComboBox_enum_input runs that design update before the inherited general update.
Namespace Store

Friend Class CComboBox_enum_input
    Inherits CComboBox_enum
    Sub New(ByVal ent As calc.CEnumTypeDef)
        MyBase.New(ent)
    End Sub
    Public Overrides Sub ClearHost()
    End Sub

    ''' <summary>
    ''' The design step runs first with a change flag that is then discarded. The base update runs
    ''' only if that step returned OK, so an invalid enum definition stops the whole update with
    ''' Invallid.
    ''' </summary>
    Public Overrides Function Update_try(ByVal ua As calc.CUpdateArgs) As general.ETryOpenResult
        Dim res As general.ETryOpenResult = general.ETryOpenResult.OK
        If res = general.ETryOpenResult.OK Then
            Dim c As UI_Page.EChanged = UI_Page.EChanged.No
            res = UpdateDesign_try(ua, c)
        End If
        If res = general.ETryOpenResult.OK Then
            res = MyBase.Update_try(ua)
        End If
        Return res
    End Function
End Class

Friend Class CComboBox_enum
    Inherits UI_General.CComboBox

    ''' <summary>
    ''' Clears the list and then adds one item per value of the definition, in its order. The
    ''' value's name is passed twice, followed by its hint.
    ''' </summary>
    Private Sub RelaodEnumValues()
        Items.clear()
        Dim ev As calc.CEnumVal
        For Each ev In m_ent.p_zVals
            Items.Add(New CToolTipItem(ev.m_sName, ev.m_sName, ev.m_sHint))
        Next
    End Sub

    Public m_ent As calc.CEnumTypeDef

    Public Overrides Sub ClearHost()
    End Sub

    Sub New(ByVal ent As calc.CEnumTypeDef)
        m_ent = ent
        RelaodEnumValues()
    End Sub

    Friend Overrides Function UpdateDesign_try(ByVal ua As calc.CUpdateArgs, ByRef Changed As UI_Page.EChanged) As general.ETryOpenResult
        Dim res As general.ETryOpenResult = general.ETryOpenResult.OK
        ' If the definition is invalid, the items are not touched and the base design update is
        ' skipped, so the list keeps the values from its last successful load.
        If m_ent.p_bIsVallid = False Then res = general.ETryOpenResult.Invallid
        If res = general.ETryOpenResult.OK Then
            RelaodEnumValues()
        End If
        If res = general.ETryOpenResult.OK Then
            Return MyBase.UpdateDesign_try(ua, Changed)
        End If
        Return res
    End Function
End Class

End Namespace
