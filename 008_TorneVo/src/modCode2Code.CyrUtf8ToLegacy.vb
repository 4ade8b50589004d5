' Converts a string one character at a time into one of three target forms. Each function scans
' Source with a moving write position into a buffer of twice the input length, then trims the
' buffer at the end. All three recognise two-character sequences that start with Đ or Ń and
' collapse each into a fixed output from a table; anything unmatched goes to GetAdequateAscii.
' CYRUTF8ToCYR1251 also folds some letter pairs and triples into one character and, for Ä, Ĺ and
' code 4, may prepend a prefix read from the shared map or mapDC tables at m_MapIndex and
' m_DestCol. The two YUSCII functions use the same pair tables but emit plain ASCII, and the LAT
' one spells some results with two characters.
Partial Module modCode2Code
    ''' <summary>
    ''' Walks Source once, moving i past every character a match consumes, so each iteration writes
    ''' the result for one to three input characters. The 2 * size buffer is enough because no
    ''' branch writes more than two output characters per input character it consumes; the longest
    ''' single result is a map prefix plus one converted character.
    ''' </summary>
    Private Function CYRUTF8ToCYR1251(ByVal Source As String, Optional ByVal ConvDj As Boolean = False) As String
    Dim newP As Long, i As Long, c As String
    Dim asciiCode As Long, size As Long, result As String
    Dim nextCode As Long, charLen As Long
        ' newP is the next free 1-based slot in result, so after the loop newP - 1 is the count of
        ' characters actually written.
        newP = 1
        size = Len(Source)
        result = Space$(2 * size)

        For i = 1 To size
            ' AscW yields the Unicode code of the character, so every Case value below is compared
            ' as a Unicode code, not as a code-page byte.
            asciiCode = AscW(Mid$(Source, i, 1))
            Select Case asciiCode
            Case AscW("Đ")
                ' A lead character in the last position has no partner, so it is converted alone;
                ' Exit Select leaves the outer Select here and control falls through to the append
                ' after it.
                If i = size Then
                    c = ChrW(GetAdequateAscii(asciiCode, -1, 0, 0, 0, 0, 0))
                    Exit Select
                End If
                ' Consuming the partner by advancing the loop variable makes the For skip it on
                ' the next iteration.
                i = i + 1
                asciiCode = AscW(Mid$(Source, i, 1))
                Select Case asciiCode
                Case 152
                    c = "Č"
                Case 8217
                    c = "Â"
                Case 8218
                    c = "€"
                Case 8240
                    c = "Š"
                Case AscW("Š")
                    c = "Ś"
                Case AscW("Ź")
                    c = "Ź"
                Case 8250
                    c = "Ë"
                Case 136
                    c = "Ł"
                Case Else
                    ' For an unknown partner, GetAdequateAscii gets the lead code as its second
                    ' argument instead of -1; the lead is not written on its own in this case.
                    c = ChrW(GetAdequateAscii(asciiCode, AscW("Đ"), 0, 0, 0, 0, 0))
                End Select
            ' Same scheme as the Đ branch with its own partner table; this table tests 8482 where
            ' the Đ table tests 8240.
            Case AscW("Ń")
                If i = size Then
                    c = ChrW(GetAdequateAscii(asciiCode, -1, 0, 0, 0, 0, 0))
                    Exit Select
                End If
                i = i + 1
                asciiCode = AscW(Mid$(Source, i, 1))
                Select Case asciiCode
                Case 152
                    c = "Ľ"
                Case 8217
                    c = ChrW(144)
                Case 8218
                    c = "ň"
                Case 8482
                    c = "š"
                Case AscW("š")
                    c = "ś"
                Case AscW("ź")
                    c = "ź"
                Case 8250
                    c = "ž"
                Case 136
                    c = "ř"
                Case Else
                    c = ChrW(GetAdequateAscii(asciiCode, AscW("Ń"), 0, 0, 0, 0, 0))
                End Select
            ' Ä or Ĺ with a following character: GetAdequateAscii converts the following code with
            ' this one as context. When m_MapIndex is nonzero, the following character is consumed
            ' and a prefix from map column 2 is placed before the result.
            Case AscW("Ä"), AscW("Ĺ")
                If i < size Then
                    nextCode = AscW(Mid$(Source, i + 1, 1))
                    c = ChrW(GetAdequateAscii(nextCode, asciiCode, 2, 6, 2, 1, 1))
                    If m_MapIndex Then
                        i = i + 1
                        ' The jump keeps c as the single converted character, while the partner
                        ' stays consumed because i was already advanced.
                        If map(m_MapIndex, m_DestCol, 2) < 0 Then GoTo FR 'ako nema Uni mapirano u windows, onda gledaj na iduci charset
                        c = ChrW(map(m_MapIndex, m_DestCol, 2)) & c
                    End If
