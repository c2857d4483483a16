' Hosts one format-editing control inside a property panel and picks the concrete editor from a
' format type. The constructor and SetFormatType share one rebuild path: any previous editor is
' removed from Controls, its window name is cleared, its control tree is disposed, and then a new
' editor is created, given the matching part of a typed format string, named, added and positioned
' by Reformat. After SetFormatType, m_format and c_format hold the same object, one used through
' the edit interface and one used as a control. The edited text is read back with its type
' re-attached through GetTypedFormatString and p_sTypedFormat.
Option Explicit On 
Imports System.Drawing

Imports IXTETO.UI_General
Imports IXTETO.UI_Format
Imports IXTETO.UI_Page
Imports IXTETO.calc
Imports IXTETO.UI_Ref.WFormat_DropDwonObjMenu

Namespace GenericUI.ViewManagement
    Partial Friend Class WNamed_Props_Format
        Inherits WProps

        ''' <summary>
        ''' An empty string means no problem was found, and it is also the result when no editor has
        ''' been created.
        ''' </summary>
        Friend Function GetReasonForInvalidIfAny() As String
            If Not m_format Is Nothing Then
                Return m_format.GetReasonForInvalidIfAny()
            Else 
                Return ""
            End If
        End Function

#Region "EST client API"

        Public ReadOnly Property p_uidAgrRefList() As Long
            Get
                p_uidAgrRefList = m_uidAgrRefList
            End Get
        End Property
        Public ReadOnly Property p_FormatType() As EFormatType
            Get
                p_FormatType = m_FormatType
            End Get
        End Property
