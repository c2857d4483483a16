' Defines the rich-text editor's command enumerations, grouped as node actions, selection, view,
' debug, insert, undo records and edit. It also defines registry value identifiers and a delegate
' taking plain EventArgs.
Namespace MyRtf

    Public Delegate Sub EvemtType_None(ByVal sender As Object, ByVal e As System.EventArgs)

#Region "Commands"

    Friend Enum ECmds_NodeActions
        SortSublist
        ClearSublist
    End Enum
    Friend Enum ECmdsSelection
        Indent
        Outdent

        DeleteNodes

        EnlargeList
        ShrinkList

        MoveNodeUp
        MoveNodeDown

        SortSublistUp
        SortSublistDown

        Focus
        FocusOnRoot
    End Enum
    Friend Enum ECmdsView
        ZoomIn
        ZoomOut
    End Enum
    Friend Enum ECmdsDebug
        ResetRegistration
        ResetNewCheck
        ClearNewsCheckDate
        OpenTempFolder
    End Enum
    Friend Enum ECmdsInsert
        URL
        Chckbox
        Picture
        Clip
    End Enum

    Friend Enum ECmdsRecords
        Undo
        Redo
    End Enum

    Friend Enum ECmdsEdit
        Cut
        Copy
        Paste
        Find
        FindNext
        Properties

    End Enum

#End Region

#Region "reg tree items"



    ''' <summary>
    ''' LastSavePath starts at 13, so DefaultFileMode is 14, DefaultFilePath is 15 and LastLoadPath
    ''' is 16. The explicit 17 and 18 that follow continue the same unbroken sequence.
    ''' </summary>
    Friend Enum ERegValues
        LastSavePath = 13
        DefaultFileMode
        DefaultFilePath

        LastLoadPath
        SystemFileCreated = 17

        LastLoadPicturePath = 18

    End Enum

#End Region


End Namespace
