Option Strict On
Option Explicit On
Namespace general

  ''' <summary>
  ''' A format client is independant of the physical storage of values. Hence it travels light.
  ''' </summary>
  ''' <remarks>
  ''' !!DNR.
  ''' </remarks>
  Friend MustInherit Class CFormatter

    Public Overridable ReadOnly Property p_bRequiresResizablePara() As Boolean
      Get
        Return False
      End Get
    End Property

    Public Overridable Function IsSameAs(ByVal f As CFormatter) As Boolean
      Return True
    End Function
    Public Function IsSameFormat(ByVal f As CFormatter) As Boolean
      If f Is Nothing Then Return False
      ' Two formats match only when they have the exact same runtime type. IsSameAs then compares
      ' settings, and the base version treats any two as equal.
      If Not Me.GetType Is f.GetType Then Return False
      '
      Return IsSameAs(f)
    End Function

    '=============================================================================================
    ' VISUALISATION - TYPED VISUALISATION
    '
    Public Overridable ReadOnly Property p_IsVariablePreferredHeight() As Boolean
      Get
        Return False
      End Get
    End Property

    Public Overridable Sub Event_TypedFormatChanged()
      '
      'Invisible views should subscribe to this event
      '
    End Sub


    '===========================================================================================
    Private m_sTypedFormat As String
    '
    Public Overridable Property p_sTypedFormat() As String
      Get
        Return m_sTypedFormat
      End Get
      Set(ByVal NewValue As String)
        ' The change hook runs only when the text actually differs, so assigning the same value
        ' again does not notify.
        If m_sTypedFormat <> NewValue Then
          m_sTypedFormat = NewValue
          Event_TypedFormatChanged()
        End If
      End Set
    End Property

    Public Overridable ReadOnly Property p_bRenderableDataMightChangeIndependantlyOfValue() As Boolean
      Get
        Return False
      End Get
    End Property

    Friend Overridable Sub MarkNonGarbage(ByVal value As Object, ByVal idGarbageCollectionCycle As calc.CUpdateArgs)
    End Sub

#Region "FILE >>>> UI Interface"
    '=============================================================================================
    ' FILE >>>> UI Interface
    '

    ''' <summary>
    ''' This method is used by CBaseStoreClient
    ''' </summary>
    ''' <remarks>
    ''' [LEGACY]
    ''' </remarks>
    Friend Overridable Function GetObjectFromStringValue(ByVal value As String, ByRef sError As String) As Object
      Try
        ' Only CException_FormatingError is caught: its message goes to sError and Nothing is
        ' returned. Any other exception propagates.
        Return GetObjectFromEditValue_fe(value, EErrorResponse.ThrowError)
      Catch ex As CException_FormatingError
        sError = ex.Message
      End Try
      Return Nothing
    End Function

    ''' <summary>
    ''' Effect Builder. The Renderer allows a generic control to display and set
    ''' the effect -while the effect knows the UI that is capable to access
    ''' these effects.
    ''' </summary>
    Friend Overridable Function GetRenderer() As IRenderer
      Return New CLineLayout
    End Function
    ''' <summary>
    ''' Renderer Interface -to efectize the right display mode and enable independant value.
    ''' </summary>
    Friend Overridable Function GetRenderableData_try(ByVal value As Object, ByVal Env As calc.IEnv, ByRef objectRet As Object) As ETryOpenResult
      '
      'IMPLEMENTATION FOR PATH FORMAT
      '
      Dim sRet As String = Nothing
      Dim Ret As ETryOpenResult = GetFormattedDisplayTextFromObject_try(value, sRet)
      objectRet = sRet
      Return Ret
    End Function

    ''' <summary>
    ''' STANDARD CALL... Converts the File/value (in Native) into something that can be used for DISPLAY.
    ''' <BR/>IE a date (typically "dd,mm,yy" (or a table to the various languages)) into "20/01/95".
    ''' <BR/>IE a string (typically "" expressed as {""}) into "".
    ''' <BR/>IE returns "" for a NULL (not initialised) value.
    ''' </summary>
    ''' <param name="value">The data stored at run-time by a storage client</param>
    ''' <param name="sRet">What can be displayed in the client (ei. telling the usr the 'value is NULL' if it is required of the client)</param>
    ''' <remarks>
    ''' [Overridable] This function is generally overriden down the chain <br/>
    ''' Functionality in previous classes/versions -> The GetFormattedDisplayTextFromObject can be called from outside the Object or jointly in many objectx.<br/>
    ''' - GetObjectFromStringValue: (This value used to be set at run-time by a storage client "'20/01/93'" -> {"#date#", "21/01/1993"})
    ''' - CBaseStoreClient_RawContent: (A Treeview can see an orphan as a composite node -> it therefore asks for a text-print out of the element in a comment format)
    ''' </remarks>
    Friend Overridable Function GetFormattedDisplayTextFromObject_try(ByVal value As Object, ByRef sRet As String) As ETryOpenResult
      '
      'IMPLEMENTATION FOR PATH FORMAT
      '
      Dim zResultValue As Object
      Dim Ret As ETryOpenResult = ETryOpenResult.OK
      '
      'Do we have data?
      '
      If value Is Nothing Then
        ' A Nothing value yields an empty string with OK, never an error.
        sRet = ""
        Return Ret
      End If
      '
      GetEditValueFromObject(value, zResultValue)
      If Ret <> ETryOpenResult.OK Then
        Return Ret
      End If
      '
      Dim sEditValueString As String = ""
      Try
        ' A value that cannot convert to String leaves the display text empty instead of failing.
        sEditValueString = CStr(zResultValue)
      Catch ex As Exception
        'We can return NULL string and forget about the UserDefineObjectWrapper_OR_FieldDefine if the cast is not possible
      End Try
      '
      sRet = sEditValueString
      '
      Return Ret
    End Function

