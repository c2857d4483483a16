' Menu item bound to one location: Setup stores the main window and location and shows the
' location's name, a click opens the location's tree address through the main window, and Clear
' unbinds the location.
Imports IXTETO.UI_Commands
Imports IXTETO.Reports
Imports IXTETO.general
Imports IXTETO.Store

Namespace GenericUI
Friend Class CTSMenuItem_Location
    Inherits CTSMenuItem
    Private m_location As CLocation
    Private m_main As WMain
    Public Sub Clear()
        m_location = Nothing
    End Sub
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Must run before any click, because OnClick uses m_main and m_location without checking them.
    ''' </summary>
    Public Overloads Sub Setup(ByVal main As WMain, ByVal loc As CLocation)
        m_location = loc
        m_main = main
        Text = loc.m_sName
    End Sub
    Protected Overrides Sub OnClick(ByVal e As System.EventArgs)
        MyBase.OnClick(e)
        SetFeedBackFlag(FBrabeVikFeatureFlags.ShortcutMenu)
        m_main.DoLink_Val(New CEventArgs_Link(CommandAndArgIntoLink("open", m_location.m_sTreeAddress)))
    End Sub
    ''' <summary>
    ''' Enabled exactly when visible, so a cleared item is both hidden and disabled.
    ''' </summary>
    Friend Overloads Overrides Function InherentlyEnabled() As Boolean
        Return InherentlyVisible()
    End Function
    Friend Overloads Overrides Function InherentlyVisible() As Boolean
        Return m_location IsNot Nothing
    End Function
End Class
End Namespace
