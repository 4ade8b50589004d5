' Converts a string from one single-character letter form into several target forms, one private
' function per target, all taking the optional ConvDj switch. Four functions scan for D, L, N, d,
' l or n followed by @, `, J or j, and emit one replacement unit for a recognized pair while
' skipping the pair's second source character. Each function fills a space-filled buffer through
' the Mid statement and a write cursor j, then trims the unused tail. The four functions that end
' in UTF8 or U also read the module state m_MapIndex, m_DestCol and map at call time to add a
' second character to non-pair output.
Partial Module modCode2Code
''' <summary>
''' Pairs become single ASCII letters and every other character is copied unchanged, so each pass
''' writes exactly one character and the result is never longer than Source. Examples: "Lj" gives
''' "Q", "nj" gives "w", "D@" and "D`" give "X", and "d`" gives "x".
''' </summary>
Private Function YUSCIILATToYUSCIICYR(ByVal Source As String, Optional ConvDj As Boolean = False) As String

    Dim limit As Long
    Dim I As Long
    Dim Res As String
    dim tmp as String
    dim ascCur as Long
    Dim ascNext As Long
    Dim cnt As Long
    Dim j As Long

    limit = Len(Source)
    ' j is the 1-based write position in Res, so j - 1 is always the count of characters already
    ' written.
    j = 1
    ' limit spaces are enough because each source character produces at most one output character
    ' here, and the Mid statement below can only overwrite, never extend, Res.
    Res = Space(limit)
    For I = 1 To limit
        tmp = ""
        ascCur = AscW(Mid(Source, I, 1))
        Select Case ascCur
            Case 68, 76, 78, 100, 108, 110 'D, d, L, l, N, n
                ' At the last character ascNext is set to 0, which matches no pair case, so a
                ' trailing D, L, N, d, l or n is copied as it is.
                If I < limit Then
                    ascNext = AscW(Mid(Source, I + 1, 1))
                Else
                    ascNext = 0
                End If
                Select Case ascNext
                    ' Only D joins with @; for the other five letters the @ is left for the next
                    ' pass and copied on its own.
                    Case 64 'Enclitic @
                        Select Case ascCur
                            Case 68 'D
                                tmp = "X"
                                I = I + 1
                            Case Else
                                tmp = ChrW(ascCur)
                        End Select
                    ' With uppercase J, L and N always join, and D joins only when ConvDj is set.
                    ' Lowercase d, l and n never join with J, so for example "lJ" gives "l" and
                    ' then "J" on the next pass.
                    Case 74 'J
                        Select Case ascCur
                            Case 68 'DJ
                                If ConvDj Then
                                    tmp = "\"
                                    I = I + 1
                                Else
                                    tmp = "D"
                                End If
                            Case 76 'LJ
                                tmp = "Q"
                                I = I + 1
                            Case 78 'NJ
                                tmp = "W"
                                I = I + 1
                            Case 100 'dJ
                                tmp = "d"
                            Case 108 'lJ
                                tmp = "l"
                            Case 110 'nJ
                                tmp = "n"
                        End Select
                    ' A backtick joins with D and with d, and both consume it; after L, N, l or n
                    ' it is copied on the next pass.
                    Case 96 'Enclitic `
                        Select Case ascCur
                            Case 68 'D`
                                tmp = "X"
                                I = I + 1
                            Case 100 'd`
                                tmp = "x"
                                I = I + 1
                            Case Else
                                tmp = ChrW(ascCur)
                        End Select
                    ' Lowercase j joins with all six letters, but D and d need ConvDj. For
                    ' example, "dj" gives "|" with ConvDj and "d" then "j" without it.
                    Case 106 'Enclitic j
                        Select Case ascCur
                            Case 68 'Dj
                                If ConvDj Then
                                    tmp = "\"
                                    I = I + 1
                                Else
                                    tmp = "D"
                                End If
                            Case 76 'Lj
                                tmp = "Q"
                                I = I + 1
                            Case 78 'Nj
                                tmp = "W"
                                I = I + 1
                            Case 100 'dj
                                If ConvDj Then
                                    tmp = "|"
                                    I = I + 1
                                Else
                                    tmp = "d"
                                End If
                            Case 108 'lj
                                tmp = "q"
                                I = I + 1
                            Case 110 'nj
                                tmp = "w"
                                I = I + 1
                            Case Else
                                tmp = ChrW(ascCur)
                        End Select
                    Case Else
                        tmp = ChrW(ascCur)
                End Select
            Case Else
                tmp = ChrW(ascCur)
        End Select
        ' cnt is always 1 in this function, but using Len keeps the cursor correct if a
        ' replacement ever grows longer.
        cnt = Len(tmp)
        Mid(Res, j, cnt) = tmp
        j = j + cnt
    Next I
    ' Left drops the trailing spaces that pairs left unused. For example, "Lj" (limit 2) ends with
    ' j = 2, so Res becomes "Q". An empty Source skips the loop and returns Left(Res, 0).
    Res = Left(Res, j - 1)
    YUSCIILATToYUSCIICYR = Res

End Function

''' <summary>
''' This is an identity conversion: Source is returned as it is, whatever ConvDj says.
''' </summary>
Private Function YUSCIILATToYUSCIILAT(ByVal Source As String, Optional ConvDj As Boolean = False) As String
    YUSCIILATToYUSCIILAT = Source