#End Region

    Public Sub New()
    End Sub
    Friend Function GetStandardReadonlyLabel() As WLabel
      Dim l As New WLabel
      l.Font = New Font(l.Font, FontStyle.Regular)
      Return l
    End Function

    Friend Overridable Function CompareObjects(ByVal v1 As Object, ByVal v2 As Object) As ECompareResults
      Try
        ' Values are compared as text. If either cannot convert, the pair counts as EqualTo, so
        ' mixed content does not throw while sorting.
        CompareObjects = SmartStrCmpare(CStr(v1), CStr(v2))
      Catch ex As Exception
        CompareObjects = ECompareResults.EqualTo
      End Try
    End Function

    Friend Overridable Function GetEmptyEditControl(ByVal AccessMode As EAccessMode) As IXTETO.UI_General.IMyControl
      Return Default_GetEmptyEditControl(AccessMode, EMultiline.Yes)
    End Function
    Public Enum EMultiline
      Yes
      No
    End Enum
    Friend Function Default_GetEmptyEditControl(ByVal AccessMode As EAccessMode, ByVal Multiline As CFormatter.EMultiline) As IXTETO.UI_General.IMyControl
      If AccessMode = EAccessMode.AccessReadWrite Then
        Dim c As New IXTETO.UI_General.CTextBox(BorderStyle.None)
        c.Text = ""
        c.CausesValidation = True
        c.Multiline = False
        c.AutoSize = False
        c.Font = New Font(c.Font, FontStyle.Regular)
        ' AutoSize is off so this one-line font height holds. Multiline is switched to the
        ' requested mode only after the height is fixed.
        c.Height = c.Font.Height
        c.BackColor = System.Drawing.Color.Empty
        c.Multiline = (Multiline = EMultiline.Yes)
        c.ScrollBars = ScrollBars.None
        c.p_BorderStyle = BorderStyle.None
        Default_GetEmptyEditControl = c
      ElseIf AccessMode = EAccessMode.AccessReadOnly Then
        Default_GetEmptyEditControl = GetStandardReadonlyLabel()
      Else
        ' Any access mode other than read-write or read-only goes to gStop and returns Nothing.
        gStop()
      End If
    End Function

    Friend Function TryGetEditControl(ByVal value As Object, ByVal AccessMode As EAccessMode, ByRef mcRet As IXTETO.UI_General.IMyControl) As ETryOpenResult
      Dim zRenderable As Object
      Dim Ret As ETryOpenResult = ETryOpenResult.OK
      GetEditValueFromObject(value, zRenderable)
      If Ret <> ETryOpenResult.OK Then
        Return Ret
      End If
      Dim mc As IXTETO.UI_General.IMyControl
      mc = GetEmptyEditControl(AccessMode)
      mc.SetValue(zRenderable)
      mcRet = mc
      Return Ret
    End Function
    '
    Friend Function IsSame(ByVal v1 As Object, ByVal v2 As Object) As Boolean
      ' Two Nothing values are the same, and Nothing never matches a value, so DoIsSame only ever
      ' receives two non-null objects.
      If v1 Is Nothing And v2 Is Nothing Then Return True
      If v1 Is Nothing Then Return False
      If v2 Is Nothing Then Return False
      '
      Return DoIsSame(v1, v2)
    End Function
    Friend Overridable Function DoIsSame(ByVal v1 As Object, ByVal v2 As Object) As Boolean
      Try
        Try
          ' Compares ToString text, e.g. Integer 1 and String "1" count as the same. If ToString
          ' throws, the pair counts as the same.
          Return (v1.ToString = v2.ToString)
        Catch ex1 As Exception
          Return True
        End Try
      Catch ex2 As Exception
        Return False
      End Try
    End Function
    '
    Friend m_zUnique As Microsoft.VisualBasic.Collection
    Friend Sub StartUniqueList()
      ' Must be called before AddUniqueContender, which iterates m_zUnique and would fail on
      ' Nothing.
      m_zUnique = New Collection
    End Sub
    Friend Sub AddUniqueContender(ByVal value As Object)
      Dim vItem As Object
      ' Linear scan using IsSame: the first occurrence is kept and later duplicates are dropped.
      ' Adding n values costs up to n² comparisons.
      For Each vItem In m_zUnique
        If IsSame(vItem, value) Then
          Return
        End If
      Next
      m_zUnique.Add(value)
    End Sub
    Friend Function GetUniqueList() As Microsoft.VisualBasic.Collection
      Return m_zUnique
    End Function

    Friend Overridable Sub GetEditValueFromObject(ByVal value As Object, ByRef objectRet As Object)
      objectRet = value
    End Sub
    Friend Overridable Function GetObjectFromEditValue_fe(ByVal value As Object, ByVal ErrorResponse As EErrorResponse) As Object
      Return value
    End Function
    Friend Overridable Function IsEditValueOK(ByVal value As Object, Optional ByRef sError As String = "") As Boolean
      Try
        ' A value is valid when conversion raises no CException_FormatingError. The converted
        ' result is discarded, and other exceptions propagate.
        GetObjectFromEditValue_fe(value, EErrorResponse.ThrowError)
        Return True
      Catch ex As CException_FormatingError
        sError = SafeExMsg(ex, "Internal Error.")
        Return False
      End Try
    End Function

  End Class


  ''' <summary>
  ''' Mouse States are currently managed within a CMouseStateMachine -which links
  ''' to a multiple entries in the controls registry. CMouseState is an atomic state,
  ''' and definitely should not be confused with CMouseStatesMachine.
  ''' </summary>
  Friend Class CMouseState
    Friend x As Integer
    Friend y As Integer
    Friend button As MouseButtons
    Friend Clicks As Integer
    Friend Delta As Integer
    '
    Public Sub New(ByVal e As System.Windows.Forms.MouseEventArgs)
      ' Copies the fields so the state outlives the event arguments.
      Me.x = e.X
      Me.y = e.Y
      Me.button = e.Button
      Me.Clicks = e.Clicks
      Me.Delta = e.Delta
    End Sub
  End Class
End Namespace
