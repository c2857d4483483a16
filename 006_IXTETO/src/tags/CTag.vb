Imports System.IO

Namespace tags

''' <summary>
''' Makes a tag of one tag type from its stored payload. p_sName is the tag type.
''' </summary>
Friend Interface ITagFactory
    ReadOnly Property p_sName() As String
    ''' <summary>
    ''' br is positioned just after the key the container read, and the method must read exactly the
    ''' value bytes that the matching tag's WriteValueToBw_io wrote.
    ''' </summary>
    Function MakeTagFromBr_io(ByVal sKey As String, ByVal br As BinaryReader) As CTag
End Interface

''' <summary>
''' A named mark on a type, field or enumeration. The key names it; subclasses carry a value.
''' </summary>
Public MustInherit Class CTag
    Friend m_sKey As String

    Public Sub New(ByVal sKey As String)
        m_sKey = sKey
    End Sub

    ''' <summary>
    ''' This type name is written before each tag and picks the factory on reading, so it must equal
    ''' the p_sName of one factory.
    ''' </summary>
    Friend MustOverride ReadOnly Property p_sType() As String
    Friend MustOverride Function Clone() As CTag

    ''' <summary>
    ''' Writes the value only; the type and key are written by the container.
    ''' </summary>
    Friend Overridable Sub WriteValueToBw_io(ByVal bw As BinaryWriter)
    End Sub

    ''' <summary>
    ''' Matches on type name and key only; subclasses that carry a value add a value test on top.
    ''' </summary>
    Friend Overridable Function IsSame(ByVal tag As CTag) As Boolean
        Return tag IsNot Nothing AndAlso tag.p_sType = p_sType AndAlso tag.m_sKey = m_sKey
    End Function
End Class

Public Class CTagNull
    Inherits CTag

    Public Sub New(ByVal sKey As String)
        MyBase.New(sKey)
    End Sub

    Friend Overrides ReadOnly Property p_sType() As String
        Get
            Return k_sTagType_Null
        End Get
    End Property

    Friend Overrides Function Clone() As CTag
        Return New CTagNull(m_sKey)
    End Function
End Class

Public Class CTagString
    Inherits CTag
    Friend m_sValue As String

    Public Sub New(ByVal sKey As String, ByVal sValue As String)
        MyBase.New(sKey)
        m_sValue = sValue
    End Sub

    Friend Overrides ReadOnly Property p_sType() As String
        Get
            Return k_sTagType_string
        End Get
    End Property

    Friend Overrides Function Clone() As CTag
        Return New CTagString(m_sKey, m_sValue)
    End Function

    ''' <summary>
    ''' A length-prefixed string, read back by CTagFactory_String.
    ''' </summary>
    Friend Overrides Sub WriteValueToBw_io(ByVal bw As BinaryWriter)
        bw.Write(m_sValue)
    End Sub

    Friend Overrides Function IsSame(ByVal tag As CTag) As Boolean
        ' MyBase.IsSame runs first, so the cast is reached only for a tag with the string type
        ' name.
        Return MyBase.IsSame(tag) AndAlso CType(tag, CTagString).m_sValue = m_sValue
    End Function
End Class

Public Class CTagInt
    Inherits CTag
    Friend m_iValue As Integer

    Public Sub New(ByVal sKey As String, ByVal iValue As Integer)
        MyBase.New(sKey)
        m_iValue = iValue
    End Sub

    Friend Overrides ReadOnly Property p_sType() As String
        Get
            Return k_sTagType_int
        End Get
    End Property

    Friend Overrides Function Clone() As CTag
        Return New CTagInt(m_sKey, m_iValue)
    End Function

    ''' <summary>
    ''' Four bytes, read back by ReadInt32 in CTagFactory_Int.
    ''' </summary>
    Friend Overrides Sub WriteValueToBw_io(ByVal bw As BinaryWriter)
        bw.Write(m_iValue)
    End Sub

    Friend Overrides Function IsSame(ByVal tag As CTag) As Boolean
        Return MyBase.IsSame(tag) AndAlso CType(tag, CTagInt).m_iValue = m_iValue
    End Function
End Class

Friend Class CTagFactory_Null
    Implements ITagFactory
    Public ReadOnly Property p_sName() As String Implements ITagFactory.p_sName
        Get
            Return k_sTagType_Null
        End Get
    End Property
    ''' <summary>
    ''' A null tag has no value bytes, matching the empty base WriteValueToBw_io, so nothing is read
    ''' from br.
    ''' </summary>
    Public Function MakeTagFromBr_io(ByVal sKey As String, ByVal br As BinaryReader) As CTag Implements ITagFactory.MakeTagFromBr_io
        Return New CTagNull(sKey)
    End Function
End Class

Friend Class CTagFactory_String
    Implements ITagFactory
    Public ReadOnly Property p_sName() As String Implements ITagFactory.p_sName
        Get
            Return k_sTagType_string
        End Get
    End Property
    Public Function MakeTagFromBr_io(ByVal sKey As String, ByVal br As BinaryReader) As CTag Implements ITagFactory.MakeTagFromBr_io
        Return New CTagString(sKey, br.ReadString())
    End Function
End Class

Friend Class CTagFactory_Int
    Implements ITagFactory
    Public ReadOnly Property p_sName() As String Implements ITagFactory.p_sName
        Get
            Return k_sTagType_int
        End Get
    End Property
    Public Function MakeTagFromBr_io(ByVal sKey As String, ByVal br As BinaryReader) As CTag Implements ITagFactory.MakeTagFromBr_io
        Return New CTagInt(sKey, br.ReadInt32())
    End Function
