' Converts a string read as two-character units into output text, one unit at a time, where the
' second character of a unit is normally 0 or 1. LATUToCYRUTF8 also collapses certain
' four-character sequences into fixed two-character literals, while LATUToLATUTF8 maps unit by
' unit without lookahead. Both pass each unit to GetAdequateAscii. When m_MapIndex is nonzero,
' both prepend a character from mapDC or map (chosen by m_blnDC) at column m_DestCol, slot 2,
' unless that entry is negative. Each result is written into a preallocated buffer with the Mid$
' statement and trimmed with Left$, so the module-level m_MapIndex, m_blnDC and m_DestCol values
' at call time decide every prefix.
Partial Module modCode2Code

    ''' <summary>
    ''' Walks Source two characters per unit. A unit whose second character is 0 and whose first is
    ''' 100, 68, 110, 78, 108 or 76 is checked against the next unit. On a match, a literal replaces
    ''' both units, and the unit is otherwise converted singly. Second character 0 uses mode
    ''' argument 2, second character 1 uses mode 0, and anything else is passed as -1 with mode 0.
    ''' </summary>
    Private Function LATUToCYRUTF8(ByVal Source As String, Optional ByVal ConvDj As Boolean = False) As String

        Dim i As Long, Length As Long, Res As String, Code As Long, RLen As Long, RStart As Long, OutStr As String
        Dim Code2 As Long
        Length = Len(Source)
        ' Each consumed unit of two or four characters yields at most two output characters,
        ' either a prefix plus one ChrW or a two-character literal, so 2 * Length is enough. The
        ' Mid$ statement never lengthens OutStr, so a smaller buffer would cut output short.
        OutStr = Space$(2 * Length)
        RStart = 1
        For i = 1 To Length
            Code = AscW(Mid$(Source, i, 1))
            ' Only positions that have a following character produce output, and this check also
            ' keeps the Mid$ read at i + 1 inside Source.
            If i < Length Then
                Code2 = AscW(Mid$(Source, i + 1, 1))
                Select Case Code2
                Case 0, 1
                    Select Case Code2
                    Case 0

                        ' Requires a character after i + 2 so that the lookahead at i + 3 exists.
                        ' For example, Length 4 and i = 1 gives 3 < 4, while a three-character
                        ' tail is converted singly below.
                        If i + 2 < Length Then
                            Select Case Code
                            Case 100

                                ' Matches when the next unit is the pair &H7E and 1. Then i moves
                                ' by 2 here, by 1 more after the Select, and by 1 from Next, so
                                ' all four characters are consumed.
                                If AscW(Mid$(Source, i + 2, 1)) = &H7E And AscW(Mid$(Source, i + 3, 1)) = 1 Then
                                    Res = "Ńź"
                                    i = i + 2
                                    ' Jumping to the label skips both the GetAdequateAscii call
                                    ' and the map prefix, so a matched literal never gets a prefix
                                    ' character.
                                    GoTo GotMatch
                                End If
                                ' No match, so the unit is converted on its own with mode argument
                                ' 2, which is the same path as every non-matching Case below.
                                Res = ChrW(GetAdequateAscii(Code, Code2, 2, 0, 0, 0, 0))
                                ' A nonzero m_MapIndex selects a row, and slot 2 of column
                                ' m_DestCol supplies a prefix character. A negative entry means no
                                ' prefix, so Res stays one character long.
                                If m_MapIndex Then
                                    If m_blnDC Then
                                        If mapDC(m_MapIndex, m_DestCol, 2) >= 0 Then
                                            Res = ChrW(mapDC(m_MapIndex, m_DestCol, 2)) & Res
                                        End If
                                    Else
                                        If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                                            Res = ChrW(map(m_MapIndex, m_DestCol, 2)) & Res
                                        End If
                                    End If
                                End If
