' Hosts one optional content control below the name area inherited from CNamed. SetContent adds it
' and reformats, ClearContent drops it, and Reformat lays out either the content or just the name
' and hint.
Imports TestScript
Imports IXTETO.Types
Imports IXTETO.Macro
Imports IXTETO.Macro.Macro
Imports IXTETO.Compile.Compile
Imports System.Windows.Forms
Imports System.Drawing
Imports IXTETO.Database.Database
Imports IXTETO.Translation
Imports IXTETO.WinSupport.WinSupport
Imports IXTETO.General
Imports IXTETO.Store
Imports IXTETO.UI_Page

Namespace UI_Page
Partial Friend Class CNamed_Generic : Inherits CNamed

    Private mkContent As Control
    Public Sub SetContent(ByVal c As Control)
        ' An earlier content control is not removed here; only the field is replaced.
        mkContent = c
        Controls.Add(mkContent)
        Reformat()
    End Sub

    Public Sub ClearContent(Optional ByVal RemoveFromControls As ERemoveFromControls = ERemoveFromControls.Yes)
        ' With No, the control stays among Controls and only the reference is dropped; no reformat
        ' happens either way.
        If RemoveFromControls = ERemoveFromControls.Yes Then
            If Not mkContent Is Nothing Then
                Controls.Remove(mkContent)
            End If
        End If
        mkContent = Nothing
    End Sub

    Public Sub New(ByVal store As CStore, Optional ByVal NameFontMultiplier As Double = 1, Optional ByVal NameFontStyle As FontStyle = FontStyle.Regular)
        MyBase.New(store, NameFontMultiplier, NameFontStyle)
    End Sub

    Friend Overrides Sub Reformat()
        MyBase.Reformat()
        If Not mkContent Is Nothing Then
            ReformatVerticalNameBodyHint(mkContent, EBodyResize.WidthAndHeight)
        Else
            ReformatHintAndNameToTop()
        End If
    End Sub

End Class
End Namespace
