' Declares WList in the UI_Tabbed namespace as a class with no members.
Namespace UI_Tabbed
  Friend Class WList

  End Class
End Namespace
