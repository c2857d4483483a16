Imports System.IO
Imports System.Text.RegularExpressions

Namespace general

''' <summary>
''' A Module's fields are single instances for the whole program, so the flags, colours and random
''' generator below are shared by every caller.
''' </summary>
Public Module modGeneral

#Region "enums and delegates"
    ''' <summary>
    ''' Results of the open helpers below. Failed means the file exists but could not be opened just
    ''' now. DisonnectableError means the file or its folder could not be reached.
    ''' </summary>
    Public Enum EDoOpenResult
        OK
        Failed
        CancelledByUser
        DisonnectableError
    End Enum

    ''' <summary>
    ''' For DeSpaceAndReCaseString: FirstUpper leaves the rest of each word as it is, and
    ''' FirstUpperRestLower lowers it first.
    ''' </summary>
    Public Enum ECaseChange
        FirstUpper
        FirstUpperRestLower
    End Enum

    ''' <summary>
    ''' For IsValidLabelChar and IsValidName: Yes lets a space count as a valid label character.
    ''' </summary>
    Public Enum EAllowSpaces
        No
        Yes
    End Enum

    ''' <summary>
    ''' For SafeCopyFile: Yes lets the copy replace an existing target file.
    ''' </summary>
    Public Enum EOverwrite
        No
        Yes
    End Enum

    ''' <summary>
    ''' For SafeOpenStreamWriter: Append adds to an existing file, and Overwrite truncates it.
    ''' </summary>
    Public Enum EOpenStyle
        Overwrite
        Append
    End Enum

    Friend Delegate Function BrFactory(ByVal br As BinaryReader) As IPrevious
#End Region

#Region "globals"
    ''' <summary>
    ''' Type names as GetType().Name gives them, so values can be matched by name.
    ''' </summary>
    Public Const k_sType_Boolean As String = "Boolean"
    Public Const k_sType_Date As String = "DateTime"
    Public Const k_sType_Double As String = "Double"
    ''' <summary>
    ''' Durations are held as TimeSpan values, so their type name is TimeSpan.
    ''' </summary>
    Public Const k_sType_Duration As String = "TimeSpan"
    Public Const k_sType_Enum As String = "CEnum"
    Public Const k_sType_IObj As String = "IObj"
    Public Const k_sType_Int32 As String = "Int32"
    Public Const k_sType_Int64 As String = "Int64"
    Public Const k_sType_String As String = "String"
    Public Const k_sType_ZElements As String = "ZObj"
    Public Const k_sType_ZValues As String = "ZValues"
    Public Const k_sType_CEiid As String = "CEIID"

    ''' <summary>
    ''' The L suffix makes this a positive Int64, 4294967295, so And with it keeps only the low 32
    ''' bits of a value.
    ''' </summary>
    Public Const g_i64LoMask As Int64 = &HFFFFFFFFL
    Public Const g_kstrElementTypeFilesExt As String = ".ett"

    ''' <summary>
    ''' SetFeedBackFlag only ORs flags in; nothing here clears one.
    ''' </summary>
    Friend g_FeatureFlags As FBrabeVikFeatureFlags
    Friend g_graphicsPrintMeasurement As System.Drawing.Graphics
    Friend m_zWords As Collection
    Friend m_SuspendableGarbageControl As IGarbageControl
    ''' <summary>
    ''' Colours for a selection in a control without focus, taken from the system's inactive caption
    ''' colours.
    ''' </summary>
    Friend k_colorInactiveSelectionBackground As System.Drawing.Color = System.Drawing.Color.FromKnownColor(System.Drawing.KnownColor.InactiveCaption)
    Friend k_colorInactiveSelectionForeground As System.Drawing.Color = System.Drawing.Color.FromKnownColor(System.Drawing.KnownColor.InactiveCaptionText)
    ''' <summary>
    ''' One generator shared by MakePositiveUid and MakePositiveUid32, created without an explicit
    ''' seed.
    ''' </summary>
    Private m_rnd As New Random()

    Public ReadOnly Property g_sCurrentComputerUser() As String
        Get
            ' The login name of the user running the process.
            Return Environment.UserName
        End Get
    End Property

    Public Function g_sIconPath() As String
        ' A forward slash, which Windows file APIs also accept as a separator.
        Return PubGen.g_AppData.StartupPath & "/Icons"
    End Function

    Friend Sub SetFeedBackFlag(ByVal flag As FBrabeVikFeatureFlags)
        ' Adding a flag that is already set changes nothing.
        g_FeatureFlags = g_FeatureFlags Or flag
    End Sub
