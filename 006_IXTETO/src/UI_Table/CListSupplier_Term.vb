' Supplies a list by evaluating a term against a root object. SetEld gives the list def that holds
' the term and SetRootEiid gives the object; each setter clears the other when the def's root
' object definition differs from the object's. p_bAbleToGenerateList checks that the root, term,
' calculation context and def are all usable. ResolveToZObj_try opens the root, resolves the term
' and turns the value into a ZObj of the def's subject type. The recalc cycle id stored by
' Event_CacheUpdated feeds p_bCacheNeedsUpdate.
Imports ixteto.Element
Imports ixteto.general
Imports ixteto.calc

Namespace UI_Table
Friend Class CListSupplier_Term
    Inherits CListSupplier
    Private m_eld As CListDef_Term
    Private m_eiidRoot As calc.IObj
    ''' <summary>
    ''' Set from ua.m_idCycle in Event_CacheUpdated and passed to ua.RequiresRecalc; Depopulate
    ''' resets it to 0.
    ''' </summary>
    Private m_idRecalcCahce As Integer = 0

    Public Overrides Sub ClearHost()
        m_eiidRoot = Nothing
        Depopulate()
    End Sub
    Public Sub Depopulate()
        m_idRecalcCahce = 0
    End Sub
    Public Overrides Sub SetRootEiid(ByVal eiidTables As CEIID, ByVal objRoot As calc.IObj)
        ' Passing the same object again changes nothing, so the def is checked only against a
        ' newly set root; passing Nothing clears the root but keeps the def.
        If m_eiidRoot IsNot objRoot Then
            m_eiidRoot = objRoot
            If m_eiidRoot IsNot Nothing Then
                If m_eld IsNot Nothing Then
                    ' A def built for a different object definition is cleared through
                    ' SetEld(Nothing), which keeps the new root.
                    If m_eld.p_odRoot IsNot m_eiidRoot.p_ObjDef Then
                        SetEld(Nothing)
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Unlike SetRootEiid this always assigns, and on a mismatch it clears the root rather than the
    ''' def.
    ''' </summary>
    Friend Sub SetEld(ByVal eld As CListDef_Term)
        m_eld = eld
        If eld IsNot Nothing Then
            If m_eiidRoot IsNot Nothing Then
                If eld.p_odRoot IsNot m_eiidRoot.p_ObjDef Then
                    m_eiidRoot = Nothing
                End If
            End If
        End If
    End Sub

    Public Sub New(ByVal env As calc.IEnv, ByVal store As Store.CStore)
        MyBase.New(env, store)
    End Sub
    Public ReadOnly Property p_eld() As CListDef_Term
        Get
            Return m_eld
        End Get
    End Property
    Friend Overrides ReadOnly Property p_bAbleToGenerateList() As Boolean
        Get
            If m_eiidRoot IsNot Nothing Then
                ' A root flagged Invallid cannot generate a list.
                If m_eiidRoot.p_IsFlagSet(calc.EObjFlags.Invallid) Then Return False
            Else
                Return False
            End If

            If p_termList IsNot Nothing Then
                If p_dtCalcContext IsNot Nothing Then
                    Dim sErr As String = ""
                    ' The term is asked whether it can run with the def's root object type as
                    ' context; the error text is discarded.
                    If Not p_termList.IsOkToExecute(p_dtCalcContext, sErr) Then Return False
                Else
                    Return False
                End If
            Else
                Return False
            End If

            If m_eld IsNot Nothing Then
                If Not m_eld.p_bIsVallid() Then Return False
            Else
                Return False
            End If
            Return True
        End Get
    End Property
    Public ReadOnly Property p_termList() As calc.CTerm
        Get
            If m_eld IsNot Nothing Then
                Return m_eld.p_termList
            End If
            Return Nothing
        End Get
    End Property
    Private ReadOnly Property p_dtCalcContext() As calc.CDataType
        Get
            If m_eld IsNot Nothing Then
                ' The context is an object data type tied to the def's root uid, built afresh on
                ' each read.
                Return New calc.CDataType(EDataType.Obj, m_eld.p_uidRoot)
            End If
            Return Nothing
        End Get
    End Property
    Public Overrides Function p_bCacheNeedsUpdate(ByVal ua As calc.CUpdateArgs) As Boolean
        ' As the base returns True, the cycle check through ua.RequiresRecalc alone decides.
        Return ua.RequiresRecalc(m_idRecalcCahce) AndAlso MyBase.p_bCacheNeedsUpdate(ua)
    End Function
    Public Overrides Sub Event_CacheUpdated(ByVal ua As calc.CUpdateArgs)
        ' Stored so that the next p_bCacheNeedsUpdate passes this cycle to ua.RequiresRecalc.
        m_idRecalcCahce = ua.m_idCycle
        MyBase.Event_CacheUpdated(ua)
    End Sub
    Public Overrides Function ResolveToZObj_try(ByVal ua As calc.CUpdateArgs, ByRef zobjs As calc.ZObj) As general.ETryOpenResult
        Dim tr As ETryOpenResult = ETryOpenResult.OK
        If m_eiidRoot IsNot Nothing Then
            tr = m_eiidRoot.EnsureOpen_try()
            If tr = ETryOpenResult.OK Then

                Dim sSessNme As String = ""
                Dim odValueHolder As Object = Nothing
                ' An unoccupied root yields a Nothing list with an OK result.
                If m_eiidRoot.p_IsFlagSet(calc.EObjFlags.Unoccupied) Then
                    zobjs = Nothing
                Else

                    ' The root serves as both the term's subject and its resolve-assist context; a
                    ' session name and a value holder come back ByRef.
                    tr = p_termList.Resolve_try(m_eiidRoot, New calc.CResAssist(m_eiidRoot), ua, sSessNme, odValueHolder)
                    If tr = ETryOpenResult.OK Then
                        ' From here the result defaults to failure. Only a value holder that is a
                        ' ZObj turns it back to OK; a non-empty session name, no subject type or
                        ' any other holder ends as GeneralFailure.
                        tr = ETryOpenResult.GeneralFailure 'This is weird. won't resolve to field
                        If sSessNme = "" Then
                            Dim et As CElementType = Me.m_etSubject
                            If et IsNot Nothing Then
                                If odValueHolder Is Nothing Then
                                    zobjs = New calc.ZObj(et.m_uid)
                                ElseIf odValueHolder.GetType Is GetType(calc.ZObj) Then
                                    zobjs = CType(odValueHolder, calc.ZObj)
                                    Dim CGD As Object = m_env.GetObjDef(zobjs.p_uidRefObj, calc.EGhost.No)
                                    If CGD IsNot Nothing Then
                                        ' When the ZObj refers to a row-context object definition,
                                        ' each row is replaced by its host eiid in a new ZObj of
                                        ' the subject type.
                                        If CGD.GetType Is GetType(CObjDef_RowContext) Then
                                            Dim zobjsCleaned As New calc.ZObj(et.m_uid)
                                            Dim zobjsOld As calc.ZObj = zobjs
                                            ' easier than coding a merge
                                            For Each o As CRow_Element In zobjsOld
                                                zobjsCleaned.Add(o.p_eiidRowHost)
                                            Next
                                            zobjs = zobjsCleaned
                                        End If
                                    End If
                                    tr = ETryOpenResult.OK
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Else
            Return general.ETryOpenResult.GeneralFailure
        End If
        Return tr
    End Function
    Friend ReadOnly Property m_etSubject() As CElementType
        Get
            If m_eld IsNot Nothing Then
                ' The def is indexed with the environment to obtain the subject element type.
                Return m_eld(m_env)
            End If
            Return Nothing
        End Get
    End Property
    Public Overrides ReadOnly Property p_eiidRoot() As IObj
        Get
            Return m_eiidRoot
        End Get
    End Property

End Class
End Namespace
