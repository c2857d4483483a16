' Converts activation and deactivation results to and from compact serial strings. It also builds
' a four-slot hardware fingerprint from a machine's hashes, and can compare that fingerprint or
' turn it into a key. CMacDesc.MakeMacPac fills a CMacPac from the first non-empty hashes and pads
' the remaining slots with the NumberToNiceStr(0, 5) marker, which Compare ignores. MakeMacKey and
' InitFromMacKey convert a pack to a key and back, using four 5-character slots followed by a
' 4-character installation id.
Namespace Act_Shared
Public Class CDeactivationResult
    Public m_DeActivationResult As EDeActivationResult = EDeActivationResult.None
    Public m_sComment As String = ""
    Public Sub New(ByVal sComment As String, ByVal deActivationResult As EDeActivationResult)
        m_DeActivationResult = deActivationResult
        m_sComment = sComment
    End Sub
    ''' <summary>
    ''' Reads the result code from the first character and the comment from the rest. A non-digit
    ''' counts as 0. A digit of 4 or more, or an empty string, leaves the result None and the
    ''' comment empty. For example, "2Moved" gives result 2 and comment "Moved".
    ''' </summary>
    Public Sub New(ByVal sSerial As String)
        If sSerial.Length > 0 Then
            Dim cValue As Char = sSerial.Chars(0)
            Dim iValue As Integer = 0
            If Char.IsDigit(cValue) Then iValue = CInt(cValue.ToString)
            If iValue < 4 Then
                m_DeActivationResult = CType(iValue, EDeActivationResult)
                If sSerial.Length > 1 Then
                    m_sComment = sSerial.Substring(1)
                End If
            End If
        End If
    End Sub
    Public Function MakeSerialString() As String
        ' The code is written as decimal digits, so the serial constructor reads it back only
        ' while the code is a single digit from 0 to 3.
        Return CType(m_DeActivationResult, Integer).ToString + m_sComment
    End Function
End Class
Public Class CActivationResult
    Public m_ActivationResult As EActivationResult = EActivationResult.None
    Public m_sActivationKey As String = ""
    Public m_sComment As String = ""
    Public Sub New(ByVal sActivationKey As String, ByVal ActivationResult As EActivationResult)
        m_sActivationKey = sActivationKey
        m_ActivationResult = ActivationResult
    End Sub
    ''' <summary>
    ''' The layout is: code digit, activation key, '#', comment. The key ends at the first '#', so a
    ''' key that contains '#' does not survive a round trip. With no '#' at all, the whole remainder
    ''' becomes the comment. For example, "1ABC#ok" gives result 1, key "ABC" and comment "ok".
    ''' </summary>
    Public Sub New(ByVal sSerial As String)
        If sSerial.Length > 0 Then
            Dim cValue As Char = sSerial.Chars(0)
            Dim iValue As Integer = 0
            If Char.IsDigit(cValue) Then iValue = CInt(cValue.ToString)
            If iValue < 4 Then
                m_ActivationResult = CType(iValue, EActivationResult)
                If sSerial.Length > 1 Then
                    sSerial = sSerial.Substring(1)
                    Dim iFin As Integer = sSerial.IndexOf("#"c)
                    If iFin >= 0 Then
                        m_sActivationKey = sSerial.Substring(0, iFin)
                        If sSerial.Length > iFin + 1 Then
                            sSerial = sSerial.Substring(iFin + 1)
                        Else
                            sSerial = ""
                        End If
                    End If
                    m_sComment = sSerial
                End If
            End If
        End If
    End Sub
    Public Function MakeSerialString() As String
        Return CType(m_ActivationResult, Integer).ToString + m_sActivationKey + "#" + m_sComment
    End Function

