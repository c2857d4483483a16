' Holds the small data types behind note content properties and serialized note lists.
' CPropertyValue pairs a property name, drawn from the constants in modProperties, with a value
' stored as Object and read back through typed accessors. CNoteListImg is a snapshot of a list of
' notes, kept as CNoteImg objects plus a sticky flag. It can be turned into paragraphs of text or
' written to and read from a binary stream.
Namespace Myrtf_NoteTree

Public Class CPropertyValue
    Friend m_sProperty As String    'not a really "good" frame to hold this, because this is added
    'to the space for every value.  If a unique propery is stored once, for each value, I should pull this variable out of here.
    Friend m_value As Object

    Public Function IsSameAs(ByVal pv As CPropertyValue) As Boolean
        If m_value Is Nothing Then
            Return pv.m_value Is Nothing
        Else
            If pv.m_value Is Nothing Then
                Return True
            Else
                Return m_value.Equals(pv.m_value)
            End If
        End If
    End Function

    Public Sub New(ByVal sProperty As String, ByVal value As Object)
        m_sProperty = sProperty
        m_value = value
    End Sub
    ''' <summary>
    ''' True only when a value is stored and it equals i after conversion through p_int32.
    ''' </summary>
    Public Function IsValue(ByVal i As Int32) As Boolean
        Return (Not m_value Is Nothing) AndAlso i = p_int32
    End Function
    ''' <summary>
    ''' The stored Object is converted to Int32 on each read, so reading a value that cannot convert
    ''' raises an exception.
    ''' </summary>
    Public Property p_int32() As Int32
        Get
            Return m_value
        End Get
        Set(ByVal Value As Int32)
            m_value = Value
        End Set
    End Property
    Public Function IsValue(ByVal i As Boolean) As Boolean
        Return (Not m_value Is Nothing) AndAlso i = p_boolean
    End Function
    Public Property p_boolean() As Boolean
        Get
            Return m_value
        End Get
        Set(ByVal Value As Boolean)
            m_value = Value
        End Set
    End Property
    Public Function IsValue(ByVal i As String) As Boolean
        Return (Not m_value Is Nothing) AndAlso i = p_string
    End Function
    Public Property p_string() As String
        Get
            Return m_value
        End Get
        Set(ByVal Value As String)
            m_value = Value
        End Set
    End Property
End Class

Public Module modProperties
    Public Const k_sProp_FontFamilly = "Font"
    Public Const k_sProp_Height = "Height"
    Public Const k_sProp_Bold = "Bold"
    Public Const k_sProp_Italics = "Italics"
    Public Const k_sProp_Underlined = "Underlined"
    Public Const k_sProp_FontDesc = "FontDesc"

    Public Const k_sprop_PropDlg = "PropertiesDialog"

    Public Const k_sProp_para_Allign = "Allign"
    Public Const k_sProp_para_Indent = "Indent"
    Public Const k_sProp_para_Hang = "Hang"
End Module

''' <summary>
''' Serializable image of a sequence of notes: the sub-note images in order plus one sticky flag.
''' </summary>
Friend Class CNoteListImg
    Friend m_zSubNotes As New ObjectModel.Collection(Of CNoteImg)
    Friend m_bSticky As Boolean = False 'watchout.. can be in both places.
    ''' <summary>
    ''' Takes each sub-note's text at indent 0 as one paragraph and joins the paragraphs with
    ''' ConcatentateParaCollection.
    ''' </summary>
    Public Function GetTextVersion() As String
        Dim zParas As New ObjectModel.Collection(Of String)
        Dim ni As CNoteImg
        For Each ni In m_zSubNotes
            zParas.Add(ni.GetTextVersion(0))
        Next
        Return ConcatentateParaCollection(zParas)
    End Function
    ''' <summary>
    ''' Top and bottom stickiness both come from the single m_bSticky flag.
    ''' </summary>
    Public ReadOnly Property p_bIsTopSticky() As Boolean
        Get
            Return m_bSticky
        End Get
    End Property
    Public ReadOnly Property p_bIsBottomSticky() As Boolean
        Get
            Return m_bSticky
        End Get
    End Property
    Public Sub GetCollectionOfParagraphs(ByVal zParas As System.Collections.ObjectModel.Collection(Of String), ByVal iIndent As Int32)
        Dim noteImg As CNoteImg
        For Each noteImg In m_zSubNotes
            noteImg.GetCollectionOfParagraphs(zParas, iIndent)
        Next
    End Sub
#Region "Read/write image to stream"

    ''' <summary>
    ''' Layout is an Int32 version 1, the sticky Boolean, then each sub-note preceded by True, and a
    ''' final False as terminator, so the reader needs no count.
    ''' </summary>
    Public Sub WriteToBw_io(ByVal bw As System.IO.BinaryWriter)
        bw.Write(1)
        bw.Write(m_bSticky)

        Dim ni As CNoteImg
        For Each ni In m_zSubNotes
            bw.Write(True)
            ni.WriteToBw_io(bw)
        Next
        bw.Write(False)
    End Sub
    ''' <summary>
    ''' Any version other than 1 raises IOException. The sub-note collection is replaced rather than
    ''' appended to, so earlier contents are dropped.
    ''' </summary>
    Public Sub ReadFromBr_io(ByVal br As System.IO.BinaryReader)
        Dim iRead As Int32 = br.ReadInt32
        If iRead = 1 Then
            m_bSticky = br.ReadBoolean
            m_zSubNotes = New ObjectModel.Collection(Of CNoteImg)
            Do While br.ReadBoolean
                Dim ni As New CNoteImg
                ni.ReadFromBr_io(br)
                m_zSubNotes.Add(ni)
            Loop
        Else
            Throw New IO.IOException("File Error")
        End If
    End Sub
    ''' <summary>
    ''' Passes ClearKeys on to every sub-note image.
    ''' </summary>
    Public Sub ClearKeys()
        Dim ni As CNoteImg
        For Each ni In m_zSubNotes
            ni.ClearKeys()
        Next
    End Sub
#End Region
End Class


End Namespace