GotMatch:
                            Case 68

                                ' Code 68 accepts either &H7D or &H7E before the 1, while code 100
                                ' accepts only &H7E.
                                If (AscW(Mid$(Source, i + 2, 1)) = &H7D Or AscW(Mid$(Source, i + 2, 1)) = &H7E) And AscW(Mid$(Source, i + 3, 1)) = 1 Then
                                    Res = "ĐŹ"
                                    i = i + 2
                                    GoTo GotMatch2
                                End If
                                Res = ChrW(GetAdequateAscii(Code, Code2, 2, 0, 0, 0, 0))
                                If m_MapIndex Then
                                    If m_blnDC Then
                                        If mapDC(m_MapIndex, m_DestCol, 2) >= 0 Then
                                            Res = ChrW(mapDC(m_MapIndex, m_DestCol, 2)) & Res
                                        End If
                                    Else
                                        If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                                            Res = ChrW(map(m_MapIndex, m_DestCol, 2)) & Res
                                        End If
                                    End If
                                End If
GotMatch2:
                            ' Unlike the 100 and 68 cases, the next unit here must end in 0 rather
                            ' than 1. For example, 110, 0, &H6A, 0 becomes one literal and
                            ' advances i by 4.
                            Case 110

                                'Check to see if an nj should be converted...
                                If AscW(Mid$(Source, i + 2, 1)) = &H6A And AscW(Mid$(Source, i + 3, 1)) = 0 Then
                                    Res = "Ńš"
                                    i = i + 2
                                    GoTo GotMatch3
                                End If
                                Res = ChrW(GetAdequateAscii(Code, Code2, 2, 0, 0, 0, 0))
                                If m_MapIndex Then
                                    If m_blnDC Then
                                        If mapDC(m_MapIndex, m_DestCol, 2) >= 0 Then
                                            Res = ChrW(mapDC(m_MapIndex, m_DestCol, 2)) & Res
                                        End If
                                    Else
                                        If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                                            Res = ChrW(map(m_MapIndex, m_DestCol, 2)) & Res
                                        End If
                                    End If
                                End If
GotMatch3:
                            ' The upper-case start accepts either &H6A or &H4A as the next code,
                            ' whereas the lower-case start at 110 accepts only &H6A.
                            Case 78

                                'Check to see if an Nj should be converted...
                                If (AscW(Mid$(Source, i + 2, 1)) = &H6A Or AscW(Mid$(Source, i + 2, 1)) = &H4A) And AscW(Mid$(Source, i + 3, 1)) = 0 Then
                                    Res = "ĐŠ"
                                    i = i + 2
                                    GoTo GotMatch4
                                End If
                                Res = ChrW(GetAdequateAscii(Code, Code2, 2, 0, 0, 0, 0))
                                If m_MapIndex Then
                                    If m_blnDC Then
                                        If mapDC(m_MapIndex, m_DestCol, 2) >= 0 Then
                                            Res = ChrW(mapDC(m_MapIndex, m_DestCol, 2)) & Res
                                        End If
                                    Else
                                        If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                                            Res = ChrW(map(m_MapIndex, m_DestCol, 2)) & Res
                                        End If
                                    End If
                                End If
GotMatch4:
                            ' Same pattern as 110: code 108 followed by a unit of &H6A and 0
                            ' becomes a literal, and any other follower falls back to single
                            ' conversion.
                            Case 108

                                'Check to see if an lj should be converted...
                                If AscW(Mid$(Source, i + 2, 1)) = &H6A And AscW(Mid$(Source, i + 3, 1)) = 0 Then
                                    Res = "Ń™"
                                    i = i + 2
                                    GoTo GotMatch5
                                End If
                                Res = ChrW(GetAdequateAscii(Code, Code2, 2, 0, 0, 0, 0))
                                If m_MapIndex Then
                                    If m_blnDC Then
                                        If mapDC(m_MapIndex, m_DestCol, 2) >= 0 Then
                                            Res = ChrW(mapDC(m_MapIndex, m_DestCol, 2)) & Res
                                        End If
                                    Else
                                        If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                                            Res = ChrW(map(m_MapIndex, m_DestCol, 2)) & Res
                                        End If
                                    End If
                                End If
