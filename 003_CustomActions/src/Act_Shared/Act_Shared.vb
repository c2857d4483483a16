' Serializes activation and deactivation results to compact strings and parses them back, and
' reduces up to six hash strings into a four-slot fingerprint that can be compared with another.
' Each result class has two constructors: one from parts and one from a serialized string.
' MakeSerialString writes the form that the string constructor reads back: a single leading digit
' for the result code, then the payload. CMacDesc.MakeMacPac fills CMacPac slots in a fixed field
' order. CMacPac can then be turned into a key string, rebuilt from one, and scored against
' another fingerprint.
Option Strict On
Option Explicit On

Namespace Act_Shared

Public Class CDeactivationResult
    Public m_DeActivationResult As EDeActivationResult = EDeActivationResult.None
    Public m_sComment As String = ""

    Public Sub New(ByVal sComment As String, ByVal deActivationResult As EDeActivationResult)
        m_DeActivationResult = deActivationResult
        m_sComment = sComment
    End Sub

    ''' <summary>
    ''' The first character is the result code, and a non-digit first character is read as 0.
    ''' Everything after it is the comment, so "2Moved" gives code 2 and comment "Moved". An empty
    ''' string keeps the field defaults.
    ''' </summary>
    Public Sub New(ByVal sSerial As String)
        If sSerial.Length > 0 Then
            Dim iPara As Integer = 0
            Dim c As Char = sSerial.Chars(0)
            If Char.IsDigit(c) Then
                iPara = CInt(c.ToString)
            End If

            ' Only codes 0 to 3 are accepted. A leading digit from 4 to 9 leaves the whole object
            ' at its defaults, comment included.
            If iPara < 4 Then
                'Para Ok
                m_DeActivationResult = CType(iPara, EDeActivationResult)

                If sSerial.Length > 1 Then
                    m_sComment = sSerial.Substring(1)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Inverse of the string constructor, which only reads back a single-digit code from 0 to 3.
    ''' </summary>
    Public Function MakeSerialString() As String
        Return CInt(m_DeActivationResult).ToString & m_sComment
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
    ''' Uses the same leading-digit code. The rest of the string is the key up to the first '#',
    ''' then the comment. For example, "1ABC#note" gives code 1, key "ABC" and comment "note". With
    ''' no '#', the key stays "" and the whole remainder becomes the comment.
    ''' </summary>
    Public Sub New(ByVal sSerial As String)
        If sSerial.Length > 0 Then
            Dim iPara As Integer = 0
            Dim c As Char = sSerial.Chars(0)
            If Char.IsDigit(c) Then
                iPara = CInt(c.ToString)
            End If

            If iPara < 4 Then
                'Para Ok
                m_ActivationResult = CType(iPara, EActivationResult)

                If sSerial.Length > 1 Then
                    sSerial = sSerial.Substring(1)
                    Dim iHash As Integer = sSerial.IndexOf("#"c)
                    If iHash >= 0 Then
                        m_sActivationKey = sSerial.Substring(0, iHash)

                        If sSerial.Length > iHash + 1 Then
                            sSerial = sSerial.Substring(iHash + 1)
                        Else
                            sSerial = ""
                        End If
                    End If

                    ' Should NOT change case..
                    m_sComment = sSerial
                End If
            End If
        End If
    End Sub

    Public Function MakeSerialString() As String
        ' The '#' is always written, so an empty key still reads back as an empty key.
        Return CInt(m_ActivationResult).ToString & m_sActivationKey & "#" & m_sComment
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
    ''' Consider skips empty hashes, so the first four non-empty ones fill the slots in field order
    ''' and any later ones are dropped. For example, if only the processor and disk hashes are set,
    ''' slots 0 and 1 hold them and slots 2 and 3 get the NumberToNiceStr(0, 5) filler.
    ''' </summary>
    Public Function MakeMacPac() As CMacPac
        Dim macpac As New CMacPac
        macpac.m_idInstallation = m_idInstallation

        Dim index As Integer = 0

        macpac.Consider(m_hashMotherboard, index)
        macpac.Consider(m_hashProcessor, index)
        macpac.Consider(m_hashDiskDrive, index)
        macpac.Consider(m_hashNetworkCard, index)
        macpac.Consider(m_hashWinSerialNumber, index)
        macpac.Consider(m_hashSoundCard, index)

        While index < CMacPac.k_cSlots
            macpac.m_slots(index) = NumberToNiceStr(0, 5)
            index += 1
        End While

        Return macpac
    End Function

End Class

Public Class CMacPac
	Friend Const k_cSlots As Integer = 4
	Public m_slots(k_cSlots - 1) As String
	Public m_idInstallation As Integer = 0

    ''' <summary>
    ''' Two points or more count as a match. Points come from equal slots plus one for the same
    ''' installation id, and iMatch returns the raw score.
    ''' </summary>
    Public Function Matches(macpac As CMacPac, ByRef iMatch As Integer) As Boolean
        iMatch = Compare(macpac)
        If iMatch >= 2 Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Each of their slots is tested against every one of ours, so a value repeated across slots
    ''' can score more than once. Filler slots equal to NumberToNiceStr(0, 5) never score.
    ''' </summary>
    Public Function Compare(macpac As CMacPac) As Integer

        Dim sZero As String = NumberToNiceStr(0, 5)
        Dim iMatchCount As Integer = 0
        Dim sSlotMe As String = ""
        Dim sSlotTheir As String

        For Each sSlotTheir In macpac.m_slots
            For iMeSlot As Integer = 0 To k_cSlots - 1
                sSlotMe = m_slots(iMeSlot)
                If sSlotTheir <> sZero And sSlotMe <> sZero AndAlso sSlotTheir = sSlotMe Then
                    iMatchCount += 1
                End If
            Next
        Next

        If m_idInstallation = macpac.m_idInstallation Then
            iMatchCount += 1
        End If

        Return iMatchCount
    End Function

    ''' <summary>
    ''' The caller's index is shared ByRef and only advances when a slot is stored, so a later hash
    ''' moves up into the gap left by an empty one.
    ''' </summary>
    Friend Sub Consider(ByVal sSlot As String, ByRef index As Integer)
        If index < k_cSlots AndAlso sSlot <> "" Then
            m_slots(index) = sSlot
            index += 1
        End If
    End Sub

	''' <summary>
	''' Concatenates the slots, then the installation id as NumberToNiceStr(id, 4). This is the
	''' layout that InitFromMacKey splits.
	''' </summary>
	Public Function MakeMacKey() As String
		Dim sKey As String = ""
		Dim sSub As String = ""
		For Each sSub In m_slots
			sKey &= sSub
		Next
		sKey &= NumberToNiceStr(m_idInstallation, 4)
		Return sKey
	End Function

	''' <summary>
	''' Returns "" on success, otherwise an error message. The key must pass IsKeyVallid with length
	''' 24. Slots are read as 5-character pieces at offsets 0, 5, 10 and 15, and the id from offset
	''' 20. A negative id fails the key only after the slots have already been overwritten.
	''' </summary>
	Public Function InitFromMacKey(ByVal sMacKey As String) As String
		If mod_Act_Shared.IsKeyVallid(sMacKey, 4 * 5 + 4) Then
			For iSlot As Integer = 0 To k_cSlots - 1
				m_slots(iSlot) = sMacKey.Substring(iSlot * 5, 5)
			Next

			m_idInstallation = NiceStrToNumber(sMacKey.Substring(4 * 5, 4))
			If m_idInstallation < 0 Then
				Return "Invalid key."
			End If

			Return ""
		Else
			Return "Invalid key."
		End If
	End Function
End Class
End Namespace
