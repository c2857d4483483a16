' Wraps an operation outcome as an eNRC code plus a message, and declares the base class for
' type-specific managers. The two fields of CResult are coupled: assigning the message marks the
' result as Err, while assigning a code replaces the message with fixed text from
' ConvertNRCtoString. Only Init sets both independently. CBespokeTypeManager gives Nothing
' defaults for the edit control and formatter. Derived classes must supply garbage marking, the
' type uid and the default edit control name.
Imports System.ComponentModel

Namespace Store
Friend Class CResult
    Private m_sMessage As String = ""
    Private m_nrc As eNRC = eNRC.OK

    ''' <summary>
    ''' Maps a session id to a code: any positive id is OK, exactly -3 means the user cancelled, and
    ''' zero or any other negative value, such as -1, is reported as a lost database connection.
    ''' </summary>
    Public Shared Function idSessionToNrc(ByVal idSession As Integer) As eNRC
        If idSession > 0 Then
            Return eNRC.OK
        ElseIf idSession = -3 Then
            Return eNRC.CancelledByUser
        Else
            Return eNRC.DataBaseDisconnected
        End If
    End Function

    ''' <summary>
    ''' Sets message and code together without either property setter's side effect, so a custom
    ''' message can go with a code other than Err.
    ''' </summary>
    Friend Sub Init(ByVal sMessage As String, ByVal NRC As eNRC)
        m_sMessage = sMessage
        m_nrc = NRC
    End Sub

    Friend Property p_sMessage() As String
        Get
            Return m_sMessage
        End Get
        Set(ByVal value As String)
            ' Assigning a message always turns the code into Err; setting p_NRC afterwards would
            ' in turn overwrite this message.
            m_sMessage = value
            m_nrc = eNRC.Err
        End Set
    End Property

    Friend Property p_NRC() As eNRC
        Get
            Return m_nrc
        End Get
        Set(ByVal value As eNRC)
            m_nrc = value
            ' The message is regenerated from the code, discarding any text set earlier.
            m_sMessage = ConvertNRCtoString(value)
        End Set
    End Property

    ''' <summary>
    ''' Returns fixed English text for the listed failure codes; any code not listed falls to Case
    ''' Else and yields "Error unknown".
    ''' </summary>
    Private Function ConvertNRCtoString(ByVal nr As eNRC) As String
        Select Case nr
            Case eNRC.CanNotChangeElementBecuaseDataIsIncompatibleWithIntendedField
                Return "Can not change row because its data is incompatible with the intended field"
            Case eNRC.CanNotChangeElementBecuaseItDoesNotExist
                Return "Can not change row because it does not exist"
            Case eNRC.CanNotChangeThisElement
                Return "Can not change this row"
            Case eNRC.CanNotOpenAChangeOnAnUnloadedElement
                Return "Can not open a change on an unloaded row"
            Case eNRC.CanNotOpenAChangeOnAnUnlockedDocuemetnElementType
                Return "Can not open a change on an unlocked document row type."
            Case eNRC.CanNotTakeElementOutBecauseItDoesNotExist
                Return "Can not take row out because it does not exist"
            Case eNRC.CanNotTakeElementOutBecuaseItHasBeenMoved
                Return "Can not take row out because it has been moved."
            Case eNRC.CanNotUndoCreationBecauaseCreatedElementDoesNotExist
                Return "Can not undo creation because the created row does not exist"
            Case eNRC.RightsGroupAlreadyExists
                Return "#RightsGroupAlreadyExists"
            Case eNRC.CanNotChangeTheKeyFieldToThisValueBecauseItIsAlreadyUsedInThisList
                Return "Can Not Change the key Field to this value because it is already used in this list."
            Case eNRC.UserDoesNotHavePermissionToChangeThisElement
                Return "User Does Not Have Permission To Change This row."
            Case eNRC.UserDoesNotHavePermissionToSetThisState
                Return "User Does Not HHave Permission To Set This State"
            Case eNRC.CanNotTakeElementOutBecuaseItIsProtected
                Return "Row is protected."
            Case eNRC.CanNotAddElementBecauseFieldDoesNotExist
                Return "Can not add row because the intended parent field does not exist."
            Case eNRC.CanNotInsertElementBecauseTargetParentDoesNottExist
                Return "Can not insert row because target parent does not exist."
            Case eNRC.CanNotRecoverElementsBecuaseTheirRecordsHaveBeenReused
                Return "Can not recover row(s) because their records have been reused."
            Case eNRC.DataDesignHasChanged
                Return "The data design has changed."
            Case eNRC.CanNotChangeTheKeyFieldToThisValueBecauseItIsIncorrectlyFormatted
                Return "Can not change the key field to this value because it is incorrectly formatted."
            Case Else
                Return "Error unknown"
        End Select
    End Function

    Public Sub New(ByVal sMessage As String)
        ' Goes through the property, so a result built from a message has code Err.
        p_sMessage = sMessage
    End Sub

    Public Sub New(ByVal nrc As eNRC)
        p_NRC = nrc
    End Sub

    ''' <summary>
    ''' Keeps the field defaults: an empty message and code OK.
    ''' </summary>
    Public Sub New()

    End Sub
End Class

''' <summary>
''' Derived classes must supply the uid, garbage marking and default edit control name, and may
''' override the two hooks that return Nothing here.
''' </summary>
Friend MustInherit Class CBespokeTypeManager

    Friend Overridable Function GetBoundEditControl(ByVal store As CStore, ByVal fdBound As Element.CFieldDef, ByVal bs As System.Windows.Forms.BorderStyle, ByVal AccessMode As general.EAccessMode) As GenericUI.CEditControl_BoundRef
        ' Return Nothing if the field cannot be editted.
        Return Nothing
    End Function
    Friend Overridable Function GetFormatter(ByVal store As CStore) As general.CFormatter
        'return nothing to use the default container
        Return Nothing
    End Function

    Public MustOverride Sub MarkNonGarbage(ByVal eiidRoot As Element.CEIID, ByVal idGarbageCollectionCycle As calc.CUpdateArgs)

    Friend MustOverride ReadOnly Property p_uid() As Int64

    Public MustOverride Function GetDefaultBoundEditControlName() As String
End Class
End Namespace
