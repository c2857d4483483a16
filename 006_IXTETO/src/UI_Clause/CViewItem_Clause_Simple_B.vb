' Adds the name of the edit control to the simple clause view item. The name comes from the
' constructor argument, or is read from the stream right after all base fields and written back in
' the same position, before any subclass fields.
Imports IXTETO.Store
Imports IXTETO.Element
Imports IXTETO.calc
Imports System.IO
Imports IXTETO.UI_General
Imports IXTETO.UI_Page
Namespace UI_Clause
    Friend MustInherit Class CViewItem_Clause_Simple_B
        Inherits CViewItem_Clause_Simple

        Protected m_sEditControlName As String = ""
        Friend Overrides Sub WriteToBw(ByVal bw As System.IO.BinaryWriter)
            MyBase.WriteToBw(bw)
            bw.Write(m_sEditControlName)
        End Sub

        Sub New(ByVal store As CStore, ByVal envLoadContext As IEnv, ByVal etContext As CElementType, ByVal br As BinaryReader)
            MyBase.New(store, envLoadContext, etContext, br)
            Me.m_sEditControlName = br.ReadString
        End Sub

        Sub New(ByVal store As CStore, ByVal etContext As CElementType, ByVal para As CPara_Clause, ByVal pd As IPropDef, ByVal sControlType As String, ByVal idPropDef As Int32)
            MyBase.New(store, etContext, para, idPropDef)
            Me.m_sEditControlName = sControlType

        End Sub
    End Class

End Namespace
