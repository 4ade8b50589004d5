' Converts text between encodings one source character at a time, each function building its
' output in a space-filled buffer sized from the input length, writing with the Mid statement and
' trimming the unused tail at the end. Most characters go through GetAdequateAscii. Some functions
' also add a companion character from the map or mapDC tables, chosen by the shared fields
' m_MapIndex, m_blnDC and m_DestCol. The UTF8 variants prepend slot 2 of the table entry, and the
' U variants append slot 1. Six digraph letters are expanded or contracted by fixed Select Case
' tables, and YUSCIILATToCYR1251 reads one character ahead to merge letter pairs.
Partial Module modCode2Code

    ''' <summary>
    ''' Sends each character through GetAdequateAscii with 2 as the third argument, then may prefix
    ''' a character from the selected table, so each source character yields one or two output
    ''' characters.
    ''' </summary>
    Private Function CYR1251ToCYRUTF8(ByVal Source As String, Optional ByVal ConvDj As Boolean = False) As String

        Dim tmp As String
        Dim l As Long
        Dim buf As String
        Dim DestL As Long
        Dim Itms As Long

        Itms = Len(Source)
        ' Two characters per source character is the most this loop can write, since buf is one
        ' converted character plus at most one prefix.
        tmp = Space(2 * Itms)

        DestL = 1

        For l = 1 To Itms

            buf = ChrW(GetAdequateAscii(AscW(Mid(Source, l, 1)), -1, 2, 0, 0, 0, 0))

            ' Only a nonzero m_MapIndex selects a table row, and m_blnDC picks mapDC over map. A
            ' negative slot value means no prefix.
            If m_MapIndex Then

                If m_blnDC Then
                    If mapDC(m_MapIndex, m_DestCol, 2) >= 0 Then
                        buf = ChrW(mapDC(m_MapIndex, m_DestCol, 2)) & buf
                    End If

                Else
                    If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                        buf = ChrW(map(m_MapIndex, m_DestCol, 2)) & buf
                    End If
                End If

            End If

            ' DestL is the next free position in tmp. Because the Mid statement never changes a
            ' string's length, the buffer had to be allocated in advance.
            Mid(tmp, DestL, Len(buf)) = buf
            DestL = DestL + Len(buf)
        Next l

        ' Drops the unused trailing spaces. For an empty Source the loop never runs, DestL stays 1
        ' and the result is an empty string.
        tmp = Left(tmp, DestL - 1)
        CYR1251ToCYRUTF8 = tmp

    End Function

    ''' <summary>
    ''' Expands the six codes 346, 347, 352, 353, 377 and 378 into fixed two-letter strings, and
    ''' sends every other character through GetAdequateAscii with 0 as the third argument.
    ''' </summary>
    Private Function CYR1251ToLATUTF8(ByVal Source As String, Optional ByVal ConvDj As Boolean = False) As String

        Dim tmp As String
        Dim l As Long
        Dim Ch As String
        Dim DestL As Long
        Dim Itms As Long
        Dim j, i As Long

        Itms = Len(Source)
        ' Four characters per source character leaves room for any of the fixed strings or for a
        ' converted character plus a prefix.
        tmp = Space(4 * Itms)

        DestL = 1

        For l = 1 To Itms

            i = AscW(Mid(Source, l, 1))

            Select Case i

            Case 346
                Ch = "NJ"

            Case 347
                Ch = "nj"

            Case 352
                Ch = "LJ"

            Case 353
                Ch = "lj"

            Case 377
                Ch = "DĹ˝"

            Case 378
                Ch = "dĹľ"

            Case Else
                Ch = ChrW(GetAdequateAscii(i, -1, 0, 0, 0, 0, 0))
                ' In this path only map is consulted, whatever m_blnDC holds, and its slot 2 value
                ' is placed in front of the character.
                If m_MapIndex Then
                    If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                        Ch = ChrW(map(m_MapIndex, m_DestCol, 2)) & Ch
                    End If
                End If

            End Select

            j = Len(Ch)
            Mid(tmp, DestL, j) = Ch
            DestL = DestL + j

        Next l

        tmp = Left(tmp, DestL - 1)
        CYR1251ToLATUTF8 = tmp

    End Function

    ''' <summary>
    ''' Gives each source character its converted value followed by a companion character. The
    ''' companion comes from slot 1 of map or mapDC, or is ChrW(0) when m_MapIndex is zero, so
    ''' output normally runs two characters per source character.
    ''' </summary>
    Private Function CYR1251ToCYRU(ByVal Source As String, Optional ByVal ConvDj As Boolean = False) As String

        Dim tmp As String
        Dim l, i, DestL, Itms As Long
        Dim Ch As String

        Itms = Len(Source)
        tmp = Space(4 * Itms)

        DestL = 1

        For l = 1 To Itms

            Ch = ChrW(GetAdequateAscii(AscW(Mid(Source, l, 1)), -1, 2, 0, 0, 0, 0))

            If m_MapIndex Then
                If m_blnDC Then
                    If mapDC(m_MapIndex, m_DestCol, 1) >= 0 Then
                        Ch = Ch & ChrW(mapDC(m_MapIndex, m_DestCol, 1))
                    End If
                Else
                    If map(m_MapIndex, m_DestCol, 1) >= 0 Then
                        Ch = Ch & ChrW(map(m_MapIndex, m_DestCol, 1))
                    End If
                End If
            Else
                Ch = Ch & ChrW(0)
            End If

            i = Len(Ch)
            Mid(tmp, DestL, i) = Ch
            DestL = DestL + i

        Next l

        tmp = Left(tmp, DestL - 1)
        CYR1251ToCYRU = tmp

        Exit Function

    End Function

    ''' <summary>
    ''' Works like CYR1251ToCYRU, but the six digraph codes become two letters, and each letter is
    ''' followed by its own companion value.
    ''' </summary>
    Private Function CYR1251ToLATU(ByVal Source As String, Optional ByVal ConvDj As Boolean = False) As String

        Dim tmp As String
        Dim l, i, DestL, Itms As Long
        Dim Ch As String

        Itms = Len(Source)
        tmp = Space(4 * Itms)

        DestL = 1

        For l = 1 To Itms

            i = AscW(Mid(Source, l, 1))

            Select Case i

            Case 346
                Ch = "N" & ChrW(0) & "J" & ChrW(0)

            Case 347
                Ch = "n" & ChrW(0) & "j" & ChrW(0)

            Case 352
                Ch = "L" & ChrW(0) & "J" & ChrW(0)

            Case 353
                Ch = "l" & ChrW(0) & "j" & ChrW(0)

            ' For 377 and 378 the second letter carries the companion value 1 instead of 0, so it
            ' cannot share the plain path taken by the other digraphs.
            Case 377
                Ch = "D" & ChrW(0) & "}" & ChrW(1)

            Case 378
                Ch = "d" & ChrW(0) & "~" & ChrW(1)

            ' Every other character gets the same handling as in CYR1251ToCYRU, except that
            ' GetAdequateAscii is called with 0 as the third argument.
            Case Else
                Ch = ChrW(GetAdequateAscii(i, -1, 0, 0, 0, 0, 0))
                If m_MapIndex Then
                    If m_blnDC Then
                        If mapDC(m_MapIndex, m_DestCol, 1) >= 0 Then
                            Ch = Ch & ChrW(mapDC(m_MapIndex, m_DestCol, 1))
                        End If
                    Else
                        If map(m_MapIndex, m_DestCol, 1) >= 0 Then
                            Ch = Ch & ChrW(map(m_MapIndex, m_DestCol, 1))
                        End If
                    End If
                Else
                    Ch = Ch & ChrW(0)
                End If

            End Select

            i = Len(Ch)
            Mid(tmp, DestL, i) = Ch
            DestL = DestL + i

        Next l

        tmp = Left(tmp, DestL - 1)
        CYR1251ToLATU = tmp

        Exit Function

    End Function

    ''' <summary>
    ''' Codes 81, 87 and 88, and their lowercase counterparts 32 higher (113, 119 and 120), expand
    ''' to two-letter strings. All other characters go through GetAdequateAscii with third argument
    ''' 0.
    ''' </summary>
    Private Function YUSCIICYRToLAT1250(ByVal Source As String, Optional ByVal ConvDj As Boolean = False) As String

        Dim l, DestL, Itms As Long
        Dim Ch As String
        Dim tmp As String
        Dim ac As Long

        DestL = 1
        Itms = Len(Source)
        ' Each source character produces at most two characters, which this buffer size covers.
        tmp = Space(2 * Itms)

        For l = 1 To Itms

            ac = AscW(Mid(Source, l, 1))

            Select Case ac

            Case 81
                Ch = "LJ"

            Case 87
                Ch = "NJ"

            Case 88
                Ch = "DŽ"

                'YU-small-case

            Case 113
                Ch = "lj"

            Case 119
                Ch = "nj"

            Case 120
                Ch = "dž"

            Case Else
                Ch = ChrW(GetAdequateAscii(ac, -1, 0, 0, 0, 0, 0))
            End Select

            ac = Len(Ch)
            Mid(tmp, DestL, ac) = Ch
            DestL = DestL + ac

        Next l

        tmp = Left(tmp, DestL - 1)
        YUSCIICYRToLAT1250 = tmp

    End Function

    ''' <summary>
    ''' Maps the same six codes to single characters instead of pairs. For example, 81 becomes the
    ''' character with code 352, the same value YUSCIILATToCYR1251 gives for the pair that
    ''' YUSCIICYRToYUSCIILAT writes for 81.
    ''' </summary>
    Private Function YUSCIICYRToCYR1251(ByVal Source As String, Optional ByVal ConvDj As Boolean = False) As String

        Dim l, DestL, Itms As Long
        Dim Ch As String
        Dim tmp As String
        Dim ac As Long

        Itms = Len(Source)
        tmp = Space(2 * Itms)
        DestL = 1

        For l = 1 To Itms

            ac = AscW(Mid(Source, l, 1))

            Select Case ac

            Case 81
                Ch = "Š"

            Case 87
                Ch = "Ś"

            Case 88
                Ch = "Ź"

            Case 113
                Ch = "š"

            Case 119
                Ch = "ś"

            Case 120
                Ch = "ź"

            Case Else
                Ch = ChrW(GetAdequateAscii(ac, -1, 0, 0, 0, 0, 0))
            End Select

            ac = Len(Ch)
            Mid(tmp, DestL, ac) = Ch
            DestL = DestL + ac

        Next l

        tmp = Left(tmp, DestL - 1)
        YUSCIICYRToCYR1251 = tmp

    End Function

    ''' <summary>
    ''' Source and destination encodings match, so the input is returned unchanged.
    ''' </summary>
    Private Function YUSCIICYRToYUSCIICYR(ByVal Source As String, Optional ByVal ConvDj As Boolean = False) As String

        YUSCIICYRToYUSCIICYR = Source

    End Function

    ''' <summary>
    ''' Rewrites the six special codes as two-character ASCII sequences and copies every other
    ''' character through ChrW unchanged, without calling GetAdequateAscii.
    ''' </summary>
    Private Function YUSCIICYRToYUSCIILAT(ByVal Source As String, Optional ByVal ConvDj As Boolean = False) As String

        Dim l, DestL As Long
        Dim Ch As String
        Dim tmp As String
        Dim Itms As Long
        Dim ac As Long

        DestL = 1
        Itms = Len(Source)
        tmp = Space(2 * Itms)

        For l = 1 To Itms

            ac = AscW(Mid(Source, l, 1))

            Select Case ac     '  [A-Z]: 65-90

            Case 81
                Ch = "LJ"

            Case 87
                Ch = "NJ"

            ' The 64 and 96 written after D and d are the second characters that
            ' YUSCIILATToCYR1251 looks for to rebuild codes 377 and 378.
            Case 88
                Ch = "D@"

            Case 113
                Ch = "lj"

            Case 119
                Ch = "nj"

            Case 120
                Ch = "d`"

            Case Else
                Ch = ChrW(ac)
            End Select

            ac = Len(Ch)
            Mid(tmp, DestL, ac) = Ch
            DestL = DestL + ac

        Next l

        tmp = Left(tmp, DestL - 1)
        YUSCIICYRToYUSCIILAT = tmp

    End Function

    ''' <summary>
    ''' A one-to-one pass through GetAdequateAscii with third argument 2 and no table lookup, so the
    ''' buffer holds one converted character per source character.
    ''' </summary>
    Private Function YUSCIICYRToCYROFFICE(ByVal Source As String, Optional ByVal ConvDj As Boolean = False) As String

        Dim tmp As String
        Dim l As Long
        Dim buf As String
        Dim DestL As Long
        Dim Itms As Long

        Itms = Len(Source)
        tmp = Space(2 * Itms)

        DestL = 1

        For l = 1 To Itms

            buf = ChrW(GetAdequateAscii(AscW(Mid(Source, l, 1)), -1, 2, 0, 0, 0, 0))
            Mid(tmp, DestL, Len(buf)) = buf
            DestL = DestL + Len(buf)

        Next l

        tmp = Left(tmp, DestL - 1)
        YUSCIICYRToCYROFFICE = tmp

    End Function

    ''' <summary>
    ''' Same steps as CYR1251ToCYRUTF8: GetAdequateAscii with third argument 2, then an optional
    ''' slot 2 prefix from map or mapDC.
    ''' </summary>
    Private Function YUSCIICYRToCYRUTF8(ByVal Source As String, Optional ByVal ConvDj As Boolean = False) As String

        Dim tmp As String
        Dim l As Long
        Dim buf As String
        Dim DestL As Long
        Dim Itms As Long

        Itms = Len(Source)
        tmp = Space(2 * Itms)

        DestL = 1

        For l = 1 To Itms

            buf = ChrW(GetAdequateAscii(AscW(Mid(Source, l, 1)), -1, 2, 0, 0, 0, 0))

            If m_MapIndex Then
                If m_blnDC Then
                    If mapDC(m_MapIndex, m_DestCol, 2) >= 0 Then
                        buf = ChrW(mapDC(m_MapIndex, m_DestCol, 2)) & buf
                    End If
                Else
                    If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                        buf = ChrW(map(m_MapIndex, m_DestCol, 2)) & buf
                    End If
                End If
            End If

            Mid(tmp, DestL, Len(buf)) = buf
            DestL = DestL + Len(buf)

        Next l

        tmp = Left(tmp, DestL - 1)
        YUSCIICYRToCYRUTF8 = tmp

    End Function

    ''' <summary>
    ''' Combines the fixed digraph expansions of YUSCIICYRToLAT1250 with a slot 2 prefix for every
    ''' other character.
    ''' </summary>
    Private Function YUSCIICYRToLATUTF8(ByVal Source As String, Optional ByVal ConvDj As Boolean = False) As String

        Dim l, DestL, Itms As Long
        Dim Ch As String
        Dim tmp As String
        Dim ac As Long

        DestL = 1
        Itms = Len(Source)
        tmp = Space(4 * Itms)

        For l = 1 To Itms

            ac = AscW(Mid(Source, l, 1))

            Select Case ac

            Case 81
                Ch = "LJ"

            Case 87
                Ch = "NJ"

            Case 88
                Ch = "DĹ˝"

            Case 113
                Ch = "lj"

            Case 119
                Ch = "nj"

            Case 120
                Ch = "dĹľ"

            Case Else
                Ch = ChrW(GetAdequateAscii(ac, -1, 0, 0, 0, 0, 0))
                ' This path checks only map and ignores m_blnDC.
                If m_MapIndex Then
                    If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                        Ch = ChrW(map(m_MapIndex, m_DestCol, 2)) & Ch
                    End If
                End If
            End Select

            ac = Len(Ch)
            Mid(tmp, DestL, ac) = Ch
            DestL = DestL + ac

        Next l

        tmp = Left(tmp, DestL - 1)
        YUSCIICYRToLATUTF8 = tmp

    End Function

    ''' <summary>
    ''' Same per-character steps as CYR1251ToCYRU: the converted value, then a slot 1 companion or
    ''' ChrW(0).
    ''' </summary>
    Private Function YUSCIICYRToCYRU(ByVal Source As String, Optional ByVal ConvDj As Boolean = False) As String

        Dim l, DestL, Itms, ac As Long
        Dim Ch As String
        Dim tmp As String

        Itms = Len(Source)
        tmp = Space(4 * Itms)

        DestL = 1

        For l = 1 To Itms

            Ch = ChrW(GetAdequateAscii(AscW(Mid(Source, l, 1)), -1, 2, 0, 0, 0, 0))

            If m_MapIndex Then
                If m_blnDC Then
                    If mapDC(m_MapIndex, m_DestCol, 1) >= 0 Then
                        Ch = Ch & ChrW(mapDC(m_MapIndex, m_DestCol, 1))
                    End If
                Else
                    If map(m_MapIndex, m_DestCol, 1) >= 0 Then
                        Ch = Ch & ChrW(map(m_MapIndex, m_DestCol, 1))
                    End If
                End If
            Else
                Ch = Ch & ChrW(0)
            End If

            ac = Len(Ch)
            Mid(tmp, DestL, ac) = Ch
            DestL = DestL + ac

        Next l

        tmp = Left(tmp, DestL - 1)
        YUSCIICYRToCYRU = tmp

    End Function

    ''' <summary>
    ''' Like CYR1251ToLATU, but keyed on codes 81, 87, 88, 113, 119 and 120. The D and d pairs again
    ''' carry companion value 1 on their second letter.
    ''' </summary>
    Private Function YUSCIICYRToLATU(ByVal Source As String, Optional ByVal ConvDj As Boolean = False) As String

        Dim l As Long
        Dim Ch As String
        Dim tmp As String
        Dim DestL, Itms, ac As Long

        Itms = Len(Source)
        tmp = Space(4 * Itms)
        DestL = 1

        For l = 1 To Itms

            ac = AscW(Mid(Source, l, 1))

            Select Case ac

            Case 81
                Ch = "L" & ChrW(0) & "J" & ChrW(0)

            Case 87
                Ch = "N" & ChrW(0) & "J" & ChrW(0)

            Case 88
                Ch = "D" & ChrW(0) & "}" & ChrW(1)

            Case 113
                Ch = "l" & ChrW(0) & "j" & ChrW(0)

            Case 119
                Ch = "n" & ChrW(0) & "j" & ChrW(0)

            Case 120
                Ch = "d" & ChrW(0) & "~" & ChrW(1)

            Case Else
                Ch = ChrW(GetAdequateAscii(ac, -1, 0, 0, 0, 0, 0))
                If m_MapIndex Then
                    If m_blnDC Then
                        If mapDC(m_MapIndex, m_DestCol, 1) >= 0 Then
                            Ch = Ch & ChrW(mapDC(m_MapIndex, m_DestCol, 1))
                        End If
                    Else
                        If map(m_MapIndex, m_DestCol, 1) >= 0 Then
                            Ch = Ch & ChrW(map(m_MapIndex, m_DestCol, 1))
                        End If
                    End If
                Else
                    Ch = Ch & ChrW(0)
                End If
            End Select

            ac = Len(Ch)
            Mid(tmp, DestL, ac) = Ch
            DestL = DestL + ac
        Next l

        tmp = Left(tmp, DestL - 1)
        YUSCIICYRToLATU = tmp

    End Function

    ''' <summary>
    ''' Strictly one character in, one character out, so no position counter or trimming is needed.
    ''' </summary>
    Private Function YUSCIILATToLAT1250(ByVal Source As String, Optional ByVal ConvDj As Boolean = False) As String

        Dim l, Itms As Long
        Dim buf As String
        Dim tmp As String

        Itms = Len(Source)
        tmp = Space(Itms)

        For l = 1 To Itms
            buf = ChrW(GetAdequateAscii(AscW(Mid(Source, l, 1)), -1, 0, 0, 0, 0, 0))

            ' Mid$ with length 1 overwrites exactly position l of the preallocated buffer.
            Mid$(tmp, l, 1) = buf
        Next l

        YUSCIILATToLAT1250 = tmp

    End Function

    ''' <summary>
    ''' Merges two-character sequences into single characters by peeking at the next source
    ''' character. Whenever a pair is merged, l is advanced so that the For loop's own increment
    ''' then skips the consumed second character.
    ''' </summary>
    Private Function YUSCIILATToCYR1251(ByVal Source As String, Optional ByVal ConvDj As Boolean = False) As String

        Dim buf As String
        Dim l, i, j, Itms, DestL As Long
        Dim tmp As String

        DestL = 1
        Itms = Len(Source)
        tmp = Space(Itms)

        For l = 1 To Itms

            ' Clearing buf makes each iteration start fresh before one of the labels below fills
            ' it.
            buf = ""
            i = AscW(Mid(Source, l, 1))  '  [A-Z]: 65-90

            Select Case i
            ' Only these six first characters can begin a pair. At the last position there is
            ' nothing to peek at, so j is set to 0 and falls to the plain conversion.
            Case 68, 76, 78, 100, 108, 110
                If l < Itms Then
                    j = AscW(Mid(Source, l + 1, 1))
                Else
                    j = 0
                End If

                ' The second character picks the handler: 64 and 96 lead to the OetZar labels, and
                ' 74 and 106 lead to the OetŽJ labels.
                Select Case j
                Case 64
                    GoTo OetZar

                Case 74
                    GoTo OetŽJ

                Case 96
                    GoTo OetZarSmall

                Case 106
                    GoTo OetŽJSmall

                Case Else
                    buf = ChrW(GetAdequateAscii(i, -1, 0, 0, 0, 0, 0))

                End Select

            Case Else
                buf = ChrW(GetAdequateAscii(i, -1, 0, 0, 0, 0, 0))

            End Select

            ' Characters that formed no pair skip all the labelled handlers and go straight to the
            ' write at Idy.
            GoTo Idy

' Every one of the six first codes has a case here, so buf is always set. Only cases that
' increment l consume the second character. For example, 100 followed by 74 yields ChrW(228), and
' the 74 is then converted in the next iteration.
OetŽJ:
            Select Case i
            Case 68
                ' ConvDj decides whether 68 followed by 74 merges into ChrW(8364), or leaves the
                ' 74 to be processed separately after ChrW(196).
                If ConvDj Then
                    buf = ChrW(8364)
                    l = l + 1
                Else
                    buf = ChrW(196)
                End If

            Case 76
                buf = ChrW(352)
                l = l + 1

            Case 78
                buf = ChrW(346)
                l = l + 1

            Case 100
                buf = ChrW(228)

            Case 108
                buf = ChrW(235)

            Case 110
                buf = ChrW(237)
            End Select

            GoTo Idy

' Reached when the second character is 106. Here 108 and 110 merge into 353 and 347, while 76 and
' 78 still give the uppercase results 352 and 346.
OetŽJSmall:

            Select Case i
            Case 68
                If ConvDj Then
                    buf = ChrW(8364)
                    l = l + 1
                Else
                    buf = ChrW(196)
                End If
            Case 76
                buf = ChrW(352)
                l = l + 1
            Case 78
                buf = ChrW(346)
                l = l + 1
            Case 100
                ' With ConvDj set, 100 followed by 106 merges into ChrW(144). Otherwise only the
                ' first character is replaced and the 106 is handled next.
                If ConvDj Then
                    buf = ChrW(144)
                    l = l + 1
                Else
                    buf = ChrW(228)
                End If
            Case 108
                buf = ChrW(353)
                l = l + 1
            Case 110
                buf = ChrW(347)
                l = l + 1
            Case Else
                buf = ChrW(GetAdequateAscii(i, -1, 0, 0, 0, 0, 0))
            End Select

            GoTo Idy

' Only 68 merges with a following 64, producing 377. Any other first letter is converted alone,
' and the 64 is left for the next iteration.
OetZar:

            Select Case i
            Case 68
                buf = ChrW(377)
                l = l + 1
            Case Else
                buf = ChrW(GetAdequateAscii(i, -1, 0, 0, 0, 0, 0))
            End Select

            GoTo Idy

' A following 96 merges with 68 into 377 and with 100 into 378. Tracing "d`" gives i=100 and j=96,
' which lands here, writes 378 and advances l past the 96.
OetZarSmall:

            Select Case i
            Case 68
                buf = ChrW(377)
                l = l + 1
            Case 100
                buf = ChrW(378)
                l = l + 1
            Case Else
                buf = ChrW(GetAdequateAscii(i, -1, 0, 0, 0, 0, 0))
            End Select

            GoTo Idy

' Every path meets here. Output never exceeds one character per source character, so the buffer of
' length Itms is enough.
Idy:

            i = Len(buf)

            Mid(tmp, DestL, i) = buf
            DestL = DestL + i

        Next l

        ' Merged pairs leave the output shorter than the input, so the unused tail of spaces is
        ' cut off.
        tmp = Left(tmp, DestL - 1)
        YUSCIILATToCYR1251 = tmp

    End Function

End Module
