' Declares contracts linking element lists to their hosts. These are a list manager that takes
' part in update bubbling, garbage-collection marking and observer registration; observers told
' when a flattened session ends, identified by a string key; a supplier of 64-bit object
' definition ids; and a bolt-on that installs types and root instances on a database.
Namespace GenericUI
    Friend Interface IEiidListManager
        Inherits IXTETO.general.IUpdateBubbleConsumer

        Sub MarkNonGarbage(ByVal idGarbageCollectionCycle As calc.CUpdateArgs)

        Sub RegisterObserver(ByVal fo As IFlattenedListObserver)

        Sub UnRegisterObserver(ByVal fo As IFlattenedListObserver)

        Function MakeCheckState() As TestScript.CCheckState

        ReadOnly Property p_bisVallid() As Boolean
        ReadOnly Property m_etRef() As Element.CElementType
        ReadOnly Property p_azEiids() As CList_Eiid


    End Interface

    Friend Interface IObjDefIdSupplier
        Function GetNextObjDefId() As Int64
    End Interface

    Friend Interface IFlattenedListObserver
        Function Event_EndOfFlattenedSession_try(ByVal flSender As Object, ByVal e As CEventArgs_EndOfFlattenedSession, ByVal ua As calc.CUpdateArgs) As general.ETryOpenResult
        ReadOnly Property p_sFlattenedObserverKey() As String
    End Interface

    Friend Interface IBoltOn


        Sub InstallTypesOnDataBase(ByVal db As Element.CDataBase)

        Sub InstallRootInstancesOnDataBase(ByVal db As Element.CDataBase)

    End Interface
End Namespace
