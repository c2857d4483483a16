' Defines the abstract base for objects that supply a list of objects from a root. Subclasses set
' the root through SetRootEiid and report through p_bAbleToGenerateList whether a list can be
' produced. They resolve the list in ResolveToZObj_try, and use p_bCacheNeedsUpdate and
' Event_CacheUpdated to skip or record a refresh. The base keeps the store and environment it was
' built with, plus two private cycle ids that ClearCache resets to zero.
Imports IXTETO.Element
Imports IXTETO.general
Imports IXTETO.calc

Namespace UI_Table
Friend MustInherit Class CListSupplier
    Protected m_store As Store.CStore
    Private m_idGarbageCollectionCycle As Integer = 0
    Private m_idUpdateCycleCache As Integer = 0
    Protected m_env As calc.IEnv

    Public MustOverride ReadOnly Property p_eiidRoot() As calc.IObj
    Public MustOverride Sub SetRootEiid(ByVal eiidTables As CEIID, ByVal objRoot As calc.IObj)
    Public MustOverride Overloads Sub ClearHost()
    Public Overridable ReadOnly Property p_fReal() As CField
        Get
            Return Nothing
        End Get
    End Property
    Friend Overridable ReadOnly Property p_bIsInNeedOfInitializing() As Boolean
        Get
            ' Only -1 in either cycle id means initialising is needed. In this class both private
            ' ids only ever hold 0, so the result is False unless a subclass overrides it.
            Return m_idGarbageCollectionCycle = -1 Or m_idUpdateCycleCache = -1
        End Get
    End Property
    Public Overridable Overloads Sub ClearCache()
        m_idGarbageCollectionCycle = 0
        m_idUpdateCycleCache = 0
    End Sub
    Friend Overridable ReadOnly Property p_bIsVallid() As Boolean
        Get
            If m_store Is Nothing Then Return False
            If m_env Is Nothing Then Return False
            Return True
        End Get
    End Property
    Protected Sub ResetUpdateCacheId()
        m_idUpdateCycleCache = 0
    End Sub
    Public Sub New(ByVal env As calc.IEnv, ByVal store As Store.CStore)
        m_env = env
        m_store = store
    End Sub
    Friend Overridable ReadOnly Property p_bAbleToGenerateList() As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overridable Function ResolveToZObj_try(ByVal ua As calc.CUpdateArgs, ByRef zEiids As calc.ZObj) As general.ETryOpenResult
        Return general.ETryOpenResult.OK
    End Function
    Public Overridable Function p_bCacheNeedsUpdate(ByVal ua As calc.CUpdateArgs) As Boolean
        ' The default always asks for a refresh; CListSupplier_Term combines this with its own
        ' cycle check through AndAlso.
        Return True
    End Function
    Public Overridable Sub Event_CacheUpdated(ByVal ua As calc.CUpdateArgs)

    End Sub

End Class
End Namespace
