Imports System.Security.Cryptography
Imports System.Text
Imports System.Collections
Imports System.Management

Namespace Act_Shared
''' <summary>
''' Builds a hardware fingerprint from WMI, caches it in the registry, and turns licence, activation
''' and deactivation data into short codes. The codes use a 32-character alphabet in which each
''' symbol stands for a 5-bit value. Each fingerprint part comes from GetMacDescBit as a 5-character
''' MyHash of one device property, and MakeMacDescFromMachine either gathers the parts fresh or
''' reads the cached copies. Codes are made by mapping text or bytes to 5-bit arrays, scrambling
''' them with MultiMungA5 under an integer key, and mapping them back; decryption runs the same
''' steps in reverse, so encryption and decryption must use the same key.
''' TestActivationCodeAgainstMAchine decrypts a 20-character activation key and compares its four
''' 5-character rows with slots recomputed from the licence key and machine data.
''' </summary>
Public Module mod_Act_Shared

    ''' <summary>
    ''' AllowCache lets MakeMacDescFromMachine return the registry copy while it is under 14 days
    ''' old; FromMachineOnly always queries WMI and rewrites the cache.
    ''' </summary>
    Public Enum EFingerprintCaching
        FromMachineOnly = 0
        AllowCache = 1
    End Enum

    Public Enum EReverse
        Yes = 0
        No = 1
    End Enum


    ''' <summary>
    ''' Keys for the Mung rounds; a code must be decrypted with the key it was encrypted with, e.g.
    ''' activation keys are decrypted with 27 and deactivation codes encrypted with 13.
    ''' </summary>
    Public Const k_iCrypKey_ActivationKey As Integer = 27
    Public Const k_iCrypKey_DeactivationKey As Integer = 13
    Public Const k_iCrypKey_ActivationReqKey As Integer = 5

    ''' <summary>
    ''' Registry value names under the "Cache" section, one per fingerprint part, shared by the
    ''' writes and the reads in MakeMacDescFromMachine.
    ''' </summary>
    Friend Const k_sRegKey_FP_Disk As String = "Generic"
    Friend Const k_sRegKey_FP_Board As String = "Substution"
    Friend Const k_sRegKey_FP_NIC As String = "Hoard"
    Friend Const k_sRegKey_FP_Proc As String = "FlagUdno"
    Friend Const k_sRegKey_FP_Sound As String = "ReProc"
    Friend Const k_sRegKey_FP_Win As String = "SubEng"


    ''' <summary>
    ''' Returns a 5-character hash of the named property from the first WMI object that has it, or
    ''' "" when WMI is absent, no object has the property, or its value is null or empty.
    ''' sDeviceQuery is pasted after FROM, so it may carry a WHERE clause.
    ''' </summary>
    Friend Function GetMacDescBit(ByVal sDeviceQuery As String, ByVal sProperty As String) As String
        Dim oScope As ManagementScope
        Dim oQuer As ObjectQuery
        Dim oSearcher As ManagementObjectSearcher
        Dim coll As ManagementObjectCollection
        Dim managObj As ManagementObject
        Dim prop As PropertyData
        Dim sValue As String

        '  Setup the scope path, and connect to it
        oScope = New ManagementScope("\\" & My.Computer.Name & "\root\cimv2")
        Try
            oScope.Connect()
        Catch ex As NotImplementedException
            Return ""   ' no WMI on this machine (Mono): the part stays empty, as when nothing is found
        End Try

        '  Setup the querying object
        oQuer = New ObjectQuery("SELECT * FROM " & sDeviceQuery)

        '  Create the searcher and define the collection return
        oSearcher = New ManagementObjectSearcher(oScope, oQuer)
        coll = oSearcher.Get
        For Each managObj In coll
            For Each prop In managObj.Properties
                ' The first object holding the property decides the result: a null or empty value
                ' returns "" at once, without looking at later objects.
                If prop.Name = sProperty Then
                    If Not prop.Value Is Nothing Then
                        sValue = ""
                        Try
                            sValue = prop.Value.ToString
                        Catch ex As Exception
                            Return ""
                        End Try
                        If Not sValue = "" Then
                            ' Only the hash leaves this function, never the raw serial or address.
                            Return MyHash(sValue, 5)
                        Else
                            Return ""
                        End If
                    Else
                        Return ""
                    End If
                End If
            Next
        Next

        Return ""

    End Function

    ''' <summary>
    ''' An empty pattern allows every character; otherwise the character must appear in the pattern.
    ''' </summary>
    Private Function DoesSpeedPatternAllowValue(ByVal sSpeedPattern As String, ByVal sValue As Char) As Boolean
        DoesSpeedPatternAllowValue = (sSpeedPattern = "" Or sSpeedPattern.Contains(sValue))
    End Function

    ''' <summary>
    ''' Either gathers the six fingerprint hashes fresh from WMI and stores them, or returns the
    ''' stored copies; the installation id is read in both cases.
    ''' </summary>
    Public Function MakeMacDescFromMachine(ByVal FingerprintCaching As EFingerprintCaching) As CMacDesc
        Dim fRefresh As Boolean = True
        If FingerprintCaching = EFingerprintCaching.AllowCache Then
            Dim dateLastMacDescUpdate As Date
            dateLastMacDescUpdate = GetLastMacDescUpdateDateFromTheRegistry()
            If dateLastMacDescUpdate <> Date.MinValue Then
                ' Days counts whole days, so an update 13 days and 23 hours old is still reused,
                ' while one 14 days old triggers a refresh.
                If Now.Subtract(dateLastMacDescUpdate).Days < 14 Then
                    fRefresh = False
                End If
            End If
        End If

        Dim macdescRet As CMacDesc = Nothing


        If fRefresh Then

            If macdescRet Is Nothing Then
                macdescRet = New CMacDesc
                macdescRet.m_hashDiskDrive = GetMacDescBit("Win32_PhysicalMedia", "SerialNumber")
                macdescRet.m_hashMotherboard = GetMacDescBit("Win32_BaseBoard", "SerialNumber")
                macdescRet.m_hashNetworkCard = GetMacDescBit("Win32_NetworkAdapterConfiguration WHERE IPEnabled = 1", "MACAddress")
                macdescRet.m_hashProcessor = GetMacDescBit("Win32_Processor", "ProcessorId")
                macdescRet.m_hashSoundCard = GetMacDescBit("Win32_SoundDevice", "DeviceID")
                macdescRet.m_hashWinSerialNumber = GetMacDescBit("Win32_OperatingSystem", "SerialNumber")
            End If

            'Set caching bits:
            SaveSetting("Intel_686", "Cache", k_sRegKey_FP_Disk, macdescRet.m_hashDiskDrive)
            SaveSetting("Intel_686", "Cache", k_sRegKey_FP_Board, macdescRet.m_hashMotherboard)
            SaveSetting("Intel_686", "Cache", k_sRegKey_FP_NIC, macdescRet.m_hashNetworkCard)
            SaveSetting("Intel_686", "Cache", k_sRegKey_FP_Proc, macdescRet.m_hashProcessor)
            SaveSetting("Intel_686", "Cache", k_sRegKey_FP_Sound, macdescRet.m_hashSoundCard)
            SaveSetting("Intel_686", "Cache", k_sRegKey_FP_Win, macdescRet.m_hashWinSerialNumber)
            ' Stamping the date after the six values starts the 14-day window checked above.
            SaveLastMacDescUpdateDateToTheRegistry(Now)
        Else
            ' GetSetting returns "" for a value never saved, so a missing cached part becomes
            ' empty, just like a part WMI could not supply.
            macdescRet = New CMacDesc
            macdescRet.m_hashDiskDrive = GetSetting("Intel_686", "Cache", k_sRegKey_FP_Disk)
            macdescRet.m_hashMotherboard = GetSetting("Intel_686", "Cache", k_sRegKey_FP_Board)
            macdescRet.m_hashNetworkCard = GetSetting("Intel_686", "Cache", k_sRegKey_FP_NIC)
            macdescRet.m_hashProcessor = GetSetting("Intel_686", "Cache", k_sRegKey_FP_Proc)
            macdescRet.m_hashSoundCard = GetSetting("Intel_686", "Cache", k_sRegKey_FP_Sound)
            macdescRet.m_hashWinSerialNumber = GetSetting("Intel_686", "Cache", k_sRegKey_FP_Win)
        End If

        macdescRet.m_idInstallation = GetInstallationId()
        Return macdescRet
    End Function

    ''' <summary>
    ''' Decrypts a 20-character activation key, splits it into four 5-character rows and counts
    ''' matches against the four slots recomputed for this licence, machine, installation, product
    ''' and request. iMatch receives the count, or -1 if the key is malformed, and the key passes
    ''' with two or more matches.
    ''' </summary>
    Friend Function TestActivationCodeAgainstMAchine(ByVal sActivationKey As String _
                                                    , ByVal sLicenceKey As String _
                                                    , ByVal macpac As CMacPac _
                                                    , ByVal idInstallation As Integer _
                                                    , ByVal idProduct As Integer _
                                                    , ByVal idActivationReq As Integer _
                                                    , ByRef iMatch As Integer) As Boolean
        iMatch = -1
        ' The check runs on the cleaned key, so spaces, dashes and slashes typed by the user are
        ' ignored; decryption cleans it again.
        If IsKeyVallid(sActivationKey, 20) Then
            sActivationKey = DecryptToNiceString(sActivationKey, k_iCrypKey_ActivationKey)

            'Exactly one row (as opposed to the test, which calculats the full block for at call)
            Dim colGivenActivationKeyRows As New Collection
            Dim i As Integer = 0
            Do
                ' Rows start at characters 0, 5, 10 and 15 of the decrypted key.
                colGivenActivationKeyRows.Add(sActivationKey.Substring(i * 5, 5))
                i += 1
            Loop Until i > 3

            'The 4 correct rows
            Dim colActivationSlots As New Collection
            Dim iSlot As Integer = 0
            Do
                ' Reads macpac.m_slots(0) to m_slots(3), so the pack must hold at least four
                ' slots.
                colActivationSlots.Add(MakeActvationSlot(sLicenceKey, macpac.m_slots(iSlot), idInstallation, idActivationReq, idProduct))
                iSlot += 1
            Loop Until iSlot > 3

            'Add how many got by chance the same
            iMatch = 0
            ' Every expected slot is compared with every given row, so rows match in any order,
            ' and a row equal to two slots counts twice.
            For Each sRight As String In colActivationSlots
                For Each sGiven As String In colGivenActivationKeyRows
                    If sRight = sGiven Then
                        iMatch += 1
                    End If
                Next
            Next
        End If

        ' With a malformed key iMatch stays -1, so the result is False.
        Return iMatch >= 2
    End Function

    Private m_Letters As Char() = "23456789ABCDEFGHJKLMNPQRSTUVWXYZ".ToCharArray
    ''' <summary>
    ''' Case-insensitive lookup of a symbol's 5-bit value; -1 for anything outside the alphabet.
    ''' </summary>
    Private Function NiceCharToA5(ByVal cNice As Char) As Integer
        cNice = Char.ToUpper(cNice)
        Dim i As Integer = 0
        For i = 0 To 31
            If cNice = m_Letters(i) Then
                Return i
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Out-of-range values give Nothing, which A5ToNiceString treats as failure; the value 0 still
    ''' maps to '2'.
    ''' </summary>
    Private Function A5ToNiceChar(ByVal five As Integer) As Char
        If five < 0 Or five > 31 Then
            Return Nothing
        End If
        Return m_Letters(five)
    End Function

    ''' <summary>
    ''' Nothing or "" gives Nothing, and one bad character discards the whole array instead of being
    ''' skipped.
    ''' </summary>
    Private Function NiceStringToA5(ByVal sNice As String) As Integer()
        Dim iaValue() As Integer = Nothing
        Dim i As Integer = 0
        Dim iCharValue As Integer
        If Not sNice Is Nothing Then
            If sNice.Length > 0 Then
                sNice = sNice.ToUpper
                iaValue = Array.CreateInstance(GetType(System.Int32), sNice.Length)
                For i = 0 To sNice.Length - 1
                    iCharValue = NiceCharToA5(sNice(i))
                    If iCharValue < 0 Then
                        iaValue = Nothing
                        Exit For
                    Else
                        iaValue(i) = iCharValue
                    End If
                Next i
            End If
        End If
        Return iaValue
    End Function

    ''' <summary>
    ''' Nothing stays Nothing, an empty array gives "", and any value outside 0 to 31 makes the
    ''' whole result Nothing.
    ''' </summary>
    Private Function A5ToNiceString(ByVal A5() As Integer) As String
        Dim sValue As String = Nothing
        Dim i As Integer = 0
        Dim cCharValue As Char
        If Not A5 Is Nothing Then
            sValue = ""
            If A5.Length > 0 Then
                For i = 0 To A5.Length - 1
                    cCharValue = A5ToNiceChar(A5(i))
                    If cCharValue = Nothing Then
                        sValue = Nothing
                        Exit For
                    Else
                        sValue = sValue & cCharValue
                    End If
                Next i
            End If
        End If
        Return sValue
    End Function
    ''' <summary>
    ''' Reads the string as a base-32 number with the first character most significant: "B2" is
    ''' 9*32+0 = 288. Nothing gives 0.
    ''' </summary>
    Public Function NiceStrToNumber(ByVal sNice As String) As Integer
        Dim retval As Integer = 0
        If Not sNice Is Nothing Then

            Dim m As Integer = 1
            For i As Integer = sNice.Length - 1 To 0 Step -1
                retval = retval + NiceCharToA5(sNice.Chars(i)) * m
                m = m * 32
            Next i
        End If
        Return retval
    End Function


    ''' <summary>
    ''' Emits exactly iLen symbols, taking 5 bits at a time from the low end and dropping any higher
    ''' bits. 288 with iLen 4 gives "22B2", and four symbols hold values up to 1048575.
    ''' </summary>
    Public Function NumberToNiceStr(ByVal iNumber As Integer, ByVal iLen As Integer) As String
        Dim s As String = ""
        Dim iVal As Integer
        For i As Integer = 1 To iLen
            iVal = iNumber And &H1F
            s = A5ToNiceChar(iVal) & s
            iNumber = iNumber >> 5
        Next i
        Return s
    End Function

    ''' <summary>
    ''' Symbol i is (SHA-1 byte j + i) mod 32, with j cycling over the 20 hash bytes. A hash byte of
    ''' 200 at position 1 yields 201 mod 32 = 9, which is 'B'. Adding i keeps symbols past the 20th
    ''' from repeating the first ones.
    ''' </summary>
    Public Function MyHash(ByVal sTextToHash As String, ByVal iLen As Integer) As String
        'Hash the content
        Dim shaM As New SHA1CryptoServiceProvider
        Dim textBuffer() As Byte = Encoding.UTF8.GetBytes(sTextToHash)
        Dim codeBuffer() As Byte = shaM.ComputeHash(textBuffer)
        shaM.Clear()

        Dim sRetVal As String = ""
        Dim i5 As Integer
        Dim c5 As Byte
        Dim i As Integer = 0
        Dim j As Integer = 0

        Do Until i >= iLen
            Math.DivRem(codeBuffer(j) + i, 32, i5)
            sRetVal = sRetVal & A5ToNiceChar(i5)
            i += 1
            j += 1
            If j >= codeBuffer.Length Then j = 0
        Loop

        Return sRetVal
    End Function
    ''' <summary>
    ''' Returns the x in 0 to 31 with (a + x) mod 32 = b, for a and b in that range: a=30 and b=2
    ''' give 4.
    ''' </summary>
    Private Function AModAddWhatIsB(ByVal a As Integer, ByVal b As Integer) As Integer
        If b < a Then
            Return 32 + b - a
        Else
            Return b - a
        End If
    End Function
    ''' <summary>
    ''' (a + b) mod 32 for non-negative inputs: 30 + 5 gives 3.
    ''' </summary>
    Private Function Mod32Add(ByVal a As Integer, ByVal b As Integer) As Integer
        Dim iRet As Integer = a + b
        If iRet > 31 Then
            Math.DivRem(a + b, 32, iRet)
        End If
        Return iRet
    End Function
    ''' <summary>
    ''' Returns a new array in reverse order and leaves the input unchanged.
    ''' </summary>
    Private Function ReverseA5(ByVal a5() As Integer) As Integer()
        Dim iRet(a5.Length - 1) As Integer
        For i As Integer = 0 To a5.Length - 1
            iRet(i) = a5(a5.Length - 1 - i)
        Next
        Return iRet
    End Function
    ''' <summary>
    ''' Works in place on the caller's array: [1,2,3] becomes [3,1,2]. RotateA5Left undoes it.
    ''' </summary>
    Private Sub RotateA5Right(ByVal a5() As Integer)
        Dim iSave As Integer = a5(a5.Length - 1)
        For i As Integer = a5.Length - 2 To 0 Step -1
            a5(i + 1) = a5(i)
        Next
        a5(0) = iSave
    End Sub
    ''' <summary>
    ''' In place: the first element moves to the end, so [3,1,2] goes back to [1,2,3].
    ''' </summary>
    Private Sub RotateA5Left(ByVal a5() As Integer)
        Dim iSave As Integer = a5(0)
        For i As Integer = 0 To a5.Length - 2
            a5(i) = a5(i + 1)
        Next
        a5(a5.Length - 1) = iSave
    End Sub
    Private Function IncMod32(ByVal i5 As Integer) As Integer
        Return Mod32Add(i5, 1)
    End Function
    ''' <summary>
    ''' Wraps 0 to 31, mirroring IncMod32's wrap from 31 to 0.
    ''' </summary>
    Private Function DecMod32(ByVal i5 As Integer) As Integer
        i5 -= 1
        If i5 < 0 Then i5 = 31
        Return i5
    End Function

    ''' <summary>
    ''' Runs one round per element. Round k applies Mung with key+k-1 (mod 32) and then rotates
    ''' right, so changes spread across the whole array. An empty array runs no rounds and is never
    ''' rotated.
    ''' </summary>
    Private Function MultiMungA5(ByVal a5() As Integer, ByVal iKey As Integer) As Integer()
        For i As Integer = 1 To a5.Length
            a5 = Mung(a5, iKey)
            RotateA5Right(a5)
            iKey = IncMod32(iKey)
        Next
        Return a5
    End Function
    ''' <summary>
    ''' Undoes MultiMungA5 by running its rounds backwards. The key starts at key+n-1 (mod 32), and
    ''' each round rotates left before DeMung, then decrements the key. The first rotation changes
    ''' the caller's array in place.
    ''' </summary>
    Private Function DeMultiMungA5(ByVal a5() As Integer, ByVal iKey As Integer) As Integer()
        iKey = Mod32Add(iKey, a5.Length - 1)
        For i As Integer = 1 To a5.Length
            RotateA5Left(a5)
            a5 = DeMung(a5, iKey)
            iKey = DecMod32(iKey)
        Next
        Return a5
    End Function

    ''' <summary>
    ''' Inverse of Mung: each output is the difference mod 32 between a ciphertext value and the one
    ''' before it, with the first taken against the key. Key 5 and [6,8,11] give [1,2,3].
    ''' </summary>
    Private Function DeMung(ByVal a5() As Integer, ByVal iKey As Integer) As Integer()
        Dim iRet(a5.Length - 1) As Integer
        Dim b As Integer
        Dim i As Integer = iKey
        For j As Integer = 0 To a5.Length - 1
            b = AModAddWhatIsB(i, a5(j))
            iRet(j) = b
            i = a5(j)
        Next j
        Return iRet
    End Function
    ''' <summary>
    ''' Running sum mod 32 seeded with the key: key 5 and [1,2,3] give [6,8,11].
    ''' </summary>
    Private Function Mung(ByVal a5() As Integer, ByVal iKey As Integer) As Integer()
        Dim iRet(a5.Length - 1) As Integer
        Dim i As Integer = iKey
        For j As Integer = 0 To a5.Length - 1
            i = Mod32Add(i, a5(j))
            iRet(j) = i
        Next j
        Return iRet

    End Function

    ''' <summary>
    ''' The output has one symbol per input value; a Nothing array gives Nothing.
    ''' </summary>
    Private Function EncryptA5(ByVal A5() As Integer, ByVal iKey As Integer) As String
        If Not A5 Is Nothing Then
            A5 = MultiMungA5(A5, iKey)
        End If
        Return A5ToNiceString(A5)
    End Function
    ''' <summary>
    ''' Characters outside the alphabet make the result Nothing; this input is not passed through
    ''' CleanString, unlike the decrypt path.
    ''' </summary>
    Public Function EncryptNiceString(ByVal sNice As String, ByVal iKey As Integer) As String
        Dim a5() As Integer = Nothing
        Dim sRetVal As String = Nothing
        a5 = NiceStringToA5(sNice)
        Return EncryptA5(a5, iKey)
    End Function
    ''' <summary>
    ''' Bytes are first split into 5-bit values, so n bytes give ceil(8n/5) symbols: 4 bytes give 7.
    ''' </summary>
    Public Function EncryptAb(ByVal aB As Byte(), ByVal iKey As Integer) As String
        Return EncryptA5(AbToA5(aB), iKey)
    End Function

    Public Function CleanString(ByVal sText As String) As String
        If sText Is Nothing Then Return ""
        sText = sText.ToUpper
        sText = sText.Replace(" ", "")
        sText = sText.Replace("-", "")
        sText = sText.Replace("/", "")
        sText = sText.Replace("\", "")
        sText = sText.Replace("I", "L")
        sText = sText.Replace("1", "L")
        Return sText
    End Function

    ''' <summary>
    ''' Returns Nothing if the cleaned text holds any character outside the alphabet.
    ''' </summary>
    Private Function DecryptToA5(ByVal sNice As String, ByVal iKey As Integer) As Integer()
        Dim a5() As Integer = Nothing
        Dim sRetVal As String = Nothing
        a5 = NiceStringToA5(CleanString(sNice))
        If Not (a5 Is Nothing) Then
            a5 = DeMultiMungA5(a5, iKey)
        End If
        Return a5
    End Function
    ''' <summary>
    ''' A Nothing input gives "", but text that cannot be decoded gives Nothing.
    ''' </summary>
    Public Function DecryptToNiceString(ByVal sNice As String, ByVal iKey As Integer) As String
        If Not sNice Is Nothing Then
            Return A5ToNiceString(DecryptToA5(sNice, iKey))
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' A round trip through EncryptAb can gain a trailing zero byte: 4 bytes become 7 symbols, 35
    ''' bits, which unpack to 5 bytes.
    ''' </summary>
    Public Function DecryptToAb(ByVal sNice As String, ByVal iKey As Integer) As Byte()
        Return A5ToAb(DecryptToA5(sNice, iKey))
    End Function
    ''' <summary>
    ''' Hashes the concatenated parts into one 5-character slot; changing their order or formatting
    ''' changes every slot.
    ''' </summary>
    Public Function MakeActvationSlot(ByVal sLicenceKey As String, ByVal sMacSlot As String, ByVal idInstallation As Integer, ByVal idActivationReq As Integer, ByVal idProduct As Integer) As String
        Return MyHash(sLicenceKey + sMacSlot + idActivationReq.ToString + idInstallation.ToString + idProduct.ToString, 5)
    End Function
    ''' <summary>
    ''' Writes i little-endian into Ab(iAt) to Ab(iAt+3); the array must have room for all four
    ''' bytes.
    ''' </summary>
    Public Sub SetIntInAb(ByVal Ab() As Byte, ByVal iAt As Integer, ByVal i As Integer)
        Ab(iAt) = i And &HFF
        Ab(iAt + 1) = (i >> 8) And &HFF
        Ab(iAt + 2) = (i >> 16) And &HFF
        Ab(iAt + 3) = (i >> 24) And &HFF
    End Sub
    ''' <summary>
    ''' Reverses SetIntInAb: bytes &amp;H10, &amp;H27, 0, 0 give 10000.
    ''' </summary>
    Public Function GetIntFromAb(ByVal ab() As Byte, ByVal iFrom As Integer) As Integer
        Dim i As Integer = 0
        i = i Or ab(iFrom) And &HFF
        i = i Or (CInt(ab(iFrom + 1)) << 8) And &HFF00
        i = i Or (CInt(ab(iFrom + 2)) << 16) And &HFF0000
        i = i Or (CInt(ab(iFrom + 3)) << 24) And &HFF000000

        Return i
    End Function

    ''' <summary>
    ''' Packs bits least significant first, so bit 0 of byte 0 becomes bit 0 of the first value.
    ''' Bits that do not fill a 5-bit value are emitted as a last, partly filled value.
    ''' </summary>
    Private Function AbToA5(ByVal Ab() As Byte) As Integer()

        Dim iRet() As Integer = Nothing
        Dim cBit5 As Integer = 1
        Dim amIn32t As Integer = 0
        Dim cBit8 As Integer = 1
        Dim anyBitPending As Boolean = False

        Dim i5s As New Collection
        For Each by As Byte In Ab
            cBit8 = 1
            For i8 As Integer = 1 To 8
                If cBit8 And by Then
                    amIn32t = amIn32t Or cBit5
                End If
                cBit8 <<= 1
                cBit5 <<= 1
                If cBit5 = 32 Then
                    i5s.Add(amIn32t)
                    cBit5 = 1
                    amIn32t = 0
                    anyBitPending = False
                Else
                    anyBitPending = True
                End If
            Next i8
        Next by
        If anyBitPending Then
            i5s.Add(amIn32t)
        End If

        'all values are already in range 0..31 in i5s, so just make it an array
        iRet = Array.CreateInstance(GetType(System.Int32), i5s.Count)
        Dim i As Integer = 0
        For Each a As Integer In i5s
            iRet(i) = a
            i += 1
        Next

        Return iRet

    End Function
    ''' <summary>
    ''' Inverse of AbToA5's packing; a final partial byte is emitted with its missing high bits as
    ''' zero.
    ''' </summary>
    Private Function A5ToAb(ByVal A5() As Integer) As Byte()
        Dim iRet() As Byte = Nothing
        Dim cBit8 As Byte = 0
        Dim i As Integer
        Dim a As Byte
        Dim cBit5 As Integer
        Dim cBit8byte As Byte = 1
        Dim anyBitPending As Boolean = False

        Dim i5s As New Collection
        For Each c As Integer In A5
            cBit5 = 1
            For i = 1 To 5
                If cBit5 And c Then
                    cBit8 = CByte(cBit8 Or cBit8byte)
                End If
                cBit5 <<= 1
                cBit8byte <<= 1
                ' cBit8byte is a Byte, so shifting 128 left gives 0, and that zero signals that
                ' eight bits have been collected.
                If cBit8byte = 0 Then
                    i5s.Add(cBit8)
                    cBit8byte = 1
                    cBit8 = 0
                    anyBitPending = False
                Else
                    anyBitPending = True
                End If
            Next i
        Next c
        If anyBitPending Then
            i5s.Add(cBit8)
        End If

        'all values are already in range 0..255 in i5s, so just make it an array
        iRet = Array.CreateInstance(GetType(System.Byte), i5s.Count)
        i = 0
        For Each a In i5s
            iRet(i) = a
            i += 1
        Next

        Return iRet
    End Function

    ''' <summary>
    ''' True only if the cleaned key has exactly iLen characters, all in the alphabet; Nothing gives
    ''' False.
    ''' </summary>
    Public Function IsKeyVallid(ByVal sKey As String, ByVal iLen As Integer) As Boolean
        If sKey Is Nothing Then Return False
        sKey = CleanString(sKey)
        If sKey.Length <> iLen Then Return False
        For i As Integer = 0 To sKey.Length - 1
            If NiceCharToA5(sKey(i)) < 0 Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Appends the request id as four symbols to the machine key and encrypts with key 5, the value
    ''' of k_iCrypKey_ActivationReqKey. A machine key with characters outside the alphabet makes the
    ''' result Nothing.
    ''' </summary>
    Friend Function ComposeArk(ByVal macpac As CMacPac, ByVal idActivatinReq As Integer) As String
        Dim sMacAndKey As String
        Dim skeyToWork As String = ""
        sMacAndKey = macpac.MakeMacKey & NumberToNiceStr(idActivatinReq, 4)
        Return EncryptNiceString(sMacAndKey, 5)
    End Function

    ''' <summary>
    ''' Fingerprints the machine afresh, bypassing the cache, and stamps the code with the current
    ''' UTC time.
    ''' </summary>
    Public Function MakeDeactivationCode() As String
        Dim idActivationReq As Integer
        idActivationReq = GetRegistredActivationRequestId()
        Dim macdesc As CMacDesc = MakeMacDescFromMachine(EFingerprintCaching.FromMachineOnly)
        Dim macPac As CMacPac = macdesc.MakeMacPac
        Return ComposeDeactivationCode(macPac, GetRegistredActivationRequestId(), Now.ToUniversalTime)
    End Function


    ''' <summary>
    ''' Before encryption with key 13, the layout is the machine key, then 4 symbols of request id,
    ''' then 4 symbols of day number.
    ''' </summary>
    Friend Function ComposeDeactivationCode(ByVal MacPac As CMacPac, ByVal idActivationReq As Integer, ByVal dateRequested As DateTime) As String
        Dim s As String = MacPac.MakeMacKey
        s = s & NumberToNiceStr(idActivationReq, 4)
        Dim i As Integer = MakeIntDate(dateRequested)
        s = s & NumberToNiceStr(i, 4)
        Return EncryptNiceString(s, k_iCrypKey_DeactivationKey)
    End Function

    'ovo je broj dana od 1.1.1900
    Public Function MakeIntDate(ByVal d As Date) As Integer
        ' The literal is converted with the current culture's date parsing. Days truncates, so
        ' every time on the same day gives the same number, and earlier dates give negatives.
        Dim d1900 As Date = "1/Jan/1900"
        Return d.Subtract(d1900).Days
    End Function

End Module
End Namespace
