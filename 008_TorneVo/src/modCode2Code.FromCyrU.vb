' Converts text from the CYRU form into several target forms, one function per target. Each
' converter walks the source one character at a time, and when the next character's code is 0 or 4
' it consumes both characters as one unit. The code, or the pair of codes, goes to
' GetAdequateAscii, and the module state m_MapIndex, m_blnDC and m_DestCol can then add one more
' character taken from the map or mapDC table. Every converter writes into a space-filled buffer
' twice the source length using Mid$, then trims the unused tail. Three converters replace six
' specific codes that are followed by 4 with fixed strings, and CYRUToCYRU returns its input
' unchanged.
Partial Module modCode2Code
    
''' <summary>
''' Builds the result left to right. Each lone character, or each pair whose second code is 0 or 4,
''' becomes one GetAdequateAscii character, which may get a table character in front of it. Six
''' codes paired with 4 become fixed two-letter strings instead.
''' </summary>
Private Function CYRUToYUSCIILAT(ByVal Source As String, Optional ConvDj As Boolean = False) As String
    Dim s      As String
    Dim i      As Long
    Dim Dest   As String
    Dim curPos As Long
    Dim PrevAs As Long
    Dim CurAs  As Long
    Dim SLen   As Long
    Dim DLen   As Long
    
    SLen = Len(Source)
    ' The buffer allows two output characters per source character, and every branch stays within
    ' that. A lone character yields at most two characters and a pair yields at most two. A Mid$
    ' assignment never lengthens a string, so any output beyond this size would be cut off.
    Dest = Space(2 * SLen)
    curPos = 1
    ' The body also advances i when it consumes a pair, so the second character of a pair is
    ' skipped. For a two-character source whose second code is 4, i goes from 1 to 2 inside the
    ' body and the loop ends after a single pass.
    For i = 1 To SLen
        CurAs = AscW(Mid$(Source, i, 1))
        ' The last character has no following character, so it is always converted alone. Testing
        ' i < SLen first keeps Mid$ from reading past the end of the source.
        If i < SLen Then
            PrevAs = AscW(Mid$(Source, i + 1, 1))
            ' A following code of 0 or 4 joins the two characters into one unit. Both codes go to
            ' GetAdequateAscii, and the follower is never converted on its own.
            If PrevAs = 0 Or PrevAs = 4 Then
                i = i + 1
                If PrevAs = 4 Then
                    ' With a follower of 4, codes 9, 10, 15, 89, 90 and 95 bypass GetAdequateAscii
                    ' and the map tables entirely and emit fixed two-character strings.
                    Select Case CurAs
                    Case 9: s = "LJ"
                    Case 10: s = "NJ"
                    Case 15: s = "D@"
                    Case 89: s = "lj"
                    Case 90: s = "nj"
                    Case 95: s = "d`"
                    Case Else
                        ' All other codes use the pair lookup. If m_MapIndex is nonzero
                        ' afterwards, the entry at third index 2 for column m_DestCol is read from
                        ' mapDC when m_blnDC is set, or from map otherwise. A nonnegative entry is
                        ' prepended as a character, and a negative entry adds nothing.
                        s = ChrW(GetAdequateAscii(CurAs, PrevAs, 2, 0, 0, 0, 0))
                        If m_MapIndex Then
                            If m_blnDC Then
                                If mapDC(m_MapIndex, m_DestCol, 2) >= 0 Then
                                    s = ChrW(mapDC(m_MapIndex, m_DestCol, 2)) & s
                                End If
                            Else
                                If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                                    s = ChrW(map(m_MapIndex, m_DestCol, 2)) & s
                                End If
                            End If
                        End If
                    End Select
                Else
                    ' A follower of 0 gets the same pair lookup and the same prefix rule as the
                    ' follower-4 codes that are not special-cased.
                    s = ChrW(GetAdequateAscii(CurAs, PrevAs, 2, 0, 0, 0, 0))
                    If m_MapIndex Then
                        If m_blnDC Then
                            If mapDC(m_MapIndex, m_DestCol, 2) >= 0 Then
                                s = ChrW(mapDC(m_MapIndex, m_DestCol, 2)) & s
                            End If
                        Else
                            If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                                s = ChrW(map(m_MapIndex, m_DestCol, 2)) & s
                            End If
                        End If
                    End If
                End If
            Else
                ' Any other follower is left for the next iteration. This character is looked up
                ' alone, with -1 as the second code and 0 where the pair lookups pass 2.
                s = ChrW(GetAdequateAscii(CurAs, -1, 0, 0, 0, 0, 0))
                If m_MapIndex Then
                    If m_blnDC Then
                        If mapDC(m_MapIndex, m_DestCol, 2) >= 0 Then
                            s = ChrW(mapDC(m_MapIndex, m_DestCol, 2)) & s
                        End If
                    Else
                        If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                            s = ChrW(map(m_MapIndex, m_DestCol, 2)) & s
                        End If
                    End If
                End If
            End If
        Else
            ' The final character always takes this single-character lookup, because it has no
            ' follower to pair with.
            s = ChrW(GetAdequateAscii(CurAs, -1, 0, 0, 0, 0, 0))
            If m_MapIndex Then
                If m_blnDC Then
                    If mapDC(m_MapIndex, m_DestCol, 2) >= 0 Then
                        s = ChrW(mapDC(m_MapIndex, m_DestCol, 2)) & s
                    End If
                Else
                    If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                        s = ChrW(map(m_MapIndex, m_DestCol, 2)) & s
                    End If
                End If
            End If
        End If
        DLen = Len(s)
        ' Copies the piece into the buffer at curPos and advances by its length, so curPos - 1
        ' always equals the count of characters written so far.
        Mid$(Dest, curPos, DLen) = s
        curPos = curPos + DLen
    Next
    ' Drops the unused space-filled tail. An empty source gives SLen 0, no iterations, and an
    ' empty result.
    Dest = Left$(Dest, curPos - 1)
    CYRUToYUSCIILAT = Dest
End Function
    ''' <summary>
    ''' Uses the same pairing, prefix and buffer scheme as CYRUToYUSCIILAT, but with no fixed
    ''' strings. Followers 0 and 4 both take the pair lookup, and single characters pass 2 rather
    ''' than 0 as the third argument.
    ''' </summary>
    Private Function CYRUToCYROFFICE(ByVal Source As String, Optional ConvDj As Boolean = False) As String
        Dim s      As String
        Dim i      As Long
        Dim Dest   As String
        Dim curPos As Long
        Dim PrevAs As Long
        Dim CurAs  As Long
        Dim SLen   As Long
        Dim DLen   As Long

        SLen = Len(Source)
        Dest = Space(2 * SLen)
        curPos = 1
        For i = 1 To SLen
            CurAs = AscW(Mid$(Source, i, 1))
            If i < SLen Then
                PrevAs = AscW(Mid$(Source, i + 1, 1))
                If PrevAs = 0 Or PrevAs = 4 Then
                    i = i + 1
                    s = ChrW(GetAdequateAscii(CurAs, PrevAs, 2, 0, 0, 0, 0))
                    If m_MapIndex Then
                        If m_blnDC Then
                            If mapDC(m_MapIndex, m_DestCol, 2) >= 0 Then
                                s = ChrW(mapDC(m_MapIndex, m_DestCol, 2)) & s
                            End If
                        Else
                            If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                                s = ChrW(map(m_MapIndex, m_DestCol, 2)) & s
                            End If
                        End If
                    End If
                Else
                    ' The prefix handling is the same in every branch; only the arguments passed
                    ' to GetAdequateAscii differ.
                    s = ChrW(GetAdequateAscii(CurAs, -1, 2, 0, 0, 0, 0))
                    If m_MapIndex Then
                        If m_blnDC Then
                            If mapDC(m_MapIndex, m_DestCol, 2) >= 0 Then
                                s = ChrW(mapDC(m_MapIndex, m_DestCol, 2)) & s
                            End If
                        Else
                            If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                                s = ChrW(map(m_MapIndex, m_DestCol, 2)) & s
                            End If
                        End If
                    End If
                End If
            Else
                s = ChrW(GetAdequateAscii(CurAs, -1, 2, 0, 0, 0, 0))
                If m_MapIndex Then
                    If m_blnDC Then
                        If mapDC(m_MapIndex, m_DestCol, 2) >= 0 Then
                            s = ChrW(mapDC(m_MapIndex, m_DestCol, 2)) & s
                        End If
                    Else
                        If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                            s = ChrW(map(m_MapIndex, m_DestCol, 2)) & s
                        End If
                    End If
                End If
            End If
            ' Each piece is one or two characters long, so a lone character never uses more than
            ' its share of the buffer.
            DLen = Len(s)
            Mid$(Dest, curPos, DLen) = s
            curPos = curPos + DLen
        Next
        Dest = Left$(Dest, curPos - 1)
        CYRUToCYROFFICE = Dest
    End Function
    ''' <summary>
    ''' The body matches CYRUToCYROFFICE code for code, so both return the same text for the same
    ''' input and module state.
    ''' </summary>
    Private Function CYRUToCYRUTF8(ByVal Source As String, Optional ConvDj As Boolean = False) As String
        Dim s      As String
        Dim i      As Long
        Dim Dest   As String
        Dim curPos As Long
        Dim PrevAs As Long
        Dim CurAs  As Long
        Dim SLen   As Long
        Dim DLen   As Long

        SLen = Len(Source)
        Dest = Space(2 * SLen)
        curPos = 1
        For i = 1 To SLen
            CurAs = AscW(Mid$(Source, i, 1))
            If i < SLen Then
                PrevAs = AscW(Mid$(Source, i + 1, 1))
                If PrevAs = 0 Or PrevAs = 4 Then
                    i = i + 1
                    s = ChrW(GetAdequateAscii(CurAs, PrevAs, 2, 0, 0, 0, 0))
                    If m_MapIndex Then
                        If m_blnDC Then
                            If mapDC(m_MapIndex, m_DestCol, 2) >= 0 Then
                                s = ChrW(mapDC(m_MapIndex, m_DestCol, 2)) & s
                            End If
                        Else
                            If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                                s = ChrW(map(m_MapIndex, m_DestCol, 2)) & s
                            End If
                        End If
                    End If
                Else
                    s = ChrW(GetAdequateAscii(CurAs, -1, 2, 0, 0, 0, 0))
                    If m_MapIndex Then
                        If m_blnDC Then
                            If mapDC(m_MapIndex, m_DestCol, 2) >= 0 Then
                                s = ChrW(mapDC(m_MapIndex, m_DestCol, 2)) & s
                            End If
                        Else
                            If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                                s = ChrW(map(m_MapIndex, m_DestCol, 2)) & s
                            End If
                        End If
                    End If
                End If
            Else
                s = ChrW(GetAdequateAscii(CurAs, -1, 2, 0, 0, 0, 0))
                If m_MapIndex Then
                    If m_blnDC Then
                        If mapDC(m_MapIndex, m_DestCol, 2) >= 0 Then
                            s = ChrW(mapDC(m_MapIndex, m_DestCol, 2)) & s
                        End If
                    Else
                        If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                            s = ChrW(map(m_MapIndex, m_DestCol, 2)) & s
                        End If
                    End If
                End If
            End If
            DLen = Len(s)
            Mid$(Dest, curPos, DLen) = s
            curPos = curPos + DLen
        Next
        Dest = Left$(Dest, curPos - 1)
        CYRUToCYRUTF8 = Dest
    End Function