#End Region

#Region "debug"
    ''' <summary>
    ''' The failure is logged at Crit and then passed through gStop. Nothing is thrown, so execution
    ''' goes on after a failed assertion.
    ''' </summary>
    Public Sub gAssert(ByVal bCondition As Boolean, Optional ByVal sComment As String = "")
        If Not bCondition Then
            g_Log.Log(k_sLK_General, ell.Crit, "Assertion failed. " & sComment)
            gStop()
        End If
    End Sub

    Public Sub gStop()
        ' The stack trace records where the stop was hit. Without a debugger attached, the stop is
        ' only logged.
        g_Log.Log(k_sLK_General, ell.Crit, "Stop. " & Environment.StackTrace)
        If Debugger.IsAttached Then Debugger.Break()
    End Sub

    Friend Sub LogLine(ByVal Level As ell, ByVal sComment As String)
        ' Always under the general log key, at the level the caller gives.
        g_Log.Log(k_sLK_General, Level, sComment)
    End Sub

    Public Function SafeExMsg(ByVal ex As Exception, ByVal sDefault As String) As String
        ' If the exception is Nothing or has an empty message, sDefault is returned, e.g. "Unable
        ' to delete …" from SafeKill.
        If ex IsNot Nothing AndAlso ex.Message <> "" Then Return ex.Message
        Return sDefault
    End Function
#End Region

#Region "types"
    ''' <summary>
    ''' Only the exact runtime type counts: an instance of a subclass of t gives False, unlike
    ''' IsSubClass. Nothing gives False.
    ''' </summary>
    Public Function IsType(ByVal o As Object, ByVal t As Type) As Boolean
        Return o IsNot Nothing AndAlso o.GetType() Is t
    End Function

    Public Function IsSubClass(ByVal o As Object, ByVal t As Type) As Boolean
        ' True when o is t, derives from t, or implements t as an interface.
        Return o IsNot Nothing AndAlso t.IsInstanceOfType(o)
    End Function

    Public Function IsInterface(ByVal o As Object, ByVal t As Type) As Boolean
        ' Like IsSubClass, but False whenever t is not an interface.
        Return o IsNot Nothing AndAlso t.IsInterface AndAlso t.IsInstanceOfType(o)
    End Function

    ''' <summary>
    ''' The page's printable area, upright as in PageSettings. Mono leaves PrintableArea empty, so
    ''' there the whole paper stands for it.
    ''' </summary>
    Friend Function GetPrintableArea(ByVal ps As System.Drawing.Printing.PageSettings) As System.Drawing.RectangleF
        ' For example, with an empty printable area on Letter paper of 850 by 1100 hundredths of
        ' an inch, the rectangle 0, 0, 850, 1100 is returned.
        If ps.PrintableArea.IsEmpty Then Return New System.Drawing.RectangleF(0, 0, ps.PaperSize.Width, ps.PaperSize.Height)
        Return ps.PrintableArea
    End Function

    Public Function gIsSet(ByVal iFlags As Integer, ByVal iFlag As Integer) As Boolean
        ' Every bit of iFlag must be set, not just one. gIsSet(5, 3) is False because 5 And 3 = 1.
        ' An iFlag of 0 always gives True.
        Return (iFlags And iFlag) = iFlag
    End Function

    Friend Function TorToEor(ByVal tor As ETryOpenResult) As EOpenResult
        ' Disconnected and NoReadableSession both become Disconnected, and any value not listed
        ' becomes GeneralFailure.
        Select Case tor
            Case ETryOpenResult.OK
                Return EOpenResult.OK
            Case ETryOpenResult.CancelledByUser
                Return EOpenResult.CancelledByUser
            Case ETryOpenResult.Disconnected, ETryOpenResult.NoReadableSession
                Return EOpenResult.Disconnected
            Case Else
                Return EOpenResult.GeneralFailure
        End Select
    End Function

    Friend Sub TearDownValue(ByVal o As Object)
        ' Anything that does not implement ITearDown, Nothing included, is left alone.
        If TypeOf o Is ITearDown Then
            CType(o, ITearDown).DoTearDown()
        End If
    End Sub