#End Region

        Public Sub SetFormatControlWinName()
            ' Only an editor that implements IWinName is named, and its name is the panel's name
            ' with ".format" appended, so a panel named X gets an editor named X.format.
            If Not c_format Is Nothing And Not (p_sWinName Is Nothing) Then
                Dim id As System.Type
                ' The reflection lookup by interface name returns Nothing when the editor's type
                ' does not implement IWinName, which skips the cast below.
                id = c_format.GetType.GetInterface(GetType(IWinName).Name)
                If Not (id Is Nothing) Then
                    DirectCast(c_format, IWinName).SetWinName(p_sWinName & ".format")
                End If
            End If
        End Sub

        Public Sub ClearFormatWinName()
            If Not c_format Is Nothing And Not (p_sWinName Is Nothing) Then
                Dim id As System.Type
                id = c_format.GetType.GetInterface(GetType(IWinName).Name)
                If Not (id Is Nothing) Then
                    DirectCast(c_format, IWinName).ClearWinName()
                End If
            End If
        End Sub

        ''' <summary>
        ''' The base call runs first, and SetFormatControlWinName then derives the editor's name
        ''' from p_sWinName.
        ''' </summary>
        Public Overrides Sub SetWinName(ByVal sWinName As String)
            MyBase.SetWinName(sWinName)
            SetFormatControlWinName()
        End Sub
        Public Overrides Sub ClearWinName()
            MyBase.ClearWinName()
            If Not (c_format Is Nothing) Then
                DirectCast(c_format, IWinName).ClearWinName()
            End If
        End Sub

        ''' <summary>
        ''' The editor panel fills whatever space its container gives it.
        ''' </summary>
        Friend Overrides ReadOnly Property p_AutoPosition() As UI_General.EAutoPosition
            Get
                p_AutoPosition = EAutoPosition.Fill
            End Get
        End Property

        ''' <summary>
        ''' The editor is first built with an empty typed string, and its text is then loaded from
        ''' sTypedFormat only when the type embedded in that string matches FormatType.
        ''' </summary>
        Friend Sub New(ByVal store As Store.CStore, ByVal env As calc.IEnv, ByVal sID As String, ByVal FormatType As EFormatType, ByVal sTypedFormat As String, _
            ByVal odAgrRefListCalcContext As calc.IObjDef, _
            ByVal uidAgrRefList As Long, _
             ByVal container As WGenericDlg_EPContainer)

            MyBase.New(store, sID, "Format", container)

            m_sOriginalTypedFormat = sTypedFormat
            m_TermEnv = env
            m_uidAgrRefList = uidAgrRefList
            m_odAgrRefListCalcContext = odAgrRefListCalcContext
            SetFormatType(FormatType, "", odAgrRefListCalcContext, uidAgrRefList, env)
            If Not (m_format Is Nothing) Then 
                ' On a type mismatch the editor starts blank rather than showing a format written
                ' for another type, so a number format passed with FormatType DateTime leaves the
                ' date editor empty.
                If Not (sTypedFormat = "") And _
                FormatString_ToType(sTypedFormat) = m_FormatType Then 
                    m_format.p_FormatString = FormatString_StripType(sTypedFormat)
                else
                    m_format.p_FormatString = ""
                End if
            End if

            SetWizardPrompt("Edit display format.")

        End Sub

        ''' <summary>
        ''' This can be called again on a live panel to switch editors, and each call discards the
        ''' current editor before building the new one.
        ''' </summary>
        Friend Sub SetFormatType(ByVal ft As EFormatType, ByVal sTypedFormatString As String, ByVal odContext As calc.IObjDef, ByVal uidAgrRefListType As Long, ByVal envTerm As calc.IEnv)
            m_uidAgrRefList = uidAgrRefListType

            m_FormatType = ft
            m_TermEnv = envTerm

            ' The steps run in this order because ClearFormatWinName still needs c_format, so both
            ' fields are set to Nothing only after the tree has been torn down.
            If (Not c_format Is Nothing) Then
                Me.Controls.Remove(c_format)
                ClearFormatWinName()
                general.modGenerlPublic.TearDownAndDispose_ControlTree(c_format)
                c_format = Nothing
                m_format = Nothing
            End If

            Select Case ft
                Case EFormatType.Bool
                    m_format = New WFormat_Boolean
                Case EFormatType.DateTime
                    m_format = New WFormat_Date
                Case EFormatType.Duration
                    m_format = New WFormat_Duration
                Case EFormatType.String
                    m_format = New WFormat_String
                Case EFormatType.Number
                    m_format = New WFormat_Number
                Case EFormatType.Reference
                    m_format = New UI_Ref.WFormat_DropDwonObjMenu(m_store, m_TermEnv, odContext, uidAgrRefListType, Nothing)

                Case EFormatType.ObjList
                    ' An ObjList with no aggregate reference list type (uid 0) has nothing to
                    ' offer in a drop-down, so it falls back to the empty editor. Reference has no
                    ' such check.
                    If Not (uidAgrRefListType = 0) Then
                        m_format = New UI_Ref.WFormat_DropDwonObjMenu(m_store, m_TermEnv, odContext, uidAgrRefListType, Nothing)

                    Else
                        m_format = New WFormat_None
                    End If
                Case Else
                    m_format = New WFormat_None
            End Select
            c_format = m_format
            If Not (m_format Is Nothing) Then
                ' The format text is copied only when its embedded type equals ft, so a string
                ' typed for another format is ignored.
                If FormatString_ToType(sTypedFormatString) = ft Then
                    m_format.p_FormatString = FormatString_StripType(sTypedFormatString)
                End If
                c_format.ForeColor = Color.Black
            End If

            ' The editor is named before it is added, and Reformat then places it inside the
            ' panel.
            SetFormatControlWinName()
            Me.Controls.Add(c_format)
            Reformat()
        End Sub

        Private m_sOriginalTypedFormat As String = ""
        Private m_format As UI_Format.IFormatEdit
        Private m_TermEnv As calc.IEnv
        Private m_FormatType As EFormatType = EFormatType.None
        Private m_uidAgrRefList As Long = Nothing
        Private m_odAgrRefListCalcContext As calc.IObjDef
        Public ReadOnly Property p_format() As UI_Format.IFormatEdit
            Get
                Return m_format
            End Get
        End Property
        ''' <summary>
        ''' The hint and name go to the top first, the top edge moves down by 3 pixels, and the
        ''' editor is then centred in the remaining gap.
        ''' </summary>
        Friend Overrides Sub Reformat()
            ReformatHintAndNameToTop()

            Dim iGap As Integer = 3
            Me.SetTopEdge(Me.p_TopEdge + iGap)

            If Not c_format Is Nothing Then
                ' CInt rounds halves to even, so with p_HGap 200 and width 121 the offset (79 / 2
                ' = 39.5) becomes 40.
                c_format.Left = Me.p_LeftEdge + CInt(((Me.p_HGap - Me.c_format.Width) / 2))
                c_format.Top = Me.p_TopEdge + CInt(((Me.p_VGap - Me.c_format.Height) / 2))
            End If
        End Sub

        ''' <summary>
        ''' This requires an editor to exist, because m_format is dereferenced without a check.
        ''' </summary>
        Friend Function GetTypedFormatString() As String
            Return FormatString_AddType(m_format.p_FormatString, m_FormatType)
        End Function

        Friend ReadOnly Property p_sTypedFormat() As String
            Get
                p_sTypedFormat = GetTypedFormatString()
            End Get
        End Property
    End Class
End Namespace
