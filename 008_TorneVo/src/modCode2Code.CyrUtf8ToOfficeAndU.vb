' Converts text from one letter form into another, with one Private function for each pair of
' forms. Each converter walks Source one character at a time and uses nested Select Case on AscW
' codes to spot fixed two- or three-character sequences, which it replaces with literal results.
' Any other character goes through GetAdequateAscii, whose result is passed to ChrW. When the
' module value m_MapIndex is nonzero, the shared map table at row m_MapIndex and column m_DestCol
' may add one more character to that result. Output is written in place into a buffer of spaces,
' sized in advance, using the Mid$ statement, and is cut to length at the end. Two of the
' functions return Source as it is.
Partial Module modCode2Code


    '=============================================================================================================
    '                                                     ИЗ UTF-8
    '=============================================================================================================

    Private Function CYRUTF8ToCYROFFICE$(Source$, Optional ConvDj As Boolean = False)
        ' lRet is the 1-based position of the next write in ResStr. lUni first holds the source
        ' length and is later reused to hold the length of each piece that gets written.
        Dim i&, ret$, uni&, lRet&, lUni&, lResLen&, ResStr$
        lRet = 1
        lUni = Len(Source)
        ' The buffer allows two output characters for each source character. Every branch below
        ' writes at most that many, so the bound holds. The Mid$ statement never lengthens its
        ' target, so a piece that did not fit would be cut off rather than grow the buffer.
        lResLen = 2 * lUni
        ResStr = Space$(CInt(lResLen))
        ' The For end value is evaluated once, on entry to the loop. Reusing lUni at the write
        ' step therefore does not change how many times the loop runs. It is also why the pair
        ' checks test Len(Source) and not lUni.
        For i = 1 To lUni
            uni = AscW(Mid$(Source, i, 1))
            ' Codes &H110 and &H143 start a two-character pair, and the second character picks the
            ' output letter. Every other code is converted on its own.
            Select Case uni
                Case &H110
                    ' Changing the For variable here skips the second character of the pair, and
                    ' Next resumes after it. A lead character at the end of Source is read again
                    ' and converted on its own.
                    If i < Len(Source) Then i = i + 1
                    uni = AscW(Mid$(Source, i, 1))
                    Select Case uni
                        Case &H98: ret = "И"
                        Case &H2019: ret = "В"
                        Case &H201A: ret = "Ђ"
                        Case &H2030: ret = "Љ"
                        Case &H160: ret = "Њ"
                        Case &H179: ret = "Џ"
                        Case &H203A: ret = "Л"
                        Case &H88: ret = "Ј"
                        ' For a second character not in the table, only that character goes to
                        ' GetAdequateAscii, with -1. The lead code is dropped, whereas
                        ' CYRUTF8ToLATUTF8 passes it on.
                        Case Else: ret = ChrW(GetAdequateAscii(uni, -1, 0, 0, 0, 0, 0))
                    End Select

                ' Same scheme as &H110, with its own table of eight fixed results.
                Case &H143
                    If i < Len(Source) Then i = i + 1
                    uni = AscW(Mid$(Source, i, 1))
                    Select Case uni
                        Case &H98: ret = "ј"
                        Case &H2019: ret = "ђ"
                        Case &H201A: ret = "т"
                        Case &H2122: ret = "љ"
                        Case &H161: ret = "њ"
                        Case &H17A: ret = "џ"
                        Case &H203A: ret = "ћ"
                        Case &H88: ret = "ш"
                        Case Else: ret = ChrW(GetAdequateAscii(uni, -1, 0, 0, 0, 0, 0))
                    End Select


                Case Else
                    ret = ChrW(GetAdequateAscii(uni, -1, 0, 0, 0, 0, 0))
            End Select

            ' Every piece written here is one character long. lRet therefore moves on by one for
            ' each lone character and by one for each consumed pair.
            lUni = Len(ret)
            Mid$(ResStr, lRet, lUni) = ret
            lRet = lRet + lUni
        Next i
        ' lRet points one past the last character written. For an empty Source the loop never
        ' runs, lRet stays 1, and Left$ with length 0 gives an empty string.
        ResStr = Left$(ResStr, lRet - 1)
        CYRUTF8ToCYROFFICE = ResStr
    End Function

    '------------------------------------------------------------------------------
    '            ИЗ UTF-8
    '------------------------------------------------------------------------------
    Private Function CYRUTF8ToCYRUTF8$(Source$, Optional ConvDj As Boolean = False)
        ' Source is returned unchanged.
        CYRUTF8ToCYRUTF8 = Source
    End Function

    ''' <summary>
    ''' Same pair scanning as CYRUTF8ToCYROFFICE, but fixed pairs become groups of letters.
    ''' Everything else goes to GetAdequateAscii, and may then get a prefix character from map entry
    ''' index 2.
    ''' </summary>
    Private Function CYRUTF8ToLATUTF8$(Source$, Optional ConvDj As Boolean = False)
        Dim i&, ret$, uni&, lRet&, lUni&, lResLen&, ResStr$
        lUni = Len(Source)
        lResLen = 2 * lUni
        ResStr = Space$(CInt(lResLen))
        lRet = 1
        For i = 1 To lUni
            uni = AscW(Mid$(Source, i, 1))
            Select Case uni
                Case &H110
                    If i < Len(Source) Then i = i + 1
                    uni = AscW(Mid$(Source, i, 1))
                    Select Case uni
                        ' A fixed pair writes several characters. For example, &H110 followed by
                        ' &H160 gives "NJ": two characters for two source characters, which stays
                        ' within the buffer.
                        Case &H160: ret = "NJ"
                        Case &H179: ret = "DĹ˝"
                        Case &H2030: ret = "LJ"   'SB4 переводится в LJ (очень ошибочно)
                        Case Else:
                            ' For a second character not in the table, the lead code &H110 is
                            ' passed as the second argument to GetAdequateAscii, not -1.
                            ret = ChrW(GetAdequateAscii(uni, &H110, 0, 0, 0, 0, 0))
                            ' If m_MapIndex is nonzero and the entry at (m_MapIndex, m_DestCol, 2)
                            ' is zero or more, that character goes in front of the converted one;
                            ' a negative entry adds nothing. The lookup uses m_MapIndex and
                            ' m_DestCol as they stand right after GetAdequateAscii returns.
                            If m_MapIndex Then
                                If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                                    ret = ChrW(map(m_MapIndex, m_DestCol, 2)) & ret
                                End If
                            End If
                    End Select

                Case &H143
                    If i < Len(Source) Then i = i + 1
                    uni = AscW(Mid$(Source, i, 1))
                    Select Case uni
                        Case &H161: ret = "nj"
                        Case &H17A: ret = "dĹľ"
                        Case &H2122: ret = "lj"   'SB4 переводится в lj (очень ошибочно)
                        Case Else:
                            ' Same handling as the &H110 branch, but the lead code &H143 is what
                            ' is passed on.
                            ret = ChrW(GetAdequateAscii(uni, &H143, 0, 0, 0, 0, 0))
                            If m_MapIndex Then
                                If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                                    ret = ChrW(map(m_MapIndex, m_DestCol, 2)) & ret
                                End If
                            End If
                    End Select


                Case Else
                    ' A lone character may gain a prefix from map, giving two output characters
                    ' for one input. That is the most the buffer allows per character.
                    ret = ChrW(GetAdequateAscii(uni, -1, 0, 0, 0, 0, 0))
                    If m_MapIndex Then
                        If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                            ret = ChrW(map(m_MapIndex, m_DestCol, 2)) & ret
                        End If
                    End If

            End Select

            ' The piece is one to three characters long. It is copied at lRet, and lRet moves past
            ' it.
            lUni = Len(ret)
            Mid$(ResStr, lRet, lUni) = ret
            lRet = lRet + lUni
        Next i

        ResStr = Left$(ResStr, lRet - 1)
        CYRUTF8ToLATUTF8 = ResStr
    End Function

    Private Function CYRUTF8ToCYRU$(Source$, Optional ConvDj As Boolean = False)
        CYRUTF8ToCYRU = Source
    End Function

    ''' <summary>
    ''' Writes every output letter as a two-character unit: the letter followed by a companion
    ''' character. The companion is vbNullChar unless a fixed value or the map table gives another.
    ''' A fixed pair writes two such units.
    ''' </summary>
    Private Function CYRUTF8ToLATU$(Source$, Optional ConvDj As Boolean = False)
        Dim i&, ret$, uni&, lRet&, lUni&, lResLen&, ResStr$
        lUni = Len(Source)
        lResLen = 2 * lUni
        ResStr = Space$(CInt(lResLen))
        lRet = 1
        For i = 1 To lUni
            uni = AscW(Mid$(Source, i, 1))
            Select Case uni
                Case &H110
                    If i < Len(Source) Then i = i + 1
                    uni = AscW(Mid$(Source, i, 1))
                    Select Case uni
                        Case &H160: ret = "N" & vbNullChar & "J" & vbNullChar
                        ' For this pair the second unit carries ChrW(1) as its companion instead
                        ' of vbNullChar.
                        Case &H179: ret = "D" & vbNullChar & "}" & ChrW(1)
                        Case &H2030: ret = "L" & vbNullChar & "J" & vbNullChar   'SB4
                        Case Else:
                            ret = ChrW(GetAdequateAscii(uni, &H110, 0, 0, 0, 0, 0))
                            ' The companion comes from map entry index 1 and is placed after the
                            ' letter, not before it. When that entry is negative, or m_MapIndex is
                            ' zero, vbNullChar is used, so each unit stays exactly two characters
                            ' long.
                            If m_MapIndex Then
                                If map(m_MapIndex, m_DestCol, 1) >= 0 Then
                                    ret = ret & ChrW(map(m_MapIndex, m_DestCol, 1))
                                Else
                                    ret = ret & vbNullChar
                                End If
                            Else
                                ret = ret & vbNullChar
                            End If
                    End Select

                Case &H143
                    If i < Len(Source) Then i = i + 1
                    uni = AscW(Mid$(Source, i, 1))
                    Select Case uni
                        Case &H161: ret = "n" & vbNullChar & "j" & vbNullChar
                        ' Lowercase counterpart of the &H179 pair, which also ends with ChrW(1).
                        Case &H17A: ret = "d" & vbNullChar & "~" & ChrW(1)
                        Case &H2122: ret = "l" & vbNullChar & "j" & vbNullChar   'SB4 переводится в lj (очень ошибочно)
                        Case Else:
                            ret = ChrW(GetAdequateAscii(uni, &H143, 0, 0, 0, 0, 0))
                            If m_MapIndex Then
                                If map(m_MapIndex, m_DestCol, 1) >= 0 Then
                                    ret = ret & ChrW(map(m_MapIndex, m_DestCol, 1))
                                Else
                                    ret = ret & vbNullChar
                                End If
                            Else
                                ret = ret & vbNullChar
                            End If
                    End Select


                Case Else
                    ' Lone characters follow the same rule: one converted character plus one
                    ' companion.
                    ret = ChrW(GetAdequateAscii(uni, -1, 0, 0, 0, 0, 0))
                    If m_MapIndex Then
                        If map(m_MapIndex, m_DestCol, 1) >= 0 Then
                            ret = ret & ChrW(map(m_MapIndex, m_DestCol, 1))
                        Else
                            ret = ret & vbNullChar
                        End If
                    Else
                        ret = ret & vbNullChar
                    End If
            End Select

            ' A piece is two characters for one source character, or four for a consumed pair. So
            ' the output never exceeds twice the source length.
            lUni = Len(ret)
            Mid$(ResStr, lRet, lUni) = ret
            lRet = lRet + lUni
        Next i

        ResStr = Left$(ResStr, lRet - 1)
        CYRUTF8ToLATU = ResStr
    End Function

    ''' <summary>
    ''' Looks for Latin sequences and turns each recognized one into a single character. The
    ''' sequences are: a 196 or 313 lead followed by any character; d or D followed by 313 and a
    ''' third code; and l, L, n or N followed by j (or J for the capitals). Anything unmatched falls
    ''' back to GetAdequateAscii with an optional prefix from map, and all branches meet at
    ''' GoodLetter.
    ''' </summary>
    Private Function LATUTF8ToCYR1251$(Source$, Optional ConvDj As Boolean = False)
        Dim i&, ret$, uni&, lRet&, lUni&, lResLen&, ResStr$

        Dim u2&, llen&
        llen = Len(Source)
        lResLen = 2 * llen
        ResStr = Space$(CInt(lResLen))
        lRet = 1
        For i = 1 To llen
            uni = AscW(Mid$(Source, i, 1))
            Select Case uni
                ' Here the second character is passed as the first argument and the lead code as
                ' the second, the reverse order from the earlier functions.
                Case 196, 313
                    If (i < llen) Then
                        u2 = AscW(Mid$(Source, i + 1, 1))
                        ret = ChrW(GetAdequateAscii(u2, uni, 0, 0, 0, 0, 0))
                        ' The second character is consumed only when m_MapIndex is nonzero.
                        ' Otherwise the loop reaches it on the next pass and converts it again on
                        ' its own.
                        If m_MapIndex Then
                            i = i + 1
                            If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                                ret = ChrW(map(m_MapIndex, m_DestCol, 2)) & ret
                            End If
                        End If
                        GoTo GoodLetter
                    Else
                        ' A 196 or 313 as the final character has nothing to pair with, so it is
                        ' converted alone with -1.
                        ret = ChrW(GetAdequateAscii(uni, -1, 0, 0, 0, 0, 0))
                        If m_MapIndex Then
                            If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                                ret = ChrW(map(m_MapIndex, m_DestCol, 2)) & ret
                            End If
                        End If
                        GoTo GoodLetter
                    End If

                Case 100  'd
                    ' i + 1 < llen ensures that both lookahead positions, i+1 and i+2, exist. For
                    ' example, with llen 5 a "d" at i=3 reads positions 4 and 5, but a "d" at i=4
                    ' fails the test and is converted alone.
                    If (i + 1 < llen) Then
                        u2 = AscW(Mid$(Source, i + 1, 1))
                        If u2 = 313 Then
                            u2 = AscW(Mid$(Source, i + 2, 1))
                            If u2 = 318 Then
                                ret = "ź"
                                ' Three source characters give one output character: i moves on by
                                ' two here, and Next adds the third.
                                i = i + 2
                                GoTo GoodLetter
                            Else
                                ' If d is followed by 313 but not 318, the d is converted alone.
                                ' The 313 is then handled on the next pass by the 196/313 case,
                                ' together with whatever follows it.
                                ret = ChrW(GetAdequateAscii(uni, -1, 0, 0, 0, 0, 0))
                                If m_MapIndex Then
                                    If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                                        ret = ChrW(map(m_MapIndex, m_DestCol, 2)) & ret
                                    End If
                                End If
                                GoTo GoodLetter
                            End If
                        Else
                            ret = ChrW(GetAdequateAscii(uni, -1, 0, 0, 0, 0, 0))
                            If m_MapIndex Then
                                If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                                    ret = ChrW(map(m_MapIndex, m_DestCol, 2)) & ret
                                End If
                            End If
                            GoTo GoodLetter
                        End If
                    Else
                        ret = ChrW(GetAdequateAscii(uni, -1, 0, 0, 0, 0, 0))
                        If m_MapIndex Then
                            If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                                ret = ChrW(map(m_MapIndex, m_DestCol, 2)) & ret
                            End If
                        End If
                        GoTo GoodLetter
                    End If

                Case 68  'D
                    If (i + 1 < llen) Then
                        u2 = AscW(Mid$(Source, i + 1, 1))
                        If u2 = 313 Then
                            u2 = AscW(Mid$(Source, i + 2, 1))
                            ' The capital form accepts 318 or 733 as its third code; the lowercase
                            ' form accepts only 318.
                            If u2 = 318 Or u2 = 733 Then
                                ret = "Ź"
                                i = i + 2
                                GoTo GoodLetter
                            Else
                                ret = ChrW(GetAdequateAscii(uni, -1, 0, 0, 0, 0, 0))
                                If m_MapIndex Then
                                    If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                                        ret = ChrW(map(m_MapIndex, m_DestCol, 2)) & ret
                                    End If
                                End If
                                GoTo GoodLetter
                            End If
                        Else
                            ret = ChrW(GetAdequateAscii(uni, -1, 0, 0, 0, 0, 0))
                            If m_MapIndex Then
                                If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                                    ret = ChrW(map(m_MapIndex, m_DestCol, 2)) & ret
                                End If
                            End If
                            GoTo GoodLetter
                        End If
                    Else
                        ret = ChrW(GetAdequateAscii(uni, -1, 0, 0, 0, 0, 0))
                        If m_MapIndex Then
                            If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                                ret = ChrW(map(m_MapIndex, m_DestCol, 2)) & ret
                            End If
                        End If
                        GoTo GoodLetter
                    End If

                Case 108 'l
                    ' Only one character of lookahead is needed, so i < llen is enough.
                    If (i < llen) Then
                        u2 = AscW(Mid$(Source, i + 1, 1))
                        ' Lowercase l pairs only with lowercase j (106). L and N also accept J
                        ' (74), so "Lj" and "LJ" both give "Š".
                        If u2 = 106 Then
                            ret = "š"
                            i = i + 1
                            GoTo GoodLetter
                        Else
                            ret = ChrW(GetAdequateAscii(uni, -1, 0, 0, 0, 0, 0))
                            If m_MapIndex Then
                                If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                                    ret = ChrW(map(m_MapIndex, m_DestCol, 2)) & ret
                                End If
                            End If
                            GoTo GoodLetter
                        End If
                    Else
                        ret = ChrW(GetAdequateAscii(uni, -1, 0, 0, 0, 0, 0))
                        If m_MapIndex Then
                            If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                                ret = ChrW(map(m_MapIndex, m_DestCol, 2)) & ret
                            End If
                        End If
                        GoTo GoodLetter
                    End If

                Case 76 'L
                    If (i < llen) Then
                        u2 = AscW(Mid$(Source, i + 1, 1))
                        If u2 = 106 Or u2 = 74 Then
                            ret = "Š"
                            i = i + 1
                            GoTo GoodLetter
                        Else
                            ret = ChrW(GetAdequateAscii(uni, -1, 0, 0, 0, 0, 0))
                            If m_MapIndex Then
                                If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                                    ret = ChrW(map(m_MapIndex, m_DestCol, 2)) & ret
                                End If
                            End If
                            GoTo GoodLetter
                        End If
                    Else
                        ret = ChrW(GetAdequateAscii(uni, -1, 0, 0, 0, 0, 0))
                        If m_MapIndex Then
                            If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                                ret = ChrW(map(m_MapIndex, m_DestCol, 2)) & ret
                            End If
                        End If
                        GoTo GoodLetter
                    End If

                ' Same handling as l, giving "ś" for "nj".
                Case 110 'n
                    If (i < llen) Then
                        u2 = AscW(Mid$(Source, i + 1, 1))
                        If u2 = 106 Then
                            ret = "ś"
                            i = i + 1
                            GoTo GoodLetter
                        Else
                            ret = ChrW(GetAdequateAscii(uni, -1, 0, 0, 0, 0, 0))
                            If m_MapIndex Then
                                If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                                    ret = ChrW(map(m_MapIndex, m_DestCol, 2)) & ret
                                End If
                            End If
                            GoTo GoodLetter
                        End If
                    Else
                        ret = ChrW(GetAdequateAscii(uni, -1, 0, 0, 0, 0, 0))
                        If m_MapIndex Then
                            If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                                ret = ChrW(map(m_MapIndex, m_DestCol, 2)) & ret
                            End If
                        End If
                        GoTo GoodLetter
                    End If

                ' Same handling as L: "Nj" and "NJ" both give "Ś".
                Case 78 'N
                    If (i < llen) Then
                        u2 = AscW(Mid$(Source, i + 1, 1))
                        If u2 = 106 Or u2 = 74 Then
                            ret = "Ś"
                            i = i + 1
                            GoTo GoodLetter
                        Else
                            ret = ChrW(GetAdequateAscii(uni, -1, 0, 0, 0, 0, 0))
                            If m_MapIndex Then
                                If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                                    ret = ChrW(map(m_MapIndex, m_DestCol, 2)) & ret
                                End If
                            End If
                            GoTo GoodLetter
                        End If
                    Else
                        ret = ChrW(GetAdequateAscii(uni, -1, 0, 0, 0, 0, 0))
                        If m_MapIndex Then
                            If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                                ret = ChrW(map(m_MapIndex, m_DestCol, 2)) & ret
                            End If
                        End If
                        GoTo GoodLetter
                    End If

                Case Else
                    ' Fallback for all other characters: GetAdequateAscii with -1, plus the
                    ' optional prefix from map.
                    ret = ChrW(GetAdequateAscii(uni, -1, 0, 0, 0, 0, 0))
                    If m_MapIndex Then
                        If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                            ret = ChrW(map(m_MapIndex, m_DestCol, 2)) & ret
                        End If
                    End If
            End Select

' Every branch jumps here or falls through to here, so the write step runs once per output piece.
GoodLetter:
            lUni = Len(ret)
            Mid$(ResStr, lRet, lUni) = ret
            lRet = lRet + lUni
        Next i
        ' Cuts off the unused spaces from the buffer, using the final write position.
        ResStr = Left$(ResStr, lRet - 1)
        LATUTF8ToCYR1251 = ResStr
    End Function


End Module