FR:
                Else
                    ' At the end of the string the character is converted alone and can still gain
                    ' a nonnegative map prefix. This is the case where one input character yields
                    ' two output characters.
                    c = ChrW(GetAdequateAscii(asciiCode, -1, 0, 0, 0, 0, 0))
                    If m_MapIndex Then
                        If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                            c = ChrW(map(m_MapIndex, m_DestCol, 2)) & c
                        End If
                    End If
                End If
            ' (i + 1) < size guarantees two more characters, so reading position i + 2 stays in
            ' range. Example: Source = dĹľ, size 3; at i = 1 the test 2 < 3 passes, the triple
            ' becomes ź and i jumps to 3, which ends the loop.
            Case AscW("d")
                If (i + 1) < size Then
                    nextCode = AscW(Mid$(Source, i + 1, 1))
                    If nextCode = AscW("Ĺ") Then
                        nextCode = AscW(Mid$(Source, i + 2, 1))
                        If nextCode = AscW("ľ") Then
                            c = "ź"
                            i = i + 2
                        Else
                            ' Any other d is converted alone with the optional map prefix, and the
                            ' following characters are left for later iterations.
                            c = ChrW(GetAdequateAscii(asciiCode, -1, 0, 0, 0, 0, 0))
                            If m_MapIndex Then
                                If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                                    c = ChrW(map(m_MapIndex, m_DestCol, 2)) & c
                                End If
                            End If
                        End If
                    Else
                        c = ChrW(GetAdequateAscii(asciiCode, -1, 0, 0, 0, 0, 0))
                        If m_MapIndex Then
                            If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                                c = ChrW(map(m_MapIndex, m_DestCol, 2)) & c
                            End If
                        End If
                    End If
                Else
                    c = ChrW(GetAdequateAscii(asciiCode, -1, 0, 0, 0, 0, 0))
                    If m_MapIndex Then
                        If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                            c = ChrW(map(m_MapIndex, m_DestCol, 2)) & c
                        End If
                    End If
                End If
            ' Same rules as the d branch, except the third character may also be code 733, and the
            ' result is Ź.
            Case AscW("D")
                If (i + 1) < size Then
                    nextCode = AscW(Mid$(Source, i + 1, 1))
                    If nextCode = AscW("Ĺ") Then
                        nextCode = AscW(Mid$(Source, i + 2, 1))
                        If nextCode = AscW("ľ") Or nextCode = 733 Then
                            c = "Ź"
                            i = i + 2
                        Else
                            c = ChrW(GetAdequateAscii(asciiCode, -1, 0, 0, 0, 0, 0))
                            If m_MapIndex Then
                                If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                                    c = ChrW(map(m_MapIndex, m_DestCol, 2)) & c
                                End If
                            End If
                        End If
                    Else
                        c = ChrW(GetAdequateAscii(asciiCode, -1, 0, 0, 0, 0, 0))
                        If m_MapIndex Then
                            If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                                c = ChrW(map(m_MapIndex, m_DestCol, 2)) & c
                            End If
                        End If
                    End If
                Else
                    c = ChrW(GetAdequateAscii(asciiCode, -1, 0, 0, 0, 0, 0))
                    If m_MapIndex Then
                        If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                            c = ChrW(map(m_MapIndex, m_DestCol, 2)) & c
                        End If
                    End If
                End If
            ' i < size is enough here because only one following character is read. l followed by
            ' lowercase j becomes š and both characters are consumed; l before J, or l at the end,
            ' is converted alone.
            Case AscW("l")
                If i < size Then
                    nextCode = AscW(Mid$(Source, i + 1, 1))
                    If nextCode = AscW("j") Then
                        c = "š"
                        i = i + 1
                    Else
                        c = ChrW(GetAdequateAscii(asciiCode, -1, 0, 0, 0, 0, 0))
                        If m_MapIndex Then
                            If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                                c = ChrW(map(m_MapIndex, m_DestCol, 2)) & c
                            End If
                        End If
                    End If
                Else
                    c = ChrW(GetAdequateAscii(asciiCode, -1, 0, 0, 0, 0, 0))
                    If m_MapIndex Then
                        If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                            c = ChrW(map(m_MapIndex, m_DestCol, 2)) & c
                        End If
                    End If
                End If
            ' Uppercase L accepts j or J as its partner, so both LJ and Lj become Š.
            Case AscW("L")
                If i < size Then
                    nextCode = AscW(Mid$(Source, i + 1, 1))
                    If nextCode = AscW("j") Or nextCode = AscW("J") Then
                        c = "Š"
                        i = i + 1
                    Else
                        c = ChrW(GetAdequateAscii(asciiCode, -1, 0, 0, 0, 0, 0))
                        If m_MapIndex Then
                            If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                                c = ChrW(map(m_MapIndex, m_DestCol, 2)) & c
                            End If
                        End If
                    End If
                Else
                    c = ChrW(GetAdequateAscii(asciiCode, -1, 0, 0, 0, 0, 0))
                    If m_MapIndex Then
                        If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                            c = ChrW(map(m_MapIndex, m_DestCol, 2)) & c
                        End If
                    End If
                End If
            ' n pairs only with lowercase j, giving ś with both characters consumed.
            Case AscW("n")
                If i < size Then
                    nextCode = AscW(Mid$(Source, i + 1, 1))
                    If nextCode = AscW("j") Then
                        c = "ś"
                        i = i + 1
                    Else
                        c = ChrW(GetAdequateAscii(asciiCode, -1, 0, 0, 0, 0, 0))
                        If m_MapIndex Then
                            If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                                c = ChrW(map(m_MapIndex, m_DestCol, 2)) & c
                            End If
                        End If
                    End If
                Else
                    c = ChrW(GetAdequateAscii(asciiCode, -1, 0, 0, 0, 0, 0))
                    If m_MapIndex Then
                        If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                            c = ChrW(map(m_MapIndex, m_DestCol, 2)) & c
                        End If
                    End If
                End If
            ' N with j or J becomes Ś, the same rule as for L.
            Case AscW("N")
                If i < size Then
                    nextCode = AscW(Mid$(Source, i + 1, 1))
                    If nextCode = AscW("j") Or nextCode = AscW("J") Then
                        c = "Ś"
                        i = i + 1
                    Else
                        c = ChrW(GetAdequateAscii(asciiCode, -1, 0, 0, 0, 0, 0))
                        If m_MapIndex Then
                            If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                                c = ChrW(map(m_MapIndex, m_DestCol, 2)) & c
                            End If
                        End If
                    End If
                Else
                    c = ChrW(GetAdequateAscii(asciiCode, -1, 0, 0, 0, 0, 0))
                    If m_MapIndex Then
                        If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                            c = ChrW(map(m_MapIndex, m_DestCol, 2)) & c
                        End If
                    End If
                End If
            ' Code 4 requires two following characters but passes only the next one to
            ' GetAdequateAscii, with a fifth argument of 2 where the Ä/Ĺ branch passes 1. When
            ' m_blnDC is set the prefix is read from mapDC instead of map, with the same rule that
            ' a negative entry adds no prefix.
            Case 4
                If (i + 1) < size Then
                    nextCode = AscW(Mid$(Source, i + 1, 1))
                    c = ChrW(GetAdequateAscii(nextCode, asciiCode, 2, 6, 2, 2, 1))
                    If m_MapIndex Then
                        If m_blnDC Then
                            If mapDC(m_MapIndex, m_DestCol, 2) >= 0 Then
                                c = ChrW(mapDC(m_MapIndex, m_DestCol, 2)) & c
                            End If
                        Else
                            If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                                c = ChrW(map(m_MapIndex, m_DestCol, 2)) & c
                            End If
                        End If
                    End If
                Else
                    ' With fewer than two following characters the code is converted alone, and
                    ' only map, never mapDC, can supply a prefix.
                    c = ChrW(GetAdequateAscii(asciiCode, -1, 0, 0, 0, 0, 0))
                    If m_MapIndex Then
                        If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                            c = ChrW(map(m_MapIndex, m_DestCol, 2)) & c
                        End If
                    End If
                End If
            Case Else
                ' Every other character is converted on its own, with no map prefix.
                c = ChrW(GetAdequateAscii(asciiCode, -1, 0, 0, 0, 0, 0))
            End Select
            charLen = Len(c)
            ' As a statement, Mid$ overwrites in place and never changes the length of result,
            ' which is why the buffer is sized before the loop.
            Mid$(result, newP, charLen) = c
            newP = newP + charLen
        Next i

        ' Drops the unused trailing spaces; for an empty Source the loop never runs, newP stays 1
        ' and the result is empty.
        result = Left$(result, newP - 1)
        CYRUTF8ToCYR1251 = result
    End Function
    ''' <summary>
    ''' Same scan and buffer scheme as CYRUTF8ToCYR1251, but only Đ and Ń pairs are recognised.
    ''' Every other character goes straight to GetAdequateAscii with -1 and never gets a map prefix.
    ''' Each output here is one character, so at most half of the buffer is used.
    ''' </summary>
    Private Function CYRUTF8ToYUSCIICYR(ByVal Source As String, Optional ByVal ConvDj As Boolean = False) As String
    Dim newP As Long, i As Long, c As String
    Dim asciiCode As Long, size As Long, result As String
    Dim charLen As Long
        newP = 1
        size = Len(Source)
        result = Space$(2 * size)

        For i = 1 To size
            asciiCode = AscW(Mid$(Source, i, 1))
            Select Case asciiCode
            Case AscW("Đ")
                If i = size Then
                    c = ChrW(GetAdequateAscii(asciiCode, -1, 0, 0, 0, 0, 0))
                    Exit Select
                End If
                i = i + 1
                asciiCode = AscW(Mid$(Source, i, 1))
                ' Each listed partner maps the pair to a single ASCII character, so two input
                ' characters become one.
                Select Case asciiCode
                Case 152
                    c = "I"
                Case 8217
                    c = "V"
                Case 8218
                    c = "\"
                Case 8240
                    c = "Q"
                Case AscW("Š")
                    c = "W"
                Case AscW("Ź")
                    c = "X"
                Case 8250
                    c = "L"
                Case 136
                    c = "J"
                Case Else
                    c = ChrW(GetAdequateAscii(asciiCode, AscW("Đ"), 0, 0, 0, 0, 0))
                End Select
            Case AscW("Ń")
                If i = size Then
                    c = ChrW(GetAdequateAscii(asciiCode, -1, 0, 0, 0, 0, 0))
                    Exit Select
                End If
                i = i + 1
                asciiCode = AscW(Mid$(Source, i, 1))
                Select Case asciiCode
                Case 152
                    c = "j"
                Case 8217
                    c = "|"
                Case 8218
                    c = "t"
                Case 8482
                    c = "q"
                Case AscW("š")
                    c = "w"
                Case AscW("ź")
                    c = "x"
                Case 8250
                    c = "}"
                Case 136
                    c = "{"
                Case Else
                    c = ChrW(GetAdequateAscii(asciiCode, AscW("Ń"), 0, 0, 0, 0, 0))
                End Select
            Case Else
                c = ChrW(GetAdequateAscii(asciiCode, -1, 0, 0, 0, 0, 0))
            End Select
            charLen = Len(c)
            Mid$(result, newP, charLen) = c
            newP = newP + charLen
        Next i

        result = Left$(result, newP - 1)
        CYRUTF8ToYUSCIICYR = result
    End Function
    ''' <summary>
    ''' Works like CYRUTF8ToYUSCIICYR, except that three partners per lead expand to two ASCII
    ''' characters. Example: Đ followed by code 8240 consumes two input characters and writes LJ,
    ''' moving newP by 2, which still fits the 2 * size buffer.
    ''' </summary>
    Private Function CYRUTF8ToYUSCIILAT(ByVal Source As String, Optional ByVal ConvDj As Boolean = False) As String
    Dim newP As Long, i As Long, c As String
    Dim asciiCode As Long, size As Long, result As String
    Dim charLen As Long
        newP = 1
        size = Len(Source)
        result = Space$(2 * size)

        For i = 1 To size
            asciiCode = AscW(Mid$(Source, i, 1))
            Select Case asciiCode
            Case AscW("Đ")
                If i = size Then
                    c = ChrW(GetAdequateAscii(asciiCode, -1, 0, 0, 0, 0, 0))
                    Exit Select
                End If
                i = i + 1
                asciiCode = AscW(Mid$(Source, i, 1))
                Select Case asciiCode
                Case 152
                    c = "I"
                Case 8217
                    c = "V"
                Case 8218
                    c = "\"
                Case 8240
                    ' Here Len(c) is 2, so the append below advances newP by both characters.
                    c = "LJ"
                Case AscW("Š")
                    c = "NJ"
                Case AscW("Ź")
                    c = "D@"
                Case 8250
                    c = "L"
                Case 136
                    c = "J"
                Case Else
                    c = ChrW(GetAdequateAscii(asciiCode, AscW("Đ"), 0, 0, 0, 0, 0))
                End Select
            Case AscW("Ń")
                If i = size Then
                    c = ChrW(GetAdequateAscii(asciiCode, -1, 0, 0, 0, 0, 0))
                    Exit Select
                End If
                i = i + 1
                asciiCode = AscW(Mid$(Source, i, 1))
                Select Case asciiCode
                Case 152
                    c = "j"
                Case 8217
                    c = "|"
                Case 8218
                    c = "t"
                Case 8482
                    ' Lowercase counterparts of the two-character results in the Đ table, for the
                    ' same three partner positions.
                    c = "lj"
                Case AscW("š")
                    c = "nj"
                Case AscW("ź")
                    c = "d`"
                Case 8250
                    c = "}"
                Case 136
                    c = "{"
                Case Else
                    c = ChrW(GetAdequateAscii(asciiCode, AscW("Ń"), 0, 0, 0, 0, 0))
                End Select
            Case Else
                c = ChrW(GetAdequateAscii(asciiCode, -1, 0, 0, 0, 0, 0))
            End Select
            charLen = Len(c)
            Mid$(result, newP, charLen) = c
            newP = newP + charLen
        Next i

        ' Trimming at newP - 1 keeps the two-character outputs whole, because newP already counted
        ' both characters of each.
        result = Left$(result, newP - 1)
        CYRUTF8ToYUSCIILAT = result
    End Function
End Module
