' Reads a step description file into a new CStep_Desc: the path before its last backslash becomes
' the image directory, and each text line is appended in file order to m_zLines. An unopenable
' file yields Nothing.
Imports IXTETO.Lib

Namespace UI_Step
Friend Module modStep

#Region "Description Reading"

    Public Function LoadStepDesc(ByVal sStepFile As String) As CStep_Desc
        Dim iLastDirSep As Integer
        Dim file As IO.StreamReader

        Dim desc As CStep_Desc = New CStep_Desc
        '
        ' Parse properties path from last "\"
        If Not sStepFile Is Nothing Then
            ' Only "\" is searched, so a path without one leaves m_sDir as CStep_Desc sets it.
            iLastDirSep = sStepFile.LastIndexOf("\"c)
            If iLastDirSep >= 0 Then
                desc.m_sDir = sStepFile.Substring(0, iLastDirSep)
            End If
        End If
        ' Read the description file into memory
        '
        Try
            file = New IO.StreamReader(sStepFile)
        Catch e As Exception
            file = Nothing
        End Try

        If Not file Is Nothing Then
            While Not file.EndOfStream
                desc.m_zLines.Add(file.ReadLine)
            End While
            file.Close()
        Else
            desc = Nothing
        End If

        ' Return the result
        Return desc
    End Function
#End Region

End Module
End Namespace
