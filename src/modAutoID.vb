''' <summary>
''' Converts text to and from the bit strings of magnetic stripe tracks, checks Wiegand parity and
''' turns bit strings into numbers. Each encoder frames the text with its format's sentinels and
''' writes each character least-significant bit first, followed by a parity bit from GetPty. It then
''' appends an XOR check character and pads the result with zeros. GetTrackString reverses this: it
''' recognises the format from the sentinel bit patterns, checks each character through ChkTKData
''' and verifies the check character. Its results and failure reasons are left in the module's
''' public fields.
''' </summary>
Friend Module modAutoID

    ''' <summary>
    ''' Filled by GetTrackString. LastError holds the failure reason, LastDecode holds the text read
    ''' before an LRC mismatch, and LastDecodeType names the format whose sentinels were last
    ''' recognised, or is Nothing when none was.
    ''' </summary>
    Public LastError As String
    Public LastDecode As String
    Public LastDecodeType As String

    ''' <summary>
    ''' Sentinel bit patterns for the user-defined format in GetTrackString. Their length sets the
    ''' character width there, though ChkTKData decodes only 5-, 7- or 8-bit groups. The defaults
    ''' equal the ABA sentinels written by GetABAData.
    ''' </summary>
    Public szMagneticSS As String = "11010"
    Public szMagneticES As String = "11111"

    ''' <summary>
    ''' Returns the binary digits from the lowest bit up, so 6 gives "011" and 0 gives "0". Callers
    ''' add a bit above the field (&amp;H80, &amp;H40, &amp;H10) so that leading zeros are kept,
    ''' then cut the field off with Left.
    ''' </summary>
    Public Function ToBitStrRev(iValue As Integer) As String

        Do
            ToBitStrRev = ToBitStrRev & (iValue And 1)
            iValue = Int(iValue / 2)
        Loop While iValue > 0

    End Function

    ''' <summary>
    ''' Returns the bit that makes the total count of ones odd when the seed bytPty is 1, or even
    ''' when it is 0. It starts from the seed, adds each set bit and keeps the low bit. For bytValue
    ''' 3 with seed 1, 1 + 2 = 3 gives 1.
    ''' </summary>
    Public Function GetPty(bytValue As Byte, Optional bytPty As Byte = 1) As Byte

        GetPty = bytPty And 1
        Do
            GetPty = CByte(GetPty + (bytValue And 1S))
            bytValue = Int(bytValue / 2)
        Loop While bytValue
        GetPty = GetPty And 1

    End Function

    ''' <summary>
    ''' Builds a JIS II track: the text between two &amp;H7F sentinels, each character as 7 data
    ''' bits plus an even-parity bit, then the XOR of all values, also encoded this way, then the
    ''' zero padding. For "A" (&amp;H41) the written bits are "1000001" plus parity 0. Each &amp;H7F
    ''' becomes eight ones, the pattern GetTrackString looks for.
    ''' </summary>
    Public Function GetJIS2Data(strData As String, Optional nPreamble As Short = 10, Optional nPostamble As Short = 10) As String

        Dim nLoop As Short, bytChar As Byte, bytBCC As Byte

        strData = Chr(&H7F) & strData & Chr(&H7F)
        For nLoop = 1 To Len(strData)
            bytChar = CByte(Asc(Mid(strData, nLoop, 1)) And &H7F)
            bytBCC = bytBCC Xor bytChar
            GetJIS2Data = GetJIS2Data & Left(ToBitStrRev(&H80 + bytChar), 7) & GetPty(bytChar, 0)
        Next

        bytBCC = CByte(bytBCC And &H7F)
        GetJIS2Data = GetJIS2Data & Left(ToBitStrRev(&H80 + bytBCC), 7) & GetPty(bytBCC, 0)
        GetJIS2Data = New String("0", nPreamble) & GetJIS2Data & New String("0", nPostamble)

    End Function

    ''' <summary>
    ''' Builds a 7-bit track framed by "%" and "?". Each character has &amp;H20 subtracted and is
    ''' masked to 6 bits with odd parity, so characters outside &amp;H20 to &amp;H5F are folded into
    ''' that range. "%" becomes "1010001" and "?" becomes "1111100", the sentinels GetTrackString
    ''' matches.
    ''' </summary>
    Public Function Get7BitData(strData As String, Optional nPreamble As Short = 10, Optional nPostamble As Short = 10) As String

        Dim nLoop As Short, bytChar As Byte, bytBCC As Byte

        strData = "%" & strData & "?"
        For nLoop = 1 To Len(strData)
            bytChar = CByte((Asc(Mid(strData, nLoop, 1)) - &H20) And &H3F)
            bytBCC = bytBCC Xor bytChar
            Get7BitData = Get7BitData & Left(ToBitStrRev(&H40 + bytChar), 6) & GetPty(bytChar)
        Next

        bytBCC = CByte(bytBCC And &H3F)
        Get7BitData = Get7BitData & Left(ToBitStrRev(&H40 + bytBCC), 6) & GetPty(bytBCC)
        Get7BitData = New String("0", nPreamble) & Get7BitData & New String("0", nPostamble)

    End Function

    ''' <summary>
    ''' Builds an ABA track framed by ";" and "?", with &amp;H30 subtracted and 4 bits plus odd
    ''' parity per character. ";" becomes "11010" and "?" becomes "11111". For the text "1", the
    ''' check value is &amp;HB Xor &amp;H1 Xor &amp;HF = 5, written as "10101".
    ''' </summary>
    Public Function GetABAData(strData As String, Optional nPreamble As Short = 10, Optional nPostamble As Short = 10) As String

        Dim nLoop As Short, bytChar As Byte, bytBCC As Byte

        strData = ";" & strData & "?"
        For nLoop = 1 To Len(strData)
            bytChar = CByte((Asc(Mid(strData, nLoop, 1)) - &H30) And &HF)
            bytBCC = bytBCC Xor bytChar
            GetABAData = GetABAData & Left(ToBitStrRev(&H10 + bytChar), 4) & GetPty(bytChar)
        Next

        bytBCC = CByte(bytBCC And &HF)
        GetABAData = GetABAData & Left(ToBitStrRev(&H10 + bytBCC), 4) & GetPty(bytBCC)
        GetABAData = New String("0", nPreamble) & GetABAData & New String("0", nPostamble)

    End Function

    ''' <summary>
    ''' Decodes one character group: the last bit is parity and the others are data, with the first
    ''' bit lowest. Only 5-, 7- or 8-bit groups are accepted, with odd parity for 5 and 7 bits and
    ''' even parity for 8. On success it XORs the masked value into bLRC and adds the format's
    ''' offset back. On failure it returns False and leaves szByte and bLRC unchanged.
    ''' </summary>
    Private Function ChkTKData(szBits As String, ByRef szByte As String, ByRef bLRC As Byte) As Boolean

        Dim bPty As Byte, bValue As Byte, nLoop As Integer, nLen As Integer

        nLen = Len(szBits)
        Select Case nLen
            Case 5, 7, 8
                If nLen = 8 Then
                    bPty = 0
                Else
                    bPty = 1
                End If
                ' For "11010", reading backward gives 1011 = &HB, which plus &H30 is ";". Its
                ' three ones with seed 1 give parity 0, matching the last bit.
                For nLoop = nLen - 1 To 1 Step -1
                    bValue *= 2
                    If (Mid(szBits, nLoop, 1) = "1") Then
                        bValue = bValue + 1
                        bPty = bPty + 1
                    End If
                Next
                bPty = bPty And 1
                If CStr(bPty) = Right(szBits, 1) Then
                    Select Case nLen
                        Case 5
                            bValue = bValue And &HF
                            bLRC = (bLRC Xor bValue) And &HF
                            szByte = Chr(bValue + &H30)
                        Case 7
                            bValue = bValue And &H3F
                            bLRC = (bLRC Xor bValue) And &H3F
                            szByte = Chr(bValue + &H20)
                        Case 8
                            bValue = bValue And &H7F
                            bLRC = (bLRC Xor bValue) And &H7F
                            szByte = Chr(bValue)
                    End Select
                    ChkTKData = True
                End If
        End Select

    End Function

    ''' <summary>
    ''' Returns the decoded text with its sentinels, or Nothing on failure or for a track with no
    ''' "1". JIS II, 7-bit, ABA and the user-defined format are tried in that order. A format is
    ''' chosen when its start pattern begins the stream after the leading zeros and its end pattern
    ''' occurs later. On success, bCalcLRC gets the XOR of every character through the end sentinel,
    ''' which is the expected check value; after an LRC mismatch it is set to 0.
    ''' </summary>
    Public Function GetTrackString(szTKData As String, ByRef bCalcLRC As Byte) As String

        Dim bRet As Boolean, bLRC As Byte, bIsBCC As Boolean, bIsCheck As Boolean, szChr As String
        Dim nIndex As Integer, szLast As String, nIndex2 As Integer, szBits As String, nCharBits As Integer

        szBits = Nothing
        nCharBits = 0
        nIndex = InStr(1, szTKData, "1", CompareMethod.Text)
        LastDecodeType = Nothing
        If nIndex > 0 Then
            szTKData = Mid(szTKData, nIndex)
            bIsBCC = False

            For nLoop As Short = 1 To 4
                szLast = Nothing
                nCharBits = 0
                bLRC = 0
                Select Case nLoop
                    Case 1 'JIS2
                        nIndex = InStr(1, szTKData, "11111111", CompareMethod.Text)
                        If nIndex = 1 Then
                            nIndex = InStr(nIndex + 8, szTKData, "11111111", CompareMethod.Text)
                        Else
                            nIndex = 0
                        End If
                        If nIndex > 8 Then
                            nCharBits = 8
                            LastDecodeType = "JIS2"
                        End If
                        bIsCheck = False
                    Case 2 '7 Bit
                        nIndex = InStr(1, szTKData, "1010001", CompareMethod.Text)
                        If nIndex = 1 Then
                            nIndex = InStr(nIndex + 7, szTKData, "1111100", CompareMethod.Text)
                        Else
                            nIndex = 0
                        End If
                        If nIndex > 7 Then
                            nCharBits = 7
                            LastDecodeType = "7Bit"
                        End If
                        bIsCheck = True
                    Case 3 'ABA
                        nIndex = InStr(1, szTKData, "11010", CompareMethod.Text)
                        If nIndex = 1 Then
                            nIndex = InStr(nIndex + 5, szTKData, "11111", CompareMethod.Text)
                        Else
                            nIndex = 0
                        End If
                        If nIndex > 5 Then
                            nCharBits = 5
                            LastDecodeType = "ABA"
                        End If
                        bIsCheck = True
                    Case 4 'UserDefine
                        ' This format takes its width from the start pattern, and the width is
                        ' reset to 0 when the sentinels are missing, so the group loop is skipped.
                        nCharBits = Len(szMagneticSS)
                        nIndex = InStr(1, szTKData, szMagneticSS, CompareMethod.Text)
                        If nIndex = 1 Then
                            nIndex = InStr(nIndex + nCharBits, szTKData, szMagneticES, CompareMethod.Text)
                        Else
                            nIndex = 0
                        End If
                        If nIndex > nCharBits Then
                            LastDecodeType = "UserDefine"
                        Else
                            nCharBits = 0
                        End If
                End Select
                If nCharBits > 0 Then
                    ' Groups before the end sentinel, the sentinels included, are appended to
                    ' szLast, and the next group is the check character. For the ABA bits of
                    ' ";1?", the running XOR after "?" is 5; the check group "10101" brings it to
                    ' 0, so ";1?" is returned.
                    For nIndex2 = 1 To Len(szTKData) Step nCharBits
                        szBits = Mid(szTKData, nIndex2, nCharBits)
                        If ChkTKData(szBits, szChr, bLRC) Then
                            If bIsBCC Then
                                If bLRC = 0 Then
                                    bRet = True
                                    Exit For
                                Else
                                    LastDecode = szLast
                                    LastError = "Data LRC Error!(" & szLast & ")"
                                    bCalcLRC = 0
                                    Exit For
                                End If
                            Else
                                szLast = szLast & szChr
                                If LastDecodeType = "UserDefine" Then
                                    If szBits = szMagneticES Then
                                        bCalcLRC = bLRC
                                        bIsBCC = True
                                    End If
                                Else
                                    If nCharBits = 8 Then
                                        ' JIS II uses &H7F for both sentinels, so the first one
                                        ' only sets bIsCheck and the second one ends the data.
                                        If szChr = Chr(&H7F) Then
                                            If Not bIsCheck Then
                                                bIsCheck = True
                                            Else
                                                bCalcLRC = bLRC
                                                bIsBCC = True
                                            End If
                                        End If
                                    Else
                                        If szChr = "?" Then
                                            bCalcLRC = bLRC
                                            bIsBCC = True
                                        End If
                                    End If
                                End If
                            End If
                        Else
                            ' A group is short when the stream ends before its full width, and
                            ' either kind of failure ends this format.
                            If bIsBCC Then
                                If Len(szBits) = nCharBits Then
                                    LastError = "LRC Parity Error!(" & szLast & "), LRC=" & szBits
                                    Exit For
                                Else
                                    LastError = "LRC too short!(" & szLast & ")"
                                    Exit For
                                End If
                            Else
                                If Len(szBits) = nCharBits Then
                                    LastError = "Data Parity Error!"
                                Else
                                    LastError = "Data too short!"
                                End If
                                Exit For
                            End If
                        End If
                    Next
                    ' The search stops once an end sentinel was reached, even if the check failed.
                    ' A failure before the end sentinel lets the next format run, which can
                    ' overwrite LastError.
                    If bRet Or bIsBCC Then
                        Exit For
                    End If
                End If
            Next

        End If
        If bRet Then
            GetTrackString = szLast
        Else
            GetTrackString = Nothing
        End If

    End Function

    ''' <summary>
    ''' Counts the ones in each half separately and passes when one half has an even count and the
    ''' other an odd count; for an odd length, the middle bit counts in both halves. With
    ''' bIsNoParity, any non-empty string passes; otherwise strings shorter than 4 fail. A character
    ''' other than "0" or "1" ends the scan, and the result comes from the bits read before it.
    ''' </summary>
    Public Function CheckWiegand(szCode As String, Optional bIsNoParity As Boolean = False) As Boolean

        Dim bIsEvenP As Boolean, bIsOddP As Boolean
        Dim nHalf As Integer, nIndex As Integer, szChar As String
        Dim nLen As Integer = Len(szCode)

        If bIsNoParity And nLen > 0 Then
            CheckWiegand = True
            Exit Function
        End If
        If nLen >= 4 Then
            ' The middle position is rounded up. For 26 bits it is 13, so bits 1 to 13 toggle the
            ' even flag and bits 14 to 26 toggle the odd flag; for 5 bits it is 3, and bit 3
            ' toggles both.
            nHalf = Int((nLen / 2) + 0.5)
            bIsEvenP = True
            bIsOddP = False
            For nIndex = 1 To nLen
                szChar = Mid(szCode, nIndex, 1)
                If szChar = "1" Then
                    If nIndex = nHalf Then
                        If (nLen And 1) = 0 Then
                            bIsEvenP = Not bIsEvenP
                        Else
                            bIsOddP = Not bIsOddP
                            bIsEvenP = Not bIsEvenP
                        End If
                    ElseIf nIndex > nHalf Then
                        bIsOddP = Not bIsOddP
                    Else
                        bIsEvenP = Not bIsEvenP
                    End If
                ElseIf szChar <> "0" Then
                    Exit For
                End If
            Next
            ' bIsEvenP starts True and bIsOddP starts False, so they are equal when the first half
            ' is even and the second odd, or the first odd and the second even.
            If bIsEvenP And bIsOddP Or Not bIsEvenP And Not bIsOddP Then
                CheckWiegand = True
            Else
                CheckWiegand = False
            End If
        End If

    End Function

    ''' <summary>
    ''' Reads "0"/"1" digits as a binary number, with the first digit most significant, or the last
    ''' digit when bLSBFirst is set: "1011" gives 11, or 13 with bLSBFirst. An empty string gives 0,
    ''' and only the last 32 digits read survive the shifts.
    ''' </summary>
    Public Function BitToValue(szBits As String, Optional bLSBFirst As Boolean = False) As Integer

        Dim i As Integer

        If bLSBFirst Then
            For i = Len(szBits) To 1 Step -1
                BitToValue <<= 1
                Select Case Mid(szBits, i, 1)
                    Case "1"
                        BitToValue = BitToValue Or 1
                    Case "0"
                    Case Else
                        ' The shift made for this character is taken back.
                        BitToValue >>= 1
                        Exit For
                End Select
            Next
        Else
            For i = 1 To Len(szBits)
                BitToValue <<= 1
                Select Case Mid(szBits, i, 1)
                    Case "1"
                        BitToValue = BitToValue Or 1
                    Case "0"
                    Case Else
                        BitToValue >>= 1
                        Exit For
                End Select
            Next
        End If

    End Function

End Module