GotMatch5:
                            ' Mirrors 78: code 76 accepts &H6A or &H4A with 0 in the next unit.
                            Case 76

                                'Check to see if an Lj should be converted...
                                If (AscW(Mid$(Source, i + 2, 1)) = &H6A Or AscW(Mid$(Source, i + 2, 1)) = &H4A) And AscW(Mid$(Source, i + 3, 1)) = 0 Then
                                    Res = "Đ‰"
                                    i = i + 2
                                    GoTo GotMatch6
                                End If
                                Res = ChrW(GetAdequateAscii(Code, Code2, 2, 0, 0, 0, 0))
                                If m_MapIndex Then
                                    If m_blnDC Then
                                        If mapDC(m_MapIndex, m_DestCol, 2) >= 0 Then
                                            Res = ChrW(mapDC(m_MapIndex, m_DestCol, 2)) & Res
                                        End If
                                    Else
                                        If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                                            Res = ChrW(map(m_MapIndex, m_DestCol, 2)) & Res
                                        End If
                                    End If
                                End If
GotMatch6:
                            ' Any other first code with second character 0 is converted singly
                            ' with mode 2 and has no lookahead.
                            Case Else
                                Res = ChrW(GetAdequateAscii(Code, Code2, 2, 0, 0, 0, 0))
                                If m_MapIndex Then
                                    If m_blnDC Then
                                        If mapDC(m_MapIndex, m_DestCol, 2) >= 0 Then
                                            Res = ChrW(mapDC(m_MapIndex, m_DestCol, 2)) & Res
                                        End If
                                    Else
                                        If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                                            Res = ChrW(map(m_MapIndex, m_DestCol, 2)) & Res
                                        End If
                                    End If
                                End If
                            End Select
                        Else
                            ' Too close to the end for a four-character lookahead, so even a code
                            ' that could start a match is converted singly.
                            Res = ChrW(GetAdequateAscii(Code, Code2, 2, 0, 0, 0, 0))
                            If m_MapIndex Then
                                If m_blnDC Then
                                    If mapDC(m_MapIndex, m_DestCol, 2) >= 0 Then
                                        Res = ChrW(mapDC(m_MapIndex, m_DestCol, 2)) & Res
                                    End If
                                Else
                                    If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                                        Res = ChrW(map(m_MapIndex, m_DestCol, 2)) & Res
                                    End If
                                End If
                            End If
                        End If
                    ' Second character 1 is passed through with mode argument 0 and never starts a
                    ' match.
                    Case 1

                        Res = ChrW(GetAdequateAscii(Code, Code2, 0, 0, 0, 0, 0))
                        If m_MapIndex Then
                            If m_blnDC Then
                                If mapDC(m_MapIndex, m_DestCol, 2) >= 0 Then
                                    Res = ChrW(mapDC(m_MapIndex, m_DestCol, 2)) & Res
                                End If
                            Else
                                If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                                    Res = ChrW(map(m_MapIndex, m_DestCol, 2)) & Res
                                End If
                            End If
                        End If
                    End Select
                Case Else

                    ' The real second character is not passed on; -1 goes in its place with mode
                    ' 0, yet the increment below still consumes it as part of the unit.
                    Res = ChrW(GetAdequateAscii(Code, -1, 0, 0, 0, 0, 0))
                    If m_MapIndex Then
                        If m_blnDC Then
                            If mapDC(m_MapIndex, m_DestCol, 2) >= 0 Then
                                Res = ChrW(mapDC(m_MapIndex, m_DestCol, 2)) & Res
                            End If
                        Else
                            If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                                Res = ChrW(map(m_MapIndex, m_DestCol, 2)) & Res
                            End If
                        End If
                    End If
                End Select
