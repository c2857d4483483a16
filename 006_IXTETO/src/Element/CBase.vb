Option Strict On
Option Explicit On 

Imports IXTETO.General
Imports IXTETO.Storage
Imports IXTETO.Math
Imports IXTETO.Parser

Namespace Element
''' <summary>
''' Holds a byte array as one object. The constructor keeps a reference to the caller's array, so
''' later changes to that array show up here too.
''' </summary>
<Serializable()> Friend Class CBufer_ValueArray
    Public m_buffer() As Byte

    Public Sub New(ByVal buffer() As Byte)
        m_buffer = buffer
    End Sub
End Class
End Namespace

Namespace Datagrid
Friend Class CRefCounter_DataGrod
    Sub New()
        ' Each construction adds one to the shared count in modElement.
        IXTETO.Element.modElement.m_iNumDataGridsInstanciated += 1
    End Sub
End Class
End Namespace

Namespace Element
Friend Class CEventArgs_QueryUserForObjectRefAddress
    ''' <summary>
    ''' Not set by the constructor; it stays Nothing until the code handling the query fills in the
    ''' address.
    ''' </summary>
    Friend m_sAddress As String
    Friend m_formModalParent As System.Windows.Forms.Form

    Public Sub New(ByVal formModalParent As System.Windows.Forms.Form)
        MyBase.New()

        m_formModalParent = formModalParent
    End Sub
End Class

End Namespace