End Class
Public Class CMacDesc
    Public m_hashMotherboard As String = ""
    Public m_hashProcessor As String = ""
    Public m_hashDiskDrive As String = ""
    Public m_hashNetworkCard As String = ""
    Public m_hashWinSerialNumber As String = ""
    Public m_hashSoundCard As String = ""
    Public m_idInstallation As Integer = 0
    ''' <summary>
    ''' iIndex is shared by reference, so each Consider call fills the next free slot. For example,
    ''' with an empty motherboard hash, the processor, disk drive, network card and Windows serial
    ''' fill slots 0 to 3, and the sound card is dropped.
    ''' </summary>
    Public Function MakeMacPac() As Act_Shared.CMacPac
        MakeMacPac = New Act_Shared.CMacPac()
        MakeMacPac.m_idInstallation = m_idInstallation
        Dim iIndex As Integer = 0
        MakeMacPac.Consider(m_hashMotherboard, iIndex)
        MakeMacPac.Consider(m_hashProcessor, iIndex)
        MakeMacPac.Consider(m_hashDiskDrive, iIndex)
        MakeMacPac.Consider(m_hashNetworkCard, iIndex)
        MakeMacPac.Consider(m_hashWinSerialNumber, iIndex)
        MakeMacPac.Consider(m_hashSoundCard, iIndex)
        Do Until iIndex >= 4
            MakeMacPac.m_slots(iIndex) = NumberToNiceStr(0, 5)
            iIndex += 1
        Loop
    End Function
End Class
Public Class CMacPac
    Public m_slots(3) As String
    Public m_idInstallation As Integer = 0
    ''' <summary>
    ''' The score must be at least 2, for example two shared hashes, or one shared hash plus the
    ''' same installation id. iMatch returns the raw score.
    ''' </summary>
    Public Function Matches(ByVal macpac As Act_Shared.CMacPac, ByRef iMatch As Integer) As Boolean
        'true was give value of 2 ( SEE using it )
        iMatch = Compare(macpac)
        Matches = iMatch >= 2
    End Function
    Public Function Compare(ByVal macpac As Act_Shared.CMacPac) As Integer
        Dim sUnknown As String

        Compare = 0
        sUnknown = NumberToNiceStr(0, 5)
        Dim sValue As String = ""
        Dim sSlot As String
        ' Every slot of the other pack is checked against every slot here, so a repeated value can
        ' score more than once.
        For Each sSlot In macpac.m_slots
            For index As Integer = 0 To 3
                sValue = m_slots(index)
                If (sSlot <> sUnknown) And (sValue <> sUnknown) Then
                    If sSlot = sValue Then
                        Compare = Compare + 1
                    End If
                End If
            Next
        Next
        If m_idInstallation = macpac.m_idInstallation Then
            Compare = Compare + 1
        End If
    End Function
    ''' <summary>
    ''' Only non-empty values are stored, and only while index is below 4.
    ''' </summary>
    Friend Sub Consider(ByVal sSlot As String, ByRef index As Integer)
        If (index < 4) Then
            If sSlot <> "" Then
                m_slots(index) = sSlot
                index += 1
            End If
        End If
    End Sub
    Public Function MakeMacKey() As String
        Dim sMacKey As String = ""
        Dim sTest As String = ""
        For Each sTest In m_slots
            sMacKey += sTest
        Next
        sMacKey += NumberToNiceStr(m_idInstallation, 4)
        Return sMacKey
    End Function
    ''' <summary>
    ''' Returns "" on success. The slots are overwritten before the installation id is checked, so a
    ''' negative id still leaves the new slots in place.
    ''' </summary>
    Public Function InitFromMacKey(ByVal sMacKey As String) As String
        If IsKeyVallid(sMacKey, 24) = True Then
            For index As Integer = 0 To 3
                m_slots(index) = sMacKey.Substring(index * 5, 5)
            Next
            m_idInstallation = NiceStrToNumber(sMacKey.Substring(20, 4))
            If m_idInstallation < 0 Then
                Return "Invalid key."
            End If
            Return ""
        End If
        Return "Invalid key."
    End Function
End Class
End Namespace