End Function

''' <summary>
''' It uses the same pair detection and skipping as YUSCIILATToYUSCIICYR, but pairs emit ChrW code
''' values, and every non-pair character goes through GetAdequateAscii with the fixed arguments -1,
''' 0, 0, 0, 0, 0.
''' </summary>
Private Function YUSCIILATToCYROFFICE(ByVal Source As String, Optional ConvDj As Boolean = False) As String

    Dim limit As Long
    Dim I As Long
    Dim Res As String
    Dim tmp As String
    dim ascCur as long
    Dim ascNext As Long
    Dim j As Long

    limit = Len(Source)
    ' Each pass writes one character, so limit spaces always suffice.
    Res = Space(limit)
    j = 1
    For I = 1 To limit
        tmp = ""
        ascCur = AscW(Mid(Source, I, 1))
        Select Case ascCur
            Case 68, 76, 78, 100, 108, 110 'D, d, L, l, N, n
                If I < limit Then
                    ascNext = AscW(Mid(Source, I + 1, 1))
                Else
                    ascNext = 0
                End If
                Select Case ascNext
                    Case 64 'Enclitic @
                        Select Case ascCur
                            Case 68 'D
                                tmp = ChrW(1039)
                                I = I + 1
                            Case Else
                                ' L, N, d, l and n before @ are converted alone, and the @ gets
                                ' its own pass next.
                                tmp = ChrW(GetAdequateAscii(ascCur, -1, 0, 0, 0, 0, 0))
                        End Select
                    Case 74 'J
                        Select Case ascCur
                            Case 68 'DJ
                                If ConvDj Then
                                    tmp = ChrW(1026)
                                    I = I + 1
                                Else
                                    ' Without ConvDj, the D becomes its Cyrillic letter and the
                                    ' following j/J is copied on the next pass.
                                    tmp = ChrW(1044)
                                End If
                            Case 76 'LJ
                                tmp = ChrW(1033)
                                I = I + 1
                            Case 78 'NJ
                                tmp = ChrW(1034)
                                I = I + 1
                            ' dJ, lJ and nJ emit the code for the lone letter without advancing I,
                            ' so the J is converted separately on the next pass.
                            Case 100 'dJ
                                tmp = ChrW(1076)
                            Case 108 'lJ
                                tmp = ChrW(1083)
                            Case 110 'nJ
                                tmp = ChrW(1085)
                        End Select
                    Case 96 'Enclitic `
                        Select Case ascCur
                            Case 68 'D`
                                tmp = ChrW(1039)
                                I = I + 1
                            ' Unlike the other lowercase letters, d joins with a backtick and
                            ' consumes it.
                            Case 100 'd`
                                tmp = ChrW(1119)
                                I = I + 1
                            Case Else
                                tmp = ChrW(GetAdequateAscii(ascCur, -1, 0, 0, 0, 0, 0))
                        End Select
                    Case 106 'Enclitic j
                        Select Case ascCur
                            Case 68 'Dj
                                If ConvDj Then
                                    tmp = ChrW(1026)
                                    I = I + 1
                                Else
                                    tmp = ChrW(1044)
                                End If
                            Case 76 'Lj
                                tmp = ChrW(1033)
                                I = I + 1
                            Case 78 'Nj
                                tmp = ChrW(1034)
                                I = I + 1
                            ' With ConvDj, dj becomes one unit and the j is consumed; otherwise d
                            ' gets the same code as in the dJ case and j follows on its own.
                            Case 100 'dj
                                If ConvDj Then
                                    tmp = ChrW(1106)
                                    I = I + 1
                                Else
                                    tmp = ChrW(1076)
                                End If
                            Case 108 'lj
                                tmp = ChrW(1113)
                                I = I + 1
                            Case 110 'nj
                                tmp = ChrW(1114)
                                I = I + 1
                            Case Else
                                tmp = ChrW(GetAdequateAscii(ascCur, -1, 0, 0, 0, 0, 0))
                        End Select
                    Case Else
                        tmp = ChrW(GetAdequateAscii(ascCur, -1, 0, 0, 0, 0, 0))
                End Select
            Case Else
                tmp = ChrW(GetAdequateAscii(ascCur, -1, 0, 0, 0, 0, 0))
        End Select
        ' tmp is always a single ChrW here, so exactly one character is written and j advances by
        ' 1 per pass, even when two source characters were consumed.
        Mid(Res, j, 1) = tmp
        j = j + 1
    Next I
    Res = Left(Res, j - 1)
    YUSCIILATToCYROFFICE = Res

End Function


''' <summary>
''' Pairs emit fixed two-character string literals. Other characters emit the GetAdequateAscii
''' result, optionally preceded by a character taken from map at the third index 2, so every pass
''' writes one or two characters.
''' </summary>
Private Function YUSCIILATToCYRUTF8(ByVal Source As String, Optional ConvDj As Boolean = False) As String

    Dim limit As Long
    Dim I As Long
    Dim Res As String
    Dim tmp As String

    Dim j As Long
    dim ascCur as Long
    Dim ascNext as Long
    Dim l as Long

    limit = Len(Source)

    ' Each pass writes at most two characters and each source character starts at most one pass,
    ' so limit * 2 spaces always hold the output.
    Res = Space(limit * 2)
    j = 1
    For I = 1 To limit
        tmp = ""
        ascCur = AscW(Mid(Source, I, 1))
        Select Case ascCur
            Case 68, 76, 78, 100, 108, 110 'D, d, L, l, N, n
                If I < limit Then
                    ascNext = AscW(Mid(Source, I + 1, 1))
                Else
                    ascNext = 0
                End If
                Select Case ascNext
                    Case 64 'Enclitic @
                        Select Case ascCur
                            Case 68 'D
                                ' For the pair literals, l is set to 2 by hand instead of
                                ' measured, so changing a literal to a different length also
                                ' requires changing l.
                                tmp = "ĐŹ"
                                I = I + 1
                                l = 2
                            Case Else
                                tmp = ChrW(GetAdequateAscii(ascCur, -1, 0, 0, 0, 0, 0))
                                ' The prefix is added only when m_MapIndex is nonzero and the map
                                ' entry is not negative. Otherwise tmp stays one character, which
                                ' is why l is measured with Len here.
                                If m_MapIndex <> 0 AndAlso map(m_MapIndex, m_DestCol, 2) >= 0 Then
                                    tmp = ChrW(map(m_MapIndex, m_DestCol, 2)) & tmp
                                End If
                                l = Len(tmp)
                        End Select
                    Case 74 'J
                        Select Case ascCur
                            Case 68 'DJ
                                If ConvDj Then
                                    tmp = "Đ‚"
                                    I = I + 1
                                    l = 2
                                Else
                                    tmp = "Đ" & ChrW(8221)
                                    l = 2
                                End If
                            Case 76 'LJ
                                tmp = "Đ‰"
                                I = I + 1
                                l = 2
                            Case 78 'NJ
                                tmp = "ĐŠ"
                                I = I + 1
                                l = 2
                            ' dJ, lJ and nJ emit the two-character unit for the lone letter, and
                            ' the J is handled on the next pass.
                            Case 100 'dJ
                                tmp = "Đ´"
                                l = 2
                            Case 108 'lJ
                                tmp = "Đ»"
                                l = 2
                            Case 110 'nJ
                                tmp = "Đ˝"
                                l = 2
                        End Select
                    Case 96 'Enclitic `
                        Select Case ascCur
                            Case 68 'D`
                                tmp = "ĐŹ"
                                I = I + 1
                                l = 2
                            Case 100 'd`
                                tmp = "Ńź"
                                I = I + 1
                                l = 2
                            Case else
                                tmp = ChrW(GetAdequateAscii(ascCur, -1, 0, 0, 0, 0, 0))
                                If m_MapIndex <> 0 AndAlso map(m_MapIndex, m_DestCol, 2) >= 0 Then
                                    tmp = ChrW(map(m_MapIndex, m_DestCol, 2)) & tmp
                                End If
                                l = Len(tmp)
                        End Select
                    Case 106 'Enclitic j
                        Select Case ascCur
                            Case 68 'Dj
                                If ConvDj Then
                                    tmp = "Đ‚"
                                    I = I + 1
                                    l = 2
                                Else
                                    tmp = "Đ" & ChrW(8221)
                                    l = 2
                                End If
                            Case 76 'Lj
                                tmp = "Đ‰"
                                I = I + 1
                                l = 2
                            Case 78 'Nj
                                tmp = "ĐŠ"
                                I = I + 1
                                l = 2
                            ' With ConvDj, dj is consumed as one unit; otherwise d emits the same
                            ' literal as in the dJ case.
                            Case 100 'dj
                                If ConvDj Then
                                    tmp = "Ń’"
                                    I = I + 1
                                    l = 2
                                Else
                                    tmp = "Đ´"
                                    l = 2
                                End If
                            Case 108 'lj
                                tmp = "Ń™"
                                I = I + 1
                                l = 2
                            Case 110 'nj
                                tmp = "Ńš"
                                I = I + 1
                                l = 2
                            Case Else
                                tmp = ChrW(GetAdequateAscii(ascCur, -1, 0, 0, 0, 0, 0))
                                If m_MapIndex <> 0 AndAlso map(m_MapIndex, m_DestCol, 2) >= 0 Then
                                    tmp = ChrW(map(m_MapIndex, m_DestCol, 2)) & tmp
                                End If
                                l = Len(tmp)
                        End Select
                    Case else
                        tmp = ChrW(GetAdequateAscii(ascCur, -1, 0, 0, 0, 0, 0))
                        If m_MapIndex <> 0 AndAlso map(m_MapIndex, m_DestCol, 2) >= 0 Then
                            tmp = ChrW(map(m_MapIndex, m_DestCol, 2)) & tmp
                        End If
                        l = Len(tmp)
                End Select
            Case Else
                tmp = ChrW(GetAdequateAscii(ascCur, -1, 0, 0, 0, 0, 0))
                If m_MapIndex <> 0 AndAlso map(m_MapIndex, m_DestCol, 2) >= 0 Then
                    tmp = ChrW(map(m_MapIndex, m_DestCol, 2)) & tmp
                End If
                l = Len(tmp)
        End Select
        ' l characters are written at j, so the cursor always lands just after the last written
        ' character.
        Mid(Res, j, l) = tmp
        j = j + l
    Next I

    ' Pairs and single-character results leave part of the limit * 2 buffer unused, and Left
    ' removes it.
    Res = Left(Res, j - 1)

    YUSCIILATToCYRUTF8 = Res

