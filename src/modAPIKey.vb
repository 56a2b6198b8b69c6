Module modAPIKey
    Const WORDSIZE = 6
    Const APIKEY_READABLE_CHARSET_LEN = 64
    Const APIKEY_READABLE_MAX_SOURCE = 190
    ''' <summary>
    ''' Caps the code length that sAPIKEY6CharToBytes accepts; a longer input makes it return an
    ''' empty string.
    ''' </summary>
    Const APIKEY_READABLE_MAX_OUTPUT = 254
    'c-----------------------------------------------------------------------

    Function pvUnlockCompoment(ByVal strUnlockCode As String, ByRef strStoreNumber As String, ByRef strCompanyIdentifier As String, ByRef blnFeatureFlags() As Boolean, ByRef strExtraData As String, ByRef strLastErrorExtraDesc As String) As API.CallReturn
        Try
            Dim i As Integer
            Dim i6int As Integer
            Dim j As Integer
            Dim jndx As Integer
            Dim aiFixedList(2) As Integer
            Dim sCharList As String
            Dim sEncKey As String
            Dim sDecoded As String
            Dim sClarified As String
            Dim sDecrypted As String

            ' The outputs are reset before any check runs, so a failure leaves the text fields
            ' empty and the flags set as the loop below leaves them.
            pvUnlockCompoment = API.CallReturn.RES_OK 'default to OK
            strLastErrorExtraDesc = ""
            'Clear all the product variables
            strCompanyIdentifier = ""
            strStoreNumber = ""
            For i = 0 To 63
                blnFeatureFlags(i) = True 'flags are only greens across the board now
            Next
            strExtraData = ""
            'Data in will be a 6 char per word string
            '             A = 000000
            '             z = 111111
            '             0 = 011111
            ' ECT......
            'Step 1. Deciperhize from 6 char per word
            'Step 1a. Check of len of 80
            If Not (Len(strUnlockCode) = 80) Then
                ' Err.Raise inside the Try is caught below, so its text becomes
                ' strLastErrorExtraDesc and the result becomes RES_FAILED.
                Err.Raise(2, , "Bad Key")
            End If
            'Step 1b. Get CharList
            sCharList = deoGetCharList()
            'Step 1c. Get EncKEy
            sEncKey = deoGetEncKey()
            'Step 1d. Get basic fixed list
            aiFixedList(1) = &H20843582
            aiFixedList(2) = &H1871028D
            'Validate baseline data
            If Not ((Len(sCharList) = APIKEY_READABLE_CHARSET_LEN) And (Len(sEncKey) = 40)) Then
                Err.Raise(2, , "Bad Static Data")
            End If
            'Step 2. Decipher into binary string
            sDecoded = sAPIKEY6CharToBytes(strUnlockCode, sCharList)
            If Not (Len(sDecoded) = 60) Then
                Err.Raise(2, , "Bad Decode")
            End If
            'Step 4. clarify into pure binary string
            sClarified = sAPIKEYClarify(sDecoded, aiFixedList)
            If Not (Len(sClarified) = 40) Then
                Err.Raise(2, , "Bad Clarify")
            End If
            'Step 5. Decrypt
            sDecrypted = sAPIKEYCrypt(sClarified, sEncKey)
            If Not (Len(sDecrypted) = 40) Then
                Err.Raise(2, , "Bad Decrypt")
            End If
            ' The 40 decrypted characters are split as 5 for the store number, 3 for the company,
            ' 8 flag bytes at positions 9 to 16 and 24 extra characters.
            strStoreNumber = Left$(sDecrypted, 5)
            strCompanyIdentifier = Mid$(sDecrypted, 6, 3)
            strExtraData = Right$(sDecrypted, 24)
            'Parse out the fields
            jndx = -1
            For i = 9 To 9 + 7
                i6int = Asc(Mid(sDecrypted, i, 1))
                For j = 0 To 7
                    jndx = jndx + 1
                    ' Bit j of byte i sets flag (i-9)*8+j; for example, byte 10 with value 5 sets
                    ' flags 8 and 10 and clears flags 9 and 11 to 15.
                    blnFeatureFlags(jndx) = (CLng(2 ^ j) And i6int) > 0
                Next
            Next
            pvUnlockCompoment = API.CallReturn.RES_OK
        Catch oErr As Exception
            pvUnlockCompoment = API.CallReturn.RES_FAILED
            strLastErrorExtraDesc = oErr.Message
        End Try
    End Function
    'c-----------------------------------------------------------------------

    Private Function deoGetCharList() As String
        Dim sObfuscated As String
        ' Each entry fills three characters, so 22 entries cover the 64 characters; index 0 is not
        ' read.
        Dim aiFix(22) As Integer
        ' Desc: deoGetKey Get library default key
        '  I: TRANSCODING DO NOT DUPLICATE OR DELETE
        aiFix(1) = &HCB51E1
        aiFix(2) = &HDD94EC
        aiFix(3) = &HDD74BA
        aiFix(4) = &H894A3E
        aiFix(5) = &HE5D76C
        aiFix(6) = &H58443F
        aiFix(7) = &H78DE41
        aiFix(8) = &H1A3B91
        aiFix(9) = &H62D6A9
        aiFix(10) = &HF5A06F
        aiFix(11) = &HC555EE
        aiFix(12) = &H745E77
        aiFix(13) = &H3A84AB
        aiFix(14) = &H4ACA56
        aiFix(15) = &H387260
        aiFix(16) = &HD29DA0
        aiFix(17) = &H70EEF2
        aiFix(18) = &HA71AD4
        aiFix(19) = &HB1BF8A
        aiFix(20) = &H58A868
        aiFix(21) = &H8C96B9
        aiFix(22) = &H9D
        sObfuscated = Chr(201) & Chr(27) & Chr(148) & Chr(222) & Chr(108) & Chr(144) + Chr(137) & Chr(46) _
                    & Chr(204) & Chr(26) & Chr(52) & Chr(95) & Chr(99) & Chr(208) & Chr(202) & Chr(37) _
                    & Chr(45) & Chr(28) & Chr(53) & Chr(155) & Chr(109) & Chr(72) & Chr(15) _
                    & Chr(16) & Chr(94) & Chr(158) & Chr(82) & Chr(98) & Chr(113) & Chr(194) & Chr(188) _
                    & Chr(51) & Chr(138) & Chr(101) & Chr(55) & Chr(54) & Chr(128) & Chr(104) & Chr(6) _
                    & Chr(28) & Chr(157) & Chr(53) & Chr(50) & Chr(42) & Chr(26) & Chr(86) _
                    & Chr(75) & Chr(145) & Chr(185) & Chr(232) & Chr(59) & Chr(136) & Chr(1) & Chr(159) _
                    & Chr(123) & Chr(171) & Chr(96) & Chr(75) & Chr(131) & Chr(83) & Chr(147) & Chr(89) _
                    & Chr(69) & Chr(116)
        deoGetCharList = sAPIKEYDeobfuscate(sObfuscated, aiFix)
    End Function
    '-------------------------------------------------------------

    Private Function deoGetEncKey() As String
        Dim sObfuscated As String
        ' Each entry covers three characters, so 14 entries cover the 40 key characters.
        Dim aiFix(14) As Integer
        ' Desc: deoGetKey Get library default key
        '  I: TRANSCODING DO NOT DUPLICATE OR DELETE
        aiFix(1) = &H24544D
        aiFix(2) = &H386C54
        aiFix(3) = &H42824C
        aiFix(4) = &H5CF06
        aiFix(5) = &H2C7496
        aiFix(6) = &H288362
        aiFix(7) = &HD0C57F
        aiFix(8) = &H5D0C5E
        aiFix(9) = &HA5742D
        aiFix(10) = &HCCDDAC
        aiFix(11) = &HEBB9E9
        aiFix(12) = &HFFA9D
        aiFix(13) = &H8644ED
        aiFix(14) = &HA2
        sObfuscated = Chr(179) & Chr(16) & Chr(57) & Chr(19) & Chr(185) + Chr(149) & Chr(102) & Chr(17) _
                    & Chr(20) & Chr(126) & Chr(254) & Chr(42) & Chr(112) & Chr(10) & Chr(18) & Chr(70) _
                    & Chr(109) & Chr(12) & Chr(184) & Chr(230) & Chr(236) & Chr(89) & Chr(128) & Chr(52) _
                    & Chr(68) & Chr(34) & Chr(253) & Chr(246) & Chr(162) & Chr(95) & Chr(118) & Chr(149) _
                    & Chr(154) & Chr(46) & Chr(250) & Chr(102) & Chr(168) & Chr(15) & Chr(76) & Chr(132)
        deoGetEncKey = sAPIKEYDeobfuscate(sObfuscated, aiFix)
    End Function
    '-------------------------------------------------------------

    Function sAPIKEYDeobfuscate(ByVal sHidden As String, ByVal aiFixList() As Integer) As String
        ' ENHANCED PSEUDO NSA ENCRYPT   Formally "ENCRYPT"
        '  Works for 0 to 127
        Dim i As Integer, k As Integer, iFixPointer As Integer, iFix As Integer, aiFix(3) As Integer
        ' Desc: Used to obscure publicly known key in executable
        sAPIKEYDeobfuscate = ""
        iFixPointer = 0
        ' Starting above 3 makes the first character load table entry 1 before anything is
        ' subtracted.
        i = 4
        For k = 1 To Len(sHidden)
            iFix = Asc(Mid(sHidden, k, 1))
            i = i + 1
            If i > 3 Then
                iFixPointer = iFixPointer + 1
                i = 1
                ' The low, middle and high bytes of each entry each become an offset from -127 to
                ' 128 for three characters in a row; for example, a byte of &H80 gives offset 1,
                ' so character code 66 becomes 65.
                aiFix(1) = (aiFixList(iFixPointer) And &HFF) - &H7F
                aiFix(2) = (((aiFixList(iFixPointer) And &HFF00) / &H100) - &H7F)
                aiFix(3) = (((aiFixList(iFixPointer) And &HFF0000) / &H10000) - &H7F)
            End If
            sAPIKEYDeobfuscate = sAPIKEYDeobfuscate & Chr(iFix - (aiFix(i)))
        Next
    End Function
    'c---------------------------------------------------------------------------------------

    Private Function i6val(ByVal s6Char As String, ByVal sCharList As String) As Integer
        ' InStr is 1-based, so the first alphabet character gives 0 and the last gives 63. A
        ' character that is not in the alphabet gives -1, and because -1 has every bit set, it
        ' unpacks as 63.
        i6val = InStr(1, sCharList, s6Char, vbBinaryCompare) - 1
    End Function
    'c-----------------------------------------------------------------------

    Private Function sAPIKEY6CharToBytes(ByVal sInput As String, ByVal sCharList As String) As String
        Dim i As Integer, iBitPointer As Integer, k As Integer, i6int As Integer
        Dim iAccum As Integer
        ' Desc: Raw Convert from 6 Chars to Bytes
        '  I: CharList is the localized 0-64 char alphabet pointer (+1)
        ' O:     Return = String of Bytes
        sAPIKEY6CharToBytes = ""
        If Not (Len(sCharList) = APIKEY_READABLE_CHARSET_LEN) Then : Exit Function : End If
        If Len(sInput) > APIKEY_READABLE_MAX_OUTPUT Then : Exit Function : End If
        iAccum = 0
        ' Bits are packed most significant first. The pointer starts at 8, so the first decrement
        ' places the first bit at bit 7 of the first byte.
        iBitPointer = 8
        For k = 1 To Len(sInput)
            i6int = i6val(Mid(sInput, k, 1), sCharList)
            For i = 5 To 0 Step -1
                iBitPointer = iBitPointer - 1
                ' A byte is emitted only when the next bit has no room left. For 480 bits this
                ' happens 59 times inside the loop, and the final byte is added after the loop.
                If iBitPointer < 0 Then
                    sAPIKEY6CharToBytes = sAPIKEY6CharToBytes & Chr(iAccum)
                    iBitPointer = 7
                    iAccum = 0
                End If
                If ((2 ^ i) And i6int) Then iAccum = iAccum + (2 ^ iBitPointer)
            Next
        Next
        ' After a whole number of bytes the pointer ends at 0, so the last byte is added even when
        ' it is zero, which gives 60 bytes for an 80-character code.
        If iAccum > 0 Or iBitPointer = 0 Then sAPIKEY6CharToBytes = sAPIKEY6CharToBytes & Chr(iAccum)
    End Function
    'c-----------------------------------------------------------------------

    Private Function sAPIKEYClarify(ByVal sMuddyInput As String, ByVal aiPattern() As Integer) As String
        ' Desc: Clear out the fuzzy bits
        '  O: Muddy 6 byte key  - 150 for the three 16 bit words
        '  I: aiFixList(3)      - up to three words used as a pattern in the key -
        Dim i As Integer, itteration As Integer, imod As Integer, iBit As Integer
        itteration = 1
        imod = 0
        sAPIKEYClarify = ""
        For i = 1 To Len(sMuddyInput)
            imod = imod + 1
            ' The counter runs from 1 to 30 for the first 30 characters, then resets to 0. A
            ' 60-byte input therefore tests bits 1 to 30 of word 1 for characters 1 to 30, and
            ' bits 0 to 29 of word 2 for characters 31 to 60.
            If imod > 30 Then
                imod = 0
                itteration = itteration + 1
                If itteration > 2 Then : itteration = 1 : End If
            End If
            iBit = 2 ^ imod
            ' A set bit in the pattern drops that character. The caller requires exactly 40
            ' characters to remain.
            If iBit And aiPattern(itteration) Then
                'skip this char
            Else
                sAPIKEYClarify = sAPIKEYClarify & Mid(sMuddyInput, i, 1)
            End If
        Next
    End Function
    '-------------------------------------------------------------

    Private Function sAPIKEYCrypt(ByVal sInput As String, ByVal sEncKey As String) As String
        ' Desc: General purpose Xor text encryption
        '  I: sText   = text to be encrypted/decrypted
        '     sEncKey = Unique encryption key to be used
        ' O:     Return = Encrypted sText
        Dim i As Integer, k As Integer, iText As Integer, iEnc As Integer
        sAPIKEYCrypt = ""
        ' An empty key yields an empty result, which the caller rejects as a length mismatch.
        If Len(sEncKey) = 0 Then : Exit Function : End If
        k = 0
        For i = 1 To Len(sInput)
            iText = Asc(Mid(sInput, i, 1))
            k = k + 1
            ' The key repeats from its first character. With a 40-character key and 40-character
            ' input, each input character uses the key character at the same position.
            If k > Len(sEncKey) Then : k = 1 : End If
            iEnc = Asc(Mid(sEncKey, k, 1))
            ' XOR undoes itself, so the same call both encrypts and decrypts; for example, 65 Xor
            ' 32 gives 97, and 97 Xor 32 gives 65 again.
            sAPIKEYCrypt = sAPIKEYCrypt & Chr(iText Xor iEnc)
        Next
    End Function

End Module
