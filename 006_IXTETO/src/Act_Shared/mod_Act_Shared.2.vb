Imports System.Management

Namespace Act_Shared

Public Module mod_Act_Shared
    ' Keys for encrypting data
    Public Const k_iCrypKey_ActivationKey = 27
    Public Const k_iCrypKey_DeactivationKey = 13
    Public Const k_iCrypKey_ActivationReqKey = 5
    Friend Const k_sRegKey_FP_Disk = "Generic"
    Friend Const k_sRegKey_FP_Board = "Substution"
    Friend Const k_sRegKey_FP_NIC = "Hoard"
    Friend Const k_sRegKey_FP_Proc = "FlagUdno"
    Friend Const k_sRegKey_FP_Sound = "ReProc"
    Friend Const k_sRegKey_FP_Win = "SubEng"

    ' Array of the symbols allowed in the licence key
    Private m_Letters() As Char = "23456789ABCDEFGHJKLMNPQRSTUVWXYZ".ToCharArray
    ''' <summary>
    '''  Query the machine for the mac description
    ''' </summary>
    ''' <param name="sDeviceQuery"></param>
    ''' <param name="sProperty"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function GetMacDescBit(ByVal sDeviceQuery As String, ByVal sProperty As String) As String
        Dim scope As ManagementScope
        Dim query As ObjectQuery, dev As ManagementObject
        Dim coll As ManagementObjectCollection
        Dim searcher As ManagementObjectSearcher
        Dim sValue As String
        Dim e As Exception
        Dim p As PropertyData


        scope = New ManagementScope("\\" & My.Computer.Name & "\root\cimv2")
        Try
            scope.Connect()
        Catch ex As NotImplementedException
            Return ""   ' no WMI on this machine (Mono): the part stays empty, as when nothing is found
        End Try
        query = New ObjectQuery("SELECT * FROM " & sDeviceQuery)
        searcher = New ManagementObjectSearcher(scope, query)
        coll = searcher.Get()
        For Each dev In coll
            For Each p In dev.Properties
                If p.Name = sProperty Then
                    If p.Value Is Nothing = False Then
                        sValue = ""
                        Try
                            sValue = p.Value.ToString
                        Catch e
                            Return ""
                        End Try
                        If sValue <> "" Then
                            Return MyHash(sValue, 5)
                        End If
                    End If
                    Return ""
                End If
            Next p
        Next
        Return ""   ' nothing found for this one; done with uniqueness
    End Function

    Private Function DoesSpeedPatternAllowValue(ByVal sSpeedPattern As String, ByVal sValue As Char) As Boolean
        Return sSpeedPattern = "" Or sSpeedPattern.Contains(sValue)
    End Function

    ''' <summary>
    '''  Make a mac desc.
    '''  If caching is allowed and it was made in the last two weeks then use it
    '''  Otherwise, query the machine for it.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function MakeMacDescFromMachine(ByVal FingerprintCaching As EFingerprintCaching) As CMacDesc
        Dim dateRegMacDesc As Date
        Dim bQueryMachine As Boolean = True
        Dim macdesc As CMacDesc

        If FingerprintCaching = EFingerprintCaching.AllowCache Then
            ' Get the date when mac desc was last written to the registry
            dateRegMacDesc = GetLastMacDescUpdateDateFromTheRegistry()
            If dateRegMacDesc <> Nothing Then
                ' Has it already been created in the last two weeks?
                If Now.Subtract(dateRegMacDesc).Days < 14 Then
                    bQueryMachine = False
                End If
            End If
        End If
        macdesc = Nothing
        If bQueryMachine Then

            ' Query the comp for the info to create the mac desc
            If macdesc Is Nothing Then
                macdesc = New CMacDesc
                macdesc.m_hashDiskDrive = GetMacDescBit("Win32_PhysicalMedia", "SerialNumber")
                macdesc.m_hashMotherboard = GetMacDescBit("Win32_BaseBoard", "SerialNumber")
                macdesc.m_hashNetworkCard = GetMacDescBit("Win32_NetworkAdapterConfiguration WHERE IPEnabled = 1", "MACAddress")
                macdesc.m_hashProcessor = GetMacDescBit("Win32_Processor", "ProcessorId")
                macdesc.m_hashSoundCard = GetMacDescBit("Win32_SoundDevice", "DeviceID")
                macdesc.m_hashWinSerialNumber = GetMacDescBit("Win32_OperatingSystem", "SerialNumber")
            End If
            ' Cache them and the current date
            SaveSetting("Intel_686", "Cache", k_sRegKey_FP_Disk, macdesc.m_hashDiskDrive)
            SaveSetting("Intel_686", "Cache", k_sRegKey_FP_Board, macdesc.m_hashMotherboard)
            SaveSetting("Intel_686", "Cache", k_sRegKey_FP_NIC, macdesc.m_hashNetworkCard)
            SaveSetting("Intel_686", "Cache", k_sRegKey_FP_Proc, macdesc.m_hashProcessor)
            SaveSetting("Intel_686", "Cache", k_sRegKey_FP_Sound, macdesc.m_hashSoundCard)
            SaveSetting("Intel_686", "Cache", k_sRegKey_FP_Win, macdesc.m_hashWinSerialNumber)

            SaveLastMacDescUpdateDateToTheRegistry(Now)

        Else
            macdesc = New CMacDesc
            macdesc.m_hashDiskDrive = GetSetting("Intel_686", "Cache", k_sRegKey_FP_Disk, "")
            macdesc.m_hashMotherboard = GetSetting("Intel_686", "Cache", k_sRegKey_FP_Board, "")
            macdesc.m_hashNetworkCard = GetSetting("Intel_686", "Cache", k_sRegKey_FP_NIC, "")
            macdesc.m_hashProcessor = GetSetting("Intel_686", "Cache", k_sRegKey_FP_Proc, "")
            macdesc.m_hashSoundCard = GetSetting("Intel_686", "Cache", k_sRegKey_FP_Sound, "")
            macdesc.m_hashWinSerialNumber = GetSetting("Intel_686", "Cache", k_sRegKey_FP_Win, "")
        End If
        macdesc.m_idInstallation = GetInstallationId()
        Return macdesc
    End Function

    Friend Function TestActivationCodeAgainstMAchine( _
    ByVal sActivationKey As String, _
    ByVal sLicenceKey As String, _
    ByVal macpac As CMacPac, _
    ByVal idInstallation As Integer, _
    ByVal idProduct As Integer, _
    ByVal idActivationReq As Integer, _
    ByRef iMatch As Integer _
    ) As Boolean
        ' Is it a real activation key?
        Dim coll As Collection
        Dim collGuess As Collection
        Dim i As Integer
        Dim sGuess As String
        Dim sClue As String


        iMatch = -1
        If IsKeyVallid(sActivationKey, 20) Then
            ' Make the list of the 4 clues from the user
            sActivationKey = DecryptToNiceString(sActivationKey, k_iCrypKey_ActivationKey)
            coll = New Collection
            For i = 0 To 3
                coll.Add(sActivationKey.Substring(i * 5, 5))
            Next

            ' Make the list of the 4 guesses from our side, the comuter; unique for each pair of lc and macslot
            collGuess = New Collection
            For i = 0 To 3
                collGuess.Add(MakeActvationSlot(sLicenceKey, macpac.m_slots(i), idInstallation, idActivationReq, idProduct))
            Next

            ' Loop through clues to see how many we get
            iMatch = 0
            For Each sGuess In collGuess
                For Each sClue In coll
                    If sGuess = sClue Then iMatch += 1
                Next
            Next
        End If
        Return iMatch >= 2
    End Function

    ' find where we are in the char string. There should be a smart way to do this, but ...
    Private Function NiceCharToA5(ByVal cNice As Char) As Integer
        Dim i As Integer
        cNice = Char.ToUpper(cNice)
        For i = 0 To 31
            If cNice = m_Letters(i) Then Return i
        Next
        Return -1   ' something is wrong with the license key.
    End Function

    Private Function A5ToNiceChar(ByVal five As Integer) As Char
        If five < 0 Or five > 31 Then Return Chr(0)
        Return m_Letters(five)
    End Function

    Private Function NiceStringToA5(ByVal sNice As String) As Integer()
        Dim aiRet() As Integer = Nothing
        Dim c As Integer
        Dim i As Integer

        If sNice Is Nothing = False Then
            If sNice.Length > 0 Then
                sNice = sNice.ToUpper
                aiRet = Array.CreateInstance(GetType(Integer), sNice.Length)
                For i = 0 To sNice.Length - 1
                    c = NiceCharToA5(sNice(i))
                    If c < 0 Then
                        aiRet = Nothing
                        Exit For
                    Else
                        aiRet(i) = c
                    End If
                Next
            End If
        End If


        Return aiRet
    End Function

    Private Function A5ToNiceString(ByVal A5() As Integer) As String
        Dim sRet As String = Nothing
        Dim c As Char
        Dim i As Integer

        If Not (A5 Is Nothing) Then
            sRet = ""
            If A5.Length > 0 Then
                For i = 0 To A5.Length - 1
                    c = A5ToNiceChar(A5(i))
                    If c = Chr(0) Then
                        sRet = Nothing
                        Exit For
                    Else
                        sRet &= c
                    End If
                Next
            End If
        End If
        Return sRet
    End Function

    Public Function NiceStrToNumber(ByVal sNice As String) As Integer
        Dim iRet As Integer = 0
        Dim i As Integer
        Dim multip As Integer


        If sNice Is Nothing = False Then
            multip = 1
            For i = sNice.Length - 1 To 0 Step -1
                iRet += NiceCharToA5(sNice(i)) * multip
                multip *= 32
            Next
            Return iRet

        End If

        Return 0
    End Function

    Public Function NumberToNiceStr(ByVal iNumber As Integer, ByVal iLen As Integer) As String
        Dim sRet As String = ""
        Dim i5 As Integer
        Dim i As Integer

        For i = 1 To iLen
            i5 = iNumber And 31      ' get 5 bits
            sRet = A5ToNiceChar(i5) & sRet
            iNumber >>= 5           ' set up for next round
        Next
        Return sRet
    End Function

    ' Hash n chars are enough because the names are so convuluted. you have to get it right.
    Public Function MyHash(ByVal sTextToHash As String, ByVal iLen As Integer) As String
        Dim sha As New System.Security.Cryptography.SHA1CryptoServiceProvider
        Dim aB As Byte()
        Dim aResultB As Byte()
        Dim i As Integer
        Dim j As Integer
        Dim d As Integer
        Dim r As Integer
        Dim sRet As String

        ' Create an encoding object to ensure the encoding standard for the source text
        Dim Ascii As New System.Text.UTF8Encoding
        ' Retrieve a byte array based on the source text
        aB = Ascii.GetBytes(sTextToHash)
        aResultB = sha.ComputeHash(aB)      ' Compute the hash value from the source
        sha.Clear() ' Clear the SHA1CryptoServiceProvider object

        sRet = ""
        j = 0
        For i = 0 To iLen - 1
            d = (aResultB(j) + i)    ' Add index to be certain each iteration gives a different answer
            d = Math.DivRem(d, 32, r)    ' Make sure it is in range
            sRet &= A5ToNiceChar(r)
            j += 1
            If j >= aResultB.Length Then j = 0  ' Keep j from running off the end
        Next
        Return sRet
    End Function

    Private Function AModAddWhatIsB(ByVal a As Integer, ByVal b As Integer) As Integer
        If b < a Then Return 32 + b - a
        Return b - a

    End Function

    Private Function Mod32Add(ByVal a As Integer, ByVal b As Integer) As Integer
        Dim iRet As Integer
        iRet = a + b
        If iRet > 31 Then
            Math.DivRem(a + b, 32, iRet)
        End If
        Return iRet
    End Function

    Private Function ReverseA5(ByVal a5() As Integer) As Integer()
        Dim i5(a5.Length) As Integer
        Dim i As Integer
        For i = 0 To a5.Length - 1
            i5(i) = a5(a5.Length - 1 - i)
        Next
        Return i5
    End Function

    Private Sub RotateA5Right(ByVal a5() As Integer)
        Dim i5_31 As Integer = a5(a5.Length - 1)
        Dim i As Integer
        For i = a5.Length - 2 To 0 Step -1
            a5(i + 1) = a5(i)
        Next
        a5(0) = i5_31
    End Sub

    Private Sub RotateA5Left(ByVal a5() As Integer)
        Dim i5_0 As Integer = a5(0)
        Dim i As Integer
        For i = 0 To a5.Length - 2
            a5(i) = a5(i + 1)
        Next
        a5(a5.Length - 1) = i5_0
    End Sub

    Private Function IncMod32(ByVal i5 As Integer) As Integer
        Return Mod32Add(i5, 1)
    End Function

    Private Function DecMod32(ByVal i5 As Integer) As Integer
        i5 -= 1
        If i5 < 0 Then
            i5 = 31
        End If
        Return i5
    End Function

    Private Function MultiMungA5(ByVal a5() As Integer, ByVal iKey As Integer) As Integer()
        For i = 1 To a5.Length
            a5 = Mung(a5, iKey)
            RotateA5Right(a5)       ' Rotate the a5 one click to make life harder.
            iKey = IncMod32(iKey)
        Next
        Return a5
    End Function

    Private Function DeMultiMungA5(ByVal a5() As Integer, ByVal iKey As Integer) As Integer()
        iKey = Mod32Add(iKey, a5.Length - 1)
        For i = 1 To a5.Length
            RotateA5Left(a5)       ' Rotate the a5 one click to make life harder.
            a5 = DeMung(a5, iKey)
            iKey = DecMod32(iKey)
        Next
        Return a5
    End Function

    Private Function DeMung(ByVal a5() As Integer, ByVal iKey As Integer) As Integer()
        Dim a5_res(a5.Length - 1) As Integer
        Dim i As Integer
        Dim prev As Integer = iKey
        Dim iVal As Integer
        For i = 0 To a5.Length - 1
            iVal = AModAddWhatIsB(prev, a5(i))
            a5_res(i) = iVal
            prev = a5(i)
        Next

        Return a5_res
    End Function

    Private Function Mung(ByVal a5() As Integer, ByVal iKey As Integer) As Integer()
        Dim a5_res(a5.Length - 1) As Integer
        Dim i As Integer
        Dim prev As Integer = iKey

        For i = 0 To a5.Length - 1
            prev = Mod32Add(prev, a5(i))
            a5_res(i) = prev
        Next
        Return a5_res
    End Function

    Private Function EncryptA5(ByVal A5() As Integer, ByVal iKey As Integer) As String
        If Not (A5 Is Nothing) Then
            A5 = MultiMungA5(A5, iKey)
        End If
        Return A5ToNiceString(A5)
    End Function

    ' Nicestring to Nicestring
    Public Function EncryptNiceString(ByVal sNice As String, ByVal iKey As Integer) As String
        Dim A5() As Integer
        Dim sRet As String = Nothing

        A5 = NiceStringToA5(sNice)
        Return EncryptA5(A5, iKey)
    End Function

    ' Ab to Nicestring
    Public Function EncryptAb(ByVal aB() As Byte, ByVal iKey As Integer) As String
        Return EncryptA5(AbToA5(aB), iKey)
    End Function

    Public Function CleanString(ByVal sText As String) As String
        If sText Is Nothing = False Then
            'Clean up the text input if it is a disolved nice string klike an activation key
            sText = sText.ToUpper
            sText = sText.Replace(" ", "")
            sText = sText.Replace("-", "")
            sText = sText.Replace("/", "")
            sText = sText.Replace("\", "")
            sText = sText.Replace("I", "L")
            sText = sText.Replace("1", "L")
            Return sText
        End If
        Return ""
    End Function


    ' Descrambles a nice string to A5, an array of 5- bit values
    Private Function DecryptToA5(ByVal sNice As String, ByVal iKey As Integer) As Integer()
        Dim A5() As Integer
        Dim sRet As String = Nothing

        A5 = NiceStringToA5(CleanString(sNice))
        If Not (A5 Is Nothing) Then
            A5 = DeMultiMungA5(A5, iKey)
        End If
        Return A5
    End Function

    Public Function DecryptToNiceString(ByVal sNice As String, ByVal iKey As Integer) As String
        If sNice Is Nothing = False Then
            Return A5ToNiceString(DecryptToA5(sNice, iKey))
        End If
        Return ""
    End Function

    ' Descrambles a nice string to an Ab
    Public Function DecryptToAb(ByVal sNice As String, ByVal iKey As Integer) As Byte()
        Dim A5() As Integer

        A5 = DecryptToA5(sNice, iKey)
        Return A5ToAb(A5)
    End Function

    ' Make the combinations that will be in the activation key and will be compare to license key
    Public Function MakeActvationSlot(ByVal sLicenceKey As String, ByVal sMacSlot As String, ByVal idInstallation As Integer, ByVal idActivationReq As Integer, ByVal idProduct As Integer) As String
        Return MyHash(sLicenceKey & sMacSlot & idActivationReq.ToString & idInstallation.ToString & idProduct.ToString, 5)
    End Function

    Public Sub SetIntInAb(ByVal Ab() As Byte, ByVal iAt As Integer, ByVal i As Integer)
        Ab(iAt) = i And CByte(255)
        Ab(iAt + 1) = (i >> 8) And CByte(255)
        Ab(iAt + 2) = (i >> 16) And CByte(255)
        Ab(iAt + 3) = (i >> 24) And CByte(255)
    End Sub

    Public Function GetIntFromAb(ByVal ab() As Byte, ByVal iFrom As Integer) As Integer
        Dim iTemp As Integer = 0

        iTemp = iTemp Or (CInt(ab(iFrom)) And 255)
        iTemp = iTemp Or ((CInt(ab(iFrom + 1)) << 8) And 65280)
        iTemp = iTemp Or ((CInt(ab(iFrom + 2)) << 16) And 16711680)
        iTemp = iTemp Or ((CInt(ab(iFrom + 3)) << 24) And -16777216)
        Return iTemp
    End Function

    Private Function AbToA5(ByVal Ab() As Byte) As Integer()
        Dim A() As Integer = Nothing        ' array of 5 bit values (A5) to return
        Dim newVal5 As Integer
        Dim colA As New Collection
        Dim b5 As Integer
        Dim b8 As Integer
        Dim i As Integer
        Dim iNew_5 As Integer
        Dim dirty As Boolean

        b5 = 1  'use byte to iterate through the 8 bits in the char
        newVal5 = 0 ' The next block of 5 bits to add to the collection
        b8 = 1
        dirty = False


        For Each i In Ab
            b8 = 1
            For iNew_5 = 1 To 8     ' There are 8 bits in the byte. take each bit one by one and build a A5 value out of them
                If (b8 And i) Then                          ' Is the bit set in the character
                    newVal5 = newVal5 Or b5                 ' set the bit in the new Value
                End If
                b8 <<= 1                                    ' while we are inthe outer loop, handle the fact that there is a new bit to check
                b5 <<= 1                                    ' In the inner loop, there are two shifts for each bit on its way from the Ab to the A5
                If b5 = 32 Then                             ' Is the current value full / will the next iteration overflow the current value?
                    colA.Add(newVal5)
                    b5 = 1                                  ' start a new value
                    newVal5 = 0
                    dirty = False
                Else
                    dirty = True
                End If
            Next
        Next

        If dirty Then
            'If there is a partially filled value, add it.
            colA.Add(newVal5)
        End If

        A = Array.CreateInstance(GetType(Integer), colA.Count)
        i = 0
        For Each iNew_5 In colA
            A(i) = iNew_5
            i += 1
        Next
        Return A
    End Function

    ' NOte that if there is an odd number of bits, the value will be up to 4 bytes in length
    Private Function A5ToAb(ByVal A5() As Integer) As Byte()
        Dim Ab() As Byte = Nothing        ' array of 8 bit values to return
        Dim newValB As Byte         ' 8 bit value to store in return array
        Dim colB As New Collection      ' collection of 8 bit value; add 8 bit valeues here to avoid dimming an array over and over.
        Dim b5 As Integer           ' byte type variable (bit mask) usd to find bit to set
        Dim iNew_8 As Integer
        Dim b8 As Byte
        Dim i As Integer
        Dim dirty As Boolean

        ' Create an array of Bytes for each 8 bits needed
        ' Specify an integer for array size and assign the new array to a Byte array

        newValB = 0 ' The next block of 8 bits to add to the collection
        b8 = 1  'use byte to iterate through the bits in the char
        dirty = False
        For Each i In A5
            b5 = 1
            For iNew_8 = 1 To 5     ' There are 5 bits in the value. take each bit one by one and build a new 8 bit value out of them
                If (b5 And i) Then                          ' Is the bit set in the current character
                    newValB = newValB Or b8                 ' set the bit in the new Value
                End If
                b5 <<= 1                                    ' while we are inthe outer loop, handle the fact that there is a new bit to check
                b8 <<= 1                                    ' In the inner loop, there are two shifts for each bit on its way from the Ab to the A5
                If b8 = CByte(0) Then                       ' Is the current value full / will the next iteration overflow the current value?
                    colB.Add(newValB)
                    b8 = 1  ' start a new value
                    newValB = CByte(0)
                    dirty = False
                Else
                    dirty = True
                End If
            Next
        Next

        If dirty Then
            'If there is a partially filled value, add it.
            colB.Add(newValB)
        End If

        Ab = Array.CreateInstance(GetType(Byte), colB.Count)
        i = 0
        For Each iNew_8 In colB
            Ab(i) = iNew_8
            i += 1
        Next
        Return Ab
    End Function

    Public Function IsKeyVallid(ByVal sKey As String, ByVal iLen As Integer) As Boolean
        Dim i As Integer

        If sKey Is Nothing Then Return False

        sKey = CleanString(sKey)
        If sKey.Length <> iLen Then Return False

        ' All chars must parse correctly
        For i = 0 To sKey.Length - 1
            If NiceCharToA5(sKey(i)) < 0 Then Return False
        Next
        Return True
    End Function

    Friend Function ComposeArk(ByVal macpac As CMacPac, ByVal idActivatinReq As Integer) As String
        Dim sMackey As String
        Dim sRet As String = ""
        Dim sDecryptedArk As String
        sMackey = macpac.MakeMacKey()
        sDecryptedArk = sMackey & NumberToNiceStr(idActivatinReq, 4)
        sRet = EncryptNiceString(sDecryptedArk, k_iCrypKey_ActivationReqKey)
        Return sRet
    End Function

    Public Function MakeDeactivationCode() As String
        Dim idActivation As Integer
        Dim macdesc As CMacDesc
        Dim macpac As CMacPac

        idActivation = GetRegistredActivationRequestId()
        macdesc = MakeMacDescFromMachine(EFingerprintCaching.FromMachineOnly)

        macpac = macdesc.MakeMacPac
        Return ComposeDeactivationCode(macpac, GetRegistredActivationRequestId(), Now.ToUniversalTime())
    End Function

    Friend Function ComposeDeactivationCode(ByVal MacPac As CMacPac, ByVal idActivationReq As Integer, ByVal dateRequested As Date) As String
        Dim sMackey As String
        Dim sDecryptedDeactivationCode As String ' before encryption
        Dim iDateRequested As Integer

        sMackey = MacPac.MakeMacKey()

        ' Build the de-crypted string
        sDecryptedDeactivationCode = sMackey
        sDecryptedDeactivationCode &= NumberToNiceStr(idActivationReq, 4)
        iDateRequested = MakeIntDate(dateRequested)
        sDecryptedDeactivationCode &= NumberToNiceStr(iDateRequested, 4)

        ' encrypt the de-crypted activation code string
        Return EncryptNiceString(sDecryptedDeactivationCode, k_iCrypKey_DeactivationKey)
    End Function

    Public Function MakeIntDate(ByVal d As Date) As Integer
        Dim dStart As Date = "1/Jan/1900"
        Return d.Subtract(dStart).Days
    End Function

    Public Enum EReverse
        Yes
        No
    End Enum
    Public Enum EFingerprintCaching
        FromMachineOnly
        AllowCache
    End Enum
End Module
End Namespace