''' <summary>
''' Works like CYRUToYUSCIILAT except for the fixed strings for codes 15 and 95. All other branches,
''' including the single lookups that pass 0 as the third argument, are the same.
''' </summary>
Private Function CYRUToLATUTF8(ByVal Source As String, Optional ConvDj As Boolean = False) As String
    Dim s      As String
    Dim i      As Long
    Dim Dest   As String
    Dim curPos As Long
    Dim PrevAs As Long
    Dim CurAs  As Long
    Dim SLen   As Long
    Dim DLen   As Long
    
    SLen = Len(Source)
    Dest = Space(2 * SLen)
    curPos = 1
    For i = 1 To SLen
        CurAs = AscW(Mid$(Source, i, 1))
        If i < SLen Then
            PrevAs = AscW(Mid$(Source, i + 1, 1))
            If PrevAs = 0 Or PrevAs = 4 Then
                i = i + 1
                If PrevAs = 4 Then
                    Select Case CurAs
                    Case 9: s = "LJ"
                    Case 10: s = "NJ"
                    ' This fixed string and the one for code 95 are three characters long but come
                    ' from a consumed two-character pair, so they still fit within the
                    ' two-per-source buffer.
                    Case 15: s = "DĹ˝"
                    Case 89: s = "lj"
                    Case 90: s = "nj"
                    Case 95: s = "dĹľ"
                    Case Else
                        s = ChrW(GetAdequateAscii(CurAs, PrevAs, 2, 0, 0, 0, 0))
                        If m_MapIndex Then
                            If m_blnDC Then
                                If mapDC(m_MapIndex, m_DestCol, 2) >= 0 Then
                                    s = ChrW(mapDC(m_MapIndex, m_DestCol, 2)) & s
                                End If
                            Else
                                If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                                    s = ChrW(map(m_MapIndex, m_DestCol, 2)) & s
                                End If
                            End If
                        End If
                    End Select
                Else
                    s = ChrW(GetAdequateAscii(CurAs, PrevAs, 2, 0, 0, 0, 0))
                    If m_MapIndex Then
                        If m_blnDC Then
                            If mapDC(m_MapIndex, m_DestCol, 2) >= 0 Then
                                s = ChrW(mapDC(m_MapIndex, m_DestCol, 2)) & s
                            End If
                        Else
                            If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                                s = ChrW(map(m_MapIndex, m_DestCol, 2)) & s
                            End If
                        End If
                    End If
                End If
            Else
                ' Non-pair characters get the single lookup with -1 and 0, exactly as in
                ' CYRUToYUSCIILAT.
                s = ChrW(GetAdequateAscii(CurAs, -1, 0, 0, 0, 0, 0))
                If m_MapIndex Then
                    If m_blnDC Then
                        If mapDC(m_MapIndex, m_DestCol, 2) >= 0 Then
                            s = ChrW(mapDC(m_MapIndex, m_DestCol, 2)) & s
                        End If
                    Else
                        If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                            s = ChrW(map(m_MapIndex, m_DestCol, 2)) & s
                        End If
                    End If
                End If
            End If
        Else
            s = ChrW(GetAdequateAscii(CurAs, -1, 0, 0, 0, 0, 0))
            If m_MapIndex Then
                If m_blnDC Then
                    If mapDC(m_MapIndex, m_DestCol, 2) >= 0 Then
                        s = ChrW(mapDC(m_MapIndex, m_DestCol, 2)) & s
                    End If
                Else
                    If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                        s = ChrW(map(m_MapIndex, m_DestCol, 2)) & s
                    End If
                End If
            End If
        End If
        DLen = Len(s)
        Mid$(Dest, curPos, DLen) = s
        curPos = curPos + DLen
    Next
    ' Trims the buffer to the characters actually written; an empty source again returns an empty
    ' string.
    Dest = Left$(Dest, curPos - 1)
    CYRUToLATUTF8 = Dest