End Class

''' <summary>
''' Holds tags keyed by name (case ignored), one tag per name. Every change calls OnTagsDirty.
''' </summary>
Public MustInherit Class CTagContainer

    ''' <summary>
    ''' Has one member; GetStringFromTagString gives an empty string for a missing tag whatever
    ''' value is passed.
    ''' </summary>
    Public Enum EIfNotag
        ReturnEmpty
    End Enum

    ''' <summary>
    ''' A Visual Basic Collection keyed by tag key; its keys compare without regard to case, so Name
    ''' and NAME are the same tag.
    ''' </summary>
    Friend m_zTags As New Collection

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Reads the tags that WriteToBw_io wrote.
    ''' </summary>
    Public Sub New(ByVal br As BinaryReader)
        ' Reads only the tag block, and OnTagsDirty is not called.
        ReadTagsFromBr_io(br)
    End Sub

    ''' <summary>
    ''' Starts with copies of the tags of tc.
    ''' </summary>
    Public Sub New(ByVal tc As CTagContainer)
        ' Clones, so the two containers never hold the same tag object; OnTagsDirty is not called
        ' during construction.
        For Each tag As CTag In tc.m_zTags
            m_zTags.Add(tag.Clone(), tag.m_sKey)
        Next
    End Sub

    Friend MustOverride Sub OnTagsDirty()

    Friend Overridable Sub WriteToBw_io(ByVal bw As BinaryWriter)
        WriteTagsToBw_io(bw)
    End Sub

    Protected Overridable Sub ReadFromBr_io(ByVal br As BinaryReader)
        ReadTagsFromBr_io(br)
    End Sub

    Friend Function IsTag(ByVal sKey As String) As Boolean
        Return m_zTags.Contains(sKey)
    End Function

    ''' <summary>
    ''' A tag with the same name is replaced.
    ''' </summary>
    Friend Sub AddTag(ByVal tag As CTag)
        ' Collection.Add throws on a key already present, so the old tag is removed first; the new
        ' tag's key spelling is the one kept.
        If m_zTags.Contains(tag.m_sKey) Then m_zTags.Remove(tag.m_sKey)
        m_zTags.Add(tag, tag.m_sKey)
        OnTagsDirty()
    End Sub

    Friend Sub AddNullTag(ByVal sKey As String)
        AddTag(New CTagNull(sKey))
    End Sub

    Friend Sub RemoveTag(ByVal sKey As String)
        ' OnTagsDirty runs only when a tag was actually removed.
        If m_zTags.Contains(sKey) Then
            m_zTags.Remove(sKey)
            OnTagsDirty()
        End If
    End Sub

    Friend Function GetStringFromTagString(ByVal sKey As String, ByVal IfNoTag As EIfNotag) As String
        ' A missing tag and a tag of another type both give an empty string.
        If m_zTags.Contains(sKey) AndAlso TypeOf m_zTags(sKey) Is CTagString Then
            Return CType(m_zTags(sKey), CTagString).m_sValue
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Makes this container's tags copies of those of tc. Returns True when they differed.
    ''' </summary>
    Friend Function SetTags(ByVal tc As CTagContainer) As Boolean
        ' Because keys are unique, equal counts plus every tag of tc found here and equal by
        ' IsSame prove that the sets match; {a=1, b} against {a=2, b} fails at a.
        Dim bSame As Boolean = (tc.m_zTags.Count = m_zTags.Count)
        If bSame Then
            For Each tag As CTag In tc.m_zTags
                If Not m_zTags.Contains(tag.m_sKey) OrElse Not tag.IsSame(CType(m_zTags(tag.m_sKey), CTag)) Then
                    bSame = False
                    Exit For
                End If
            Next
        End If
        ' When nothing differs, nothing is copied and OnTagsDirty is not called.
        If bSame Then Return False
        GetAllTagsFrom(tc)
        Return True
    End Function

    Friend Sub GetAllTagsFrom(ByVal tc As CTagContainer)
        ' A fresh collection, so tags absent from tc are dropped rather than kept.
        m_zTags = New Collection
        For Each tag As CTag In tc.m_zTags
            m_zTags.Add(tag.Clone(), tag.m_sKey)
        Next
        OnTagsDirty()
    End Sub

    ''' <summary>
    ''' The count, then for each tag its type, key and value.
    ''' </summary>
    Friend Sub WriteTagsToBw_io(ByVal bw As BinaryWriter)
        ' Layout: an Int32 count, then for each tag its type name, key and value;
        ' ReadTagsFromBr_io reads them back in this order.
        bw.Write(m_zTags.Count)
        For Each tag As CTag In m_zTags
            bw.Write(tag.p_sType)
            bw.Write(tag.m_sKey)
            tag.WriteValueToBw_io(bw)
        Next
    End Sub

    Friend Sub ReadTagsFromBr_io(ByVal br As BinaryReader)
        ' A count of zero leaves an empty collection; the old tags are replaced in either case.
        Dim iCount As Integer = br.ReadInt32()
        m_zTags = New Collection
        For i As Integer = 1 To iCount
            Dim sType As String = br.ReadString()
            Dim sKey As String = br.ReadString()
            ' The factory is looked up by the type name written first for the tag, and it reads
            ' the value that follows the key.
            Dim tf As ITagFactory = CType(g_zTagFactories(sType), ITagFactory)
            m_zTags.Add(tf.MakeTagFromBr_io(sKey, br), sKey)
        Next
    End Sub

End Class

End Namespace
