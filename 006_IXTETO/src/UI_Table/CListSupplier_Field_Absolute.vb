' Supplies the list held in one list field of a root element. The root comes from SetRootEiid,
' filtered through the overridable ChooseARoot, and the field definition from SetListDef; when the
' root's element type is not the field's parent type, SetRootEiid drops the field definition.
' ResolveToZObj_try makes the root occupied, opens the field and hands back either its plain or
' its apparent list. Freshness is tracked by storing the root element's local update version in
' Event_CacheUpdated and comparing it in p_bCacheNeedsUpdate; -1 marks the list as not yet synced.
Imports IXTETO.Element
Imports IXTETO.general
Imports IXTETO.calc

Namespace UI_Table
Friend Class CListSupplier_Field_Absolute
    Inherits CListSupplier
    ' kinda a field list def only? or also a pure eiid list
    Protected m_eiidRoot As CEIID
    Protected m_ldf As CListDef_Field
    Protected m_fdList As CFieldDef
    ''' <summary>
    ''' -1 means not synced with the root element. ClearCache and SetRootEiid set it;
    ''' Event_CacheUpdated replaces it with the element's current version.
    ''' </summary>
    Protected m_iRootElementLocalUpdateVersion As Integer = -1
    ''' <summary>
    ''' Copied from the list def in SetListDef; in ResolveToZObj_try it chooses between the field's
    ''' apparent list and its plain list.
    ''' </summary>
    Protected m_bApparant As Boolean

    Public Overrides ReadOnly Property p_fReal() As CField
        Get
            ' Gives the live field only when the root is occupied and a field definition is set;
            ' otherwise Nothing.
            If Not modElement.IsEiidOccupied(m_eiidRoot) Then
                Return Nothing
            Else
                If m_fdList Is Nothing Then Return Nothing
                Return (m_eiidRoot.p_e.p_field(m_fdList.p_id))
            End If
        End Get
    End Property
    ''' <summary>
    ''' The def is taken only when its field id names a CFieldDef on the def's root object
    ''' definition. If it does not, or the def has no root object definition, all three fields keep
    ''' their old values.
    ''' </summary>
    Public Sub SetListDef(ByVal ldf As CListDef_Field)
        If ldf.p_odRoot IsNot Nothing Then
            Dim pd As calc.IPropDef = ldf.p_odRoot(ldf.p_fid)
            If modGeneral.isType(pd, GetType(CfieldDef)) Then
                ' must maybe reference this from a text
                m_fdList = pd
                m_ldf = ldf
                m_bApparant = ldf.p_bIsApparant
            End If
        End If
    End Sub

    Public Overrides Sub ClearHost()
        m_eiidRoot = Nothing
        ClearCache()
    End Sub

    Friend Overrides ReadOnly Property p_bIsInNeedOfInitializing() As Boolean
        Get
            ' Needs initialising when the root version is unsynced or when the base class reports
            ' so.
            Return m_iRootElementLocalUpdateVersion = -1 Or MyBase.p_bIsInNeedOfInitializing()
        End Get
    End Property

    Public Overrides Sub ClearCache()
        ' Reset before the base call so the list is marked unsynced along with the base cycle ids.
        m_iRootElementLocalUpdateVersion = -1
        MyBase.ClearCache()
    End Sub
    ''' <summary>
    ''' The default picks the tables eiid; CListSupplier_Field overrides this to take the passed
    ''' root object instead.
    ''' </summary>
    Public Overridable Function ChooseARoot(ByVal eiidTables As CEIID, ByVal objRoot As calc.IObj) As calc.IObj
        Return eiidTables
    End Function
    Public Overrides Sub SetRootEiid(ByVal eiidTables As CEIID, ByVal objr As calc.IObj)

        Dim objChosenRoot As calc.IObj = ChooseARoot(eiidTables, objr)
        Dim eiid As CEIID = Nothing
        ' Only an object whose exact runtime type is CEIID is accepted. A subclass of CEIID, or
        ' any other IObj, leaves eiid as Nothing, and the root is cleared.
        If objChosenRoot IsNot Nothing AndAlso objChosenRoot.GetType Is GetType(CEIID) Then eiid = CType(objChosenRoot, CEIID)
        If Not modElement.IsEiidEmptyOrNothing(eiid) Then
            m_eiidRoot = eiid

            If m_fdList IsNot Nothing Then
                ' A field definition whose parent type differs from the new root's element type is
                ' dropped, so the root and field always share an element type.
                If m_eiidRoot.p_et IsNot m_fdList.p_etParent Then m_fdList = Nothing
            End If
        Else
            m_eiidRoot = Nothing
        End If
        ' Every call marks the list unsynced, even one that clears the root.
        m_iRootElementLocalUpdateVersion = -1
    End Sub

    Public Sub New(ByVal env As calc.IEnv, ByVal store As Store.CStore)
        MyBase.New(env, store)
    End Sub
    Public ReadOnly Property p_etApparantTarget() As Element.CElementType
        Get
            If m_fdList IsNot Nothing Then Return m_fdList.p_etAparantRefType
            Return Nothing
        End Get
    End Property

    Friend Overrides ReadOnly Property p_bIsVallid() As Boolean
        Get
            If m_fdList IsNot Nothing Then
                If Not m_fdList.p_bIsVallid Then Return False
            End If
            Return MyBase.p_bIsVallid
        End Get
    End Property
    Public ReadOnly Property p_fdList() As CFieldDef
        Get
            Return m_fdList
        End Get
    End Property
    Public ReadOnly Property p_etRoot() As CElementType
        Get
            ' The field definition's parent type takes precedence over the root's own type;
            ' SetRootEiid drops a field definition whose parent type differs from the root's.
            If m_fdList IsNot Nothing Then
                Return m_fdList.p_etParent
            ElseIf m_eiidRoot IsNot Nothing Then
                Return m_eiidRoot.p_et
            Else
                Return Nothing
            End If
        End Get
    End Property


    Friend Overrides ReadOnly Property p_bAbleToGenerateList() As Boolean
        Get
            If modElement.IsEiidEmptyOrNothing(m_eiidRoot) Then
                Return False
            Else
                If m_fdList Is Nothing Then
                    Return False
                Else
                    Return True
                End If
            End If
        End Get
    End Property

    Public Overrides Function p_bCacheNeedsUpdate(ByVal ua As calc.CUpdateArgs) As Boolean
        ' Refresh when there is no occupied root, or when the element's version has moved since
        ' Event_CacheUpdated stored it. For example, stored 3 with the element now at 4 gives
        ' True. OrElse keeps p_e from being read on an unoccupied root.
        Return Not modElement.IsEiidOccupied(m_eiidRoot) OrElse (m_iRootElementLocalUpdateVersion <> m_eiidRoot.p_e.p_iLocalUpdateVersion)
    End Function
    ''' <summary>
    ''' Storing the current version makes the next check False until the element changes; an
    ''' unoccupied root leaves the stored version unchanged.
    ''' </summary>
    Public Overrides Sub Event_CacheUpdated(ByVal ua As calc.CUpdateArgs)
        ' has actual list been updated? I imagine this would work best in real time...
        If modElement.IsEiidOccupied(m_eiidRoot) Then m_iRootElementLocalUpdateVersion = m_eiidRoot.p_e.p_iLocalUpdateVersion
    End Sub
    Public ReadOnly Property p_bIsApparant() As Boolean
        Get
            Return m_bApparant
        End Get
    End Property

    Public Overrides Function ResolveToZObj_try(ByVal ua As calc.CUpdateArgs, ByRef zEiids As calc.ZObj) As general.ETryOpenResult
        ' I think that if there is an eiid, there is an element by that time ?

        Dim tr As ETryOpenResult = ETryOpenResult.OK
        ' A non-empty root and a field definition are both required; otherwise the result is
        ' GeneralFailure and zEiids is left untouched.
        If Not modElement.IsEiidEmptyOrNothing(m_eiidRoot) And m_fdList IsNot Nothing Then
            ' The root must be occupied before its element's field is read; any non-OK result is
            ' returned as is.
            tr = m_eiidRoot.EnsureOccupied_try()
            If tr <> ETryOpenResult.OK Then Return tr

            ' A root element with no field for this id gives Invallid.
            Dim f As CField = CType(m_eiidRoot.p_e.p_field(m_fdList.p_id), CField)
            If f IsNot Nothing Then
                ' do we need to ensure open its parent first? or just this one, which may be null at the time, if that is how ensure open handels it?
                tr = f.EnsureOpen_try(False)
                If tr <> ETryOpenResult.OK Then Return tr
                ' The apparent flag taken from the list def decides which of the field's two lists
                ' is handed back.
                If p_bIsApparant Then
                    zEiids = f.m_zeiidAparantList
                Else
                    zEiids = f.m_zeiidList
                End If
            Else
                tr = ETryOpenResult.Invallid
            End If
        Else
            tr = ETryOpenResult.GeneralFailure
        End If
        Return tr
    End Function
    Friend ReadOnly Property p_sTitle() As String
        Get
            Dim sRet As String = ""
            ' The title is the root element type's name, plus the key in quotes when it is not
            ' empty. For example, type Order with key 17 gives Order - '17'; an unoccupied root
            ' gives an empty string.
            If m_eiidRoot.p_bIsOccupied Then
                sRet &= m_eiidRoot.p_et.m_sName
                Dim sKey As String = m_eiidRoot.p_e.p_sKey
                If sKey <> "" Then
                    sRet &= " - '" & sKey & "'"
                End If
            End If
            Return sRet
        End Get
    End Property
    Friend ReadOnly Property m_sDisplayPath() As String
        Get
            If m_fdList Is Nothing Then Return ""
            ' For example, parent type Customer and field Orders give Customer.Orders; with no
            ' field definition the result is empty.
            Return m_fdList.p_etParent.p_sName & "." & m_fdList.p_sName
        End Get
    End Property
    Friend ReadOnly Property p_fRealListHost() As CField
        Get
            If m_eiidRoot IsNot Nothing And m_fdList IsNot Nothing Then
                If IsEiidOccupied(m_eiidRoot) Then
                    Return m_eiidRoot.p_e.p_field(m_fdList.p_id)
                End If
            End If
            Return Nothing
        End Get
    End Property

    Friend Sub Dispose()
        ' Only the store reference is dropped; the root, field definition and stored version are
        ' kept.
        If m_store Is Nothing Then Return
        m_store = Nothing
    End Sub

    Public Overrides ReadOnly Property p_eiidRoot() As IObj
        Get
            Return m_eiidRoot
        End Get
    End Property
End Class
End Namespace
