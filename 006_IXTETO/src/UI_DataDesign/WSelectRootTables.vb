' Shows a list of root tables taken from a store's user-object root and hands back the field
' definitions of the ones the user selects. Setup fills the list, and p_zfdSelectedRootTables
' reads the selection back out.
Namespace UI_DataDesign
Friend Class WSelectRootTables
    Inherits IXTETO.UI_Page.CMargined

    Public Overrides Sub SetWinName( ByVal sWinName As String )
        MyBase.SetWinName( sWinName )
        ' Child controls get the page name plus a dot and their own name, so "P" gives
        ' "P.lbRootTables".
        c_lbRootTables.SetWinName( sWinName & ".lbRootTables" )
        Label1.SetWinName( sWinName & ".Label1" )
        Label2.SetWinName( sWinName & ".Label2" )
    End Sub

    Public Overrides Sub ClearWinName()
       MyBase.ClearWinName()
       c_lbRootTables.ClearWinName
       Label1.ClearWinName
       Label2.ClearWinName
    End Sub

#Region " Windows Form Designer generated code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

#End Region

    Public Sub New(ByVal store As IXTETO.Store.CStore)
        Me.New()
        Setup(store)
    End Sub

    ''' <summary>
    ''' Setup never clears the list, so calling it again adds the same entries a second time.
    ''' </summary>
    Public Sub Setup(ByVal store As IXTETO.Store.CStore)
        m_store = store

        ' The list stays empty unless the store is fully connected and has both p_dd and a
        ' user-object root.
        If store.p_bFullyConnected And store.p_dd IsNot Nothing And store.p_etUserObjectRoot IsNot Nothing Then
            For Each fd As IXTETO.Element.CFieldDef In store.p_etUserObjectRoot.p_zFieldDefs
                ' Only CompList fields with neither of the &H300 flag bits set, whose apparent
                ' reference type is flagged Enumeration, are listed.
                If fd.p_type = IXTETO.calc.EPropType.CompList AndAlso (fd.p_Flags And CType(&H300, IXTETO.calc.EPropDefFlags)) = 0 AndAlso (fd.p_etAparantRefType.p_Flags And IXTETO.calc.EObjDefFlags.Enumeration) <> 0 Then
                    c_lbRootTables.items.Add(New CRootTableDesc(fd))
                End If
            Next
        End If
    End Sub

    Public ReadOnly Property p_zfdSelectedRootTables() As System.Collections.ObjectModel.Collection(Of IXTETO.Element.CFieldDef)
        Get
            ' A new collection is built on each read; it is empty when nothing is selected.
            Dim result As New System.Collections.ObjectModel.Collection(Of IXTETO.Element.CFieldDef)

            For Each ce As CRootTableDesc In c_lbRootTables.p_zSelectedItems
                result.Add (ce.m_field)
            Next ce

            Return result
        End Get
    End Property

End Class
End Namespace
