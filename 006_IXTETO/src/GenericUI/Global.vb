Option Explicit On 
Option Strict On

Imports System.Drawing

Namespace GenericUI

Module [Global]
	Friend Const k_sRegKey_Print_Margin_Top As String = "TopMargin"
	Friend Const k_sRegKey_Print_Margin_Left As String = "LeftMargin"
	Friend Const k_sRegKey_Print_Margin_Bottom As String = "BottomMargin"
	Friend Const k_sRegKey_Print_Margin_Right As String = "RightMargin"
	Friend Const k_sRegKey_Print_PaperKind As String = "PaperKind"
	Friend Const k_sRegKey_Print_PaperSource As String = "PaperSource"
	Friend Const k_sRegKey_Print_Landscape As String = "Landscape"
	Friend Const k_sRegKey_Print_PrinterName As String = "PrinterName"
	''' <summary>
	''' The stored key text, not the constant name, is what saved settings are looked up by, so
	''' changing the text loses values saved earlier.
	''' </summary>
	Friend Const k_sRegKey_Print_StartPos_L As String = "StartPos_TL"
	Friend Const k_sRegKey_Print_StartPos_T As String = "StartPos_TR"
	Friend Const k_sRegKey_Print_StartPos_W As String = "StartPos_W"
	Friend Const k_sRegKey_Print_StartPos_H As String = "StartPos_H"

	Friend Const k_sLinkIsHost As String = "#Host"

	Friend g_iImgIndex_FilterCols As Integer
	Friend g_iImgIndex_FilterTerm As Integer
	Friend g_iImgIndex_EditFilterTerm As Integer
	Friend g_iImgIndex_Refilter As Integer
	Friend g_iImgIndex_ColumnNew_V_Calc As Integer
	Friend g_iImgIndex_ColumnNew_FieldDef As Integer
	Friend g_iImgIndex_ColumnHide As Integer
	Friend g_iImgIndex_ColumnLeft As Integer
	Friend g_iImgIndex_ColumnRight As Integer
	Friend g_iImgIndex_ColumnProperties As Integer

	Friend g_iImgIndex_Resort As Integer
	Friend g_iImgIndex_SortProperties As Integer
	Friend g_iImgIndex_ClearSorts As Integer

	Friend g_iImgIndex_Find As Integer
	Friend g_iImgIndex_FindNext As Integer

	Friend g_iImgIndex_ViewNew As Integer
	Friend g_iImgIndex_ViewUpdate As Integer
	Friend g_iImgIndex_ViewReaply As Integer
	Friend g_iImgIndex_ViewDelete As Integer

	Friend g_iImgIndex_EditElementType As Integer

	Friend Const k_sRegKey_Views As String = "ElementTypeViews_Instance"

	Friend g_zStrings As Microsoft.VisualBasic.Collection    '   [key] VB string-constant name    [value] user string value

	Friend Const k_sTag_Hint As String = "Prop_Hint"

	Friend k_colorDefaultGrid As System.Drawing.Color = System.Drawing.Color.FromArgb(255, CType(230, Byte), CType(230, Byte), CType(255, Byte))
	Friend k_colorWaspArange As System.Drawing.Color = System.Drawing.Color.FromArgb(255, CType(246, Byte), CType(206, Byte), CType(131, Byte))

	Friend g_wMain As WMain

	Friend Const k_sRegkey_PreviousConnections As String = "PreviousConnections"
	Friend Const k_sTemplateExtension As String = "dwt"
	Friend Const k_sTutorUserName As String = "Tutor"

	''' <summary>
	''' The tutorial files and their templates ship in this folder beside the program.
	''' </summary>
	Friend Function g_sTotorialsPath() As String
		Return general.PubGen.g_AppData.StartupPath & "\Tutorials"
	End Function

	Friend g_sAppName As String = "IXTETO"

	Friend g_sDefaultDBFile As String = "C:\MyDataBase"

	Friend g_sRegSecOptions As String = "Options"
	Friend g_sRegKeyOptionReconnectToDB As String = "DBRecon"

	Friend g_sRegSecGeneral As String = "general"
	Friend g_sRegSecFind As String = "Find"


	Friend g_sRegKeyRecentProjects As String = "Recent" '   concatenated with a file number

	Friend g_sRegKeyDBFile As String = "DBPath"
	Friend g_sRegKeyMostRecentProject As String = "MostRecentProject"

	Friend k_sRegKey_BackupParticipent As String = "BackupParticipent"

	Friend g_options As New GenericUI.COptions

	Public Sub gMainRegisterTagFactories()
	End Sub

	''' <summary>
	''' Image, tooltip and tag are set before the button is added to the toolbar.
	''' </summary>
	Public Sub gSetToolBarButton(ByVal tb As ToolBar, ByVal btn As ToolBarButton, ByVal ImgInd As Integer, _
			ByVal sTT As String, ByVal tag As Object)

		btn.ImageIndex = ImgInd
		btn.ToolTipText = sTT
		btn.Tag = tag
		tb.Buttons.Add(btn)
	End Sub

	''' <summary>
	''' Splits at the first "|": the text before it is the database path. The rest splits at the
	''' next "|" into database name and project, so "c:\data|main|Sales" gives "c:\data", "main" and
	''' "Sales".
	''' </summary>
	Friend Sub gSeparateDataBaseFromProject(ByVal s As String, _
		ByRef spathDB As String, ByRef snameDB As String, ByRef sProject As String)

		Dim i As Int32

		'
		'   The format of a project [without elt def] `c:\path|dbname|name or description`
		'    with elt defs          `path|dbname|name or description.eltdef`
		'
		i = s.IndexOf("|"c)

		spathDB = Microsoft.VisualBasic.Left(s, i).Trim

		s = Microsoft.VisualBasic.Right(s, Microsoft.VisualBasic.Len(s) - (i + 1))

		i = s.IndexOf("|"c)
		' With no later "|" the whole remainder becomes snameDB untrimmed, and sProject is not
		' assigned.
		If i > 0 Then
			snameDB = Microsoft.VisualBasic.Left(s, i).Trim
			sProject = Microsoft.VisualBasic.Right(s, Microsoft.VisualBasic.Len(s) - (i + 1)).Trim
		Else
			snameDB = s
		End If

	End Sub

	''' <summary>
	''' Loads the strings file on first use. If loading fails it returns "Strings not loaded". A key
	''' missing from a loaded collection makes Item throw.
	''' </summary>
	Public Function gStringRes(ByVal sres As String) As String
		If (g_zStrings Is Nothing) AndAlso (Not Att_GetStrings) Then Return "Strings not loaded"

		Return CStr(g_zStrings.Item(sres))
	End Function

	''' <summary>
	''' Each key line starts with "#", and the key is the whole line, marker included. The lines up
	''' to the next "#" line form the value, joined with vbCr. g_zStrings is assigned before the
	''' file opens and is reset to Nothing after an IOException, so gStringRes tries another
	''' load. A duplicate key makes Add throw ArgumentException, which the IOException handler does
	''' not catch.
	''' </summary>
	Public Function Att_GetStrings() As Boolean
		Dim fn As Int32 = -1
		Dim slinb, sVar, sVal As String

		Try
			'   [get path of application]
			Dim sFile As String = ""
			Dim sPath As String = general.PubGen.g_AppData.ExecutablePath, sDir As String = "", sName As String = "", sExt As String = ""
			general.modGenerlPublic.gSplitFilePath(sPath, sFile, sDir, sName, sExt)

			g_zStrings = New Microsoft.VisualBasic.Collection

			fn = FreeFile()
			'   load strings defs file
			FileOpen(fn, sFile & "\Strings.txt", OpenMode.Input, OpenAccess.Read)

			sVar = ""
			slinb = ""
			sVal = ""

			Do While (Not EOF(fn))
				Do Until EOF(fn) Or Left(sVar, 1) = "#"
					sVar = LineInput(fn)
				Loop

				slinb = ""
				sVal = ""
				Do Until EOF(fn) Or Left(slinb, 1) = "#"
					If sVal <> "" Then sVal &= vbCr
					sVal &= slinb
					slinb = LineInput(fn)
				Loop

				' At end of file the last line read is still in slinb and is appended here.
				If EOF(fn) Then
					If sVal <> "" Then sVal &= vbCr
					sVal &= slinb
				End If

				g_zStrings.Add(sVal, sVar)

				' The "#" line that ended this value becomes the next key, so the inner seek loop
				' is skipped on the next pass.
				sVar = slinb
			Loop

			Att_GetStrings = True

		Catch e As System.IO.IOException
			g_zStrings = Nothing

		Finally
			' Reached after a full read and after any exception.
			general.modGeneral.SafeCloseFile(fn)
		End Try
	End Function


	Public Sub hgMContextMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
		general.modGeneral.gStop()
	End Sub


	Public Sub gRegisterTVTagFactories()
	End Sub

	''' <summary>
	''' Ten font heights wide and one and a half high. A 13-pixel font gives 130 by 20, because CInt
	''' rounds 19.5 to the even 20.
	''' </summary>
	Friend Function gMakeStandardButtonSize(ByVal f As Font) As Size
		Dim iHeight As Integer = f.Height
		Dim sz As Size = New Size(iHeight * 10, CInt(iHeight * 1.5))
		Return sz
	End Function

End Module
End Namespace
