' Converts strings that are read two characters at a time, where the second character of each pair
' acts as a selector for how the first is converted. Each pair goes through GetAdequateAscii, and
' a few fixed sequences are replaced by literal digraphs or single letters instead. When the
' module field m_MapIndex is nonzero, a character is put in front of each converted character.
' That character comes from map, or from mapDC when m_blnDC is set, at row m_MapIndex and column
' m_DestCol, so those fields must be set before either function runs. Both functions write into a
' pre-sized buffer and trim it at the end.
Option Strict Off
Option Explicit On

Imports ADODB

Partial Module modCode2Code

    ''' <summary>
    ''' Walks Source with a one-character lookahead, and the lookahead value w picks the conversion.
    ''' A value of 0 or 1 sends both codes to GetAdequateAscii, 4 maps six codes to fixed digraphs,
    ''' and anything else converts the current code alone. Every branch taken while a lookahead
    ''' exists advances iTxtPtr once more, so with Next each pass consumes two source characters,
    ''' and only a lone final character is read by itself. For example ChrW(89) &amp; ChrW(4) gives
    ''' "lj".
    ''' </summary>
    Private Function LATUToLAT1250(ByVal Source As String, Optional ByVal ConvDj As Boolean = False) As String
        Dim iTxtPtr As Long, iRetPtr As Long, ch As String, Chrcode As Long, Dest As String, Retval As String, w As Long
        ' A pass emits at most two characters (a map prefix plus the converted character, or a
        ' digraph) and consumes at least one source character, so twice the source length is
        ' enough and the Mid writes below never run past the buffer. An empty Source gives an
        ' empty buffer, no passes and an empty result.
        Dest = Space(Len(Source) * 2)

        iTxtPtr = 1
        iRetPtr = 1
        ' The branches below add to iTxtPtr inside the loop body and Next adds 1 more, so the step
        ' length depends on the branch taken.
        For iTxtPtr = 1 To Len(Source)
            Chrcode = AscW(Mid(Source, iTxtPtr, 1))

            ' The lookahead only happens while a next character exists; the last character of
            ' Source goes to the Else branch and is converted alone, with no selector.
            If iTxtPtr < Len(Source) Then   ' !!! LOOKAHEAD !!!
                w = AscW(Mid(Source, iTxtPtr + 1, 1))

                Select Case w
                    Case 0, 1
                        ch = ChrW(GetAdequateAscii(Chrcode, w, 2))
                        ' An m_MapIndex of 0 disables the prefix. Otherwise the table entry at
                        ' (m_MapIndex, m_DestCol, 2) is prepended only when it is non-negative.
                        ' The entry depends only on module state, not on Chrcode, so the same
                        ' prefix goes before every converted character in the call.
                        If m_MapIndex Then
                            If m_blnDC Then
                                If mapDC(m_MapIndex, m_DestCol, 2) >= 0 Then ch = ChrW(mapDC(m_MapIndex, m_DestCol, 2)) & ch
                            Else
                                If map(m_MapIndex, m_DestCol, 2) >= 0 Then ch = ChrW(map(m_MapIndex, m_DestCol, 2)) & ch
                            End If
                        End If
                        ' Consumes the selector character so it is not converted as a character of
                        ' its own.
                        iTxtPtr = iTxtPtr + 1
                    Case 4
                        ' These six codes become literal two-letter strings and bypass both
                        ' GetAdequateAscii and the map prefix; the selector is still consumed.
                        Select Case Chrcode
                            Case 9
                                ch = "LJ"
                                iTxtPtr = iTxtPtr + 1
                            Case 10
                                ch = "NJ"
                                iTxtPtr = iTxtPtr + 1
                            Case 15
                                ch = "DŽ"
                                iTxtPtr = iTxtPtr + 1
                            Case 89 ' Y
                                ch = "lj"
                                iTxtPtr = iTxtPtr + 1
                            Case 90 ' Z
                                ch = "nj"
                                iTxtPtr = iTxtPtr + 1
                            Case 95 ' _
                                ch = "dž"
                                iTxtPtr = iTxtPtr + 1
                            Case Else
                                ' Codes not listed fall back to GetAdequateAscii with the extra
                                ' arguments 2, 7, 1, 2, 1 for selector 4, then take the same
                                ' optional prefix as the other branches.
                                ch = ChrW(GetAdequateAscii(Chrcode, w, 2, 7, 1, 2, 1))
                                If m_MapIndex Then
                                    If m_blnDC Then
                                        If mapDC(m_MapIndex, m_DestCol, 2) >= 0 Then ch = ChrW(mapDC(m_MapIndex, m_DestCol, 2)) & ch
                                    Else
                                        If map(m_MapIndex, m_DestCol, 2) >= 0 Then ch = ChrW(map(m_MapIndex, m_DestCol, 2)) & ch
                                    End If
                                End If
                                iTxtPtr = iTxtPtr + 1
                        End Select
                    Case Else
                        ch = ChrW(GetAdequateAscii(Chrcode))
                        If m_MapIndex Then
                            If m_blnDC Then
                                If mapDC(m_MapIndex, m_DestCol, 2) >= 0 Then ch = ChrW(mapDC(m_MapIndex, m_DestCol, 2)) & ch
                            Else
                                If map(m_MapIndex, m_DestCol, 2) >= 0 Then ch = ChrW(map(m_MapIndex, m_DestCol, 2)) & ch
                            End If
                        End If
                        iTxtPtr = iTxtPtr + 1
                End Select
            Else
                ch = ChrW(GetAdequateAscii(Chrcode))
                If m_MapIndex Then
                    If m_blnDC Then
                        If mapDC(m_MapIndex, m_DestCol, 2) >= 0 Then ch = ChrW(mapDC(m_MapIndex, m_DestCol, 2)) & ch
                    Else
                        If map(m_MapIndex, m_DestCol, 2) >= 0 Then ch = ChrW(map(m_MapIndex, m_DestCol, 2)) & ch
                    End If
                End If
            End If

            ' w is reused here as the length of the piece just built, which is 1 or 2 characters.
            w = Len(ch)
            ' The Mid statement overwrites the spaces of the pre-sized buffer in place, so no
            ' concatenation is done per character.
            Mid(Dest, iRetPtr, w) = ch
            iRetPtr = iRetPtr + w
        Next iTxtPtr
        ' Trims the unused tail of spaces; iRetPtr is one past the last written position, so
        ' iRetPtr - 1 is the output length.
        Dest = Left(Dest, iRetPtr - 1)

        LATUToLAT1250 = Dest
    End Function

    ''' <summary>
    ''' Follows the same walk as LATUToLAT1250, but selector 0 can start a four-character sequence.
    ''' A letter D, L, N, d, l or n with selector 0, followed by a pair whose code and selector pass
    ''' the tests below, becomes one output letter. Branches here do not advance iTxtPtr themselves
    ''' except on those matches, and a shared increment after the Select consumes the selector. For
    ''' example "L", ChrW(0), "j", ChrW(0) yields "Š": iTxtPtr goes from 1 to 3 in the match, to 4
    ''' at the shared step and to 5 at Next, which ends the loop.
    ''' </summary>
    Private Function LATUToCYR1251(ByVal Source As String, Optional ByVal ConvDj As Boolean = False) As String
        Dim iTxtPtr As Long, iRetPtr As Long, ch As String, Chrcode As Long, Dest As String, Retval As String, w As Long
        Dest = Space(Len(Source) * 2)

        iTxtPtr = 1
        iRetPtr = 1
        For iTxtPtr = 1 To Len(Source)
            Chrcode = AscW(Mid(Source, iTxtPtr, 1))

            If iTxtPtr < Len(Source) Then   ' !!! LOOKAHEAD !!!
                w = AscW(Mid(Source, iTxtPtr + 1, 1))
                Select Case w
                    Case 0
                        ' iTxtPtr + 2 < Len(Source) means positions iTxtPtr + 2 and iTxtPtr + 3
                        ' both exist, so the reads of the following pair stay in range. Closer to
                        ' the end of Source the letter is converted normally.
                        If iTxtPtr + 2 < Len(Source) Then
                            Select Case Chrcode
                                Case 68 ' D
                                    ' Uppercase D matches when the next pair's code is 125 or 126
                                    ' and its selector is 1. Lowercase d below accepts only 126, l
                                    ' and n accept only 106 with selector 0, and L and N also
                                    ' accept 74.
                                    If (AscW(Mid(Source, iTxtPtr + 2, 1)) = 125 Or _
                                        AscW(Mid(Source, iTxtPtr + 2, 1)) = 126) And _
                                        AscW(Mid(Source, iTxtPtr + 3, 1)) = 1 Then
                                        ch = "Ź"
                                        ' Skips both characters of the matched second pair, so
                                        ' with the shared increment and Next four source
                                        ' characters are consumed.
                                        iTxtPtr = iTxtPtr + 2
                                    Else
                                        ch = ChrW(GetAdequateAscii(Chrcode, w, 2))
                                        If m_MapIndex Then
                                            If m_blnDC Then
                                                If mapDC(m_MapIndex, m_DestCol, 2) >= 0 Then ch = ChrW(mapDC(m_MapIndex, m_DestCol, 2)) & ch
                                            Else
                                                If map(m_MapIndex, m_DestCol, 2) >= 0 Then ch = ChrW(map(m_MapIndex, m_DestCol, 2)) & ch
                                            End If
                                        End If
                                    End If
                                Case 76 ' L
                                    If (AscW(Mid(Source, iTxtPtr + 2, 1)) = 106 Or _
                                        AscW(Mid(Source, iTxtPtr + 2, 1)) = 74) And _
                                        AscW(Mid(Source, iTxtPtr + 3, 1)) = 0 Then
                                        ch = "Š"
                                        iTxtPtr = iTxtPtr + 2
                                    Else
                                        ch = ChrW(GetAdequateAscii(Chrcode, w, 2))
                                        If m_MapIndex Then
                                            If m_blnDC Then
                                                If mapDC(m_MapIndex, m_DestCol, 2) >= 0 Then ch = ChrW(mapDC(m_MapIndex, m_DestCol, 2)) & ch
                                            Else
                                                If map(m_MapIndex, m_DestCol, 2) >= 0 Then ch = ChrW(map(m_MapIndex, m_DestCol, 2)) & ch
                                            End If
                                        End If
                                    End If
                                Case 78 ' N
                                    If (AscW(Mid(Source, iTxtPtr + 2, 1)) = 106 Or _
                                        AscW(Mid(Source, iTxtPtr + 2, 1)) = 74) And _
                                        AscW(Mid(Source, iTxtPtr + 3, 1)) = 0 Then
                                        ch = "Ś"
                                        iTxtPtr = iTxtPtr + 2
                                    Else
                                        ch = ChrW(GetAdequateAscii(Chrcode, w, 2))
                                        If m_MapIndex Then
                                            If m_blnDC Then
                                                If mapDC(m_MapIndex, m_DestCol, 2) >= 0 Then ch = ChrW(mapDC(m_MapIndex, m_DestCol, 2)) & ch
                                            Else
                                                If map(m_MapIndex, m_DestCol, 2) >= 0 Then ch = ChrW(map(m_MapIndex, m_DestCol, 2)) & ch
                                            End If
                                        End If
                                    End If
                                Case 100 ' d
                                    If AscW(Mid(Source, iTxtPtr + 2, 1)) = 126 And _
                                        AscW(Mid(Source, iTxtPtr + 3, 1)) = 1 Then
                                        ch = "ź"
                                        iTxtPtr = iTxtPtr + 2
                                    Else
                                        ch = ChrW(GetAdequateAscii(Chrcode, w, 2))
                                        If m_MapIndex Then
                                            If m_blnDC Then
                                                If mapDC(m_MapIndex, m_DestCol, 2) >= 0 Then ch = ChrW(mapDC(m_MapIndex, m_DestCol, 2)) & ch
                                            Else
                                                If map(m_MapIndex, m_DestCol, 2) >= 0 Then ch = ChrW(map(m_MapIndex, m_DestCol, 2)) & ch
                                            End If
                                        End If
                                    End If
                                Case 108 ' l
                                    If AscW(Mid(Source, iTxtPtr + 2, 1)) = 106 And _
                                        AscW(Mid(Source, iTxtPtr + 3, 1)) = 0 Then
                                        ch = "š"
                                        iTxtPtr = iTxtPtr + 2
                                    Else
                                        ch = ChrW(GetAdequateAscii(Chrcode, w, 2))
                                        If m_MapIndex Then
                                            If m_blnDC Then
                                                If mapDC(m_MapIndex, m_DestCol, 2) >= 0 Then ch = ChrW(mapDC(m_MapIndex, m_DestCol, 2)) & ch
                                            Else
                                                If map(m_MapIndex, m_DestCol, 2) >= 0 Then ch = ChrW(map(m_MapIndex, m_DestCol, 2)) & ch
                                            End If
                                        End If
                                    End If
                                Case 110 ' n
                                    If AscW(Mid(Source, iTxtPtr + 2, 1)) = 106 And _
                                        AscW(Mid(Source, iTxtPtr + 3, 1)) = 0 Then
                                        ch = "ś"
                                        iTxtPtr = iTxtPtr + 2
                                    Else
                                        ch = ChrW(GetAdequateAscii(Chrcode, w, 2))
                                        If m_MapIndex Then
                                            If m_blnDC Then
                                                If mapDC(m_MapIndex, m_DestCol, 2) >= 0 Then ch = ChrW(mapDC(m_MapIndex, m_DestCol, 2)) & ch
                                            Else
                                                If map(m_MapIndex, m_DestCol, 2) >= 0 Then ch = ChrW(map(m_MapIndex, m_DestCol, 2)) & ch
                                            End If
                                        End If
                                    End If
                                ' Other letters with selector 0 are converted the same way as
                                ' selector 1.
                                Case Else
                                    ch = ChrW(GetAdequateAscii(Chrcode, w, 2))
                                    If m_MapIndex Then
                                        If m_blnDC Then
                                            If mapDC(m_MapIndex, m_DestCol, 2) >= 0 Then ch = ChrW(mapDC(m_MapIndex, m_DestCol, 2)) & ch
                                        Else
                                            If map(m_MapIndex, m_DestCol, 2) >= 0 Then ch = ChrW(map(m_MapIndex, m_DestCol, 2)) & ch
                                        End If
                                    End If
                            End Select

                        Else
                            ch = ChrW(GetAdequateAscii(Chrcode, w, 2))
                            If m_MapIndex Then
                                If m_blnDC Then
                                    If mapDC(m_MapIndex, m_DestCol, 2) >= 0 Then ch = ChrW(mapDC(m_MapIndex, m_DestCol, 2)) & ch
                                Else
                                    If map(m_MapIndex, m_DestCol, 2) >= 0 Then ch = ChrW(map(m_MapIndex, m_DestCol, 2)) & ch
                                End If
                            End If
                        End If

                    Case 1
                        ch = ChrW(GetAdequateAscii(Chrcode, w, 2))
                        If m_MapIndex Then
                            If m_blnDC Then
                                If mapDC(m_MapIndex, m_DestCol, 2) >= 0 Then ch = ChrW(mapDC(m_MapIndex, m_DestCol, 2)) & ch
                            Else
                                If map(m_MapIndex, m_DestCol, 2) >= 0 Then ch = ChrW(map(m_MapIndex, m_DestCol, 2)) & ch
                            End If
                        End If

                    ' Any selector other than 0 or 1 is passed to GetAdequateAscii without the
                    ' third argument 2, whereas the LATUToLAT1250 fallback passes Chrcode alone.
                    Case Else
                        ch = ChrW(GetAdequateAscii(Chrcode, w))
                        If m_MapIndex Then
                            If m_blnDC Then
                                If mapDC(m_MapIndex, m_DestCol, 2) >= 0 Then ch = ChrW(mapDC(m_MapIndex, m_DestCol, 2)) & ch
                            Else
                                If map(m_MapIndex, m_DestCol, 2) >= 0 Then ch = ChrW(map(m_MapIndex, m_DestCol, 2)) & ch
                            End If
                        End If
                End Select

            Else
                ' The last character has no selector to read, so it is converted alone; the shared
                ' increment below then moves iTxtPtr past Len(Source), which only ends the loop.
                ch = ChrW(GetAdequateAscii(Chrcode))
                If m_MapIndex Then
                    If m_blnDC Then
                        If mapDC(m_MapIndex, m_DestCol, 2) >= 0 Then ch = ChrW(mapDC(m_MapIndex, m_DestCol, 2)) & ch
                    Else
                        If map(m_MapIndex, m_DestCol, 2) >= 0 Then ch = ChrW(map(m_MapIndex, m_DestCol, 2)) & ch
                    End If
                End If
            End If

            ' Consumes the selector for every branch, including the plain ones, which do not
            ' increment on their own.
            iTxtPtr = iTxtPtr + 1

            w = Len(ch)
            Mid(Dest, iRetPtr, w) = ch
            iRetPtr = iRetPtr + w
        Next iTxtPtr
        ' Trims as in LATUToLAT1250; each pass emits at most two characters, so the buffer is
        ' never outgrown.
        Dest = Left(Dest, iRetPtr - 1)

        LATUToCYR1251 = Dest
    End Function

End Module