GotMatch7:
                ' Skips the unit's second character, so together with Next, i advances by 2 per
                ' unit, or by 4 after a literal match.
                i = i + 1
                'Determine the ending location (RLen) of the next mapped
                'character
                RLen = Len(Res)
                ' Overwrites RLen spaces of the buffer starting at RStart, and RStart then points
                ' at the first unused position.
                Mid$(OutStr, RStart, RLen) = Res
                RStart = RStart + RLen
            End If
        Next i
        ' RStart - 1 is the number of characters written. An empty Source leaves RStart at 1, so
        ' an empty string is returned.
        LATUToCYRUTF8 = Left$(OutStr, RStart - 1)
    End Function
    ''' <summary>
    ''' Same unit walk and prefix rule as LATUToCYRUTF8, but with no lookahead and no literals. A
    ''' trailing unpaired character is still converted and written.
    ''' </summary>
    Private Function LATUToLATUTF8(ByVal Source As String, Optional ByVal ConvDj As Boolean = False) As String

        Dim i As Long, Length As Long, Res As String, Code As Long, RLen As Long, RStart As Long, OutStr As String
        Dim Code2 As Long
        Length = Len(Source)
        ' Output never exceeds 2 * Length, because each pair yields at most two characters and a
        ' final lone character also yields at most two. For example, Length 3 gives at most 4.
        OutStr = Space$(2 * Length)
        RStart = 1
        For i = 1 To Length
            Code = AscW(Mid$(Source, i, 1))
            If i < Length Then
                Code2 = AscW(Mid$(Source, i + 1, 1))
                Select Case Code2
                Case 0, 1
                    ' Second characters 0 and 1 both use mode argument 2 here, whereas
                    ' LATUToCYRUTF8 uses mode 0 when the second character is 1.
                    Res = ChrW(GetAdequateAscii(Code, Code2, 2, 0, 0, 0, 0))
                    If m_MapIndex Then
                        If m_blnDC Then
                            If mapDC(m_MapIndex, m_DestCol, 2) >= 0 Then
                                Res = ChrW(mapDC(m_MapIndex, m_DestCol, 2)) & Res
                            End If
                        Else
                            If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                                Res = ChrW(map(m_MapIndex, m_DestCol, 2)) & Res
                            End If
                        End If
                    End If
                    ' Consumes the unit's second character, so Next moves i to the start of the
                    ' following unit.
                    i = i + 1
                ' Any other second character is replaced by -1, with mode 0, and the unit is still
                ' treated as two characters wide.
                Case Else
                    'Non Serbian code
                    Res = ChrW(GetAdequateAscii(Code, -1, 0, 0, 0, 0, 0))
                    If m_MapIndex Then
                        If m_blnDC Then
                            If mapDC(m_MapIndex, m_DestCol, 2) >= 0 Then
                                Res = ChrW(mapDC(m_MapIndex, m_DestCol, 2)) & Res
                            End If
                        Else
                            If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                                Res = ChrW(map(m_MapIndex, m_DestCol, 2)) & Res
                            End If
                        End If
                    End If
                    i = i + 1
                End Select
            Else
                ' Reached only when i equals Length, meaning the last character has no partner.
                ' For example, with Length 3 the pair at 1 and 2 is consumed first, then i = 3
                ' lands here.
                Res = ChrW(GetAdequateAscii(Code, -1, 0, 0, 0, 0, 0))
                If m_MapIndex Then
                    If m_blnDC Then
                        If mapDC(m_MapIndex, m_DestCol, 2) >= 0 Then
                            Res = ChrW(mapDC(m_MapIndex, m_DestCol, 2)) & Res
                        End If
                    Else
                        If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                            Res = ChrW(map(m_MapIndex, m_DestCol, 2)) & Res
                        End If
                    End If
                End If
            End If
            'Determine the ending location (RLen) of the next mapped
            'character
            RLen = Len(Res)
            ' Writes Res into the buffer at RStart and advances RStart past it, exactly as in
            ' LATUToCYRUTF8.
            Mid$(OutStr, RStart, RLen) = Res
            RStart = RStart + RLen
        Next i
        ' Trims the unused trailing spaces of the buffer, and an empty Source returns an empty
        ' string.
        LATUToLATUTF8 = Left$(OutStr, RStart - 1)
    End Function

End Module
