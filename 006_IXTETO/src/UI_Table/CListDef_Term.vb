' List definition whose list is the result of a calculation term, evaluated with the root object
' definition as its context. Its stream data follows the base part as marker 23110001, a Boolean
' saying whether a term follows, and then the term. p_etList works out the element type of the
' list from the term's return type, and GetListObjTypeWithCheck only does this after the term
' passes IsOkToExecute. The supplier built by MakeListSupplier receives this definition through
' SetEld.
Option Strict Off
Option Explicit On
Imports IXTETO.calc
Imports IXTETO.Store
Imports IXTETO.general

Namespace UI_Table
Friend Class CListDef_Term
    Inherits CListDef

    Private m_termList As IXTETO.calc.CTerm

    ''' <summary>
    ''' The term is cloned so the copy can be changed without altering this definition's term; a
    ''' missing term stays Nothing.
    ''' </summary>
    Public Overrides Function Clone() As CListDef
        Dim el As CListDef_Term
        Dim termList As CTerm
        termList = Nothing
        If Not m_termList Is Nothing Then termList = m_termList.Clone
        el = New CListDef_Term(m_odRoot, termList, m_bBackAdder)

        Return el
    End Function


    Public Sub New(ByVal env As IEnv, ByVal br As System.IO.BinaryReader)
        MyBase.New(env, br)

        Dim iMark As Integer
        iMark = br.ReadInt32
        If iMark = 23110001 Then
            Dim bTermExists As Boolean
            bTermExists = br.ReadBoolean()
            ' A definition written with no term reads back with a new CTermPassThru, not Nothing.
            If bTermExists Then
                m_termList = gBrGetTerm(env, br)
            Else
                m_termList = New CTermPassThru(env)
            End If
        Else
            Throw New System.IO.IOException("Stream corruption at CListDef_Field")
        End If
    End Sub

    Public Overrides Sub WriteToBw(ByVal bw As System.IO.BinaryWriter)
        MyBase.WriteToBw(bw)
        bw.Write(23110001)
        ' The Boolean written here lets the reader know whether term data follows.
        If Not m_termList Is Nothing Then
            bw.Write(True)
            m_termList.WriteToBw(bw)
        Else
            bw.Write(False)
        End If
    End Sub

    ''' <summary>
    ''' No term-specific check is made, so validity rests only on the base root check.
    ''' </summary>
    Public Overrides Function DoIsVallid() As Boolean
        DoIsVallid = True
    End Function

	Public Overrides Function MakeListSupplier(ByVal env As IEnv, ByVal store As IXTETO.Store.CStore) As CListSupplier
        Dim lst As New CListSupplier_Term(env, store)
        lst.SetEld(Me)
        MakeListSupplier = lst
	End Function

    
    Public Overrides ReadOnly Property p_ListType() As EListType
        Get
            Return EListType.Term
        End Get
    End Property

    
    ''' <summary>
    ''' After the base check, terms are compared by reference, so a cloned term with the same syntax
    ''' still counts as different.
    ''' </summary>
    Friend Overrides Function IsDifferent(ByVal el As CListDef) As Boolean
        If MyBase.IsDifferent(el) Then Return True

        If IsType(el, GetType(CListDef_Term)) Then
            Dim eldTerm As CListDef_Term
            eldTerm = el
            Return (m_termList IsNot eldTerm.m_termList)
        End If
    End Function


    ReadOnly Property p_termList() As CTerm
        Get
            p_termList = m_termList
        End Get
    End Property

	Public Sub New(ByVal odRoot As IObjDef, ByVal termList As CTerm, ByVal bBackAdder As Boolean)
		MyBase.New(odRoot, bBackAdder)
		m_termList = termList
	End Sub

    Friend Overrides Function GetListObjTypeWithCheck(ByVal env As IEnv) As IXTETO.Element.CElementType
        ' IsOkToExecute is checked in the root's context first, so p_etList only runs for a term
        ' that can execute.
        If Not m_termList Is Nothing AndAlso m_termList.IsOkToExecute(p_dtCalcContext, "") Then
            Return Me.p_etList(env)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' An Obj type keyed by the root's uid, so the term is checked and typed as running on a root
    ''' object; with no root the context type is none.
    ''' </summary>
    ReadOnly Property p_dtCalcContext() As CDataType
        Get
            If Not m_odRoot Is Nothing Then
                p_dtCalcContext = New CDataType(EDataType.Obj, m_odRoot.p_id)
            Else
                p_dtCalcContext = New CDataType(EDataType.none)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Result is Nothing unless a root and a term exist, the term's return type has no error and
    ''' reduces to ObjCollection. The collection's element type is looked up through env; an exact
    ''' CElementType is returned as is, a CObjDef_RowContext gives its host element type, and any
    ''' other type gives Nothing. The checks use exact type equality, so a subclass of either type
    ''' is not matched.
    ''' </summary>
    Default ReadOnly Property p_etList(ByVal env As IEnv) As IXTETO.Element.CElementType
        Get
            Dim et_Renamed As IXTETO.Element.CElementType
            If (Not m_odRoot Is Nothing) And (Not m_termList Is Nothing) Then
                Dim ret2 As Object
                Dim dt As CDataType
                Dim sError As String
                sError = ""
                dt = m_termList.GetReturnType(p_dtCalcContext, sError)

                If (Not dt Is Nothing) And sError = "" Then
                    If ConvertDataTypeToCalcOnlyDataType(dt.m_dt) = EDataType.ObjCollection Then
                        ret2 = env.GetObjDef(dt.p_uidElementType, EGhost.No)
                        If Not ret2 Is Nothing Then
                            If ret2.GetType Is GetType(IXTETO.Element.CElementType) Then
                                et_Renamed = ret2
                            ElseIf ret2.GetType Is GetType(CObjDef_RowContext) Then
                                et_Renamed = CType(ret2, CObjDef_RowContext).p_etHost
                            End If
                        End If
                    End If
                End If
            End If

            p_etList = et_Renamed
        End Get
    End Property

    ''' <summary>
    ''' For example, a root named "Order" with term syntax "Lines" gives "Order:Lines"; a missing
    ''' root or term leaves its part out.
    ''' </summary>
    Public Overrides ReadOnly Property p_sSigniature() As String
        Get
            p_sSigniature = ""
            If Not m_odRoot Is Nothing Then
                p_sSigniature = p_sSigniature & m_odRoot.p_sName & ":"
            End If
            If Not m_termList Is Nothing Then
                p_sSigniature = p_sSigniature & m_termList.p_syntax
            End If
        End Get
    End Property
End Class
End Namespace
