' Models one paragraph of a step page: its kind (body by default, a title or a separator line),
' its text lines as CLine objects, and an optional image with a display width and an alignment.
' AddTextLine turns inline "{text#target}" markup into a linked CLine. LoadWithImg loads the
' picture from a path whose first character may pick the alignment.
Imports System.Collections.ObjectModel

Namespace UI_Step
Public Class CStepPara
    Friend m_StepParaType As EStepParaType = EStepParaType.Body

    Friend m_zText As Collection(Of CLine) = New Collection(Of CLine)
    Friend m_Img As Image

    Friend m_pxPicWidth As Integer

    Friend m_PicAllign As EPicAlign = EPicAlign.Left

    Public Sub New(ByVal StepParaType As EStepParaType)
        m_StepParaType = StepParaType
    End Sub

    Public ReadOnly Property p_PicAllign() As EPicAlign
        Get
            ' Any text lines force left alignment, because the painter places text to the right of
            ' the picture; a centred picture therefore occurs only in a paragraph with no text.
            If (p_iLines > 0) Then
                Return EPicAlign.Left
            End If

            Return m_PicAllign

        End Get
    End Property

    Public Sub AddTextLine(ByVal sText As String)
        Dim sLink As String = ""
        Dim sTarget As String = ""
        Dim iStart As Integer = 0

        ' Link markup is looked for only in lines longer than five characters. Example: "Click
        ' {here#step2} now" has the brace at 6, '#' at 11 and '}' at 17, so the link text is
        ' "here", the target is "step2", and the stored line becomes "Click here now".
        If sText.Length > 5 Then

            iStart = sText.IndexOf("{"c)
            If iStart >= 0 And iStart < sText.Length Then ' If there is an open brace
                Dim iEnd As Integer = sText.IndexOf("#"c, iStart + 1)
                If iEnd >= iStart + 1 And iEnd < sText.Length Then ' If there is a "#" after it
                    Dim iClose As Integer = sText.IndexOf("}"c, iEnd + 1)
                    If iClose >= iEnd + 1 And iClose < sText.Length Then
                        sLink = sText.Substring(iStart + 1, iEnd - iStart - 1)
                        sTarget = sText.Substring(iEnd + 1, iClose - iEnd - 1).Trim
                    End If
                    ' The brace and everything from '#' to '}' are removed while the link text
                    ' stays in place; with no closing brace, the text from '#' onward is dropped
                    ' and no link is recorded.
                    Dim sTail As String = sText.Substring(0, iStart) + sText.Substring(iStart + 1, iEnd - iStart - 1)

                    If iClose >= 0 And iClose < sText.Length - 1 Then
                        sTail = sTail + sText.Substring(iClose + 1)
                    End If
                    sText = sTail

                End If
            End If

        End If

        ' A link is kept only with a non-empty target and non-blank link text; its span runs from
        ' the brace position to the link's last character in the rewritten text, 6 to 9 for "here"
        ' above.
        If sTarget <> "" And sLink.Trim <> "" Then
            m_zText.Add(New CLine(sText, iStart, iStart + (sLink.Length - 1), sTarget))
        Else
            m_zText.Add(New CLine(sText))
        End If
    End Sub

    Public ReadOnly Property p_iLines() As Integer
        Get
            Return m_zText.Count
        End Get
    End Property

    Default Public ReadOnly Property p_sLine(ByVal iLine As Integer) As String
        Get
            If iLine < p_iLines Then
                Return m_zText(iLine).ToString
            Else
                Return ""
            End If
        End Get
    End Property
    Public ReadOnly Property p_sTitle() As String
        Get
            If m_zText.Count > 0 Then
                Return m_zText(0).ToString

            End If

            Return ""
        End Get
    End Property

    '
    ' Load the image and store its width and alignment

    Public Function LoadWithImg(ByVal sImgFile As String, ByVal pxWidth As Integer, ByVal PicAlignDefault As EPicAlign) As Boolean
        ' A leading ">" or "<" in the path as passed overrides the default alignment, and that
        ' character is removed from the path given to Bitmap.
        m_PicAllign = PicAlignDefault
        ' The width is stored even when loading fails; 0 makes the painter use the image's own
        ' size.
        m_pxPicWidth = pxWidth
        ' Paths of one character or less return False without touching m_Img.
        If sImgFile.Length > 1 Then
            Select Case sImgFile(0)
                Case ">"c
                    m_PicAllign = EPicAlign.Middle
                    sImgFile = sImgFile.Substring(1)
                Case "<"c
                    m_PicAllign = EPicAlign.Left
                    sImgFile = sImgFile.Substring(1)

            End Select

            ' Any failure to build the bitmap, such as a missing file or unreadable image, clears
            ' m_Img and returns False instead of throwing.
            Try
                m_Img = New Bitmap(sImgFile)
                Return True
            Catch e As Exception
                m_Img = Nothing
                Return False
            End Try
        Else
            Return False
        End If
    End Function

End Class
End Namespace