End Function

''' <summary>
''' There is no pair detection: each source character is converted independently through
''' GetAdequateAscii and then gets the same optional prefix rule as YUSCIILATToCYRUTF8.
''' </summary>
Private Function YUSCIILATToLATUTF8(ByVal Source As String, Optional ConvDj As Boolean = False) As String

    Dim limit As Long
    Dim I As Long
    Dim Res As String
    Dim tmp As String
    Dim j As Long
    dim l as Long

    limit = Len(Source)

    ' With at most two characters per source character, limit * 2 spaces are enough.
    Res = Space(limit * 2)
    j = 1
    For I = 1 To limit
        tmp = ChrW(GetAdequateAscii(AscW(Mid(Source, I, 1)), -1, 0, 0, 0, 0, 0))
        ' When m_MapIndex is 0 or the entry at the third index 2 is negative, the character is
        ' written alone and l is 1.
        If m_MapIndex <> 0 AndAlso map(m_MapIndex, m_DestCol, 2) >= 0 Then
            tmp = ChrW(map(m_MapIndex, m_DestCol, 2)) & tmp
        End If
        l = Len(tmp)
        Mid(Res, j, l) = tmp
        j = j + l
    Next I

    Res = Left(Res, j - 1)

    YUSCIILATToLATUTF8 = Res

