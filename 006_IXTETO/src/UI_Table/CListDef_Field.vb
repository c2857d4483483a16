' List definition that takes its list from one field, m_fid, of the root object definition. Its
' stream data follows the base part as marker 23430001, the field id and the apparent setting as
' an Int32. MakeListSupplier builds an absolute supplier when the root is the user-object root and
' a plain field supplier otherwise, then hands this definition to it. Validity, the result element
' type and the signature all come from looking up m_fid on the root.
Option Strict Off
Option Explicit On
Imports IXTETO.calc
Imports IXTETO.Store
Imports IXTETO.general


Namespace UI_Table
Friend Class CListDef_Field
    Inherits CListDef

    Private m_fid As Integer
    ''' <summary>
    ''' Defaults to No, so p_bIsApparant is false unless a constructor or the stream sets Yes.
    ''' </summary>
    Private m_Apparant As EApparant = EApparant.No


    Public Overrides Function Clone() As CListDef
        Return New CListDef_Field(m_odRoot, m_fid, m_bBackAdder, m_Apparant)
    End Function

    Public ReadOnly Property p_bIsAbsolute() As Boolean
        Get
            ' True only when the root's id equals modNodes.k_uidEt_UserObjectRoot; this decides
            ' which supplier MakeListSupplier creates.
            Return m_odRoot IsNot Nothing AndAlso m_odRoot.p_id = modNodes.k_uidEt_UserObjectRoot
        End Get
    End Property

    Public Overrides ReadOnly Property p_bIsApparant() As Boolean
        Get
            Return (m_Apparant = EApparant.Yes)
        End Get
    End Property

    Public Overrides ReadOnly Property p_pdReal() As IPropDef
        Get
            If Not m_odRoot Is Nothing Then
                ' Left as Nothing when there is no root, or when the root has no property with
                ' this field id.
                p_pdReal = m_odRoot.p_Prop(m_fid)
            End If
        End Get
    End Property

    Public Sub New(ByVal env As IEnv, ByVal br As System.IO.BinaryReader)

        ' The base constructor reads the common part first, so the next Int32 in the stream is
        ' this class's marker.
        MyBase.New(env, br)

        Dim iMark As Integer
        iMark = br.ReadInt32
        If iMark = 23430001 Then
            m_fid = br.ReadInt32
            Me.m_Apparant = br.ReadInt32
        Else
            Throw New System.IO.IOException("Stream corruption at CListDef_Field")
        End If
    End Sub

    Public Overrides Sub WriteToBw(ByVal bw As System.IO.BinaryWriter)
        ' The base part must come first to match the read order in the stream constructor.
        MyBase.WriteToBw(bw)
        bw.Write(23430001)
        bw.Write(m_fid)
        bw.Write(CInt(Me.m_Apparant))
    End Sub

    Public ReadOnly Property p_fid() As Integer
        Get
            p_fid = m_fid
        End Get
    End Property

    Public Overrides Function MakeListSupplier(ByVal env As IEnv, ByVal store As IXTETO.Store.CStore) As CListSupplier
        Dim lsprop As CListSupplier_Field_Absolute
        If p_bIsAbsolute Then
            lsprop = New CListSupplier_Field_Absolute(env, store)
        Else
            lsprop = New CListSupplier_Field(env, store)
        End If

        lsprop.SetListDef(Me)
        Return lsprop
    End Function


    Public Overrides ReadOnly Property p_ListType() As EListType
        Get
            Return EListType.Field
        End Get
    End Property


    Friend Overrides Function IsDifferent(ByVal el As CListDef) As Boolean
        If MyBase.IsDifferent(el) Then Return True

        If IsType(el, GetType(CListDef_Term)) Then
            Dim eldField As CListDef_Field
            eldField = el

            Return (m_fid <> eldField.m_fid)
        End If
    End Function

    Public Overrides Function DoIsVallid() As Boolean
        ' False with no root, and otherwise true only while the root still defines a property with
        ' id m_fid.
        If Not m_odRoot Is Nothing Then
            DoIsVallid = (Not (m_odRoot.p_Prop(m_fid) Is Nothing))
        End If
    End Function

    Public Sub New(ByVal odRoot As IObjDef, ByVal fid As Integer, ByVal bBackAdder As Boolean, ByVal Apparant As EApparant)
        MyBase.New(odRoot, bBackAdder)
        m_fid = fid
        m_Apparant = Apparant
    End Sub

    ''' <summary>
    ''' Returns the object definition that the field refers to, but only when it is a CElementType;
    ''' a missing root, a missing field, no referenced type or another kind of definition all give
    ''' Nothing.
    ''' </summary>
    Friend Overrides Function GetListObjTypeWithCheck(ByVal env As IEnv) As IXTETO.Element.CElementType
        If Not m_odRoot Is Nothing Then
            Dim pd As IXTETO.calc.IPropDef
            pd = m_odRoot.p_Prop(m_fid)
            If Not pd Is Nothing Then
                Dim odResult As IObjDef
                odResult = pd.p_RefObjDef
                If Not odResult Is Nothing Then
                    If IsType(odResult, GetType(IXTETO.Element.CElementType)) Then Return odResult
                End If
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' For example, a root named "Order" with field id 7 gives "Order:7", and with no root the
    ''' signature is just "7".
    ''' </summary>
    Public Overrides ReadOnly Property p_sSigniature() As String
        Get
            p_sSigniature = ""
            If Not m_odRoot Is Nothing Then
                p_sSigniature = p_sSigniature & m_odRoot.p_sName & ":"
            End If
            p_sSigniature = p_sSigniature & m_fid.ToString
        End Get
    End Property
End Class
End Namespace