#End Region

#Region "controls and colours"
    Public Function FocusOn(ByVal c As Control) As Boolean
        If c Is Nothing Then Return False
        ' A control that implements IFocusable handles focus itself through MyFocus. Any other
        ' control uses Control.Focus, which returns False when it cannot take focus.
        If TypeOf c Is IFocusable Then Return CType(c, IFocusable).MyFocus()
        Return c.Focus()
    End Function

    Public Function IsFocused(ByVal c As Control) As Boolean
        If c Is Nothing Then Return False
        If TypeOf c Is IFocusable Then Return CType(c, IFocusable).p_Focused
        ' ContainsFocus is also True when a child of c has the focus.
        Return c.ContainsFocus
    End Function

    ''' <summary>
    ''' The top of c in the client area of cRelative, adding the tops up the parent chain. When
    ''' cRelative is not an ancestor, the screen positions are compared.
    ''' </summary>
    Public Function GetTopOfControlRelativeToDistantRelative(ByVal c As Control, ByVal cRelative As Control) As Integer
        ' Example: c at Top 10 inside a panel at Top 40 that sits directly in cRelative gives 10 +
        ' 40 = 50.
        Dim iTop As Integer = 0
        Dim cAt As Control = c
        While cAt IsNot Nothing AndAlso cAt IsNot cRelative
            iTop += cAt.Top
            cAt = cAt.Parent
        End While
        ' The chain ran out without reaching cRelative, so the screen positions of the two
        ' client-area origins are subtracted instead.
        If cAt Is Nothing Then Return c.PointToScreen(System.Drawing.Point.Empty).Y - cRelative.PointToScreen(System.Drawing.Point.Empty).Y
        Return iTop
    End Function

    Public Function ColorToI64(ByVal c As System.Drawing.Color) As Int64
        ' ToArgb is a signed Int32, so any colour with alpha of 128 or more becomes negative;
        ' opaque white gives -1.
        Return CLng(c.ToArgb())
    End Function

    Public Function ColorFromI64(ByVal i64 As Int64) As System.Drawing.Color
        ' i64 must lie in the Int32 range that ColorToI64 produces, because CInt throws
        ' OverflowException for anything larger, such as 4294967295.
        Return System.Drawing.Color.FromArgb(CInt(i64))
    End Function

    ''' <summary>
    ''' Moves each channel the fraction nFactor of the way to white.
    ''' </summary>
    Public Function Lighten(ByVal c As System.Drawing.Color, ByVal nFactor As Double) As System.Drawing.Color
        ' Alpha is kept. For example, R = 100 with factor 0.5 gives 100 + 155 × 0.5 = 177.5, which
        ' CInt rounds to 178. A factor above 1 pushes channels past 255, and FromArgb rejects that
        ' with an ArgumentException.
        Return System.Drawing.Color.FromArgb(c.A, CInt(c.R + (255 - c.R) * nFactor), CInt(c.G + (255 - c.G) * nFactor), CInt(c.B + (255 - c.B) * nFactor))
    End Function

    ''' <summary>
    ''' Scales each channel up by 1 + nFactor, capped at 255.
    ''' </summary>
    Public Function Brighten(ByVal c As System.Drawing.Color, ByVal nFactor As Double) As System.Drawing.Color
        ' Black stays black, since 0 scaled is still 0. R = 200 with factor 0.5 gives Min(255,
        ' 300) = 255.
        Return System.Drawing.Color.FromArgb(c.A, CInt(Math.Min(255, c.R * (1 + nFactor))), CInt(Math.Min(255, c.G * (1 + nFactor))), CInt(Math.Min(255, c.B * (1 + nFactor))))
    End Function

    ''' <summary>
    ''' Scales each channel by nFactor, so 0.9 gives a slightly darker colour.
    ''' </summary>
    Public Function Darken(ByVal c As System.Drawing.Color, ByVal nFactor As Double) As System.Drawing.Color
        ' There is no cap here: R = 200 with factor 0.9 gives 180, but a factor above 1 can go
        ' past 255, and FromArgb then throws.
        Return System.Drawing.Color.FromArgb(c.A, CInt(c.R * nFactor), CInt(c.G * nFactor), CInt(c.B * nFactor))
    End Function
#End Region

#Region "strings and numbers"
    ''' <summary>
    ''' Without rules the text must start with the target, ignoring case. WholeCell needs the whole
    ''' text, WildCard matches the whole text with * and ?, RegularExp searches with the target as
    ''' pattern. Trim trims both sides first.
    ''' </summary>
    Friend Function CompareText(ByVal sTarget As String, ByVal sText As String, ByVal ComparisonRules As EComparisonRules) As Boolean
        If sTarget Is Nothing Then sTarget = ""
        If sText Is Nothing Then sText = ""
        ' Trimming happens before any mode is applied, so it affects the regular expression and
        ' wildcard modes too.
        If (ComparisonRules And EComparisonRules.Trim) <> 0 Then
            sTarget = sTarget.Trim
            sText = sText.Trim
        End If
        Dim bCase As Boolean = (ComparisonRules And EComparisonRules.CaseSensitive) <> 0
        ' Singleline lets . match line breaks, so a * wildcard also spans lines.
        Dim opts As RegexOptions = RegexOptions.Singleline
        If Not bCase Then opts = opts Or RegexOptions.IgnoreCase
        ' RegularExp takes precedence over WildCard and is not anchored, so the pattern may match
        ' anywhere in the text. A malformed pattern raises an ArgumentException from Regex.IsMatch
        ' to the caller.
        If (ComparisonRules And EComparisonRules.RegularExp) <> 0 Then
            Return Regex.IsMatch(sText, sTarget, opts)
        End If
        If (ComparisonRules And EComparisonRules.WildCard) <> 0 Then
            ' Escape turns * and ? into \* and \?, which are then replaced by .* and a single dot.
            ' For example, "ab*" becomes "^ab.*$", which matches both "ab" and "abc".
            Dim sPattern As String = "^" & Regex.Escape(sTarget).Replace("\*", ".*").Replace("\?", ".") & "$"
            Return Regex.IsMatch(sText, sPattern, opts)
        End If
        ' The regex modes handle case through IgnoreCase; only the plain modes below need lowered
        ' text.
        If Not bCase Then
            sTarget = sTarget.ToLower
            sText = sText.ToLower
        End If
        If (ComparisonRules And EComparisonRules.WholeCell) <> 0 Then
            Return sText = sTarget
        End If
        ' This is an ordinal comparison on text already lowered when case is ignored. An empty
        ' target matches every text.
        Return sText.StartsWith(sTarget, StringComparison.Ordinal)
    End Function

    ''' <summary>
    ''' Two numbers compare by value, anything else as text ignoring case.
    ''' </summary>
    Friend Function SmartStrCmpare(ByVal s1 As String, ByVal s2 As String) As ECompareResults
        Dim i As Integer
        Dim d1, d2 As Double
        ' Both strings are parsed with the current culture. "10" and "9" then compare as numbers,
        ' so "10" is GreaterThan, while as text it would sort first.
        If Double.TryParse(s1, d1) AndAlso Double.TryParse(s2, d2) Then
            i = d1.CompareTo(d2)
        Else
            i = String.Compare(s1, s2, StringComparison.CurrentCultureIgnoreCase)
        End If
        If i < 0 Then Return ECompareResults.LessThan
        If i > 0 Then Return ECompareResults.GreaterThan
        Return ECompareResults.EqualTo
    End Function

    ''' <summary>
    ''' Joins the words of s, each word starting with a capital. "my first label" gives
    ''' "MyFirstLabel".
    ''' </summary>
    Public Function DeSpaceAndReCaseString(ByVal s As String, ByVal CaseChange As ECaseChange) As String
        Dim sRet As String = ""
        ' RemoveEmptyEntries means runs of spaces give no empty words, so an all-space string
        ' returns "". With FirstUpper, "my HTML page" gives "MyHTMLPage"; with
        ' FirstUpperRestLower, it gives "MyHtmlPage".
        For Each sWord As String In s.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            If CaseChange = ECaseChange.FirstUpperRestLower Then sWord = sWord.ToLower
            sRet &= Char.ToUpper(sWord(0)) & sWord.Substring(1)
        Next
        Return sRet
    End Function

    Public Function IsValidLabelChar(ByVal c As Char, ByVal AllowSpaces As EAllowSpaces) As Boolean
        ' Char.IsLetterOrDigit accepts any Unicode letter or digit, not only A to Z and 0 to 9.
        Return Char.IsLetterOrDigit(c) OrElse c = "_"c OrElse (AllowSpaces = EAllowSpaces.Yes AndAlso c = " "c)
    End Function

    ''' <summary>
    ''' Returns "" for a name of letters, digits and underscores (and spaces when allowed) that
    ''' starts with a letter, otherwise the error.
    ''' </summary>
    Public Function IsValidName(ByVal sName As String, Optional ByVal AllowSpaces As EAllowSpaces = EAllowSpaces.No, Optional ByVal sLabelType As String = "label") As String
        ' Only the blank test trims. The later checks see sName as given, so a leading space fails
        ' the letter test, and a trailing space is reported as a character that is not allowed
        ' unless spaces are allowed.
        If sName Is Nothing OrElse sName.Trim = "" Then Return "A " & sLabelType & " can not be blank."
        If Not Char.IsLetter(sName(0)) Then Return "A " & sLabelType & " must start with a letter."
        For Each c As Char In sName
            If Not IsValidLabelChar(c, AllowSpaces) Then Return "A " & sLabelType & " can not contain '" & c & "'."
        Next
        Return ""
    End Function

    Public Function IsInt(ByVal s As String) As String
        Dim i As Integer
        ' An empty string passes, and so does Nothing, because Nothing = "" is True in VB.
        If s = "" OrElse Integer.TryParse(s, i) Then Return ""
        Return "'" & s & "' is not a whole number."
    End Function

    Public Function IsFloat(ByVal s As String) As String
        Dim d As Double
        ' Empty passes as in IsInt. Double.TryParse also accepts exponents such as "1e3".
        If s = "" OrElse Double.TryParse(s, d) Then Return ""
        Return "'" & s & "' is not a number."
    End Function

    Public Function SafeCint(ByVal s As String) As Integer
        Dim i As Integer
        ' Unparsable or out-of-range text gives 0, which cannot be told apart from a real "0".
        If Integer.TryParse(s, i) Then Return i
        Return 0
    End Function

    Friend Function gStringToDouble_fe(ByVal s As String, ByVal er As EErrorResponse) As Double
        Dim d As Double
        If Double.TryParse(s, d) Then Return d
        ' Any EErrorResponse other than ThrowError makes bad text read as 0.
        If er = EErrorResponse.ThrowError Then Throw New CException_FormatingError("'" & s & "' is not a number.")
        Return 0
    End Function

    Public Function Int32toI5String(ByVal i As Integer) As String
        Return i.ToString()
    End Function

    Public Function I5stringToInt64(ByVal s As String) As Int64
        ' CLng throws InvalidCastException for text that is not a number.
        Return CLng(s)
    End Function

    Public Function MakePositiveUid() As Int64
        ' + binds tighter than Or, so this is (a << 31) Or (b + 1). b + 1 lies between 1 and 2^31
        ' − 1 and fills the low 31 bits that the shift leaves clear, so the result is at least 1.
        ' Because a is below 2^31, the result is also below 2^62.
        Return (CLng(m_rnd.Next()) << 31) Or CLng(m_rnd.Next()) + 1
    End Function

    Public Function MakePositiveUid32() As Integer
        ' The upper bound of Next is excluded, so values run from 1 to 2147483646.
        Return m_rnd.Next(1, Integer.MaxValue)
    End Function

    Public Function ModularlyIncShort(ByVal i As Short) As Short
        ' The count wraps from 32767 to 0 instead of to -32768.
        If i = Short.MaxValue Then Return 0
        Return CShort(i + 1)
    End Function
#End Region

#Region "previous lists"
    ''' <summary>
    ''' Puts Previous first (index 1) in the list, drops an entry with the same signature, and keeps
    ''' at most UBound(zPreviouss) entries.
    ''' </summary>
    Friend Sub ReviewListOfPrevious(ByVal Previous As IPrevious, ByVal zPreviouss() As IPrevious, ByRef iNum As Integer)
        ' Slots run from 1 to UBound, and slot 0 is unused. Example: with UBound 4 and a full list
        ' [A,B,C,D], a new E gives [E,A,B,C]. If Previous has B's signature in [A,B,C], the result
        ' is [B',A,C].
        Dim i, j As Integer
        For i = 1 To iNum
            ' Only the first entry with the same signature is removed.
            If zPreviouss(i).p_sSigniature = Previous.p_sSigniature Then
                For j = i To iNum - 1
                    zPreviouss(j) = zPreviouss(j + 1)
                Next
                iNum -= 1
                Exit For
            End If
        Next
        ' In a full list the last entry is given up so the shift below has room.
        If iNum >= UBound(zPreviouss) Then iNum = UBound(zPreviouss) - 1
        ' The shift runs backwards, so each entry moves before its slot is overwritten.
        For j = iNum To 1 Step -1
            zPreviouss(j + 1) = zPreviouss(j)
        Next
        zPreviouss(1) = Previous
        iNum += 1
    End Sub
#End Region

#Region "io"
    Friend Sub RethrowExeptionAsCorruption_io(ByVal ex As Exception)
        ' The original exception is kept as InnerException under a message that starts with
        ' "Corruption. ".
        Throw New IOException("Corruption. " & SafeExMsg(ex, ""), ex)
    End Sub

    Friend Sub CheckInt_io(ByVal br As BinaryReader, ByVal iExpected As Integer)
        ' This reads four bytes whether or not they match, so the stream advances even on a
        ' mismatch.
        If br.ReadInt32() <> iExpected Then Throw New IOException("Corruption in stream.")
    End Sub

    ''' <summary>
    ''' A length (-1 for Nothing) then the bytes.
    ''' </summary>
    Friend Function ReadBufferFromBr_io(ByVal br As BinaryReader) As Byte()
        Dim iLen As Integer = br.ReadInt32()
        ' Any negative length, not only -1, reads as Nothing. At the end of the stream, ReadBytes
        ' may return fewer than iLen bytes.
        If iLen < 0 Then Return Nothing
        Return br.ReadBytes(iLen)
    End Function

    Friend Sub WriteBufferToBw_io(ByVal buffer() As Byte, ByVal bw As BinaryWriter)
        ' An empty array writes length 0 and reads back as an empty array, which stays distinct
        ' from Nothing's -1.
        If buffer Is Nothing Then
            bw.Write(CInt(-1))
        Else
            bw.Write(buffer.Length)
            bw.Write(buffer)
        End If
    End Sub

    ''' <summary>
    ''' OK when opened, Failed when the file is held by someone else (worth a retry),
    ''' DisonnectableError when the file or its folder can not be reached.
    ''' </summary>
    Friend Function MyOpenFile(ByVal sFile As String, ByVal mode As FileMode, ByVal access As FileAccess, ByVal share As FileShare, ByRef fsRet As FileStream) As EDoOpenResult
        ' FileNotFoundException and DirectoryNotFoundException derive from IOException, so they
        ' must be caught before it. Any other IOException, such as a sharing violation, gives
        ' Failed. Non-IO errors, such as UnauthorizedAccessException, count as unreachable.
        Try
            fsRet = New FileStream(sFile, mode, access, share)
            Return EDoOpenResult.OK
        Catch ex As FileNotFoundException
            Return EDoOpenResult.DisonnectableError
        Catch ex As DirectoryNotFoundException
            Return EDoOpenResult.DisonnectableError
        Catch ex As IOException
            Return EDoOpenResult.Failed
        Catch ex As Exception
            Return EDoOpenResult.DisonnectableError
        End Try
    End Function

    Friend Function MyOpenFile(ByVal sFile As String, ByVal iFile As Integer, ByVal mode As OpenMode, ByVal access As OpenAccess, ByVal share As OpenShare) As EDoOpenResult
        Try
            ' Same mapping as the FileStream overload, but for the VB runtime's numbered file
            ' iFile.
            FileOpen(iFile, sFile, mode, access, share)
            Return EDoOpenResult.OK
        Catch ex As FileNotFoundException
            Return EDoOpenResult.DisonnectableError
        Catch ex As DirectoryNotFoundException
            Return EDoOpenResult.DisonnectableError
        Catch ex As IOException
            Return EDoOpenResult.Failed
        Catch ex As Exception
            Return EDoOpenResult.DisonnectableError
        End Try
    End Function

    ''' <summary>
    ''' Opens at once when it can; a file held by another shows the modal warning, which retries
    ''' until it opens or the user cancels.
    ''' </summary>
    Friend Function gWaitOpen(ByVal sFile As String, ByVal mode As FileMode, ByVal access As FileAccess, ByVal share As FileShare, ByRef fsRet As FileStream) As EDoOpenResult
        Dim eRet As EDoOpenResult = MyOpenFile(sFile, mode, access, share, fsRet)
        ' Only Failed brings up the warning; OK and DisonnectableError return at once. The
        ' dialog's m_result and m_fsRet then replace the first attempt's result and stream.
        If eRet = EDoOpenResult.Failed Then
            Dim w As New UI_General.WModalWarning_fs(sFile, mode, access, share)
            w.ShowDialog()
            eRet = w.m_result
            fsRet = w.m_fsRet
        End If
        Return eRet
    End Function

    Friend Function gWaitOpen(ByVal sFile As String, ByVal mode As OpenMode, ByVal access As OpenAccess, ByVal share As OpenShare, ByRef iFile As Integer) As EDoOpenResult
        ' FreeFile picks an unused file number. iFile is handed back even when the open does not
        ' succeed.
        iFile = FreeFile()
        Dim eRet As EDoOpenResult = MyOpenFile(sFile, iFile, mode, access, share)
        If eRet = EDoOpenResult.Failed Then
            ' The warning gets iFile, so its retries open the file under the same number.
            Dim w As New UI_General.WModalWarning(iFile, sFile, mode, access, share)
            w.ShowDialog()
            eRet = w.m_result
        End If
        Return eRet
    End Function

    ''' <summary>
    ''' The names (not paths) of the folders in sFolder. Nothing, with sError set, on failure.
    ''' </summary>
    Friend Function SafeGetDirectories(ByVal sFolder As String, ByRef sError As String) As System.Collections.ObjectModel.ReadOnlyCollection(Of String)
        Try
            Dim zNames As New List(Of String)
            ' Path.GetFileName on a full folder path gives its last segment. sError is left
            ' unchanged on success.
            For Each sDir As String In Directory.GetDirectories(sFolder)
                zNames.Add(Path.GetFileName(sDir))
            Next
            Return zNames.AsReadOnly()
        Catch ex As Exception
            sError = SafeExMsg(ex, "Unable to list " & sFolder)
            Return Nothing
        End Try
    End Function

    Friend Function SafeGetCreationTime(ByVal sPath As String, ByRef sError As String) As DateTime
        Try
            ' For a path that is neither a folder nor a file, File.GetCreationTime returns a fixed
            ' default time instead of throwing.
            If Directory.Exists(sPath) Then Return Directory.GetCreationTime(sPath)
            Return File.GetCreationTime(sPath)
        Catch ex As Exception
            sError = SafeExMsg(ex, "Unable to read the creation time of " & sPath)
            ' In a DateTime function, Nothing is returned as DateTime.MinValue.
            Return Nothing
        End Try
    End Function

    Friend Function ConvertToNumber(ByVal s As String, ByRef i As Int32) As Boolean
        Return Int32.TryParse(s, i)
    End Function

    Public Function SafeOpenFileStream(ByVal sFile As String, ByVal mode As FileMode, ByVal access As FileAccess, ByVal share As FileShare, ByRef sError As String) As FileStream
        Try
            ' The caller owns the returned stream and closes it, for example through
            ' SafeCloseFileStream.
            Return New FileStream(sFile, mode, access, share)
        Catch ex As Exception
            sError = SafeExMsg(ex, "Unable to open " & sFile)
            Return Nothing
        End Try
    End Function

    Public Function SafeCloseFileStream(ByVal fs As Stream) As Boolean
        Try
            ' A Nothing stream raises an exception inside the Try, which is caught here, so the
            ' result is False.
            fs.Close()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function SafeOpenStreamReader(ByVal sFile As String) As StreamReader
        Try
            Return New StreamReader(sFile)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function SafeOpenStreamWriter(ByVal sFile As String, ByVal OpenStyle As EOpenStyle) As StreamWriter
        Try
            ' When Append is False, StreamWriter truncates an existing file; a missing file is
            ' created either way.
            Return New StreamWriter(sFile, OpenStyle = EOpenStyle.Append)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns "" when closed, else the error.
    ''' </summary>
    Public Function SafeCloseSreamReader(ByVal sr As StreamReader) As String
        Try
            ' Unlike SafeCloseSreamWriter, this returns the error text instead of a Boolean.
            sr.Close()
            Return ""
        Catch ex As Exception
            Return SafeExMsg(ex, "Unable to close file.")
        End Try
    End Function

    Public Function SafeCloseSreamWriter(ByVal sw As StreamWriter) As Boolean
        Try
            sw.Close()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Sub CloseFile_io(ByVal iFile As Integer)
        ' Errors from FileClose reach the caller, whereas SafeCloseFile swallows them.
        FileClose(iFile)
    End Sub

    Public Sub SafeCloseFile(ByVal iFile As Integer)
        ' FreeFile numbers start at 1, so 0 or less means no file was opened.
        If iFile > 0 Then
            Try
                FileClose(iFile)
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Deletes the file or the files matching a wildcard. Nothing to delete is no error. Returns
    ''' "" or the error.
    ''' </summary>
    Public Function SafeKill(ByVal sFiles As String) As String
        Try
            ' Kill accepts wildcards and raises FileNotFoundException when nothing matches. That
            ' case is caught and returns "".
            Kill(sFiles)
        Catch ex As FileNotFoundException
        Catch ex As Exception
            Return SafeExMsg(ex, "Unable to delete " & sFiles)
        End Try
        Return ""
    End Function

    Public Sub SafeKill_io(ByVal sFile As String)
        ' A missing file is skipped. Other failures, such as a locked or read-only file, reach the
        ' caller.
        If File.Exists(sFile) Then File.Delete(sFile)
    End Sub

    Public Function gKillDir(ByVal sFolder As String, ByRef sError As String) As Boolean
        Try
            ' Deletes the folder with all its contents. A folder that does not exist counts as
            ' success.
            If Directory.Exists(sFolder) Then Directory.Delete(sFolder, True)
            Return True
        Catch ex As Exception
            sError = SafeExMsg(ex, "Unable to delete " & sFolder)
            Return False
        End Try
    End Function

    Public Function SafeDeleteFolder(ByVal sFolder As String) As String
        Dim sError As String = ""
        ' sError starts as "", so a result of "" means the folder was deleted or was already
        ' absent.
        gKillDir(sFolder, sError)
        Return sError
    End Function

    Public Function SafeCopyFile(ByVal sFrom As String, ByVal sTo As String, ByVal Overwrite As EOverwrite) As String
        Try
            ' With EOverwrite.No, an existing target makes File.Copy throw, and its message is
            ' returned.
            File.Copy(sFrom, sTo, Overwrite = EOverwrite.Yes)
        Catch ex As Exception
            Return SafeExMsg(ex, "Unable to copy " & sFrom)
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Copies the files of sFromFolder matching sPattern into sToFolder, overwriting.
    ''' </summary>
    Public Function SafeCopyFiles(ByVal sFromFolder As String, ByVal sPattern As String, ByVal sToFolder As String) As String
        Try
            ' CreateDirectory creates any missing parent folders and does nothing if the folder
            ' already exists. The first copy that fails ends the loop, and files copied before it
            ' stay in place.
            Directory.CreateDirectory(sToFolder)
            For Each sFile As String In Directory.GetFiles(sFromFolder, sPattern)
                File.Copy(sFile, Path.Combine(sToFolder, Path.GetFileName(sFile)), True)
            Next
        Catch ex As Exception
            Return SafeExMsg(ex, "Unable to copy " & sFromFolder)
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Copies the folder with its sub folders.
    ''' </summary>
    Public Function SafeCopyFolder(ByVal sFromFolder As String, ByVal sToFolder As String) As String
        Try
            ' True lets files that already exist under sToFolder be overwritten.
            My.Computer.FileSystem.CopyDirectory(sFromFolder, sToFolder, True)
        Catch ex As Exception
            Return SafeExMsg(ex, "Unable to copy " & sFromFolder)
        End Try
        Return ""
    End Function
#End Region

End Module

End Namespace
