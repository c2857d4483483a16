Namespace UI_DataDesign
Partial Friend Class CBluePrint

End Class
End Namespace
