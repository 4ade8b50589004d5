' Both functions rewrite a string one character at a time into a buffer of spaces twice the source
' length, tracked by a write cursor, and trim the unused tail at the end. LAT1250ToCYR1251 copies
' text inside "<<NoConv:" … ">>" blocks unchanged and turns the letter pairs D, L, N, d, l, n
' followed by J, j or codes 381/382 into single literal characters. It passes every other
' character through GetAdequateAscii. LATUTF8ToLAT1250 looks for multi-character sequences
' starting with codes 226, 196, 313, 272 or 323 and emits digraph strings or a GetAdequateAscii
' result. When m_MapIndex is non-zero it can prefix a map or mapDC entry picked by m_MapIndex and
' m_DestCol.
Option Strict Off
Option Explicit On

Partial Module modCode2Code

    ''' <summary>
    ''' Each pass writes exactly one character to R, plus one per character copied from a NoConv
    ''' block, so output never outgrows the source. ConvDj only changes how D followed by J or j,
    ''' and d followed by j, are handled.
    ''' </summary>
    Private Function LAT1250ToCYR1251(Source As String, Optional ConvDj As Boolean = False) As String
        Dim L As Long, s As String, AscS As Long
        Dim K As Long, S1 As Long
        Dim R As String
        Dim LookAheadChar As Long

        L = Len(Source)
        ' With an empty Source, L is 0, the loop never runs and Left(R, 0) returns an empty
        ' string.
        R = Space(2 * L)
        K = 1
        For S1 = 1 To L
            s = ""
            If Mid(Source, S1, 9) = "<<NoConv:" Then
                ' InStr returns 0 when ">>" is absent, so an unterminated marker fails this test
                ' and its text is converted like ordinary characters.
                If InStr(CInt(S1 + 9), Source, ">>") > S1 Then
                    For AscS = S1 + 9 To L
                        If Mid(Source, AscS, 2) = ">>" Then
                            ' The marker characters themselves are not copied. The character right
                            ' after ">>" is converted in this same iteration and is not checked
                            ' for a new NoConv marker.
                            S1 = AscS + 2
                            Exit For
                        Else
                            Mid(R, K, 1) = Mid(Source, AscS, 1)
                            K = K + 1
                        End If
                    Next
                End If
            End If
            ' A NoConv block that ends at the end of the source leaves S1 past L, so there is
            ' nothing left to convert.
            If S1 > L Then Exit For

            AscS = AscW(Mid(Source, S1, 1))
            Select Case AscS
                ' These are the character codes of D, L, N, d, l, n. Only these can start a pair;
                ' all other characters go straight to GetAdequateAscii.
                Case 68, 76, 78, 100, 108, 110
                    If S1 < L Then
                        LookAheadChar = AscW(Mid(Source, S1 + 1, 1))
                    Else
                        ' At the last character, 0 matches no pair case and falls to Case Else.
                        LookAheadChar = 0
                    End If
                    Select Case LookAheadChar
                        ' Raising S1 here consumes the look-ahead character, and Next adds one
                        ' more. For "LJx" at S1 = 1, s becomes "Š", S1 becomes 2, and the loop
                        ' resumes at "x". Branches that do not raise S1, such as d followed by J,
                        ' leave the J to be converted on its own.
                        Case 74
                            Select Case AscS
                                Case 68
                                    ' With ConvDj False, only the D is replaced and the following
                                    ' J is converted separately on the next pass.
                                    If ConvDj Then s = "€" : S1 = S1 + 1 Else s = "Ä"
                                Case 76: s = "Š" : S1 = S1 + 1
                                Case 78: s = "Ś" : S1 = S1 + 1
                                Case 100: s = "ä"
                                Case 108: s = "ë"
                                Case 110: s = "í"
                            End Select
                        Case 106
                            Select Case AscS
                                Case 68
                                    If ConvDj Then s = "€" : S1 = S1 + 1 Else s = "Ä"
                                Case 76: s = "Š" : S1 = S1 + 1
                                Case 78: s = "Ś" : S1 = S1 + 1
                                Case 100
                                    ' ChrW(144) is written as a code because no literal is used
                                    ' for it.
                                    If ConvDj Then s = ChrW(144) : S1 = S1 + 1 Else s = "ä"
                                Case 108: s = "š" : S1 = S1 + 1
                                Case 110: s = "ś" : S1 = S1 + 1
                                Case Else:  s = ChrW(GetAdequateAscii(AscS, -1, 0, 0, 0, 0, 0))
                            End Select
                        Case 381
                            Select Case AscS
                                Case 68: s = "Ź" : S1 = S1 + 1 'D
                                Case Else: s = ChrW(GetAdequateAscii(AscS, -1, 0, 0, 0, 0, 0))
                            End Select
                        Case 382
                            Select Case AscS
                                Case 68: s = "Ź" : S1 = S1 + 1 'D
                                Case 100: s = "ź" : S1 = S1 + 1 'd
                                Case Else: s = ChrW(GetAdequateAscii(AscS, -1, 0, 0, 0, 0, 0))
                            End Select
                        Case Else: s = ChrW(GetAdequateAscii(AscS, -1, 0, 0, 0, 0, 0))
                    End Select
                Case Else:  s = ChrW(GetAdequateAscii(AscS, -1, 0, 0, 0, 0, 0))
            End Select
            ' s always holds one character in this function, so a one-character Mid write is
            ' enough.
            Mid(R, K, 1) = s
            K = K + 1
        Next
        ' K - 1 is the number of characters written. Trimming drops the padding spaces left over
        ' from the 2 * L buffer.
        R = Left(R, K - 1)
        LAT1250ToCYR1251 = R
    End Function

    Private Function LATUTF8ToLAT1250(Source As String, Optional ConvDj As Boolean = False) As String
        Dim L As Long, s As String, AscS As Long
        Dim K As Long, S1 As Long
        Dim R As String
        Dim uFirst As Long, uSecond As Long
        Dim L1 As Long

        L = Len(Source)
        R = Space(2 * L)
        K = 1
        For S1 = 1 To L
            AscS = AscW(Mid(Source, S1, 1))
            Select Case AscS
                Case 226
                    'UTF-8 uglavnom kopirani ovi primeri
                    If S1 + 1 < L Then
                        uFirst = AscW(Mid(Source, S1 + 1, 1))
                        uSecond = AscW(Mid(Source, S1 + 2, 1))
                        If uFirst = 8364 And uSecond = 8220 Then
                            s = "-"
                            S1 = S1 + 2
                        Else
                            s = ChrW(GetAdequateAscii(AscS, -1, 0, 0, 0, 0, 0))
                            ' A zero m_MapIndex skips the prefix entirely. A negative map entry
                            ' also leaves s as the bare GetAdequateAscii result.
                            If m_MapIndex <> 0 Then
                                If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                                    s = ChrW(map(m_MapIndex, m_DestCol, 2)) & s
                                End If
                            End If
                        End If
                    Else
                        s = ChrW(GetAdequateAscii(AscS, -1, 0, 0, 0, 0, 0))
                        If m_MapIndex <> 0 Then
                            If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                                s = ChrW(map(m_MapIndex, m_DestCol, 2)) & s
                            End If
                        End If
                    End If

                Case 196, 313 'Ä, Ĺ
                    If S1 < L Then
                        uFirst = AscW(Mid(Source, S1 + 1, 1))
                        ' The following character is passed first and the current one second, so
                        ' the pair is resolved as one unit.
                        s = ChrW(GetAdequateAscii(uFirst, AscS, 0, 0, 0, 0, 0))
                        If m_MapIndex <> 0 Then
                            ' The second character is consumed only when m_MapIndex is non-zero.
                            ' Otherwise it is converted again on its own in the next iteration.
                            S1 = S1 + 1
                            If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                                s = ChrW(map(m_MapIndex, m_DestCol, 2)) & s
                            End If
                        End If
                    Else
                        s = ChrW(GetAdequateAscii(AscS, -1, 0, 0, 0, 0, 0))
                        If m_MapIndex <> 0 Then
                            If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                                s = ChrW(map(m_MapIndex, m_DestCol, 2)) & s
                            End If
                        End If
                    End If
                Case 272 'Đ
                    If S1 < L Then
                        uFirst = AscW(Mid(Source, S1 + 1, 1))
                        Select Case uFirst
                            ' These sequences produce two-letter strings and consume both source
                            ' characters, so output length still matches input length.
                            Case 352: s = "NJ" : S1 = S1 + 1
                            Case 377: s = "DŽ" : S1 = S1 + 1
                            Case 8240: s = "LJ" : S1 = S1 + 1
                            ' When m_blnDC is True, the prefix is taken from mapDC instead of map;
                            ' the same indexes are used either way.
                            Case Else: s = ChrW(GetAdequateAscii(uFirst, AscS, 2, 5, 1, 1, 1))
                                If m_MapIndex <> 0 Then
                                    If m_blnDC Then
                                        If mapDC(m_MapIndex, m_DestCol, 2) >= 0 Then
                                            s = ChrW(mapDC(m_MapIndex, m_DestCol, 2)) & s
                                        End If
                                    Else
                                        If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                                            s = ChrW(map(m_MapIndex, m_DestCol, 2)) & s
                                        End If
                                    End If
                                    S1 = S1 + 1
                                End If
                        End Select
                    Else
                        s = ChrW(GetAdequateAscii(AscS, -1, 0, 0, 0, 0, 0))
                        If m_MapIndex <> 0 Then
                            If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                                s = ChrW(map(m_MapIndex, m_DestCol, 2)) & s
                            End If
                        End If
                    End If
                Case 323 'Ń
                    If S1 < L Then
                        uFirst = AscW(Mid(Source, S1 + 1, 1))
                        Select Case uFirst
                            ' This is the lowercase counterpart of the 272 branch, with the same
                            ' consume-and-prefix rules.
                            Case 353: s = "nj" : S1 = S1 + 1
                            Case 378: s = "dž" : S1 = S1 + 1
                            Case 8482: s = "lj" : S1 = S1 + 1
                            Case Else: s = ChrW(GetAdequateAscii(uFirst, AscS, 2, 5, 1, 1, 1))
                                If m_MapIndex <> 0 Then
                                    If m_blnDC Then
                                        If mapDC(m_MapIndex, m_DestCol, 2) >= 0 Then
                                            s = ChrW(mapDC(m_MapIndex, m_DestCol, 2)) & s
                                        End If
                                    Else
                                        If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                                            s = ChrW(map(m_MapIndex, m_DestCol, 2)) & s
                                        End If
                                    End If
                                    S1 = S1 + 1
                                End If
                        End Select
                    Else
                        s = ChrW(GetAdequateAscii(AscS, -1, 0, 0, 0, 0, 0))
                        If m_MapIndex <> 0 Then
                            If m_blnDC Then
                                If mapDC(m_MapIndex, m_DestCol, 2) >= 0 Then
                                    s = ChrW(mapDC(m_MapIndex, m_DestCol, 2)) & s
                                End If
                            Else
                                If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                                    s = ChrW(map(m_MapIndex, m_DestCol, 2)) & s
                                End If
                            End If
                            S1 = S1 + 1
                        End If
                    End If
                Case Else: s = ChrW(GetAdequateAscii(AscS, -1, 0, 0, 0, 0, 0))
            End Select
            ' s may hold two characters, from a prefix or a digraph. Each adds at most one extra
            ' character per source character, so the 2 * L buffer is never overrun.
            L1 = Len(s)
            Mid(R, K, L1) = s
            K = K + L1
        Next
        ' As in the first function, K - 1 is the written length, so trailing padding is removed.
        R = Left(R, K - 1)
        Return R
    End Function

End Module