End Function
    ''' <summary>
    ''' Identity conversion: the source is returned as it is, with no lookup and no use of module
    ''' state.
    ''' </summary>
    Private Function CYRUToCYRU(ByVal Source As String, Optional ConvDj As Boolean = False) As String
        CYRUToCYRU = Source
    End Function
    ''' <summary>
    ''' Every looked-up character is followed by a second character. That character comes from third
    ''' index 1 of mapDC or map when m_MapIndex is nonzero and the entry is nonnegative, and is
    ''' Chr(0) otherwise. Here the table character is appended, while the other converters prepend
    ''' it.
    ''' </summary>
    Private Function CYRUToLATU(ByVal Source As String, Optional ConvDj As Boolean = False) As String
    Dim s      As String
    Dim i      As Long
    Dim Dest   As String
    Dim curPos As Long
    Dim PrevAs As Long
    Dim CurAs  As Long
    Dim SLen   As Long
    Dim DLen   As Long
    
    SLen = Len(Source)
    Dest = Space(2 * SLen)
    curPos = 1
    For i = 1 To SLen
        CurAs = AscW(Mid$(Source, i, 1))
        If i < SLen Then
            PrevAs = AscW(Mid$(Source, i + 1, 1))
            If PrevAs = 0 Or PrevAs = 4 Then
                i = i + 1
                If PrevAs = 4 Then
                    Select Case CurAs
                    ' The six fixed results use the same two-per-character form, with each letter
                    ' followed by Chr(0) or Chr(1). Their four characters exactly fill the buffer
                    ' share of the two consumed source characters.
                    Case 9: s = "L" & Chr(0) & "J" & Chr(0)
                    Case 10: s = "N" & Chr(0) & "J" & Chr(0)
                    Case 15: s = "D" & Chr(0) & "}" & Chr(1)
                    Case 89: s = "l" & Chr(0) & "j" & Chr(0)
                    Case 90: s = "n" & Chr(0) & "j" & Chr(0)
                    Case 95: s = "d" & Chr(0) & "~" & Chr(1)
                    Case Else
                        s = ChrW(GetAdequateAscii(CurAs, PrevAs, 2, 0, 0, 0, 0))
                        If m_MapIndex Then
                            If m_blnDC Then
                                If mapDC(m_MapIndex, m_DestCol, 1) >= 0 Then
                                    s = s & ChrW(mapDC(m_MapIndex, m_DestCol, 1))
                                Else
                                    ' A negative table entry still adds Chr(0), so the
                                    ' two-character form holds no matter what the table contains.
                                    s = s + Chr(0)
                                End If
                            Else
                                If map(m_MapIndex, m_DestCol, 1) >= 0 Then
                                    s = s & ChrW(map(m_MapIndex, m_DestCol, 1))
                                Else
                                    s = s + Chr(0)
                                End If
                            End If
                        Else
                            ' When m_MapIndex is zero, Chr(0) is still appended, so every piece
                            ' keeps its second character.
                            s = s + Chr(0)
                        End If
                    End Select
                Else
                    s = ChrW(GetAdequateAscii(CurAs, PrevAs, 2, 0, 0, 0, 0))
                    If m_MapIndex Then
                        If m_blnDC Then
                            If mapDC(m_MapIndex, m_DestCol, 1) >= 0 Then
                                s = s & ChrW(mapDC(m_MapIndex, m_DestCol, 1))
                            Else
                                s = s + Chr(0)
                            End If
                        Else
                            If map(m_MapIndex, m_DestCol, 1) >= 0 Then
                                s = s & ChrW(map(m_MapIndex, m_DestCol, 1))
                            Else
                                s = s + Chr(0)
                            End If
                        End If
                    Else
                        s = s + Chr(0)
                    End If
                End If
            Else
                ' A lone character always yields exactly two characters, which is the most its
                ' share of the buffer allows.
                s = ChrW(GetAdequateAscii(CurAs, -1, 0, 0, 0, 0, 0))
                If m_MapIndex Then
                    If m_blnDC Then
                        If mapDC(m_MapIndex, m_DestCol, 1) >= 0 Then
                            s = s & ChrW(mapDC(m_MapIndex, m_DestCol, 1))
                        Else
                            s = s + Chr(0)
                        End If
                    Else
                        If map(m_MapIndex, m_DestCol, 1) >= 0 Then
                            s = s & ChrW(map(m_MapIndex, m_DestCol, 1))
                        Else
                            s = s + Chr(0)
                        End If
                    End If
                Else
                    s = s + Chr(0)
                End If
            End If
        Else
            ' The last source character follows the same single lookup and two-character rule.
            s = ChrW(GetAdequateAscii(CurAs, -1, 0, 0, 0, 0, 0))
            If m_MapIndex Then
                If m_blnDC Then
                    If mapDC(m_MapIndex, m_DestCol, 1) >= 0 Then
                        s = s & ChrW(mapDC(m_MapIndex, m_DestCol, 1))
                    Else
                        s = s + Chr(0)
                    End If
                Else
                    If map(m_MapIndex, m_DestCol, 1) >= 0 Then
                        s = s & ChrW(map(m_MapIndex, m_DestCol, 1))
                    Else
                        s = s + Chr(0)
                    End If
                End If
            Else
                s = s + Chr(0)
            End If
        End If
        ' Pieces are two or four characters long, so curPos always moves by an even amount.
        DLen = Len(s)
        Mid$(Dest, curPos, DLen) = s
        curPos = curPos + DLen
    Next
    ' For a source of n characters where none pair up, the trimmed result is exactly 2n characters
    ' long.
    Dest = Left$(Dest, curPos - 1)
    CYRUToLATU = Dest
End Function
End Module
