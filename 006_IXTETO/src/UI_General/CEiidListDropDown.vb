Option Strict Off
Option Explicit On
Imports IXTETO.general
Imports IXTETO.Store
Imports IXTETO.calc
Imports IXTETO.UI_Format
Imports IXTETO.UI_Ref


Namespace UI_General
   ''' <summary>
   ''' Wraps one WDropDown at a time that lists references from a menu list spec. Only clicks on
   ''' CEIID items are passed on.
   ''' </summary>
   Friend Class CEiidListDropDown
      Private WithEvents m_DropDown As WDropDown
      Private m_bBrowseInProgress As Boolean = False
      Private m_MenuListSpec As CMenuListSpec


      Public Event Event_ItemClicked As EventType_ElementSelected


      ''' <summary>
      ''' Items that are not a CRefDropDownItem holding a CEIID are ignored, but every click closes
      ''' the drop-down.
      ''' </summary>
      Private Sub m_DropDown_Event_ItemClicked(ByVal sender As Object, ByVal e As IXTETO.general.CEventArgs_SelectedItem) Handles m_DropDown.Event_ItemClicked
         If modGeneral.IsType(e.m_SelectedItem, GetType(CRefDropDownItem)) Then
            With CType(e.m_SelectedItem, CRefDropDownItem)
               If .m_obj.GetType Is GetType(IXTETO.Element.CEIID) Then
                  RaiseEvent Event_ItemClicked(Me, e)
               End If
            End With
         End If
         If Not m_DropDown Is Nothing Then
            m_DropDown.Close()
         End If
      End Sub

      ''' <summary>
      ''' Does nothing without a spec from SetTypedFormatString. Returns True only when a drop-down
      ''' was shown. Any earlier drop-down is torn down first, so its window name is released before
      ''' the new one is set.
      ''' </summary>
      Public Function ShowMenu(ByVal store As CStore, ByVal env As IEnv, ByVal eiidRoot As IObj, ByVal location As System.Drawing.Point, ByVal sWinName As String) As Boolean
         Dim bRet As Boolean = False
         If Not m_MenuListSpec Is Nothing Then
            EnsureDropDownCleared()
            m_DropDown = New WDropDown
            ' When eiidRoot is Nothing, the new drop-down is shown without being filled or named.
            If Not m_MenuListSpec Is Nothing And Not eiidRoot Is Nothing Then
               If m_MenuListSpec.MakeSourceDropDown_val(store, env, eiidRoot, m_DropDown, EAllowEmpty.Yes) = EOpenResult.OK Then
                  m_DropDown.SetWinName(sWinName)
               Else
                  ' A failed build drops the new instance, so nothing is shown and False is
                  ' returned.
                  m_DropDown = Nothing
               End If
            End If
            If Not m_DropDown Is Nothing Then
               m_bBrowseInProgress = True
               m_DropDown.ShowSelf(location, 100)
               bRet = True
            End If

         End If
         Return bRet
      End Function
      ''' <summary>
      ''' However the close was triggered, it ends the browse and releases the drop-down together
      ''' with its window name.
      ''' </summary>
      Private Sub m_DropDown_Event_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_DropDown.Event_Closed
         m_bBrowseInProgress = False
         EnsureDropDownCleared()
      End Sub

      ''' <summary>
      ''' Can be called repeatedly; once m_DropDown is Nothing it does nothing.
      ''' </summary>
      Private Sub EnsureDropDownCleared()
         If Not m_DropDown Is Nothing Then
            TearDown_ControlTree(m_DropDown)
            'Moved to this location, and added the call to the base class,
            'because the DropDown itself cleared the winName upon closing,
            'but sometimes that is not called since we have code that
            'calls a Close...  Since the winpathname can only be used once
            'We had started getting the following sequence of events:
            '  Browse(1): called
            '  Browse(2): DropDown itself calls ClearWinName, we get the null winpathname
            '  Browse(3): we call closed, and the win pathname is cleared for the 2nd time.
            'So we just clear the winPathName here, at a more controllable time.
            m_DropDown.ClearWinName()
            m_DropDown = Nothing
         End If
      End Sub
      ''' <summary>
      ''' Only an ObjList typed format with a non-empty body yields a spec. Any other input clears
      ''' the spec, after which ShowMenu does nothing. Returns whether a spec is set.
      ''' </summary>
      Friend Function SetTypedFormatString(ByVal store As Store.CStore, ByVal env As calc.IEnv, ByVal sTypedFormat As String) As Boolean
         Dim typeFormat As UI_Format.EFormatType
         Dim sFormat As String
         Dim menuListSpec As CMenuListSpec = Nothing

         If Not sTypedFormat = "" Then
            typeFormat = modFormat.FormatString_ToType(sTypedFormat, "")
            If typeFormat = EFormatType.ObjList Then
               sFormat = modFormat.FormatString_StripType(sTypedFormat)
               If Not sFormat = "" Then
                  menuListSpec = modRef.BrakeDownRefFormatString(store, env, sFormat, EFormatAsLink.No)
               End If
            End If
         End If
         m_MenuListSpec = menuListSpec
         Return Not m_MenuListSpec Is Nothing
      End Function
      Public Sub ClearWinName()
         If Not m_DropDown Is Nothing Then
            m_DropDown.ClearWinName()
         End If
      End Sub
   End Class
End Namespace
