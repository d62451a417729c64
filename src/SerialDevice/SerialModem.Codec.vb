' Encoding and decoding helpers for the modem: turning a hex frame into text, mapping text to and
' from a 7-bit character table with escape pairs, checking number strings, swapping character
' pairs and padding hex. DecodeFrame drives one path: MapToCodes turns each hex character into a
' four-character code through _letterMap, DecodeBitGroups turns code groups back through
' _reverseLetterMap, ParseHex and ChrW make characters, and DecodeText finishes 7-bit text. The
' five Hashtables are shared state filled by the Fill methods under StringTable flags, and
' BuildReverseMap must run after FillLetterMap. Each method catches its own exceptions, logs them
' through Logger and returns a fallback value.
Imports Diagnostics2
Imports Resources2

Namespace SerialDevice
    Partial Friend Class SerialModem
        Implements IDisposable

        ''' <summary>
        ''' Returns the decoded characters of hexText for 7-, 8- or 16-bit packing, or an empty
        ''' string if anything fails; for 7-bit text, remaining is also lowered through DecodeText
        ''' once for each escape pair.
        ''' </summary>
        Friend Function DecodeFrame(ByVal hexText As String, ByVal bitsPerChar As Integer, ByVal codingScheme As String, ByRef remaining As Integer) As String

            Dim charCount As Integer
            Dim bits As String = ""  ' Cadena de binarios
            Dim bitsPerGroup As Integer
            Dim nibbles As String
            Dim position As Integer
            Dim pack As String
            Dim output As String = ""  ' Salida. Cadena de Unicodes.
            pack = ""  ' Cadena de un pack conversor
            nibbles = ""
            Dim stepSize As Integer
            Dim result As String = ""
            Dim padding As Integer

            Try
                ' 7 and 8 bits read two hex characters per pack and 16 reads four, and the same
                ' stepSize is passed to DecodeBitGroups as its group count.
                Select Case bitsPerChar
                    Case 7, 8 : stepSize = 2
                    Case 16 : stepSize = 4
                End Select

                bitsPerGroup = stepSize * 4

                For position = 1 To hexText.Length Step stepSize
                    pack = Mid(hexText, position, stepSize)

                    ' Each pack is prepended, so the first pack read ends up rightmost; packs "41"
                    ' then "42" give codes("42") & codes("41"). If MapToCodes fails on a pack it
                    ' returns an empty string, so that pack's bits are left out and the lengths
                    ' below shift.
                    bits = MapToCodes(pack) & bits
                Next position

                ' For 7-bit text in the matching scheme, the last code character is dropped: 7
                ' packs give 56 characters, which would make 8 chunks of 7, but 55 characters make
                ' 7 chunks and leave 6 over.
                If bitsPerChar = 7 AndAlso codingScheme = StringTable.GetString(28404) Then
                    bits = Mid(bits, 1, bits.Length - 1)
                End If

                charCount = bits.Length \ bitsPerChar
                ' Leftover characters that cannot fill a whole character are cut from the left
                ' end: 2 packs at 7 bits give 16 code characters, padding 2, and two 7-character
                ' chunks remain.
                padding = bits.Length Mod bitsPerChar
                bits = Mid(bits, padding + 1, bits.Length - padding)

                For position = 1 To bits.Length Step bitsPerChar
                    ' Chunks are read left to right but each result is prepended, which undoes the
                    ' reversal above: in the 8-bit example, the chunk from "42" is decoded first
                    ' and the chunk from "41" is put in front of it, so output follows the input
                    ' order.
                    output = ChrW(ParseHex(DecodeBitGroups(Mid(bits, position, bitsPerChar), stepSize))) & output
                Next position

                ' Only 7-bit output goes through DecodeText, which treats each character's code as
                ' a table index; 8- and 16-bit characters are returned as ChrW of the parsed
                ' value.
                If bitsPerChar = 7 Then output = DecodeText(output, remaining)

                result = output

            Catch ex As Exception
                ' result is set only after every step succeeds, so any exception makes the whole
                ' frame decode to an empty string.
                Logger.WriteTimestampedLine(StringTable.GetString(28410) & ex.Message, DateTime.Now)
            End Try

            Return result

        End Function

        ''' <summary>
        ''' Builds a width-character binary-style text for value and returns an empty string for any
        ''' width other than 7, 8 or 16. Negative values go through an extra per-character rewrite
        ''' before the result is cut to width.
        ''' </summary>
        Private Function IntToBitString(ByVal value As Integer, ByVal width As Integer) As String

            Dim numberBase As Integer = 2

            Dim bitText As String
            Dim inverted As String
            Dim carryState As String
            Dim quotient As Integer
            Dim higherBits As String = ""
            Dim negative As Boolean
            Dim lastBit As String = ""

            carryState = StringTable.GetString(28448)
            negative = False
            inverted = ""
            Dim i, j As Integer

            Try

                Select Case width
                    Case 7, 8, 16

                        If value < 0 Then
                            negative = True
                            value = -value
                        End If

                        ' Collects remainders until the quotient is 0 or 1, and that quotient
                        ' becomes the leading digit: 5 gives 2 r1, then 1 r0, so "1"&"0"&"1" =
                        ' "101"; 0 gives "00" and 1 gives "01".
                        Do

                            higherBits = lastBit & higherBits
                            quotient = Int(value \ numberBase)
                            lastBit = (value Mod numberBase).ToString
                            value = quotient

                        Loop Until quotient <= 1

                        bitText = quotient.ToString & lastBit & higherBits

                        If negative = True Then
                            ' Pads the magnitude's text on the left to a multiple of four that is
                            ' at least width; for width 7 that is 8 characters, so the final Right
                            ' drops the leftmost one.
                            Do Until bitText.Length Mod 4 = 0 AndAlso bitText.Length >= width
                                bitText = StringTable.GetString(28454) & bitText
                            Loop

                            inverted = ""
                            ' Each character that matches one table string is written as a second
                            ' table string, and every other character as a third.
                            For i = 1 To bitText.Length
                                If Mid(bitText, i, 1) = StringTable.GetString(28460) Then
                                    inverted &= StringTable.GetString(28466)
                                Else
                                    inverted &= StringTable.GetString(28472)
                                End If
                            Next

                            bitText = ""
                            ' Walks from the rightmost character and, until carryState equals the
                            ' table string tested here, writes each character as one of two table
                            ' strings depending on a match; once the state string is set, the rest
                            ' are copied as they are.
                            For j = inverted.Length To 1 Step -1
                                If carryState = StringTable.GetString(28478) Then

                                    bitText = Mid(inverted, j, 1) & bitText
                                Else
                                    If (Mid(inverted, j, 1) = StringTable.GetString(28484)) Then
                                        bitText = StringTable.GetString(28490) & bitText
                                        carryState = StringTable.GetString(28496)
                                    Else
                                        bitText = StringTable.GetString(28502) & bitText

                                    End If
                                End If
                            Next j

                        End If

                        ' Keeps only the rightmost width characters, so a magnitude wider than
                        ' width loses its top digits; 200 is "11001000", and at width 7 it becomes
                        ' "1001000".
                        Select Case width
                            Case 7
                                bitText = Right(StringTable.GetString(28508) & bitText, 7)
                            Case 8
                                bitText = Right(StringTable.GetString(28526) & bitText, 8)
                            Case 16
                                bitText = Right(StringTable.GetString(28546) & bitText, 16)
                        End Select

                    Case Else
                        bitText = ""

                End Select

            Catch ex As Exception

                Logger.WriteTimestampedLine(StringTable.GetString(28582) & ex.Message, DateTime.Now)
                bitText = ""

            End Try

            Return bitText

        End Function

        ''' <summary>
        ''' Turns a code string back into letters, one per four-character group read through
        ''' _reverseLetterMap, in left-to-right order; it returns an empty string on any failure.
        ''' </summary>
        Friend Function DecodeBitGroups(ByVal bitText As String, ByVal groupCount As Integer) As String

            Dim result As String
            Dim unusedText As String = ""
            Dim hexDigits As String = ""
            Dim zeros As String = ""
            Dim i As Integer
            Dim groupIndex As Integer

            Try

                For i = 1 To groupCount
                    zeros = zeros & StringTable.GetString(28614)
                Next i

                ' Brings bitText to exactly groupCount * 4 characters, filling the left from the
                ' repeated table string or cutting off the left. This lets a 7-character chunk
                ' from DecodeFrame fill two whole groups.
                bitText = Right(zeros & bitText, groupCount * 4)

                For groupIndex = 1 To groupCount
                    ' Groups are taken four characters at a time from the right and looked up in
                    ' the reverse map, so every _letterMap value must be exactly four
                    ' characters long. A group with no entry makes ToString fail, and the whole
                    ' result becomes empty.
                    hexDigits = _reverseLetterMap(Mid(bitText, bitText.Length + 1 - 4 * groupIndex, 4)).ToString() & hexDigits
                Next groupIndex

                result = hexDigits

            Catch ex As Exception

                Logger.WriteTimestampedLine(StringTable.GetString(28626) & ex.Message, DateTime.Now)
                result = ""

            End Try

            Return result

        End Function

        ''' <summary>
        ''' Builds _reverseLetterMap as the inverse of _letterMap (code to letter), which
        ''' DecodeBitGroups needs to undo MapToCodes.
        ''' </summary>
        Private Sub BuildReverseMap()

            Dim entry As DictionaryEntry

            Dim enumerator As Collections.IDictionaryEnumerator = _letterMap.GetEnumerator
            While enumerator.MoveNext
                entry = CType(enumerator.Current, DictionaryEntry)

                ' Hashtable.Add throws on a repeated key, so the values in _letterMap must all
                ' differ. This only sees entries already present, so it has to run after
                ' FillLetterMap.
                _reverseLetterMap.Add(entry.Value, entry.Key)
            End While
        End Sub

        ''' <summary>
        ''' Adds 16 letter-to-code pairs when flag 44 is set and leaves the map empty otherwise.
        ''' MapToCodes looks keys up one character at a time, so a key longer than one character is
        ''' never matched, and calling this twice throws on the repeated keys.
        ''' </summary>
        Private Sub FillLetterMap()

            If Not StringTable.GetFlag(44) Then Exit Sub

            _letterMap.Add(StringTable.GetString(28664), StringTable.GetString(28670))
            _letterMap.Add(StringTable.GetString(28682), StringTable.GetString(28688))
            _letterMap.Add(StringTable.GetString(28700), StringTable.GetString(28706))
            _letterMap.Add(StringTable.GetString(28718), StringTable.GetString(28724))
            _letterMap.Add(StringTable.GetString(28736), StringTable.GetString(28742))
            _letterMap.Add(StringTable.GetString(28754), StringTable.GetString(28760))
            _letterMap.Add(StringTable.GetString(28772), StringTable.GetString(28778))
            _letterMap.Add(StringTable.GetString(28790), StringTable.GetString(28796))
            _letterMap.Add(StringTable.GetString(28808), StringTable.GetString(28814))
            _letterMap.Add(StringTable.GetString(28826), StringTable.GetString(28832))
            _letterMap.Add(StringTable.GetString(28844), StringTable.GetString(28850))
            _letterMap.Add(StringTable.GetString(28862), StringTable.GetString(28868))
            _letterMap.Add(StringTable.GetString(28880), StringTable.GetString(28886))
            _letterMap.Add(StringTable.GetString(28898), StringTable.GetString(28904))
            _letterMap.Add(StringTable.GetString(28916), StringTable.GetString(28922))
            _letterMap.Add(StringTable.GetString(28934), StringTable.GetString(28940))

        End Sub

        ''' <summary>
        ''' Joins the code for every character of source. A character with no entry makes the lookup
        ''' return Nothing, ToString then throws, and the whole result becomes empty rather than
        ''' partial.
        ''' </summary>
        Friend Function MapToCodes(ByVal source As String) As String

            Dim result As String
            Dim codes As String = ""
            Dim i As Integer

            Try

                For i = 1 To source.Length
                    codes &= _letterMap(Mid(source, i, 1)).ToString()
                Next i

                result = codes

            Catch ex As Exception
                Logger.WriteTimestampedLine(StringTable.GetString(28952) & ex.Message, DateTime.Now)
                result = ""
            End Try

            Return result

        End Function

        ''' <summary>
        ''' True only for a string of two or more characters that starts with one table string,
        ''' whose second character is neither of two others, whose rest is numeric, contains neither
        ''' of two more table strings and is not zero. Nothing or any conversion error gives False.
        ''' </summary>
        Friend Function IsPrefixedNumber(ByVal value As String) As Boolean

            Dim result As Boolean

            Try

                If value.Length >= 2 Then
                    If value.Substring(0, 1) = StringTable.GetString(28990) Then
                        If value.Substring(1, 1) <> StringTable.GetString(28996) Then
                            If value.Substring(1, 1) <> StringTable.GetString(29002) Then
                                If IsNumeric(value.Substring(1, value.Length - 1)) Then
                                    If value.Contains(StringTable.GetString(29008)) = False Then
                                        If value.Contains(StringTable.GetString(29014)) = False Then
                                            ' Compares the numeric text with 0 through VB's
                                            ' string-to-number conversion, which cannot fail here
                                            ' because IsNumeric already passed, so a zero value
                                            ' written as "00" is rejected.
                                            If value.Substring(1, value.Length - 1) <> 0 Then
                                                result = True
                                                ' Exit Try skips the False assignment below, so
                                                ' reaching that line means some check failed.
                                                Exit Try
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If

                result = False

            Catch ex As Exception
                Logger.WriteTimestampedLine(StringTable.GetString(29020) & ex.Message, DateTime.Now)
                result = False

            End Try

            Return result

        End Function

        ''' <summary>
        ''' Applies the same checks as IsPrefixedNumber to the whole string without a prefix: a
        ''' first character that is not one of two table strings, numeric text, neither of two table
        ''' strings inside, and a value other than zero.
        ''' </summary>
        Friend Function IsNumber(ByVal value As String) As Boolean

            Dim result As Boolean

            Try

                If value.Length >= 1 Then

                    If value.Substring(0, 1) <> StringTable.GetString(29072) Then

                        If value.Substring(0, 1) <> StringTable.GetString(29078) Then

                            If IsNumeric(value) Then

                                If value.Contains(StringTable.GetString(29084)) = False Then

                                    If value.Contains(StringTable.GetString(29090)) = False Then

                                        If value <> 0 Then

                                            result = True
                                            Exit Try

                                        End If
                                    End If
                                End If
                            End If

                        End If
                    End If
                End If

                result = False

            Catch ex As Exception
                Logger.WriteTimestampedLine(StringTable.GetString(29096) & ex.Message, DateTime.Now)
                result = False

            End Try

            Return result

        End Function

        ''' <summary>
        ''' Maps Unicode code points to 7-bit table indexes when flag 48 is set; it is the mirror of
        ''' FillIndexToChar. Indexes 10, 13 and 27 are never targets, because EncodeText passes 13
        ''' and 10 through unchanged and DecodeText reserves 27 as the escape.
        ''' </summary>
        Private Sub FillCharToIndex()

            If Not StringTable.GetFlag(48) Then Exit Sub

            _charToIndex.Add(64, 0)
            _charToIndex.Add(163, 1)
            _charToIndex.Add(36, 2)
            _charToIndex.Add(165, 3)
            _charToIndex.Add(232, 4)
            _charToIndex.Add(233, 5)
            _charToIndex.Add(249, 6)
            _charToIndex.Add(236, 7)
            _charToIndex.Add(242, 8)
            _charToIndex.Add(199, 9)
            _charToIndex.Add(216, 11)
            _charToIndex.Add(248, 12)
            _charToIndex.Add(197, 14)
            _charToIndex.Add(229, 15)
            _charToIndex.Add(916, 16)
            _charToIndex.Add(95, 17)
            _charToIndex.Add(934, 18)
            _charToIndex.Add(915, 19)
            _charToIndex.Add(923, 20)
            _charToIndex.Add(937, 21)
            _charToIndex.Add(928, 22)
            _charToIndex.Add(936, 23)
            _charToIndex.Add(931, 24)
            _charToIndex.Add(920, 25)
            _charToIndex.Add(926, 26)
            _charToIndex.Add(198, 28)
            _charToIndex.Add(230, 29)
            _charToIndex.Add(223, SharpSIndex)
            _charToIndex.Add(201, 31)
            _charToIndex.Add(164, 36)
            _charToIndex.Add(196, 91)
            _charToIndex.Add(214, 92)
            _charToIndex.Add(209, 93)
            _charToIndex.Add(220, 94)
            _charToIndex.Add(167, 95)
            _charToIndex.Add(191, 96)
            _charToIndex.Add(228, 123)
            _charToIndex.Add(246, 124)
            _charToIndex.Add(241, 125)
            _charToIndex.Add(252, 126)
            _charToIndex.Add(224, 127)

        End Sub


        ''' <summary>
        ''' This flag works the other way from 44, 48 and 56: the map is filled only when flag 52 is
        ''' false. Each symbol here is encoded as an escape followed by its code.
        ''' </summary>
        Private Sub FillSymbolToCode()

            If StringTable.GetFlag(52) Then Exit Sub

            _symbolToCode.Add(12, 10)
            _symbolToCode.Add(94, 20)
            _symbolToCode.Add(123, 40)
            _symbolToCode.Add(RightBraceCode, 41)
            _symbolToCode.Add(92, 47)
            _symbolToCode.Add(91, 60)
            _symbolToCode.Add(126, 61)
            _symbolToCode.Add(93, 62)
            _symbolToCode.Add(124, 64)

            _symbolToCode.Add(8364, 101)

        End Sub

        ''' <summary>
        ''' Index-to-code-point table used by DecodeText; it holds exactly the reversed pairs of
        ''' FillCharToIndex, so encoding and decoding agree only when flags 48 and 56 are both set.
        ''' </summary>
        Private Sub FillIndexToChar()

            If Not StringTable.GetFlag(56) Then Exit Sub

            _indexToChar.Add(0, 64)
            _indexToChar.Add(1, 163)
            _indexToChar.Add(2, 36)
            _indexToChar.Add(3, 165)
            _indexToChar.Add(4, 232)
            _indexToChar.Add(5, 233)
            _indexToChar.Add(6, 249)
            _indexToChar.Add(7, 236)
            _indexToChar.Add(8, 242)
            _indexToChar.Add(9, 199)
            _indexToChar.Add(11, 216)
            _indexToChar.Add(12, 248)
            _indexToChar.Add(14, 197)
            _indexToChar.Add(15, 229)
            _indexToChar.Add(16, 916)
            _indexToChar.Add(17, 95)
            _indexToChar.Add(18, 934)
            _indexToChar.Add(19, 915)
            _indexToChar.Add(20, 923)
            _indexToChar.Add(21, 937)
            _indexToChar.Add(22, 928)
            _indexToChar.Add(23, 936)
            _indexToChar.Add(24, 931)
            _indexToChar.Add(25, 920)
            _indexToChar.Add(26, 926)
            _indexToChar.Add(28, 198)
            _indexToChar.Add(29, 230)
            _indexToChar.Add(SharpSIndex, 223)
            _indexToChar.Add(31, 201)
            _indexToChar.Add(36, 164)
            _indexToChar.Add(91, 196)
            _indexToChar.Add(92, 214)
            _indexToChar.Add(93, 209)
            _indexToChar.Add(94, 220)
            _indexToChar.Add(95, 167)
            _indexToChar.Add(96, 191)
            _indexToChar.Add(123, 228)
            _indexToChar.Add(124, 246)
            _indexToChar.Add(125, 241)
            _indexToChar.Add(126, 252)
            _indexToChar.Add(127, 224)
        End Sub

        ''' <summary>
        ''' Filled only when flag 60 is false; it is the inverse of _symbolToCode and is read by
        ''' DecodeText for the character that follows an escape.
        ''' </summary>
        Private Sub FillCodeToSymbol()

            If StringTable.GetFlag(60) Then Exit Sub

            _codeToSymbol.Add(10, 12)
            _codeToSymbol.Add(20, 94)
            _codeToSymbol.Add(40, 123)
            _codeToSymbol.Add(41, RightBraceCode)
            _codeToSymbol.Add(47, 92)
            _codeToSymbol.Add(60, 91)
            _codeToSymbol.Add(61, 126)
            _codeToSymbol.Add(62, 93)
            _codeToSymbol.Add(64, 124)

            _codeToSymbol.Add(101, 8364)

            ' Has no counterpart in _symbolToCode; two escapes in a row decode to code 32.
            _codeToSymbol.Add(27, 32)

        End Sub

        ''' <summary>
        ''' Maps each character to a table index, an escape plus a code, itself, or 63, and returns
        ''' the result as characters of those code values. An empty source is returned unchanged,
        ''' and an exception gives an empty string.
        ''' </summary>
        Friend Function EncodeText(ByVal source As String) As String

            Dim mapped As Integer
            Dim encoded As String = ""
            Dim i As Integer
            Dim result As String
            Dim code As Integer

            Dim escape As String = StringTable.GetString(29148)

            result = source

            Try

                If source.Length > 0 Then

                    For i = 1 To source.Length

                        code = AscW(source.Substring(i - 1, 1))

                        mapped = 999

                        ' Table characters take priority over escaped symbols; only code points
                        ' not in _charToIndex are looked up in _symbolToCode.
                        If _charToIndex.Contains(code) Then
                            mapped = CInt(_charToIndex(code))
                        Else
                            If _symbolToCode.Contains(code) Then
                                mapped = CInt(_symbolToCode(code))
                                ' An escaped symbol takes two output characters, for example 8364
                                ' becomes the escape string followed by ChrW(101), which is why
                                ' DecodeText lowers remaining for each pair.
                                encoded &= escape
                            Else
                                Select Case code
                                    Case 13, 10
                                        mapped = code
                                    Case Else
                                        ' Codes 32 to 90 and 97 to 122 pass through, and
                                        ' everything else becomes 63. The 36 and 64 tests only
                                        ' matter when _charToIndex was left empty, since both are
                                        ' keys there otherwise.
                                        If (code < 32 OrElse code > 90 OrElse code = 36 OrElse code = 64) AndAlso
                                           (code < 97 OrElse code > 122) Then
                                            mapped = 63
                                        Else
                                            mapped = code
                                        End If
                                End Select
                            End If
                        End If

                        encoded &= ChrW(mapped)
                    Next i

                    result = encoded

                End If

            Catch ex As Exception
                Logger.WriteTimestampedLine(StringTable.GetString(29154), DateTime.Now)
                result = ""

            End Try


            Return result

        End Function


        ''' <summary>
        ''' Reverses EncodeText: table indexes become code points, an escape followed by a code
        ''' becomes a symbol or 63, and any other code passes through. remaining is lowered once for
        ''' each escape pair.
        ''' </summary>
        Friend Function DecodeText(ByVal source As String, ByRef remaining As Integer) As String

            Dim escaped As Boolean = False
            Dim result As String
            Dim code As Integer
            Dim i As Integer
            Dim mapped As Integer
            Dim decoded As String
            Dim outputChar As String = StringTable.GetString(29262)
            decoded = ""

            result = source

            Try

                If source.Length > 0 Then

                    For i = 1 To source.Length

                        code = AscW(Mid(source, i, 1))
                        mapped = 63

                        If escaped = False Then

                            If _indexToChar.Contains(code) Then
                                mapped = CInt(_indexToChar(code))
                            Else
                                ' The escape itself produces no output; it only marks the next
                                ' character for lookup in _codeToSymbol.
                                If code = 27 Then
                                    escaped = True
                                Else

                                    mapped = code

                                End If
                            End If
                        Else

                            If _codeToSymbol.Contains(code) Then
                                mapped = CInt(_codeToSymbol(code))
                            End If

                            ' An escape pair takes two input characters but yields one output
                            ' character, so remaining drops by one; for example, the input codes
                            ' 0, 27, 101 give ChrW(64) and ChrW(8364), and remaining falls by 1.
                            remaining -= 1
                            escaped = False

                        End If

                        ' A 27 at the very end leaves escaped True, so it produces nothing and
                        ' remaining is not changed.
                        If escaped = False Then

                            decoded &= ChrW(mapped)

                        End If
                    Next

                    result = decoded

                End If

            Catch ex As Exception
                ' Unlike the other methods, a failure here does not clear result, so the undecoded
                ' source is returned.
                Logger.WriteTimestampedLine(StringTable.GetString(29268) & ex.Message, DateTime.Now)
            End Try

            Return result

        End Function

        ''' <summary>
        ''' Swaps each pair of characters, so "1234" becomes "2143". It returns an empty string if
        ''' an exception occurs.
        ''' </summary>
        Friend Function SwapCharPairs(ByVal source As String) As String

            Dim first, second, swapped, result As String
            Dim i As Integer = 1
            swapped = ""
            second = ""
            first = ""
            Dim pair As String = ""

            Try

                swapped = ""

                For i = 1 To source.Length Step 2

                    pair = Mid(source, i, 2)
                    first = Mid(pair, 1, 1)
                    second = Mid(pair, 2, 1)

                    ' With an odd length, the last character is paired with a table string that is
                    ' placed before it, so "123" becomes "21" followed by that string and "3".
                    If second.Length = 0 Then second = StringTable.GetString(29304)
                    swapped &= second & first

                Next i

                result = swapped
            Catch ex As Exception
                Logger.WriteTimestampedLine(StringTable.GetString(29310) & ex.Message, DateTime.Now)
                result = ""
            End Try

            Return result

        End Function

        ''' <summary>
        ''' Returns value in hex, left-padded with a table string to at least width characters;
        ''' wider results are not cut, so 300 with width 2 gives "12C", and a negative Integer gives
        ''' the eight-digit form from Hex, such as "FFFFFFFF" for -1.
        ''' </summary>
        Friend Function ToHexPadded(ByVal value As Integer, Optional ByVal width As Integer = 2) As String

            Dim result As String
            Dim hexText As String = ""
            Try
                hexText = Hex(value)

                Do While hexText.Length < width
                    hexText = StringTable.GetString(29344) & hexText
                Loop

                result = hexText

            Catch ex As Exception
                Logger.WriteTimestampedLine(StringTable.GetString(29350) & ex.Message, DateTime.Now)
                result = ""
            End Try

            Return result

        End Function

    End Class
End Namespace
