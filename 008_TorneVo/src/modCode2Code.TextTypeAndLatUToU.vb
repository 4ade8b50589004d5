' Converts text stored as pairs of characters into a new sequence of character pairs. LATUToCYRU
' does the conversion and LATUToLATU hands its input back unchanged. LATUToCYRU walks the source
' one pair at a time and looks ahead one pair so that certain two-pair sequences merge into a
' single fixed output pair. Every other pair gets its first output character from GetAdequateAscii
' and its second from the module arrays map or mapDC. The array, row and column are chosen by the
' module fields m_blnDC, m_MapIndex and m_DestCol, which are read right after each
' GetAdequateAscii call. TextType gives each text form a fixed integer from 1 to 10.
Partial Module modCode2Code
    'Lokalne promenljive

    Public Enum TextType As Integer
        ''' <summary>
        ''' Numbering starts at 1, so a TextType of 0 matches no member. Each value is set
        ''' explicitly, so reordering the members does not change the stored integers.
        ''' </summary>
        LAT1250 = 1
        CYR1251 = 2
        YUSCIICYR = 3
        YUSCIILAT = 4
        CYROFFICE = 5
        CYRUTF8 = 6
        LATUTF8 = 7
        CYRU = 8
        LATU = 9
        AMERICKI = 10
    End Enum

    ''' <summary>
    ''' Reads Source in pairs of characters and writes exactly two output characters per pair into a
    ''' preallocated buffer. For example, a four-character source with codes 76, 0, 106, 0 matches
    ''' the sequence test under Case 76 and yields Chr(9) &amp; Chr(4), so both pairs collapse into
    ''' one two-character result. An empty Source skips the loop and returns an empty string.
    ''' </summary>
    Private Function LATUToCYRU(ByVal Source As String, Optional ByVal ConvDj As Boolean = False) As String
        Dim lngSourceLen As Long
        Dim strTempDest As String
        Dim lngCurrentSourceAscII As Long
        Dim strCurrentChar As String
        Dim lngResultLen As Long
        Dim lngCurrentDestAscII As Long
        Dim i As Long
        Dim j As Long

        'OK here are most unfriendly things ever...
        lngSourceLen = Len(Source)
        ' Each pair writes two characters, and a lone trailing character also writes two, so the
        ' output is at most one character longer than Source. Twice the source length therefore
        ' leaves room for every Mid write below.
        strTempDest = Space(2 * lngSourceLen)
        ' lngResultLen is the 1-based position of the next free slot in strTempDest, not a length,
        ' which is why the final Left trims at lngResultLen - 1.
        lngResultLen = 1

        ' The loop steps two characters at a time. The explicit i = i + 1 at the end of the body
        ' plus Next moves to the next pair, and a merged sequence adds a further 2 to skip the
        ' pair it consumed.
        For i = 1 To lngSourceLen
            lngCurrentSourceAscII = AscW(Mid(Source, i, 1))
            ' A second character exists only while i < lngSourceLen. For an odd-length source the
            ' final character falls to the Else branch and is converted alone.
            If i < lngSourceLen Then
                ' Despite its name, lngCurrentDestAscII holds the second character of the current
                ' source pair, and it is passed to GetAdequateAscii along with the first.
                lngCurrentDestAscII = AscW(Mid(Source, (i + 1), 1))
                ' The second character of the pair picks the route. A value of 0 allows the
                ' sequence checks. A value of 1 or any other value goes straight to
                ' GetAdequateAscii, with third argument 2 for values 0 and 1 and 0 for all the
                ' rest.
                Select Case lngCurrentDestAscII
                    Case 0
                        ' The look-ahead reads positions i + 2 and i + 3, so it runs only when i +
                        ' 2 < lngSourceLen, meaning a whole following pair exists. With a
                        ' six-character source, i = 3 tests 5 < 6 and may look ahead, while i = 5
                        ' fails and its pair is converted singly under Case False.
                        Select Case i + 2 < lngSourceLen
                            Case True
                                Select Case lngCurrentSourceAscII
                                    ' Each of the six codes in this Select can start a two-pair
                                    ' sequence, and the accepted following pair differs by case.
                                    ' 68 takes 125 or 126 with 1; 100 takes only 126 with 1; 76
                                    ' and 78 take 106 or 74 with 0; 108 and 110 take only 106 with
                                    ' 0. A new sequence therefore needs its own Case and its own
                                    ' matching condition.
                                    Case Is = 68
                                        If (AscW(Mid(Source, i + 2, 1)) = 125 Or _
                                            AscW(Mid(Source, i + 2, 1)) = 126) And _
                                            AscW(Mid(Source, i + 3, 1)) = 1 Then
                                            ' The merged output pair comes straight from these
                                            ' constants. Neither GetAdequateAscii nor the map
                                            ' arrays are consulted for it.
                                            strCurrentChar = Chr(15) & Chr(4)
                                            ' Adding 2 here, together with the i = i + 1 at the
                                            ' end and Next, moves i four places, so the following
                                            ' pair is not converted a second time.
                                            i = i + 2
                                        Else
                                            ' When the following pair does not complete a
                                            ' sequence, this pair is converted on its own, exactly
                                            ' as in the Case Else below.
                                            strCurrentChar = ChrW(GetAdequateAscii(lngCurrentSourceAscII, lngCurrentDestAscII, 2, 0, 0, 0, 0))
                                            ' The second output character depends on module state
                                            ' read after GetAdequateAscii returns. With m_MapIndex
                                            ' equal to 0 it is vbNullChar. Otherwise it is
                                            ' map(m_MapIndex, m_DestCol, 1), or the mapDC entry at
                                            ' the same indices when m_blnDC is True.
                                            If m_MapIndex <> 0 Then
                                                If m_blnDC Then
                                                    ' A negative entry is never passed to ChrW;
                                                    ' vbNullChar is written in its place, so the pair
                                                    ' still yields two output characters.
                                                    If mapDC(m_MapIndex, m_DestCol, 1) >= 0 Then
                                                        strCurrentChar = strCurrentChar & ChrW(mapDC(m_MapIndex, m_DestCol, 1))
                                                    Else
                                                        strCurrentChar = strCurrentChar & vbNullChar
                                                    End If
                                                Else
                                                    If map(m_MapIndex, m_DestCol, 1) >= 0 Then
                                                        strCurrentChar = strCurrentChar & ChrW(map(m_MapIndex, m_DestCol, 1))
                                                    Else
                                                        strCurrentChar = strCurrentChar & vbNullChar
                                                    End If
                                                End If
                                            Else
                                                strCurrentChar = strCurrentChar & vbNullChar
                                            End If
                                        End If
                                    ' Unlike 68, code 100 merges only when the following code is
                                    ' 126. A following 125 with second character 1 takes the
                                    ' single-pair path.
                                    Case Is = 100
                                        If AscW(Mid(Source, i + 2, 1)) = 126 And AscW(Mid(Source, i + 3, 1)) = 1 Then
                                            strCurrentChar = Chr(95) & Chr(4)
                                            i = i + 2
                                        Else
                                            strCurrentChar = ChrW(GetAdequateAscii(lngCurrentSourceAscII, lngCurrentDestAscII, 2, 0, 0, 0, 0))
                                            If m_MapIndex <> 0 Then
                                                If m_blnDC Then
                                                    If mapDC(m_MapIndex, m_DestCol, 1) >= 0 Then
                                                        strCurrentChar = strCurrentChar & ChrW(mapDC(m_MapIndex, m_DestCol, 1))
                                                    Else
                                                        strCurrentChar = strCurrentChar & vbNullChar
                                                    End If
                                                Else
                                                    If map(m_MapIndex, m_DestCol, 1) >= 0 Then
                                                        strCurrentChar = strCurrentChar & ChrW(map(m_MapIndex, m_DestCol, 1))
                                                    Else
                                                        strCurrentChar = strCurrentChar & vbNullChar
                                                    End If
                                                End If
                                            Else
                                                strCurrentChar = strCurrentChar & vbNullChar
                                            End If
                                        End If

                                    ' For 76 and 78 the following pair must have second character
                                    ' 0, and either 106 or 74 is accepted as its first character.
                                    Case Is = 76
                                        If (AscW(Mid(Source, i + 2, 1)) = 106 Or AscW(Mid(Source, i + 2, 1)) = 74) _
                                            And AscW(Mid(Source, i + 3, 1)) = 0 Then
                                            strCurrentChar = Chr(9) & Chr(4)
                                            i = i + 2
                                        Else
                                            strCurrentChar = ChrW(GetAdequateAscii(lngCurrentSourceAscII, lngCurrentDestAscII, 2, 0, 0, 0, 0))
                                            If m_MapIndex <> 0 Then
                                                If m_blnDC Then
                                                    If mapDC(m_MapIndex, m_DestCol, 1) >= 0 Then
                                                        strCurrentChar = strCurrentChar & ChrW(mapDC(m_MapIndex, m_DestCol, 1))
                                                    Else
                                                        strCurrentChar = strCurrentChar & vbNullChar
                                                    End If
                                                Else
                                                    If map(m_MapIndex, m_DestCol, 1) >= 0 Then
                                                        strCurrentChar = strCurrentChar & ChrW(map(m_MapIndex, m_DestCol, 1))
                                                    Else
                                                        strCurrentChar = strCurrentChar & vbNullChar
                                                    End If
                                                End If
                                            Else
                                                strCurrentChar = strCurrentChar & vbNullChar
                                            End If
                                        End If

                                    Case Is = 78
                                        If (AscW(Mid(Source, i + 2, 1)) = 106 Or AscW(Mid(Source, i + 2, 1)) = 74) _
                                            And AscW(Mid(Source, i + 3, 1)) = 0 Then
                                            strCurrentChar = Chr(10) & Chr(4)
                                            i = i + 2
                                        Else
                                            strCurrentChar = ChrW(GetAdequateAscii(lngCurrentSourceAscII, lngCurrentDestAscII, 2, 0, 0, 0, 0))
                                            If m_MapIndex <> 0 Then
                                                If m_blnDC Then
                                                    If mapDC(m_MapIndex, m_DestCol, 1) >= 0 Then
                                                        strCurrentChar = strCurrentChar & ChrW(mapDC(m_MapIndex, m_DestCol, 1))
                                                    Else
                                                        strCurrentChar = strCurrentChar & vbNullChar
                                                    End If
                                                Else
                                                    If map(m_MapIndex, m_DestCol, 1) >= 0 Then
                                                        strCurrentChar = strCurrentChar & ChrW(map(m_MapIndex, m_DestCol, 1))
                                                    Else
                                                        strCurrentChar = strCurrentChar & vbNullChar
                                                    End If
                                                End If
                                            Else
                                                strCurrentChar = strCurrentChar & vbNullChar
                                            End If
                                        End If

                                    ' For 108 and 110 only 106 is accepted as the following first
                                    ' character. A following 74 is converted as its own pair on
                                    ' the next step.
                                    Case Is = 108
                                        If AscW(Mid(Source, i + 2, 1)) = 106 And AscW(Mid(Source, i + 3, 1)) = 0 Then
                                            strCurrentChar = Chr(89) & Chr(4)
                                            i = i + 2
                                        Else
                                            strCurrentChar = ChrW(GetAdequateAscii(lngCurrentSourceAscII, lngCurrentDestAscII, 2, 0, 0, 0, 0))
                                            If m_MapIndex <> 0 Then
                                                If m_blnDC Then
                                                    If mapDC(m_MapIndex, m_DestCol, 1) >= 0 Then
                                                        strCurrentChar = strCurrentChar & ChrW(mapDC(m_MapIndex, m_DestCol, 1))
                                                    Else
                                                        strCurrentChar = strCurrentChar & vbNullChar
                                                    End If
                                                Else
                                                    If map(m_MapIndex, m_DestCol, 1) >= 0 Then
                                                        strCurrentChar = strCurrentChar & ChrW(map(m_MapIndex, m_DestCol, 1))
                                                    Else
                                                        strCurrentChar = strCurrentChar & vbNullChar
                                                    End If
                                                End If
                                            Else
                                                strCurrentChar = strCurrentChar & vbNullChar
                                            End If
                                        End If

                                    Case Is = 110
                                        If AscW(Mid(Source, i + 2, 1)) = 106 And AscW(Mid(Source, i + 3, 1)) = 0 Then
                                            strCurrentChar = Chr(90) & Chr(4)
                                            i = i + 2
                                        Else
                                            strCurrentChar = ChrW(GetAdequateAscii(lngCurrentSourceAscII, lngCurrentDestAscII, 2, 0, 0, 0, 0))
                                            If m_MapIndex <> 0 Then
                                                If m_blnDC Then
                                                    If mapDC(m_MapIndex, m_DestCol, 1) >= 0 Then
                                                        strCurrentChar = strCurrentChar & ChrW(mapDC(m_MapIndex, m_DestCol, 1))
                                                    Else
                                                        strCurrentChar = strCurrentChar & vbNullChar
                                                    End If
                                                Else
                                                    If map(m_MapIndex, m_DestCol, 1) >= 0 Then
                                                        strCurrentChar = strCurrentChar & ChrW(map(m_MapIndex, m_DestCol, 1))
                                                    Else
                                                        strCurrentChar = strCurrentChar & vbNullChar
                                                    End If
                                                End If
                                            Else
                                                strCurrentChar = strCurrentChar & vbNullChar
                                            End If
                                        End If

                                    ' Any other code with second character 0 is converted singly,
                                    ' without looking ahead.
                                    Case Else
                                        strCurrentChar = ChrW(GetAdequateAscii(lngCurrentSourceAscII, lngCurrentDestAscII, 2, 0, 0, 0, 0))
                                        If m_MapIndex <> 0 Then
                                            If m_blnDC Then
                                                If mapDC(m_MapIndex, m_DestCol, 1) >= 0 Then
                                                    strCurrentChar = strCurrentChar & ChrW(mapDC(m_MapIndex, m_DestCol, 1))
                                                Else
                                                    strCurrentChar = strCurrentChar & vbNullChar
                                                End If
                                            Else
                                                If map(m_MapIndex, m_DestCol, 1) >= 0 Then
                                                    strCurrentChar = strCurrentChar & ChrW(map(m_MapIndex, m_DestCol, 1))
                                                Else
                                                    strCurrentChar = strCurrentChar & vbNullChar
                                                End If
                                            End If
                                        Else
                                            strCurrentChar = strCurrentChar & vbNullChar
                                        End If
                                End Select
                            ' Reached for a pair with second character 0 when no whole pair
                            ' follows it, so even 68 or 76 is converted singly here.
                            Case False
                                strCurrentChar = ChrW(GetAdequateAscii(lngCurrentSourceAscII, lngCurrentDestAscII, 2, 0, 0, 0, 0))
                                If m_MapIndex <> 0 Then
                                    If m_blnDC Then
                                        If mapDC(m_MapIndex, m_DestCol, 1) >= 0 Then
                                            strCurrentChar = strCurrentChar & ChrW(mapDC(m_MapIndex, m_DestCol, 1))
                                        Else
                                            strCurrentChar = strCurrentChar & vbNullChar
                                        End If
                                    Else
                                        If map(m_MapIndex, m_DestCol, 1) >= 0 Then
                                            strCurrentChar = strCurrentChar & ChrW(map(m_MapIndex, m_DestCol, 1))
                                        Else
                                            strCurrentChar = strCurrentChar & vbNullChar
                                        End If
                                    End If
                                Else
                                    strCurrentChar = strCurrentChar & vbNullChar
                                End If
                        End Select
                    ' A pair whose second character is 1 is converted singly, using the same third
                    ' argument 2 as pairs with second character 0.
                    Case 1
                        strCurrentChar = ChrW(GetAdequateAscii(lngCurrentSourceAscII, lngCurrentDestAscII, 2, 0, 0, 0, 0))
                        If m_MapIndex <> 0 Then
                            If m_blnDC Then
                                If mapDC(m_MapIndex, m_DestCol, 1) >= 0 Then
                                    strCurrentChar = strCurrentChar & ChrW(mapDC(m_MapIndex, m_DestCol, 1))
                                Else
                                    strCurrentChar = strCurrentChar & vbNullChar
                                End If
                            Else
                                If map(m_MapIndex, m_DestCol, 1) >= 0 Then
                                    strCurrentChar = strCurrentChar & ChrW(map(m_MapIndex, m_DestCol, 1))
                                Else
                                    strCurrentChar = strCurrentChar & vbNullChar
                                End If
                            End If
                        Else
                            strCurrentChar = strCurrentChar & vbNullChar
                        End If
                    Case Else
                        ' For any other second character, the third argument to GetAdequateAscii
                        ' is 0 instead of 2.
                        strCurrentChar = ChrW(GetAdequateAscii(lngCurrentSourceAscII, lngCurrentDestAscII, 0, 0, 0, 0, 0))
                        If m_MapIndex <> 0 Then
                            If m_blnDC Then
                                If mapDC(m_MapIndex, m_DestCol, 1) >= 0 Then
                                    strCurrentChar = strCurrentChar & ChrW(mapDC(m_MapIndex, m_DestCol, 1))
                                Else
                                    strCurrentChar = strCurrentChar & vbNullChar
                                End If
                            Else
                                If map(m_MapIndex, m_DestCol, 1) >= 0 Then
                                    strCurrentChar = strCurrentChar & ChrW(map(m_MapIndex, m_DestCol, 1))
                                Else
                                    strCurrentChar = strCurrentChar & vbNullChar
                                End If
                            End If
                        Else
                            strCurrentChar = strCurrentChar & vbNullChar
                        End If
                End Select
            Else
                ' A lone trailing character has no partner, so -1 is passed in place of the second
                ' character. It still produces two output characters through the same map lookup.
                strCurrentChar = ChrW(GetAdequateAscii(lngCurrentSourceAscII, -1, 0, 0, 0, 0, 0))
                If m_MapIndex <> 0 Then
                    If m_blnDC Then
                        If mapDC(m_MapIndex, m_DestCol, 1) >= 0 Then
                            strCurrentChar = strCurrentChar & ChrW(mapDC(m_MapIndex, m_DestCol, 1))
                        Else
                            strCurrentChar = strCurrentChar & vbNullChar
                        End If
                    Else
                        If map(m_MapIndex, m_DestCol, 1) >= 0 Then
                            strCurrentChar = strCurrentChar & ChrW(map(m_MapIndex, m_DestCol, 1))
                        Else
                            strCurrentChar = strCurrentChar & vbNullChar
                        End If
                    End If
                Else
                    strCurrentChar = strCurrentChar & vbNullChar
                End If
            End If
            ' Together with Next, this moves i past the second character of the pair just handled.
            i = i + 1
            j = Len(strCurrentChar)
            ' Used as a statement, Mid overwrites j characters of the space-filled buffer in
            ' place, starting at lngResultLen.
            Mid(strTempDest, lngResultLen, j) = strCurrentChar
            lngResultLen = lngResultLen + j
        Next i

        ' Drops the unused tail of spaces. lngResultLen - 1 is the number of characters written,
        ' which is 0 for an empty source.
        strTempDest = Left(strTempDest, lngResultLen - 1)
        LATUToCYRU = strTempDest
    End Function

    ''' <summary>
    ''' Returns Source unchanged and ignores ConvDj. Its signature matches LATUToCYRU.
    ''' </summary>
    Private Function LATUToLATU(ByVal Source As String, Optional ByVal ConvDj As Boolean = False) As String
        LATUToLATU = Source
    End Function

End Module
