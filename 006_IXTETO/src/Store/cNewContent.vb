' Carries one piece of pending new content, tagged by m_NewContentType: a collection of images, a
' set of back fields, or a sparse change with its X and Y element ids, new value, existing id and
' edit descriptor. Each constructor fills only the fields of its own kind and sets the tag, so
' readers should branch on the tag first.
Option Strict Off
Option Explicit On
Imports IXTETO.Element
Imports IXTETO.UI_Sparse
Imports IXTETO.UI_NodeTree
Imports VB = Microsoft.VisualBasic
Namespace Store
Friend Class CNewContent
    Friend m_sparse_eiidX As CEIID
    Friend m_sparse_eiidY As CEIID
    Friend m_sparse_value As Object
    Friend m_sparse_eiidExisting As CEIID
    Friend m_sparcedesc_Edit As CSparseDesc_Edit
    Friend m_BackFields As CBackFields
    ''' <summary>
    ''' Starts as an empty collection, so for kinds other than Images it is empty rather than
    ''' Nothing.
    ''' </summary>
    Friend m_zImgs As New Collection
    Friend m_NewContentType As ENewContentType = ENewContentType.None


    Public Sub New(ByVal zImgs As Collection)
        m_zImgs = zImgs
        m_NewContentType = ENewContentType.Images
    End Sub

    Public Sub New(ByVal BackFields As CBackFields)
        m_BackFields = BackFields
        m_NewContentType = ENewContentType.FieldTerms
    End Sub

    Public Sub New(ByVal sde As CSparseDesc_Edit, ByVal sparse_eiidX As CEIID, ByVal sparse_eiidY As CEIID, ByVal sparse_value As Object, ByVal sparse_eiidExisting As CEIID)
        m_sparse_eiidX = sparse_eiidX
        m_sparse_eiidY = sparse_eiidY
        m_sparse_value = sparse_value
        m_sparse_eiidExisting = sparse_eiidExisting
        m_NewContentType = ENewContentType.SparseChange
        m_sparcedesc_Edit = sde
    End Sub


End Class
End Namespace
