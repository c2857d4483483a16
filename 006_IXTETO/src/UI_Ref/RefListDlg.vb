' Builds and fills drop-down lists of object references, and formats reference values for display.
' CFormatter_R and CFormatter_BoundAgrRef render a CEIID value as its linked title. modRef removes
' a leading "P" from a reference format string and passes the rest to
' CMenuListSpec.MakeMenuListSpecFromString, which parses it into one source term ("S") or into
' named sublists ("M"). MakeSourceDropDown_val then resolves those terms against a host object and
' turns each sorted ZObj result into CRefDropDownItem entries in a WDropDown. If no read session
' is open, it retries once inside a session it opens itself. p_sFormatString writes a spec back
' out in the same syntax.
Imports IXTETO.Parser 'stores the Stext struct
Imports IXTETO.general
Imports IXTETO.Element
Imports IXTETO.calc
Imports IXTETO.UI_General
Imports IXTETO.UI_Format
Imports IXTETO.UI_Help
Imports IXTETO.Store
Imports IXTETO.UI_Table




Namespace UI_Ref

''' <summary>
''' Renders reference values through GetFormattedLinkedTitle_try and passes it the link-or-plain
''' choice held in m_FormatAsLink.
''' </summary>
Friend Class CFormatter_R
    Inherits CFormatter 'Base class for reference formatters.

    Private m_FormatAsLink As EFormatAsLink = EFormatAsLink.No

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Nothing sorts before any object and two Nothings are equal. Otherwise IObj.CompareTo
    ''' decides, so v1 must be an IObj or the cast throws.
    ''' </summary>
    Friend Overrides Function CompareObjects(ByVal v1 As Object, ByVal v2 As Object) As ECompareResults
        If v1 Is Nothing Then
            If v2 Is Nothing Then
                '   the same
                CompareObjects = ECompareResults.EqualTo
            Else
                CompareObjects = ECompareResults.LessThan
            End If
        ElseIf v2 Is Nothing Then
            CompareObjects = ECompareResults.GreaterThan
        Else
            ' A CompareTo result outside -1..1, such as 2, falls to Case Else and is treated as
            ' equal rather than greater.
            Select Case CType(v1, IObj).CompareTo(v2)
                Case -1 : CompareObjects = ECompareResults.LessThan
                Case 0 : CompareObjects = ECompareResults.EqualTo
                Case 1 : CompareObjects = ECompareResults.GreaterThan
                Case Else : CompareObjects = ECompareResults.EqualTo
            End Select
        End If
    End Function

    Public ReadOnly Property p_ShowAsLink() As EFormatAsLink
        Get
            Return m_FormatAsLink
        End Get
    End Property

    ''' <summary>
    ''' Runs after the base class has taken the new typed format. For a Reference type it strips the
    ''' type from the string, and in every path it leaves m_FormatAsLink at No.
    ''' </summary>
    Public Overrides Sub Event_TypedFormatChanged()
        MyBase.Event_TypedFormatChanged()
        '   capture the initial state of whether to we to display as text or as links
        Dim sFormatString As String = ""
        If p_sTypedFormat <> "" Then
            '   Strip of the T from the format string and store it
            Dim Type As EFormatType
            Type = FormatString_ToType(p_sTypedFormat, "")
            If Type = EFormatType.Reference Then
                '   free up the format string of the type
                sFormatString = FormatString_StripType(p_sTypedFormat)
            End If
        End If
        m_FormatAsLink = EFormatAsLink.No
    End Sub

    Friend Overrides Function GetRenderer() As IRenderer
        Return New CLineLayout
    End Function

    ''' <summary>
    ''' The value is cast to CEIID, so a value of any other non-Nothing type makes the cast throw.
    ''' </summary>
    Friend Overrides Function GetFormattedDisplayTextFromObject_try(ByVal value As Object, ByRef sRet As String) As ETryOpenResult
        Return GetFormattedLinkedTitle_try(CType(value, CEIID), sRet, p_ShowAsLink)
    End Function

    ''' <summary>
    ''' AndAlso means f is cast to CFormatter_R only after the base comparison passes. Two
    ''' formatters match only if they also share the same link setting.
    ''' </summary>
    Public Overrides Function IsSameAs(ByVal f As CFormatter) As Boolean
        Return MyBase.IsSameAs(f) AndAlso CType(f, CFormatter_R).m_FormatAsLink = m_FormatAsLink
    End Function
End Class

'  6/30/03  Class CFormatter_BoundAgrRef
Friend Class CFormatter_BoundAgrRef
    Inherits CFormatter_R

    Private m_store As CStore

    ''' <summary>
    ''' Returns True unconditionally, reporting that rendered data may change independently of the
    ''' value.
    ''' </summary>
    Public Overrides ReadOnly Property p_bRenderableDataMightChangeIndependantlyOfValue() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Parsing from text is always refused: sError receives the message and Nothing is returned, so
    ''' callers must check sError.
    ''' </summary>
    Friend Overrides Function GetObjectFromStringValue(ByVal value As String, ByRef sError As String) As Object
        sError = "It is not possible to cast a string to an aggregate reference."
        Return Nothing
    End Function

    Public Sub New(ByVal store As CStore, ByVal sTypedFormat As String)
        m_store = store
        p_sTypedFormat = sTypedFormat
    End Sub

    ''' <summary>
    ''' Reference identity: two distinct CEIID objects are never treated as the same value, even if
    ''' their contents match.
    ''' </summary>
    Friend Overrides Function DoIsSame(ByVal v1 As Object, ByVal v2 As Object) As Boolean
        Return v1 Is v2
    End Function

    Friend Overrides Function GetEmptyEditControl(ByVal AccessMode As EAccessMode) As IMyControl
        gStop()
        Return Nothing
    End Function

    ''' <summary>
    ''' Marks a held CEIID as live for the given collection cycle. An empty reference (Nothing) is
    ''' skipped.
    ''' </summary>
    Friend Overrides Sub MarkNonGarbage(ByVal value As Object, ByVal idGarbageCollectionCycle As CUpdateArgs)
        If Not value Is Nothing Then
            Dim eiid As CEIID = CType(value, CEIID)
            eiid.MarkAsNonGarbage(idGarbageCollectionCycle)
        End If
    End Sub

End Class


Public Class CRefInit
    '   Only used to force the contructor to run at start up time
End Class

Friend Module modRef
    ''' <summary>
    ''' The field initializer constructs a CRefInit when the module is first initialized.
    ''' </summary>
    Private g_RefInit As New CRefInit     'Used to get sub New to run at start up time

    Friend g_cmControlAgrRef As UI_Commands.CCmdManager

    ''' <summary>
    ''' sRefFormatString is ByRef, so the caller gets back the string with the "P" flag removed. For
    ''' example, "PSx" leaves "Sx", which is then parsed into the menu spec.
    ''' </summary>
    Public Function BrakeDownRefFormatString( _
        ByVal store As CStore, _
        ByVal env As IEnv, _
        ByRef sRefFormatString As String, _
        ByRef FormatLink As EFormatAsLink) As CMenuListSpec
        FormatLink = GetFormatFromLinkFromRefFormatStringAndStrip(sRefFormatString, EStrip.Yes)
        Return CMenuListSpec.MakeMenuListSpecFromString(store, env, sRefFormatString)
    End Function

    ''' <summary>
    ''' Only a leading "P" is examined. With Strip = Yes it is removed ("Pabc" becomes "abc", "P"
    ''' alone becomes ""), and any other string is left unchanged. The final Return makes the result
    ''' EFormatAsLink.No on every path.
    ''' </summary>
    Public Function GetFormatFromLinkFromRefFormatStringAndStrip(ByRef sFormatString As String, ByVal Strip As EStrip) As EFormatAsLink
        GetFormatFromLinkFromRefFormatStringAndStrip = EFormatAsLink.Yes
        If sFormatString.Length > 0 Then
            If sFormatString.Chars(0) = "P"c Then
                GetFormatFromLinkFromRefFormatStringAndStrip = EFormatAsLink.No
                If Strip = EStrip.Yes Then
                    If sFormatString.Length > 1 Then
                        sFormatString = sFormatString.Substring(1)
                    Else
                        sFormatString = ""
                    End If
                End If
            End If
        End If
        Return EFormatAsLink.No
    End Function

    ''' <summary>
    ''' Builds the "AgRef" command manager: Load (mapped to Browse), Clear and a help item between
    ''' separators. It is registered without a toolbar.
    ''' </summary>
    Friend Sub RegisterCmdManagers(ByVal store As CStore, ByVal cmr As UI_Commands.CCmdManager_Repository)
        g_cmControlAgrRef = New UI_Commands.CCmdManager(Nothing, "AgRef", "Reference", GetType(ERefCommands))
        g_cmControlAgrRef.aAddCommand("Load", ERefCommands.Browse, ECommandIDFlags.CIDF_Nothing, UI_Commands.ECmdType.Click, Keys.None, "")
        g_cmControlAgrRef.aAddCommand("Clear", ERefCommands.Clear, ECommandIDFlags.CIDF_Nothing, UI_Commands.ECmdType.Click, Keys.None, "")
        g_cmControlAgrRef.AddSeparator("")
        g_cmControlAgrRef.AddHelpMenuItem(store, modHelp.k_linkdescHelpLink_AgrRef_Intro, ERefCommands.HelpWithAgrRefs, "", UI_Commands.EEnableType.GlobalHelp)
        g_cmControlAgrRef.AddSeparator("")
        cmr.RegisterCmdManagerWithougToolBar(g_cmControlAgrRef)
    End Sub

End Module

''' <summary>
''' One named sublist: its title, and the term whose resolved value supplies that submenu's entries.
''' </summary>
Friend Class CSubListDef
    Friend m_sName As String
    Friend m_termList As CTerm

    Public Sub New(ByVal sName As String, ByVal termList As CTerm)
        m_sName = sName
        m_termList = termList
    End Sub
End Class


''' <summary>
''' Popup item that shows a named group of reference items only as a submenu, with no tooltip.
''' </summary>
Friend Class CSubListOfLinks
    Implements general.IPopupItem

    Friend m_zRddi() As CRefDropDownItem
    Friend m_sName As String = "SubList"

    Public Overrides Function ToString() As String
        Return m_sName
    End Function

    Public Sub New(ByVal sName As String, ByVal zRddi() As CRefDropDownItem)
        m_sName = sName
        m_zRddi = zRddi
    End Sub

    Public ReadOnly Property p_ExtenderToolTip() As CToolTipDesc Implements general.IPopupItem.p_ExtenderToolTip
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property p_PopupStyle() As EPopupStyle Implements general.IPopupItem.p_PopupStyle
        Get
            Return EPopupStyle.SubOnly
        End Get
    End Property

    ''' <summary>
    ''' A new Collection is built on each read, so changes made to the returned collection never
    ''' touch m_zRddi.
    ''' </summary>
    Public ReadOnly Property p_zItems() As Microsoft.VisualBasic.Collection Implements general.IPopupItem.p_zItems
        Get
            p_zItems = New Microsoft.VisualBasic.Collection
            Dim rddi As CRefDropDownItem
            For Each rddi In m_zRddi
                p_zItems.Add(rddi)
            Next
        End Get
    End Property
End Class

''' <summary>
''' Drop-down entry pairing an object with its instance title, read once when the entry is
''' constructed. ToString returns that title, so it is the text shown in the list.
''' </summary>
Friend Class CRefDropDownItem
    Friend m_obj As IObj
    Friend m_sTitle As String = ""

    Public Overrides Function ToString() As String
        Return m_sTitle
    End Function

    Public Sub New(ByVal obj As IObj)
        gAssert(Not obj Is Nothing, "")
        If Not obj Is Nothing Then
            m_obj = obj
            m_sTitle = obj.p_sInstanceTitle
        End If
    End Sub


End Class

''' <summary>
''' Holds either one source term (OneOnly) or a collection of named sublists (Multiple). Setting
''' p_termSingle or calling AddSubList switches the mode, and the last call made decides it.
''' </summary>
Friend Class CMenuListSpec

    Private m_MenuListSpecType As EMenuListSpecType = EMenuListSpecType.None
    Private m_termSingle As CTerm
    Private m_zSubMenus As Microsoft.VisualBasic.Collection = New Microsoft.VisualBasic.Collection

    ''' <summary>
    ''' Resolves termList against the host and returns the resolver's result. Items are produced
    ''' only when the value is exactly a ZObj and sorts successfully. A Nothing value, a value of
    ''' another type, or a non-empty sError still returns OK, but with an empty array.
    ''' </summary>
    Public Function MakeListOfDropDownRefs_try( _
        ByVal ua As CUpdateArgs, _
        ByVal eiidHost As IObj, _
        ByVal termList As CTerm, _
        ByRef aRddiRet() As CRefDropDownItem) As ETryOpenResult
        MakeListOfDropDownRefs_try = ETryOpenResult.OK
        ' A zero-length array lets callers loop over the result even when nothing is produced.
        ReDim aRddiRet(-1)
        Dim val As Object
        Dim sError As String = ""
        MakeListOfDropDownRefs_try = termList.Resolve_try( _
            eiidHost, _
            New CResAssist(eiidHost), _
            ua, sError, val)
        If MakeListOfDropDownRefs_try = ETryOpenResult.OK And sError = "" Then
            If Not val Is Nothing Then
                If val.GetType Is GetType(ZObj) Then
                    Dim refSet As ZObj = CType(val, ZObj)

                    Dim Sorted As ZObj = Nothing
                    MakeListOfDropDownRefs_try = refSet.Sort_try(Sorted)
                    If MakeListOfDropDownRefs_try = ETryOpenResult.OK Then
                        If Not Sorted Is Nothing Then
                            ' The array is sized from refSet.Count and filled in the order of the
                            ' sorted copy.
                            ReDim aRddiRet(refSet.Count - 1)
                            Dim iReturn As Integer = 0
                            Dim obj As IObj
                            For Each obj In Sorted
                                aRddiRet(iReturn) = New CRefDropDownItem(obj)
                                iReturn += 1
                            Next
                        End If
                    End If
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Adds the resolved items straight into the drop-down as a flat, ungrouped list. On failure
    ''' nothing is added and the failure code is returned.
    ''' </summary>
    Private Function AddListOfRefLinksToDropDown_try( _
        ByVal eiidHost As IObj, _
        ByVal termList As CTerm, _
        ByVal DropDown As WDropDown, _
        ByVal ua As CUpdateArgs) As ETryOpenResult
        AddListOfRefLinksToDropDown_try = ETryOpenResult.OK
        Dim aRddi() As CRefDropDownItem
        AddListOfRefLinksToDropDown_try = MakeListOfDropDownRefs_try(ua, eiidHost, termList, aRddi)
        If AddListOfRefLinksToDropDown_try = ETryOpenResult.OK Then
            Dim rddi As CRefDropDownItem
            For Each rddi In aRddi
                DropDown.Items.Add(rddi)
            Next
        End If
    End Function

    ''' <summary>
    ''' Clears and refills the drop-down, provided the drop-down, host and env are all present;
    ''' otherwise it returns OK untouched. In Multiple mode each sublist becomes one CSubListOfLinks
    ''' popup, added in collection order.
    ''' </summary>
    Public Function MakeSourceDropDown_try( _
        ByVal store As CStore, _
        ByVal env As IEnv, _
        ByVal ua As CUpdateArgs, _
        ByVal eiidHost As IObj, _
        ByVal DropDown As WDropDown, _
        ByVal AllowEmpty As EAllowEmpty) As ETryOpenResult

        MakeSourceDropDown_try = ETryOpenResult.OK

        If Not DropDown Is Nothing And Not eiidHost Is Nothing And Not env Is Nothing Then

            Dim aRddi() As CRefDropDownItem
            '   clear this old list
            DropDown.Items.Clear()

            If AllowEmpty = EAllowEmpty.Yes Then
                ' Added before any references, so "-Empty-" is always the first item.
                DropDown.Items.Add("-Empty-")
            End If
            If p_MenuListSpecType = EMenuListSpecType.OneOnly Then
                '   simple list of links not grouped
                MakeSourceDropDown_try = AddListOfRefLinksToDropDown_try(eiidHost, p_termSingle, DropDown, ua)
            Else
                Dim subList As CSubListDef
                For Each subList In p_zSubMenus
                    MakeSourceDropDown_try = MakeListOfDropDownRefs_try(ua, eiidHost, subList.m_termList, aRddi)
                    Select Case MakeSourceDropDown_try
                        Case ETryOpenResult.OK
                            DropDown.Items.Add(New CSubListOfLinks(subList.m_sName, aRddi))
                        ' A sublist whose term fails to resolve or is invalid is left out, and the
                        ' result is reset to OK so the loop carries on with the next one.
                        Case ETryOpenResult.GeneralFailure, ETryOpenResult.Invallid
                            '   just ignore and passthrough other links...
                            Debug.Assert(False, "Is having a problem resolving a link that bad?")
                            MakeSourceDropDown_try = ETryOpenResult.OK
                        ' Any other non-OK result stops at once with that code. Sublists already
                        ' added stay in the drop-down.
                        Case ETryOpenResult.NoReadableSession, ETryOpenResult.Disconnected
                            Exit Function
                        Case Else
                            Exit Function
                    End Select
                Next
            End If
        End If
    End Function

    ''' <summary>
    ''' Wraps MakeSourceDropDown_try with a fresh update cycle. On NoReadableSession it opens a read
    ''' session, rebuilds with a new cycle, ends the session and maps the result to an EOpenResult.
    ''' A Nothing host gives the result for OK without touching the drop-down.
    ''' </summary>
    Public Function MakeSourceDropDown_val( _
            ByVal store As CStore, _
            ByVal env As IEnv, _
            ByVal eiidHost As IObj, _
            ByVal DropDown As WDropDown, _
            ByVal AllowEmpty As EAllowEmpty) As EOpenResult
        Dim db As CDataBase = store.p_db
        Dim tor As ETryOpenResult = ETryOpenResult.OK
        If Not eiidHost Is Nothing Then
            ' A binding update: the Bind flag combined with the store's recalculation policy
            ' flags, on a new recalculating cycle id.
            Dim ua As New CUpdateArgs(db.GetUpdateCycleId(EWithRecalculation.Yes), EUpdateFlags.Bind Or store.p_UpdateFlagsRecalc_PolicyAndSuspension, Nothing)

            tor = MakeSourceDropDown_try(store, env, ua, eiidHost, DropDown, AllowEmpty)

            If tor = ETryOpenResult.NoReadableSession Then
                Dim idSession As Integer = db.StartReadSessionNow
                tor = idSessionToTor(idSession)
                If tor = ETryOpenResult.OK Then
                    ' A host flagged Invallid at this point yields Invallid without a second
                    ' attempt.
                    If Not eiidHost.p_IsFlagSet(EObjFlags.Invallid) Then
                        ua = New CUpdateArgs(db.GetUpdateCycleId(EWithRecalculation.Yes), EUpdateFlags.Bind Or store.p_UpdateFlagsRecalc_PolicyAndSuspension, Nothing)
                        tor = MakeSourceDropDown_try(store, env, ua, eiidHost, DropDown, AllowEmpty)
                    Else
                        '   The host object is Invallid
                        tor = ETryOpenResult.Invallid
                    End If
                    ' If the session cannot be ended, Disconnected replaces whatever result the
                    ' rebuild produced.
                    If Not db.EndReadSession_att(idSession) Then
                        tor = ETryOpenResult.Disconnected
                    End If
                End If
            End If
        End If

        MakeSourceDropDown_val = TorToEor(tor)
    End Function

    Public Property p_MenuListSpecType() As EMenuListSpecType
        Get
            Return m_MenuListSpecType
        End Get
        Set(ByVal Value As EMenuListSpecType)
            m_MenuListSpecType = Value
        End Set
    End Property

    Public Sub AddSubList(ByVal sName As String, ByVal termList As CTerm)
        m_MenuListSpecType = EMenuListSpecType.Multiple
        m_zSubMenus.Add(New CSubListDef(sName, termList))
    End Sub

    Public ReadOnly Property p_zSubMenus() As Microsoft.VisualBasic.Collection
        Get
            Return m_zSubMenus
        End Get
    End Property

    Public Property p_termSingle() As CTerm
        Get
            Return m_termSingle
        End Get
        Set(ByVal Value As CTerm)
            m_MenuListSpecType = EMenuListSpecType.OneOnly
            m_termSingle = Value
        End Set
    End Property


    ''' <summary>
    ''' Parses a spec after trimming it. A blank spec returns Nothing. An "S" spec is followed by a
    ''' single source term; an "M" spec is followed by name:term: pairs. A term that StringToTerm
    ''' cannot convert returns Nothing. Any other leading character returns an empty spec of type
    ''' None.
    ''' </summary>
    Public Shared Function MakeMenuListSpecFromString(ByVal store As CStore, ByVal env As IEnv, ByVal sMenuListSpec As String) As CMenuListSpec
        sMenuListSpec = sMenuListSpec.Trim
        If sMenuListSpec <> "" Then

            MakeMenuListSpecFromString = New CMenuListSpec

            Dim at As Integer = 0
            Dim stextSource As SText
            Dim sSourceName As String = ""
            Dim termSource As CTerm = Nothing
            stextSource = New SText(sMenuListSpec)
            If stextSource.p_At = "S"c Then
                '   Parse out the Single Source
                stextSource.Advance()
                at = stextSource.m_at
                stextSource.SkipToChar(ChrW(0))
                sSourceName = stextSource.GetSubString(at)
                termSource = StringToTerm(sSourceName, env)
                If Not termSource Is Nothing Then
                    MakeMenuListSpecFromString.p_termSingle = termSource
                Else
                    MakeMenuListSpecFromString = Nothing
                End If
            ElseIf stextSource.p_At = "M"c Then
                stextSource.Advance()
                Dim sMenuName As String = ""
                ' Reads name:term: pairs until the end of the line. For example, "MIn:a:Out:b:"
                ' gives sublists In (term a) and Out (term b). A missing colon in any pair returns
                ' Nothing.
                While stextSource.p_CharacterizeAt <> SText.ESimType.EOL
                    '   Parse out the Single Source
                    at = stextSource.m_at
                    If stextSource.SkipToChar(":"c) Then
                        sMenuName = stextSource.GetSubString(at)
                        stextSource.Advance()
                    Else
                        MakeMenuListSpecFromString = Nothing
                        Exit Function
                    End If
                    at = stextSource.m_at
                    If stextSource.SkipToChar(":"c) Then
                        sSourceName = stextSource.GetSubString(at)
                        stextSource.Advance()
                        termSource = StringToTerm(sSourceName, env)
                        If Not termSource Is Nothing Then
                            MakeMenuListSpecFromString.AddSubList(sMenuName, termSource)
                        Else
                            MakeMenuListSpecFromString = Nothing
                            Exit Function
                        End If
                    Else
                        MakeMenuListSpecFromString = Nothing
                        Exit Function
                    End If
                End While
            End If
        End If
    End Function

    ''' <summary>
    ''' Writes the spec back in the syntax MakeMenuListSpecFromString reads, such as "S" plus the
    ''' term, or "M" plus name:term: pairs. If any term converts to "", the whole result is "". A
    ''' OneOnly spec with no term also gives "".
    ''' </summary>
    Public ReadOnly Property p_sFormatString() As String
        Get

            Dim sMenuListSpec As String = ""

            If p_MenuListSpecType = EMenuListSpecType.OneOnly Then
                If Not m_termSingle Is Nothing Then
                    sMenuListSpec &= "S"
                    Dim sTerm As String = TermToString(m_termSingle)
                    If sTerm <> "" Then
                        sMenuListSpec &= sTerm
                    Else
                        sMenuListSpec = ""
                    End If
                End If
            Else
                sMenuListSpec &= "M"
                If Not p_zSubMenus Is Nothing Then
                    Dim sub1 As CSubListDef
                    Dim sTermString As String = ""
                    Dim sTitle As String = ""
                    For Each sub1 In p_zSubMenus
                        sTermString = TermToString(sub1.m_termList)
                        sTitle = sub1.m_sName
                        If sTitle = "" Then sTitle = "SubMenu"
                        If sTermString <> "" And sTitle <> "" Then
                            sMenuListSpec &= sub1.m_sName & ":" & sTermString & ":"
                        Else
                            sMenuListSpec = ""
                            Exit For
                        End If
                    Next
                End If
            End If
            p_sFormatString = sMenuListSpec
        End Get
    End Property

    ''' <summary>
    ''' Orders drop-down items by title using String.Compare's default culture-sensitive,
    ''' case-sensitive comparison.
    ''' </summary>
    Public Class CDdiComparrer
        Implements IComparer
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
            Return String.Compare(CType(x, CRefDropDownItem).m_sTitle, CType(y, CRefDropDownItem).m_sTitle)
        End Function
    End Class

End Class
End Namespace
