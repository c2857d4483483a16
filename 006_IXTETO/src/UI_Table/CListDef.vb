' Abstract base for list definitions rooted at an object definition, with a back-adder flag and a
' validity check. A stream holds the list type tag, the marker 99880001, the root uid and the
' back-adder flag, followed by whatever the subclass appends. ReadAnyFromBr consumes the tag and
' picks the subclass, whose stream constructor first calls this base constructor to read the
' common part and then reads its own marker and data. p_bIsVallid combines the root's invalid flag
' with the subclass's DoIsVallid.
Option Strict Off
Option Explicit On
Imports IXTETO.Store
Imports IXTETO.calc
Imports IXTETO.general
Imports IXTETO.Element


Namespace UI_Table
Friend MustInherit Class CListDef
	Protected m_odRoot As IObjDef
	Protected m_bBackAdder As Boolean
	
	Public MustOverride Function Clone() As CListDef
	
    Public MustOverride ReadOnly Property p_ListType() As EListType
    Public MustOverride Function MakeListSupplier(ByVal env As IEnv, ByVal store As IXTETO.Store.CStore) As CListSupplier

    Public MustOverride ReadOnly Property p_sSigniature() As String
    Friend MustOverride Function GetListObjTypeWithCheck(ByVal env As IEnv) As IXTETO.Element.CElementType

    Public Overridable ReadOnly Property p_bIsApparant() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overridable ReadOnly Property p_pdReal() As IPropDef
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Narrows p_pdReal to a CFieldDef; any other kind of property definition, or none, gives
    ''' Nothing.
    ''' </summary>
    Public ReadOnly Property p_fdReal() As CFieldDef
        Get
            Dim pd As IPropDef
            pd = p_pdReal
            If IsType(pd, GetType(CFieldDef)) Then
                Return pd
            Else
                Return Nothing
            End If
        End Get
    End Property


    ''' <summary>
    ''' The type tag is the first Int32 written by WriteToBw, so it must be read here before the
    ''' subclass constructor reads the rest; an unknown tag throws IOException.
    ''' </summary>
    Public Shared Function ReadAnyFromBr(ByVal env As IEnv, ByVal br As IO.BinaryReader) As CListDef
        Dim iElDefType As Integer
        iElDefType = br.ReadInt32
        Select Case iElDefType
            Case EListType.Field
                Return New CListDef_Field(env, br)
            Case EListType.Term
                Return New CListDef_Term(env, br)
            Case Else
                Throw New System.IO.IOException("Stream corruption at CListDef.")
        End Select
    End Function

	''' <summary>
	''' Expects the type tag to be already consumed by ReadAnyFromBr, so the next Int32 must be the
	''' base marker.
	''' </summary>
	Public Sub New(ByVal env As IEnv, ByVal br As System.IO.BinaryReader)
        MyBase.New()
        Dim iMark As Integer
        iMark = br.ReadInt32
        If iMark = 99880001 Then
            Dim uidOdRoot As Long
            uidOdRoot = br.ReadInt64
            ' The root is looked up by uid through env, and the lookup result is asserted to be
            ' non-null.
            m_odRoot = env.GetObjDef(uidOdRoot, EGhost.No)
            gAssert(Not m_odRoot Is Nothing, "")
            m_bBackAdder = br.ReadBoolean
        Else
            gStop()
            Throw New System.IO.IOException("Corruption")
        End If
	End Sub
    ''' <summary>
    ''' Writes the type tag first so ReadAnyFromBr can dispatch; overrides call this before
    ''' appending their own data. With no root, 0L is written as its uid.
    ''' </summary>
    Public Overridable Sub WriteToBw(ByVal bw As System.IO.BinaryWriter)
        bw.Write(CInt(Me.p_ListType))
        bw.Write(99880001)
        If Not m_odRoot Is Nothing Then
            bw.Write(m_odRoot.p_id)
        Else
            bw.Write(0L)
        End If
        bw.Write(m_bBackAdder)
    End Sub
	
    ReadOnly Property p_bBackAdder() As Boolean
        Get
            p_bBackAdder = m_bBackAdder
        End Get
    End Property
	
    ''' <summary>
    ''' Roots are compared by reference and signatures by string, so either difference counts;
    ''' otherwise the function ends with the default False.
    ''' </summary>
    Friend Overridable Function IsDifferent(ByVal eld As CListDef) As Boolean
        If (Not m_odRoot Is eld.m_odRoot) Or (Not p_sSigniature = eld.p_sSigniature) Then
            Return True
        End If
    End Function

	''' <summary>
	''' Dereferences m_odRoot directly, so a root must be set.
	''' </summary>
	Friend ReadOnly Property p_uidRoot() As Long
		Get
			p_uidRoot = m_odRoot.p_id
		End Get
	End Property
    ''' <summary>
    ''' False when there is no root or the root carries the IsInvallid flag; otherwise the subclass
    ''' decides through DoIsVallid.
    ''' </summary>
    Public Function p_bIsVallid() As Boolean
        If Not m_odRoot Is Nothing Then
            If (m_odRoot.p_Flags And EObjDefFlags.IsInvallid) <> 0 Then Return False
        Else
            Return False
        End If
        Return DoIsVallid()
    End Function

    Public Overridable Function DoIsVallid() As Boolean
        Return True
    End Function

    Public Sub New(ByVal odRoot As IObjDef, ByVal bBackAdder As Boolean)
        m_odRoot = odRoot

        gAssert(m_odRoot IsNot Nothing, "")
        m_bBackAdder = bBackAdder
    End Sub

    Public ReadOnly Property p_odRoot() As IObjDef
        Get
            Return m_odRoot
        End Get
    End Property
End Class
End Namespace