End Function

''' <summary>
''' It uses the same pair rules as YUSCIILATToCYRUTF8, but every pair emits a code character
''' followed by ChrW(4). Non-pair characters get a suffix from map at the third index 1 instead of a
''' prefix, so each pass writes one or two characters.
''' </summary>
Private Function YUSCIILATToCYRU(ByVal Source As String, Optional ConvDj As Boolean = False) As String

    Dim limit As Long
    Dim I As Long
    Dim Res As String
    Dim tmp As String
    Dim j As Long
    dim l as Long
    dim ascCur as Long
    Dim ascNext As Long

    limit = Len(Source)

    ' Output is at most two characters per source character, so the limit * 4 buffer leaves room
    ' to spare.
    Res = Space(limit * 4)
    j = 1
    For I = 1 To limit
        tmp = ""
        ascCur = AscW(Mid(Source, I, 1))
        Select Case ascCur
            Case 68, 76, 78, 100, 108, 110 'D, d, L, l, N, n
                If I < limit Then
                    ascNext = AscW(Mid(Source, I + 1, 1))
                Else
                    ascNext = 0
                End If
                Select Case ascNext
                    Case 64 'Enclitic @
                        Select Case ascCur
                            Case 68 'D
                                ' Pair units are built as two ChrW values with l fixed at 2; both
                                ' D@ and D` produce this same unit.
                                tmp = ChrW(15) & ChrW(4)
                                I = I + 1
                                l = 2
                            Case Else
                                tmp = ChrW(GetAdequateAscii(ascCur, -1, 0, 0, 0, 0, 0))
                                ' The suffix rule is not symmetric. With m_MapIndex 0, ChrW(0) is
                                ' always appended (for example, "A" gives its GetAdequateAscii
                                ' result plus ChrW(0), so l = 2). With a nonzero m_MapIndex and a
                                ' negative entry, nothing is appended and l = 1.
                                If m_MapIndex <> 0 Then
                                    If map(m_MapIndex, m_DestCol, 1) >= 0 Then
                                        tmp = tmp & ChrW(map(m_MapIndex, m_DestCol, 1))
                                    End If
                                Else
                                    tmp = tmp & ChrW(0)
                                End If
                                l = Len(tmp)
                        End Select
                    Case 74 'J
                        Select Case ascCur
                            Case 68 'DJ
                                ' ConvDj decides whether the J is consumed; both branches emit a
                                ' two-character unit, but the units differ.
                                If ConvDj Then
                                    tmp = ChrW(2) & ChrW(4)
                                    I = I + 1
                                    l = 2
                                Else
                                    tmp = ChrW(20) & ChrW(4)
                                    l = 2
                                End If
                            Case 76 'LJ
                                tmp = ChrW(9) & ChrW(4)
                                I = I + 1
                                l = 2
                            Case 78 'NJ
                                tmp = ChrW(10) & ChrW(4)
                                I = I + 1
                                l = 2
                            Case 100 'dJ
                                ' Lowercase d, l and n before uppercase J emit their lone-letter
                                ' units, and the J stays for the next pass.
                                tmp = "4" & ChrW(4)
                                l = 2
                            Case 108 'lJ
                                tmp = ";" & ChrW(4)
                                l = 2
                            Case 110 'nJ
                                tmp = "=" & ChrW(4)
                                l = 2
                        End Select
                    Case 96 'Enclitic `
                        Select Case ascCur
                            Case 68 'D`
                                tmp = ChrW(15) & ChrW(4)
                                I = I + 1
                                l = 2
                            Case 100 'd`
                                ' d` consumes the backtick, the same as D`.
                                tmp = "_" & ChrW(4)
                                I = I + 1
                                l = 2
                            Case else
                                tmp = ChrW(GetAdequateAscii(ascCur, -1, 0, 0, 0, 0, 0))
                                If m_MapIndex <> 0 Then
                                    If map(m_MapIndex, m_DestCol, 1) >= 0 Then
                                        tmp = tmp & ChrW(map(m_MapIndex, m_DestCol, 1))
                                    End If
                                Else
                                    tmp = tmp & ChrW(0)
                                End If
        
                                l = Len(tmp)
                        End Select
                    Case 106 'Enclitic j
                        Select Case ascCur
                            Case 68 'Dj
                                If ConvDj Then
                                    tmp = ChrW(2) & ChrW(4)
                                    I = I + 1
                                    l = 2
                                Else
                                    tmp = ChrW(20) & ChrW(4)
                                    l = 2
                                End If
                            Case 76 'Lj
                                tmp = ChrW(9) & ChrW(4)
                                I = I + 1
                                l = 2
                            Case 78 'Nj
                                tmp = ChrW(10) & ChrW(4)
                                I = I + 1
                                l = 2
                            Case 100 'dj
                                ' With ConvDj, dj collapses into a single unit; otherwise d emits
                                ' the same unit as in the dJ case and j is converted separately.
                                If ConvDj Then
                                    tmp = "R" & ChrW(4)
                                    I = I + 1
                                    l = 2
                                Else
                                    tmp = "4" & ChrW(4)
                                    l = 2
                                End If
                            Case 108 'lj
                                ' lj and nj always consume the j, which differs from lJ and nJ
                                ' above.
                                tmp = "Y" & ChrW(4)
                                I = I + 1
                                l = 2
                            Case 110 'nj
                                tmp = "Z" & ChrW(4)
                                I = I + 1
                                l = 2
                            Case Else
                                tmp = ChrW(GetAdequateAscii(ascCur, -1, 0, 0, 0, 0, 0))
                                If m_MapIndex <> 0 Then
                                    If map(m_MapIndex, m_DestCol, 1) >= 0 Then
                                        tmp = tmp & ChrW(map(m_MapIndex, m_DestCol, 1))
                                    End If
                                Else
                                    tmp = tmp & ChrW(0)
                                End If
                                l = Len(tmp)
                        End Select
                    Case else
                        tmp = ChrW(GetAdequateAscii(ascCur, -1, 0, 0, 0, 0, 0))
                        If m_MapIndex <> 0 Then
                            If map(m_MapIndex, m_DestCol, 1) >= 0 Then
                                tmp = tmp & ChrW(map(m_MapIndex, m_DestCol, 1))
                            End If
                        Else
                            tmp = tmp & ChrW(0)
                        End If
                        l = Len(tmp)
                End Select
            Case Else
                tmp = ChrW(GetAdequateAscii(ascCur, -1, 0, 0, 0, 0, 0))
                If m_MapIndex <> 0 Then
                    If map(m_MapIndex, m_DestCol, 1) >= 0 Then
                        tmp = tmp & ChrW(map(m_MapIndex, m_DestCol, 1))
                    End If
                Else
                    tmp = tmp & ChrW(0)
                End If
                l = Len(tmp)
        End Select
        ' Writing l characters and then moving j by l keeps the cursor equal to the count of
        ' written characters plus one.
        Mid(Res, j, l) = tmp
        j = j + l
    Next I

    ' Left trims the unused spaces from the limit * 4 buffer.
    Res = Left(Res, j - 1)

    YUSCIILATToCYRU = Res

End Function

''' <summary>
''' Each source character is converted alone through GetAdequateAscii, and then the same suffix rule
''' as YUSCIILATToCYRU applies, without any pair detection.
''' </summary>
Private Function YUSCIILATToLATU(ByVal Source As String, Optional ConvDj As Boolean = False) As String

    Dim limit As Long
    Dim I As Long
    Dim Res As String
    Dim tmp As String
    Dim j As Long
    Dim l As Long

    limit = Len(Source)

    ' Each source character yields at most two characters, so limit * 4 spaces always suffice.
    Res = Space(limit * 4)
    j = 1
    For I = 1 To limit
        tmp = ChrW(GetAdequateAscii(AscW(Mid(Source, I, 1)), -1, 0, 0, 0, 0, 0))
        ' With m_MapIndex 0, ChrW(0) is always appended. With a nonzero m_MapIndex, a character is
        ' appended only when the entry at the third index 1 is not negative.
        If m_MapIndex <> 0 Then
            If map(m_MapIndex, m_DestCol, 1) >= 0 Then
                tmp = tmp & ChrW(map(m_MapIndex, m_DestCol, 1))
            End If
        Else
            tmp = tmp & ChrW(0)
        End If
        l = Len(tmp)
        Mid(Res, j, l) = tmp
        j = j + l
    Next I

    ' j - 1 counts the characters written, so Left keeps exactly the converted output.
    Res = Left(Res, j - 1)

    YUSCIILATToLATU = Res

End Function
End Module
