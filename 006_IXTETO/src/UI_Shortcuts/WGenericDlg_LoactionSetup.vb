' Asks for a shortcut name and a global-or-local choice in a WLocationSetup panel, then checks
' them before the dialog accepts. The dialog's window name is passed on to the panel with a suffix
' and cleared from both on close. The first button flag starts off and is enabled once the panel
' reports a selection change. Event_OK rejects a blank name, a missing globality choice or a name
' already in the chosen list. The message box then decides between Retry and Cancel.
Option Explicit On 
Option Strict On
Namespace UI_Shortcuts
   Friend Class WGenericDlg_LoactionSetup
      Inherits IXTETO.Store.WGenericDlg_SafeFromGarbageCollection
      Private WithEvents c_LocationSetup As WLocationSetup
      ''' <summary>
      ''' The panel gets a derived name; the constructor's "LocationUserSetup" becomes
      ''' "LocationUserSetup.Location".
      ''' </summary>
      Friend Overrides Sub SetWinName(ByVal sWinName As String)
         MyBase.SetWinName(sWinName)
         c_LocationSetup.SetWinName(sWinName + ".Location")
      End Sub
      Friend Overrides Sub ClearWinName()
         MyBase.ClearWinName()
         c_LocationSetup.ClearWinName()
      End Sub
      Public Sub New(ByVal store As IXTETO.Store.CStore, ByVal sLocation As String, Optional ByVal Globality As IXTETO.Reports.EGlobality = Reports.EGlobality.Ambiguous)
         MyBase.New(store)
         c_LocationSetup = New WLocationSetup
         ' Limits the name to 64 characters.
         c_LocationSetup.c_tnName.MaxLength = 64
         c_LocationSetup.c_tnName.Text = sLocation

         Call SetButtons(UI_Page.EButtons.OK, UI_Page.EButtons.Cancel, UI_Page.EButtons.Hide)

         Call SetButtonEnableState(False, True, False, False)

         Call SetPanel(c_LocationSetup, UI_General.EAutoPosition.Centre)

         Call SetNameAndHint("Add row address to 'Shortcuts' menu.", "")


         Call SetDlgSizeAndPosition(500, 300, UI_General.ESizingPolicy.FixedSize, 0, -1)

         Call c_LocationSetup.SetGlobality(Globality)
         ' Must run after c_LocationSetup is created, because the override calls into the panel.
         Call SetWinName("LocationUserSetup")

      End Sub

      '*****************************************************************************************
      '* Cleanup
      '*
      '*****************************************************************************************
      Protected Overrides Sub OnClosed(ByVal e As System.EventArgs)
         MyBase.OnClosed(e)
         Call ClearWinName()
      End Sub

      ''' <summary>
      ''' Read from the radio buttons on each access. If neither is checked the result is Ambiguous,
      ''' which Event_OK rejects.
      ''' </summary>
      Friend ReadOnly Property p_Globality() As IXTETO.Reports.EGlobality
         Get
            If c_LocationSetup.c_rbGlobal.Checked Then
               Return IXTETO.Reports.EGlobality.Global
            ElseIf c_LocationSetup.c_rbLocal.Checked Then
               Return IXTETO.Reports.EGlobality.Local
            Else
               Return IXTETO.Reports.EGlobality.Ambiguous
            End If
         End Get
      End Property

      Friend ReadOnly Property p_sName() As String
         Get
            Return c_LocationSetup.c_tnName.Text
         End Get
      End Property

      '******************************************************************************************
      '* Try to handle an event
      '*
      '******************************************************************************************
      Private Sub c_LocationSetup_Event_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_LocationSetup.Event_SelectionChanged
         ' Once enabled, the flag is never turned off again here; validity is checked only in
         ' Event_OK.
         Call SetButtonEnableState(True, True, False, False)
      End Sub

      '******************************************************************************************
      '* Generate all the goodies in here
      '*
      '******************************************************************************************
      Protected Overrides Function Event_OK() As IXTETO.UI_General.EEventBtnResult
         Dim sErrorMsg As String = ""

         ' Trimming rejects names made only of spaces, but the untrimmed text is what gets
         ' compared and returned.
         If p_sName.Trim() = "" Then
            sErrorMsg = "Shortcut name must contain at least 1 non space character"
         End If
         ' Checked only if the name passed, so the message shows just the first problem.
         If sErrorMsg = "" And Me.p_Globality = Reports.EGlobality.Ambiguous Then
            sErrorMsg = "You must specify if the Shortcut is global or local"
         End If

         If sErrorMsg = "" Then
            Dim zList As Collection
            Dim sList As String
            sList = "Local list"
            If p_Globality = Reports.EGlobality.Global Then
               sList = "Global list"
            End If

            ' Only the list for the chosen globality is searched, so the same name may exist in
            ' the other list.
            zList = MakeLocationList(m_store, Me.p_Globality)
            If zList.Count > 0 Then
               Dim item As Reports.CLocation
               'Do a check to make sure that the destination does not exist
               For Each item In zList
                  ' Exact string comparison against the untrimmed name; the first match stops the
                  ' search.
                  If item.m_sName = Me.p_sName Then
                     sErrorMsg = "There is already a Shortcut called '" + p_sName + "' in the " + sList
                     Exit For
                  End If
               Next item
            End If
         End If
         If sErrorMsg <> "" Then
            ' OK in the message box returns Retry so the user can correct the input; Cancel
            ' returns Cancel.
            If UI_General.MyMsgBox(sErrorMsg, MsgBoxStyle.OkCancel, "Unable to create Shortcut.", Nothing) = MsgBoxResult.Ok Then
               Return UI_General.EEventBtnResult.Retry
            Else
               Return UI_General.EEventBtnResult.Cancel
            End If

         End If

         ' Reached only when every check passed.
         Return UI_General.EEventBtnResult.OK

      End Function

   End Class

End Namespace
