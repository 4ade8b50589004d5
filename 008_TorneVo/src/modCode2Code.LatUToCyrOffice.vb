' Converts a string whose characters hold the low and high bytes of 16-bit codes, two source
' characters per code, into Cyrillic text. The single function walks the source pair by pair and
' turns certain two-pair sequences into the letters џ, Џ, њ, Њ, љ and Љ. Every other pair goes
' through GetAdequateAscii. Each produced character can also get a prefix character read from map
' or mapDC, chosen by the module's shared m_MapIndex, m_blnDC and m_DestCol, so that state must be
' set before the call.
Imports ADODB
Imports System.Runtime.InteropServices.Marshal

Partial Module modCode2Code

    ''' <summary>
    ''' Returns the converted text. An empty Source skips the loop and yields an empty string.
    ''' </summary>
    Private Function LATUToCYROFFICE(ByVal Source As String, Optional ConvDj As Boolean = False) As String
        Dim As_Char_1 As Long, As_Char_2 As Long
        Dim str As String
        Dim j As Long
        j = Len(Source)
        ' The buffer is sized for the worst case. Each pass consumes at least one pair and writes
        ' at most two characters (a map prefix plus the converted one), so 2 * j always has room.
        ' The unused tail is trimmed after the loop.
        Dim LambdaStr As String = Space(2 * j)
        ' Next write position in LambdaStr, 1-based as the Mid statement expects.
        Dim ichar As Long = 1
        Dim l As Long
        ' i advances by two per pass: the For step plus the explicit increment at the bottom. A
        ' recognised digraph adds two more so both pairs are consumed. For example, with j = 6 and
        ' a match at i = 1, i goes 1 → 3 → 4 → 5, and the next pass reads the pair at 5 and 6.
        For i = 1 To j
            As_Char_1 = AscW(Mid(Source, i, 1))

            ' Only a complete pair is handled here. An odd trailing character falls to the Else
            ' branch.
            If i < j Then
                As_Char_2 = AscW(Mid(Source, i + 1, 1))
                ' The high byte chooses the path. A value of 0 may start a digraph, 0 and 1 call
                ' GetAdequateAscii with third argument 2, and any other value uses third argument
                ' 0.
                Select Case As_Char_2
                    Case 0
                        ' A digraph needs the whole following pair, so i + 3 must not exceed j.
                        ' This also keeps the Mid reads below inside the string.
                        If i + 2 < j Then
                            Select Case As_Char_1
                                ' The lower-case start matches only when the next pair is exactly
                                ' 126 with high byte 1.
                                Case 100
                                    If AscW(Mid(Source, i + 2, 1)) = 126 And AscW(Mid(Source, i + 3, 1)) = 1 Then
                                        str = "џ"
                                        i = i + 2
                                    Else
                                        ' With no match, the current pair is converted alone and i
                                        ' is left unchanged, so the following pair is read on the
                                        ' next pass.
                                        str = ChrW(GetAdequateAscii(As_Char_1, As_Char_2, 2, 0, 0, 0, 0))

                                        ' When a map row is selected and its entry at column
                                        ' m_DestCol, slot 2 is not negative, that code is
                                        ' prepended as an extra character. m_blnDC switches the
                                        ' lookup from map to mapDC. A negative entry means no
                                        ' prefix.
                                        If m_MapIndex <> 0 Then
                                            If m_blnDC Then
                                                If mapDC(m_MapIndex, m_DestCol, 2) >= 0 Then str = ChrW(mapDC(m_MapIndex, m_DestCol, 2)) & str
                                            Else
                                                If map(m_MapIndex, m_DestCol, 2) >= 0 Then str = ChrW(map(m_MapIndex, m_DestCol, 2)) & str
                                            End If
                                        End If
                                    End If
                                Case 68
                                    ' The upper-case start accepts 125 or 126 as the next low
                                    ' byte, while the lower-case case above accepts only 126. Both
                                    ' require high byte 1.
                                    If (AscW(Mid(Source, i + 2, 1)) = 125 Or AscW(Mid(Source, i + 2, 1)) = 126) And AscW(Mid(Source, i + 3, 1)) = 1 Then
                                        str = "Џ"
                                        i = i + 2
                                    Else
                                        str = ChrW(GetAdequateAscii(As_Char_1, As_Char_2, 2, 0, 0, 0, 0))

                                        If m_MapIndex <> 0 Then
                                            If m_blnDC Then
                                                If mapDC(m_MapIndex, m_DestCol, 2) >= 0 Then str = ChrW(mapDC(m_MapIndex, m_DestCol, 2)) & str
                                            Else
                                                If map(m_MapIndex, m_DestCol, 2) >= 0 Then str = ChrW(map(m_MapIndex, m_DestCol, 2)) & str
                                            End If
                                        End If
                                    End If
                                Case 110
                                    ' This digraph needs high byte 0 in the second pair, unlike
                                    ' the Џ and џ cases, which need 1.
                                    If AscW(Mid(Source, i + 2, 1)) = 106 And AscW(Mid(Source, i + 3, 1)) = 0 Then
                                        str = "њ"
                                        i = i + 2
                                    Else
                                        str = ChrW(GetAdequateAscii(As_Char_1, As_Char_2, 2, 0, 0, 0, 0))

                                        If m_MapIndex <> 0 Then
                                            If m_blnDC Then
                                                If mapDC(m_MapIndex, m_DestCol, 2) >= 0 Then str = ChrW(mapDC(m_MapIndex, m_DestCol, 2)) & str
                                            Else
                                                If map(m_MapIndex, m_DestCol, 2) >= 0 Then str = ChrW(map(m_MapIndex, m_DestCol, 2)) & str
                                            End If
                                        End If
                                    End If
                                Case 78
                                    ' Accepts 106 or 74 in the second pair, whereas the lower-case
                                    ' form above accepts only 106.
                                    If (AscW(Mid(Source, i + 2, 1)) = 106 Or AscW(Mid(Source, i + 2, 1)) = 74) And AscW(Mid(Source, i + 3, 1)) = 0 Then
                                        str = "Њ"
                                        i = i + 2
                                    Else
                                        str = ChrW(GetAdequateAscii(As_Char_1, As_Char_2, 2, 0, 0, 0, 0))

                                        If m_MapIndex <> 0 Then
                                            If m_blnDC Then
                                                If mapDC(m_MapIndex, m_DestCol, 2) >= 0 Then str = ChrW(mapDC(m_MapIndex, m_DestCol, 2)) & str
                                            Else
                                                If map(m_MapIndex, m_DestCol, 2) >= 0 Then str = ChrW(map(m_MapIndex, m_DestCol, 2)) & str
                                            End If
                                        End If
                                    End If
                                Case 108
                                    If AscW(Mid(Source, i + 2, 1)) = 106 And AscW(Mid(Source, i + 3, 1)) = 0 Then
                                        str = "љ"
                                        i = i + 2
                                    Else
                                        str = ChrW(GetAdequateAscii(As_Char_1, As_Char_2, 2, 0, 0, 0, 0))

                                        If m_MapIndex <> 0 Then
                                            If m_blnDC Then
                                                If mapDC(m_MapIndex, m_DestCol, 2) >= 0 Then str = ChrW(mapDC(m_MapIndex, m_DestCol, 2)) & str
                                            Else
                                                If map(m_MapIndex, m_DestCol, 2) >= 0 Then str = ChrW(map(m_MapIndex, m_DestCol, 2)) & str
                                            End If
                                        End If
                                    End If
                                Case 76
                                    If (AscW(Mid(Source, i + 2, 1)) = 106 Or AscW(Mid(Source, i + 2, 1)) = 74) And AscW(Mid(Source, i + 3, 1)) = 0 Then
                                        str = "Љ"
                                        i = i + 2
                                    Else
                                        str = ChrW(GetAdequateAscii(As_Char_1, As_Char_2, 2, 0, 0, 0, 0))

                                        If m_MapIndex <> 0 Then
                                            If m_blnDC Then
                                                If mapDC(m_MapIndex, m_DestCol, 2) >= 0 Then str = ChrW(mapDC(m_MapIndex, m_DestCol, 2)) & str
                                            Else
                                                If map(m_MapIndex, m_DestCol, 2) >= 0 Then str = ChrW(map(m_MapIndex, m_DestCol, 2)) & str
                                            End If
                                        End If
                                    End If
                                ' Any other low byte with high byte 0 is converted as a single
                                ' pair.
                                Case Else
                                    str = ChrW(GetAdequateAscii(As_Char_1, As_Char_2, 2, 0, 0, 0, 0))

                                    If m_MapIndex <> 0 Then
                                        If m_blnDC Then
                                            If mapDC(m_MapIndex, m_DestCol, 2) >= 0 Then str = ChrW(mapDC(m_MapIndex, m_DestCol, 2)) & str
                                        Else
                                            If map(m_MapIndex, m_DestCol, 2) >= 0 Then str = ChrW(map(m_MapIndex, m_DestCol, 2)) & str
                                        End If
                                    End If

                            End Select
                        Else
                            ' The pair is too close to the end for a digraph, so it is converted
                            ' on its own.
                            str = ChrW(GetAdequateAscii(As_Char_1, As_Char_2, 2, 0, 0, 0, 0))

                            If m_MapIndex <> 0 Then
                                If m_blnDC Then
                                    If mapDC(m_MapIndex, m_DestCol, 2) >= 0 Then str = ChrW(mapDC(m_MapIndex, m_DestCol, 2)) & str
                                Else
                                    If map(m_MapIndex, m_DestCol, 2) >= 0 Then str = ChrW(map(m_MapIndex, m_DestCol, 2)) & str
                                End If
                            End If
                        End If
                    Case 1
                        ' High byte 1 never starts a digraph here but still uses third argument 2.
                        str = ChrW(GetAdequateAscii(As_Char_1, As_Char_2, 2, 0, 0, 0, 0))

                        If m_MapIndex <> 0 Then
                            If m_blnDC Then
                                If mapDC(m_MapIndex, m_DestCol, 2) >= 0 Then str = ChrW(mapDC(m_MapIndex, m_DestCol, 2)) & str
                            Else
                                If map(m_MapIndex, m_DestCol, 2) >= 0 Then str = ChrW(map(m_MapIndex, m_DestCol, 2)) & str
                            End If
                        End If
                    Case Else
                        ' All other high bytes call GetAdequateAscii with third argument 0.
                        str = ChrW(GetAdequateAscii(As_Char_1, As_Char_2, 0, 0, 0, 0, 0))

                        If m_MapIndex <> 0 Then
                            If m_blnDC Then
                                If mapDC(m_MapIndex, m_DestCol, 2) >= 0 Then str = ChrW(mapDC(m_MapIndex, m_DestCol, 2)) & str
                            Else
                                If map(m_MapIndex, m_DestCol, 2) >= 0 Then str = ChrW(map(m_MapIndex, m_DestCol, 2)) & str
                            End If
                        End If
                End Select
            Else

                ' For an odd-length source, the last character has no partner, so -1 is passed as
                ' the missing high byte.
                str = ChrW(GetAdequateAscii(As_Char_1, -1, 0, 0, 0, 0, 0))
                If m_MapIndex <> 0 Then
                    If m_blnDC Then
                        If mapDC(m_MapIndex, m_DestCol, 2) >= 0 Then str = ChrW(mapDC(m_MapIndex, m_DestCol, 2)) & str
                    Else
                        If map(m_MapIndex, m_DestCol, 2) >= 0 Then str = ChrW(map(m_MapIndex, m_DestCol, 2)) & str
                    End If
                End If
            End If

            ' Skips the high byte already read as part of this pair.
            i = i + 1
            l = Len(str)
            ' The Mid statement overwrites in place and never grows the buffer, which is why the
            ' buffer was presized.
            Mid(LambdaStr, ichar, l) = str
            ichar = ichar + l
        Next

        ' Drops the unused spaces. ichar - 1 is the count of characters written. For example,
        ' three pairs producing one, two and one characters leave ichar at 5 and keep four.
        LambdaStr = Left(LambdaStr, ichar - 1)
        Return LambdaStr
    End Function


End Module
