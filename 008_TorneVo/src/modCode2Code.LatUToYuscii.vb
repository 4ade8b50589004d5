''' <summary>
''' Converts strings laid out as pairs of code units, each a character followed by a flag unit, into
''' a new string, in two variants. The Cyrillic variant can merge two consecutive pairs into one
''' output letter, while the Latin variant converts pair by pair. Every character that is not merged
''' goes through GetAdequateAscii, whose result becomes one output character. Right after that call,
''' when m_MapIndex is nonzero, an entry from mapDC or map is placed before that character. These
''' module fields are read here but not assigned in this module, so they must hold the intended
''' values before a conversion runs. Output is written into a preallocated buffer with the Mid$
''' statement and trimmed at the end.
''' </summary>
Module modCode2Code
    ''' <summary>
    ''' Second subscript into map or mapDC when the prefix character is looked up.
    ''' </summary>
    Dim m_DestCol As Long
    ''' <summary>
    ''' First subscript into map or mapDC; when it is zero, the prefix lookups are skipped entirely.
    ''' </summary>
    Dim m_MapIndex As Long
    ''' <summary>
    ''' Chooses mapDC when True and map when False for the prefix lookup.
    ''' </summary>
    Dim m_blnDC As Boolean
    ''' <summary>
    ''' Reads Source two units at a time. When the current flag is 0 and the next pair completes a
    ''' known combination, both pairs become one letter: D with &amp;H7D or &amp;H7E (flag 1) gives
    ''' X, N with j or J gives W, L with j or J gives Q, and the lowercase forms give x, w and q.
    ''' Every other pair is mapped singly.
    ''' </summary>
    Private Function LATUToYUSCIICYR(ByVal Source As String, _
                                           Optional ByVal ConvDj As Boolean = False) As String
        'LATIN to YUSCII CYRILLIC


        Dim SL As Long
        Dim I As Long
        Dim Temp As String
        Dim ch As Long
        SL = Len(Source)
        ' Each pass writes at most two characters (one converted character plus an optional
        ' prefix), so 2*SL always fits; the unused tail is cut off at the end.
        LATUToYUSCIICYR = Space(2 * SL)
        Dim J As Long
        Dim strDest As Long
        strDest = 1
        For I = 1 To SL
            ch = AscW(Mid$(Source, I, 1))
            If I < SL Then
                J = AscW(Mid$(Source, I + 1, 1))
                ' A flag of 0 or 1 selects mode 2 of GetAdequateAscii; larger flags take the mode
                ' 0 branch further down.
                If J <= 1 Then
                    If J = 0 Then
                        ' A combination needs the whole next pair: I + 2 < SL guarantees positions
                        ' I+2 and I+3 exist. For example, SL=4 with I=1 reads positions 3 and 4,
                        ' while SL=3 fails the test and the character is mapped singly.
                        If I + 2 < SL Then
                            Select Case ch
                                Case Asc("D")
                                    If (AscW(Mid$(Source, I + 2, 1)) = &H7D Or AscW(Mid$(Source, I + 2, 1)) = &H7E) And AscW(Mid$(Source, I + 3, 1)) = 1 Then
                                        Temp = "X"
                                        I = I + 2
                                    Else
                                        ' No combination matched, so the character is converted
                                        ' alone with its flag and the table prefix is prepended
                                        ' when the entry is not negative.
                                        Temp = ChrW(GetAdequateAscii(ch, J, 2, 0, 0, 0, 0))
                                        If m_MapIndex Then
                                            If m_blnDC Then
                                                If mapDC(m_MapIndex, m_DestCol, 2) >= 0 Then
                                                    Temp = ChrW(mapDC(m_MapIndex, m_DestCol, 2)) & Temp
                                                End If
                                            Else
                                                If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                                                    Temp = ChrW(map(m_MapIndex, m_DestCol, 2)) & Temp
                                                End If
                                            End If
                                        End If
                                    End If
                                Case Asc("d")
                                    ' Lowercase d accepts only &H7E in the following pair, still
                                    ' requiring flag 1 there.
                                    If AscW(Mid$(Source, I + 2, 1)) = &H7E And AscW(Mid$(Source, I + 3, 1)) = 1 Then
                                        Temp = "x"
                                        I = I + 2
                                    Else
                                        Temp = ChrW(GetAdequateAscii(ch, J, 2, 0, 0, 0, 0))
                                        If m_MapIndex Then
                                            If m_blnDC Then
                                                If mapDC(m_MapIndex, m_DestCol, 2) >= 0 Then
                                                    Temp = ChrW(mapDC(m_MapIndex, m_DestCol, 2)) & Temp
                                                End If
                                            Else
                                                If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                                                    Temp = ChrW(map(m_MapIndex, m_DestCol, 2)) & Temp
                                                End If
                                            End If
                                        End If
                                    End If
                                Case Asc("N")
                                    If (AscW(Mid$(Source, I + 2, 1)) = Asc("j") Or AscW(Mid$(Source, I + 2, 1)) = Asc("J")) And AscW(Mid$(Source, I + 3, 1)) = 0 Then
                                        Temp = "W"
                                        I = I + 2
                                    Else
                                        Temp = ChrW(GetAdequateAscii(ch, J, 2, 0, 0, 0, 0))
                                        If m_MapIndex Then
                                            If m_blnDC Then
                                                If mapDC(m_MapIndex, m_DestCol, 2) >= 0 Then
                                                    Temp = ChrW(mapDC(m_MapIndex, m_DestCol, 2)) & Temp
                                                End If
                                            Else
                                                If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                                                    Temp = ChrW(map(m_MapIndex, m_DestCol, 2)) & Temp
                                                End If
                                            End If
                                        End If
                                    End If
                                Case Asc("n")
                                    ' Only lowercase j completes this one; n followed by J is
                                    ' converted singly.
                                    If AscW(Mid$(Source, I + 2, 1)) = Asc("j") And AscW(Mid$(Source, I + 3, 1)) = 0 Then
                                        Temp = "w"
                                        I = I + 2
                                    Else
                                        Temp = ChrW(GetAdequateAscii(ch, J, 2, 0, 0, 0, 0))
                                        If m_MapIndex Then
                                            If m_blnDC Then
                                                If mapDC(m_MapIndex, m_DestCol, 2) >= 0 Then
                                                    Temp = ChrW(mapDC(m_MapIndex, m_DestCol, 2)) & Temp
                                                End If
                                            Else
                                                If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                                                    Temp = ChrW(map(m_MapIndex, m_DestCol, 2)) & Temp
                                                End If
                                            End If
                                        End If
                                    End If
                                Case Asc("L")
                                    ' Same rule as N: L followed by j or J, with both flags 0,
                                    ' becomes Q.
                                    If (AscW(Mid$(Source, I + 2, 1)) = Asc("j") Or _
                                        AscW(Mid$(Source, I + 2, 1)) = Asc("J")) And _
                                         AscW(Mid$(Source, I + 3, 1)) = 0 Then
                                        Temp = "Q"
                                        I = I + 2
                                    Else
                                        Temp = ChrW(GetAdequateAscii(ch, J, 2, 0, 0, 0, 0))
                                        If m_MapIndex Then
                                            If m_blnDC Then
                                                If mapDC(m_MapIndex, m_DestCol, 2) >= 0 Then
                                                    Temp = ChrW(mapDC(m_MapIndex, m_DestCol, 2)) & Temp
                                                End If
                                            Else
                                                If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                                                    Temp = ChrW(map(m_MapIndex, m_DestCol, 2)) & Temp
                                                End If
                                            End If
                                        End If
                                    End If
                                Case Asc("l")
                                    If AscW(Mid$(Source, I + 2, 1)) = Asc("j") And _
                                        AscW(Mid$(Source, I + 3, 1)) = 0 Then
                                        Temp = "q"
                                        I = I + 2
                                    Else
                                        Temp = ChrW(GetAdequateAscii(ch, J, 2, 0, 0, 0, 0))
                                        If m_MapIndex Then
                                            If m_blnDC Then
                                                If mapDC(m_MapIndex, m_DestCol, 2) >= 0 Then
                                                    Temp = ChrW(mapDC(m_MapIndex, m_DestCol, 2)) & Temp
                                                End If
                                            Else
                                                If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                                                    Temp = ChrW(map(m_MapIndex, m_DestCol, 2)) & Temp
                                                End If
                                            End If
                                        End If
                                    End If
                                ' Any other character with flag 0 is converted singly in mode 2.
                                Case Else
                                    Temp = ChrW(GetAdequateAscii(ch, J, 2, 0, 0, 0, 0))
                                    If m_MapIndex Then
                                        If m_blnDC Then
                                            If mapDC(m_MapIndex, m_DestCol, 2) >= 0 Then
                                                Temp = ChrW(mapDC(m_MapIndex, m_DestCol, 2)) & Temp
                                            End If
                                        Else
                                            If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                                                Temp = ChrW(map(m_MapIndex, m_DestCol, 2)) & Temp
                                            End If
                                        End If
                                    End If
                            End Select
                        Else
                            ' Reached when fewer than one full pair follows, so no combination can
                            ' form.
                            Temp = ChrW(GetAdequateAscii(ch, J, 2, 0, 0, 0, 0))
                            If m_MapIndex Then
                                If m_blnDC Then
                                    If mapDC(m_MapIndex, m_DestCol, 2) >= 0 Then
                                        Temp = ChrW(mapDC(m_MapIndex, m_DestCol, 2)) & Temp
                                    End If
                                Else
                                    If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                                        Temp = ChrW(map(m_MapIndex, m_DestCol, 2)) & Temp
                                    End If
                                End If
                            End If
                        End If
                    Else
                        ' Reached when the flag is at most 1 but not 0, so a pair flagged 1 never
                        ' starts a combination.
                        Temp = ChrW(GetAdequateAscii(ch, J, 2, 0, 0, 0, 0))
                        If m_MapIndex Then
                            If m_blnDC Then
                                If mapDC(m_MapIndex, m_DestCol, 2) >= 0 Then
                                    Temp = ChrW(mapDC(m_MapIndex, m_DestCol, 2)) & Temp
                                End If
                            Else
                                If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                                    Temp = ChrW(map(m_MapIndex, m_DestCol, 2)) & Temp
                                End If
                            End If
                        End If
                    End If
                Else
                    ' Flags above 1 are forwarded to GetAdequateAscii with mode 0 instead of mode
                    ' 2.
                    Temp = ChrW(GetAdequateAscii(ch, J, 0, 0, 0, 0, 0))
                    If m_MapIndex Then
                        If m_blnDC Then
                            If mapDC(m_MapIndex, m_DestCol, 2) >= 0 Then
                                Temp = ChrW(mapDC(m_MapIndex, m_DestCol, 2)) & Temp
                            End If
                        Else
                            If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                                Temp = ChrW(map(m_MapIndex, m_DestCol, 2)) & Temp
                            End If
                        End If
                    End If
                End If
            Else
                ' Odd-length Source: the final character has no flag, so -1 is passed in its
                ' place.
                Temp = ChrW(GetAdequateAscii(ch, -1, 0, 0, 0, 0, 0))
                If m_MapIndex Then
                    If m_blnDC Then
                        If mapDC(m_MapIndex, m_DestCol, 2) >= 0 Then
                            Temp = ChrW(mapDC(m_MapIndex, m_DestCol, 2)) & Temp
                        End If
                    Else
                        If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                            Temp = ChrW(map(m_MapIndex, m_DestCol, 2)) & Temp
                        End If
                    End If
                End If
            End If
            ' Skips the flag unit; without this step flags would be read as characters on the next
            ' pass.
            I = I + 1
            J = Len(Temp)
            ' The Mid$ statement overwrites in place at strDest, so the buffer never grows;
            ' strDest always points one past the last written character.
            Mid$(LATUToYUSCIICYR, strDest, J) = Temp
            strDest = strDest + J
        Next I
        ' Trims the unused tail. For an empty Source the loop never runs and the result is an
        ' empty string.
        LATUToYUSCIICYR = Left$(LATUToYUSCIICYR, strDest - 1)
    End Function
    ''' <summary>
    ''' Pairwise conversion with no merging of combinations: each pair gives one GetAdequateAscii
    ''' result, optionally preceded by an entry from map or mapDC.
    ''' </summary>
    Private Function LATUToYUSCIILAT(ByVal Source As String, _
                                        Optional ByVal ConvDj As Boolean = False) As String
        'LATIN to YUSCII LATIN
        Dim SL As Long
        Dim I As Long
        Dim Temp As String
        Dim ch As Long
        SL = Len(Source)
        ' Sized the same way as the Cyrillic variant: at most two output characters per pair.
        LATUToYUSCIILAT = Space(2 * SL)
        Dim J As Long
        Dim strDest As Long
        strDest = 1
        ' Unlike the Cyrillic variant, the flag skip happens inside the branches below rather than
        ' at the bottom of the loop.
        For I = 1 To SL
            ch = AscW(Mid$(Source, I, 1))
            If I < SL Then
                J = AscW(Mid$(Source, I + 1, 1))
                ' A flag of 0 or 1 is forwarded with mode 2. Any larger flag is not forwarded; the
                ' character is converted with -1 and mode 0, whereas the Cyrillic variant passes
                ' it on.
                If J <= 1 Then
                    Temp = ChrW(GetAdequateAscii(ch, J, 2, 0, 0, 0, 0))
                    If m_MapIndex Then
                        If m_blnDC Then
                            If mapDC(m_MapIndex, m_DestCol, 2) >= 0 Then
                                Temp = ChrW(mapDC(m_MapIndex, m_DestCol, 2)) & Temp
                            End If
                        Else
                            If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                                Temp = ChrW(map(m_MapIndex, m_DestCol, 2)) & Temp
                            End If
                        End If
                    End If
                    ' Both branches skip the flag unit so the next pass starts on a character; for
                    ' example, SL=5 visits I=1, 3 and 5.
                    I = I + 1
                Else
                    Temp = ChrW(GetAdequateAscii(ch, -1, 0, 0, 0, 0, 0))
                    If m_MapIndex Then
                        If m_blnDC Then
                            If mapDC(m_MapIndex, m_DestCol, 2) >= 0 Then
                                Temp = ChrW(mapDC(m_MapIndex, m_DestCol, 2)) & Temp
                            End If
                        Else
                            If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                                Temp = ChrW(map(m_MapIndex, m_DestCol, 2)) & Temp
                            End If
                        End If
                    End If
                    I = I + 1

                End If
            Else
                ' With SL=5, I=5 lands here: the trailing character is converted with -1, and no
                ' increment is needed because the loop ends.
                Temp = ChrW(GetAdequateAscii(ch, -1, 0, 0, 0, 0, 0))
                If m_MapIndex Then
                    If m_blnDC Then
                        If mapDC(m_MapIndex, m_DestCol, 2) >= 0 Then
                            Temp = ChrW(mapDC(m_MapIndex, m_DestCol, 2)) & Temp
                        End If
                    Else
                        If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                            Temp = ChrW(map(m_MapIndex, m_DestCol, 2)) & Temp
                        End If
                    End If
                End If
            End If
            ' Temp is one or two characters long, depending on whether a prefix was added.
            J = Len(Temp)
            Mid$(LATUToYUSCIILAT, strDest, J) = Temp
            strDest = strDest + J
        Next I
        ' Drops the part of the 2*SL buffer that was never written.
        LATUToYUSCIILAT = Left$(LATUToYUSCIILAT, strDest - 1)
    End Function
End Module
