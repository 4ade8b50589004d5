' Converts text between a pairwise intermediate form and several single-unit encodings, one
' character per step, using GetAdequateAscii and the map and mapDC lookup tables. The two LATUTF8
' functions combine the lead codes 196 and 313 with the following character and emit exactly two
' units per step. The second unit comes from map at third index 1 for the matched row, or is
' Chr(0). The three CYRU functions read that pairwise form back, treating the second unit as a
' tag, and may prepend a unit taken from map or mapDC at third index 2. All of them read the
' module-level m_MapIndex right after each GetAdequateAscii call, treat zero as no row, and index
' the tables with m_DestCol (or a fixed 1) and m_blnDC, so that state must be set before a call;
' each builds its result in a preallocated space buffer with the Mid statement and trims it at the
' end.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports ADODB
Partial Module modCode2Code
    
    ''' <summary>
    ''' Produces the pairwise form from Latin input, so every step writes two units and the result
    ''' length is always even. Besides the generic per-character lookup it folds digraphs into
    ''' single pairs tagged with unit 4: D+313+318 or D+313+733 become 15,4; d+313+318 becomes 95,4;
    ''' L or N followed by j or J become 9,4 and 10,4; l+j and n+j become 89,4 and 90,4.
    ''' CYRUToLAT1250 turns exactly these pairs back into DŽ, dž, LJ, NJ, lj and nj.
    ''' </summary>
    Private Function LATUTF8ToCYRU(ByVal Source As String, Optional ByVal ConvDj As Boolean = False) As String
        Dim s_Tmp As String
        Dim i As Long
        Dim s_Char As String

        
        Dim outStr As String
        
        Dim lc_LenOfString As Long, lc_LenOutStr As Long
        Dim lc_AscToTest As Long, lc_AscToTest_P As Long
        ' One-based next write position in outStr; after the loop it sits one past the last
        ' written unit.
        Dim lc_CurrentOutStrPos As Long
        Dim lc_LenOfChar As Long
        
        lc_LenOfString = Len(Source)
        ' Each step writes two units and consumes at least one source character, so twice the
        ' source length always fits; the Mid statement never lengthens a string, so a smaller
        ' buffer would cut output short.
        lc_LenOutStr = 2 * lc_LenOfString
        outStr = Space(lc_LenOutStr)
        
        lc_CurrentOutStrPos = 1
        ' i is advanced inside the loop to skip characters already folded into a digraph or a lead
        ' pair; Next then steps past the last one consumed.
        For i = 1 To lc_LenOfString
            lc_AscToTest = AscW(Mid(Source, i, 1))
            
            Select Case lc_AscToTest
            Case 68
                ' This lookahead needs two more characters because the DŽ match reads positions
                ' i+1 and i+2; for a 2-character source starting with D, 2 < 2 fails and the D is
                ' converted alone.
                If i + 1 < lc_LenOfString Then
                    lc_AscToTest_P = AscW(Mid(Source, i + 1, 1))
                    If lc_AscToTest_P = 313 Then
                        lc_AscToTest_P = AscW(Mid(Source, i + 2, 1))
                        ' The capital form accepts both 318 and 733 as third unit; on a match i
                        ' moves past both extra units, so three source characters yield one pair.
                        If lc_AscToTest_P = 318 Or lc_AscToTest_P = 733 Then
                            s_Char = ChrW(15) & ChrW(4)
                            i = i + 2
                        Else
                            ' No digraph, so the D takes the generic path: GetAdequateAscii with
                            ' -1 as second argument gives the first unit, and m_MapIndex, read
                            ' right after that call, selects the second unit from map at
                            ' m_DestCol, third index 1; a zero row or a negative entry yields
                            ' Chr(0), keeping the output two units wide.
                            s_Char = ChrW(GetAdequateAscii(lc_AscToTest, -1, 0, 0, 0, 0, 0))
                            If m_MapIndex <> 0 Then
                                If map(m_MapIndex, m_DestCol, 1) >= 0 Then
                                    s_Char = s_Char & ChrW(map(m_MapIndex, m_DestCol, 1))
                                Else
                                    s_Char = s_Char & Chr(0)
                                End If
                            Else
                                s_Char = s_Char & Chr(0)
                            End If
                        End If  'DŽ
                    Else
                        ' The second character is not 313, so no DŽ is possible and the D goes
                        ' through the same generic two-unit path.
                        s_Char = ChrW(GetAdequateAscii(lc_AscToTest, -1, 0, 0, 0, 0, 0))
                        If m_MapIndex <> 0 Then
                            If map(m_MapIndex, m_DestCol, 1) >= 0 Then
                                s_Char = s_Char & ChrW(map(m_MapIndex, m_DestCol, 1))
                            Else
                                s_Char = s_Char & Chr(0)
                            End If
                        Else
                            s_Char = s_Char & Chr(0)
                        End If
                    End If
                Else
                    ' Fewer than two characters follow, so D is always converted alone.
                    s_Char = ChrW(GetAdequateAscii(lc_AscToTest, -1, 0, 0, 0, 0, 0))
                    If m_MapIndex <> 0 Then
                        If map(m_MapIndex, m_DestCol, 1) >= 0 Then
                            s_Char = s_Char & ChrW(map(m_MapIndex, m_DestCol, 1))
                        Else
                            s_Char = s_Char & Chr(0)
                        End If
                    Else
                        s_Char = s_Char & Chr(0)
                    End If
                End If
            ' Lowercase counterpart of the D case, but only 318 is accepted as third unit; for
            ' d+313+733 the d is converted alone and the 313 is then handled by the lead case on
            ' the next step.
            Case 100
                If i + 1 < lc_LenOfString Then
                    lc_AscToTest_P = AscW(Mid(Source, i + 1, 1))
                    If lc_AscToTest_P = 313 Then
                        lc_AscToTest_P = AscW(Mid(Source, i + 2, 1))
                        If lc_AscToTest_P = 318 Then
                            ' 95,4 is the pair that CYRUToLAT1250 decodes back to dž.
                            s_Char = "_" & ChrW(4)
                            i = i + 2
                        Else
                            s_Char = ChrW(GetAdequateAscii(lc_AscToTest, -1, 0, 0, 0, 0, 0))
                            If m_MapIndex <> 0 Then
                                If map(m_MapIndex, m_DestCol, 1) >= 0 Then
                                    s_Char = s_Char & ChrW(map(m_MapIndex, m_DestCol, 1))
                                Else
                                    s_Char = s_Char & Chr(0)
                                End If
                            Else
                                s_Char = s_Char & Chr(0)
                            End If
                        End If  'dž
                    Else
                        s_Char = ChrW(GetAdequateAscii(lc_AscToTest, -1, 0, 0, 0, 0, 0))
                        If m_MapIndex <> 0 Then
                            If map(m_MapIndex, m_DestCol, 1) >= 0 Then
                                s_Char = s_Char & ChrW(map(m_MapIndex, m_DestCol, 1))
                            Else
                                s_Char = s_Char & Chr(0)
                            End If
                        Else
                            s_Char = s_Char & Chr(0)
                        End If
                    End If
                Else
                    s_Char = ChrW(GetAdequateAscii(lc_AscToTest, -1, 0, 0, 0, 0, 0))
                    If m_MapIndex <> 0 Then
                        If map(m_MapIndex, m_DestCol, 1) >= 0 Then
                            s_Char = s_Char & ChrW(map(m_MapIndex, m_DestCol, 1))
                        Else
                            s_Char = s_Char & Chr(0)
                        End If
                    Else
                        s_Char = s_Char & Chr(0)
                    End If
                End If
    
            Case 76
                ' L and N need only one character of lookahead, so the test is i < length.
                If i < lc_LenOfString Then
                    lc_AscToTest_P = AscW(Mid(Source, i + 1, 1))
                    ' After L either j (106) or J (74) forms the LJ pair, and i skips past the j.
                    If lc_AscToTest_P = 106 Or lc_AscToTest_P = 74 Then
                        s_Char = ChrW(9) & ChrW(4)
                        i = i + 1
                    Else
                        s_Char = ChrW(GetAdequateAscii(lc_AscToTest, -1, 0, 0, 0, 0, 0))
                        If m_MapIndex <> 0 Then
                            If map(m_MapIndex, m_DestCol, 1) >= 0 Then
                                s_Char = s_Char & ChrW(map(m_MapIndex, m_DestCol, 1))
                            Else
                                s_Char = s_Char & Chr(0)
                            End If
                        Else
                            s_Char = s_Char & Chr(0)
                        End If
                    End If
                Else
                    s_Char = ChrW(GetAdequateAscii(lc_AscToTest, -1, 0, 0, 0, 0, 0))
                    If m_MapIndex <> 0 Then
                        If map(m_MapIndex, m_DestCol, 1) >= 0 Then
                            s_Char = s_Char & ChrW(map(m_MapIndex, m_DestCol, 1))
                        Else
                            s_Char = s_Char & Chr(0)
                        End If
                    Else
                        s_Char = s_Char & Chr(0)
                    End If
                End If
            Case 78
                ' Same as L with pair 10,4; for "Nj" of length 2, i=1 < 2, the next code 106
                ' matches, ChrW(10) & ChrW(4) is written, and the loop ends after skipping the j.
                If i < lc_LenOfString Then
                    lc_AscToTest_P = AscW(Mid(Source, i + 1, 1))
                    If lc_AscToTest_P = 106 Or lc_AscToTest_P = 74 Then
                        s_Char = ChrW(10) & ChrW(4)
                        i = i + 1
                    Else
                        s_Char = ChrW(GetAdequateAscii(lc_AscToTest, -1, 0, 0, 0, 0, 0))
                        If m_MapIndex <> 0 Then
                            If map(m_MapIndex, m_DestCol, 1) >= 0 Then
                                s_Char = s_Char & ChrW(map(m_MapIndex, m_DestCol, 1))
                            Else
                                s_Char = s_Char & Chr(0)
                            End If
                        Else
                            s_Char = s_Char & Chr(0)
                        End If
                    End If
                Else
                    s_Char = ChrW(GetAdequateAscii(lc_AscToTest, -1, 0, 0, 0, 0, 0))
                    If m_MapIndex <> 0 Then
                        If map(m_MapIndex, m_DestCol, 1) >= 0 Then
                            s_Char = s_Char & ChrW(map(m_MapIndex, m_DestCol, 1))
                        Else
                            s_Char = s_Char & Chr(0)
                        End If
                    Else
                        s_Char = s_Char & Chr(0)
                    End If
                End If
            Case 108
                ' Lowercase l folds only with lowercase j; in "lJ" the l is converted alone and
                ' the J follows as its own character.
                If i < lc_LenOfString Then
                    lc_AscToTest_P = AscW(Mid(Source, i + 1, 1))
                    If lc_AscToTest_P = 106 Then    'lj
                        s_Char = "Y" & ChrW(4)
                        i = i + 1
                    Else
                        s_Char = ChrW(GetAdequateAscii(lc_AscToTest, -1, 0, 0, 0, 0, 0))
                        If m_MapIndex <> 0 Then
                            If map(m_MapIndex, m_DestCol, 1) >= 0 Then
                                s_Char = s_Char & ChrW(map(m_MapIndex, m_DestCol, 1))
                            Else
                                s_Char = s_Char & Chr(0)
                            End If
                        Else
                            s_Char = s_Char & Chr(0)
                        End If
                    End If
                Else
                    s_Char = ChrW(GetAdequateAscii(lc_AscToTest, -1, 0, 0, 0, 0, 0))
                    If m_MapIndex <> 0 Then
                        If map(m_MapIndex, m_DestCol, 1) >= 0 Then
                            s_Char = s_Char & ChrW(map(m_MapIndex, m_DestCol, 1))
                        Else
                            s_Char = s_Char & Chr(0)
                        End If
                    Else
                        s_Char = s_Char & Chr(0)
                    End If
                End If
            Case 110
                ' As with l, only n followed by lowercase j becomes the 90,4 pair.
                If i < lc_LenOfString Then
                    lc_AscToTest_P = AscW(Mid(Source, i + 1, 1))
                    If lc_AscToTest_P = 106 Then    'nj
                        s_Char = "Z" & ChrW(4)
                        i = i + 1
                    Else
                        s_Char = ChrW(GetAdequateAscii(lc_AscToTest, -1, 0, 0, 0, 0, 0))
                        If m_MapIndex <> 0 Then
                            If map(m_MapIndex, m_DestCol, 1) >= 0 Then
                                s_Char = s_Char & ChrW(map(m_MapIndex, m_DestCol, 1))
                            Else
                                s_Char = s_Char & Chr(0)
                            End If
                        Else
                            s_Char = s_Char & Chr(0)
                        End If
                    End If
                Else
                    s_Char = ChrW(GetAdequateAscii(lc_AscToTest, -1, 0, 0, 0, 0, 0))
                    If m_MapIndex <> 0 Then
                        If map(m_MapIndex, m_DestCol, 1) >= 0 Then
                            s_Char = s_Char & ChrW(map(m_MapIndex, m_DestCol, 1))
                        Else
                            s_Char = s_Char & Chr(0)
                        End If
                    Else
                        s_Char = s_Char & Chr(0)
                    End If
                End If
            Case 196, 313
                ' A lead code is merged with the character after it into one lookup:
                ' GetAdequateAscii receives that following character as first argument and the
                ' lead as second, instead of the -1 used for single characters.
                If i < lc_LenOfString Then
                    lc_AscToTest_P = AscW(Mid(Source, i + 1, 1))
                    s_Char = ChrW(GetAdequateAscii(lc_AscToTest_P, lc_AscToTest, 0, 0, 0, 0, 0))
                    If m_MapIndex <> 0 Then
                        ' The following character is consumed only when a row was found; with
                        ' m_MapIndex zero, i is not advanced, this step still writes the looked-up
                        ' unit plus Chr(0), and the following character is converted again on the
                        ' next step.
                        i = i + 1
                        If map(m_MapIndex, m_DestCol, 1) >= 0 Then
                            s_Char = s_Char & ChrW(map(m_MapIndex, m_DestCol, 1))
                        Else
                            s_Char = s_Char & Chr(0)
                        End If
                    Else
                        s_Char = s_Char & Chr(0)
                    End If
                Else
                    ' A lead in last position has nothing to combine with and takes the
                    ' single-character path.
                    s_Char = ChrW(GetAdequateAscii(lc_AscToTest, -1, 0, 0, 0, 0, 0))
                    If m_MapIndex <> 0 Then
                        If map(m_MapIndex, m_DestCol, 1) >= 0 Then
                            s_Char = s_Char & ChrW(map(m_MapIndex, m_DestCol, 1))
                        Else
                            s_Char = s_Char & Chr(0)
                        End If
                    Else
                        s_Char = s_Char & Chr(0)
                    End If
                End If
            Case Else
                ' Every other character, including a j or J that was not absorbed into a digraph,
                ' takes the generic two-unit path.
                s_Char = ChrW(GetAdequateAscii(lc_AscToTest, -1, 0, 0, 0, 0, 0))
                If m_MapIndex <> 0 Then
                    If map(m_MapIndex, m_DestCol, 1) >= 0 Then
                        s_Char = s_Char & ChrW(map(m_MapIndex, m_DestCol, 1))
                    Else
                        s_Char = s_Char & Chr(0)
                    End If
                Else
                    s_Char = s_Char & Chr(0)
                End If
            End Select
            
            lc_LenOfChar = Len(s_Char)
            ' Overwrites in place at the write position; s_Char is always two units long in this
            ' function.
            Mid(outStr, lc_CurrentOutStrPos, lc_LenOfChar) = s_Char
            lc_CurrentOutStrPos = lc_CurrentOutStrPos + lc_LenOfChar
        Next i
        
        ' Drops the unused spaces: for source "Lj", 4 spaces are allocated, one step writes 2
        ' units, the position ends at 3 and Left keeps 2; an empty source skips the loop and
        ' returns an empty string.
        outStr = Left(outStr, lc_CurrentOutStrPos - 1)
        
        LATUTF8ToCYRU = outStr
    End Function
    ''' <summary>
    ''' Produces the same pairwise form as LATUTF8ToCYRU but without digraph folding: only lead
    ''' sequences are combined, so LJ, NJ, DŽ and their lowercase forms stay separate letters, each
    ''' becoming its own pair.
    ''' </summary>
    Private Function LATUTF8ToLATU(ByVal Source As String, Optional ByVal ConvDj As Boolean = False) As String
        Dim s_Tmp As String
        Dim i As Long
        Dim s_Char As String

        Dim outStr As String
        
        Dim lc_LenOfString As Long, lc_LenOutStr As Long
        Dim lc_AscToTest As Long
        Dim lc_CurrentOutStrPos As Long
        Dim lc_LenOfChar As Long
        
        lc_LenOfString = Len(Source)
        ' Two units per step and at most one step per source character, so twice the source length
        ' is enough.
        lc_LenOutStr = 2 * lc_LenOfString
        outStr = Space(lc_LenOutStr)
        
        lc_CurrentOutStrPos = 1
        For i = 1 To lc_LenOfString
            lc_AscToTest = AscW(Mid(Source, i, 1))
            
            Select Case lc_AscToTest
            Case 196, 313
                If i < lc_LenOfString Then
                    ' Same lead handling as LATUTF8ToCYRU, with the following character first and
                    ' the lead second; the following character is consumed below only when a row
                    ' was found.
                    s_Char = ChrW(GetAdequateAscii(AscW(Mid(Source, i + 1, 1)), lc_AscToTest, 0, 0, 0, 0, 0))
                    If m_MapIndex <> 0 Then
                        i = i + 1
                        If map(m_MapIndex, m_DestCol, 1) >= 0 Then
                            s_Char = s_Char & ChrW(map(m_MapIndex, m_DestCol, 1))
                        Else
                            s_Char = s_Char & Chr(0)
                        End If
                    Else
                        s_Char = s_Char & Chr(0)
                    End If
                Else
                    ' A trailing lead is converted as a single character.
                    s_Char = ChrW(GetAdequateAscii(lc_AscToTest, -1, 0, 0, 0, 0, 0))
                    If m_MapIndex <> 0 Then
                        If map(m_MapIndex, m_DestCol, 1) >= 0 Then
                            s_Char = s_Char & ChrW(map(m_MapIndex, m_DestCol, 1))
                        Else
                            s_Char = s_Char & Chr(0)
                        End If
                    Else
                        s_Char = s_Char & Chr(0)
                    End If
                End If
            Case Else
                s_Char = ChrW(GetAdequateAscii(lc_AscToTest, -1, 0, 0, 0, 0, 0))
                If m_MapIndex <> 0 Then
                    If map(m_MapIndex, m_DestCol, 1) >= 0 Then
                        s_Char = s_Char & ChrW(map(m_MapIndex, m_DestCol, 1))
                    Else
                        s_Char = s_Char & Chr(0)
                    End If
                Else
                    s_Char = s_Char & Chr(0)
                End If
            End Select
            
            lc_LenOfChar = Len(s_Char)
            Mid(outStr, lc_CurrentOutStrPos, lc_LenOfChar) = s_Char
            lc_CurrentOutStrPos = lc_CurrentOutStrPos + lc_LenOfChar
        Next i
        
        ' Trims to the units written; an empty source gives an empty string.
        outStr = Left(outStr, lc_CurrentOutStrPos - 1)
        
        LATUTF8ToLATU = outStr
    End Function
    ''' <summary>
    ''' Reads the pairwise form back as text: each step consumes a code and its tag unit and
    ''' produces one or two characters. Tag 1 uses a lookup with extra arguments and may prepend a
    ''' table unit; tag 4 first checks the six digraph codes written by LATUTF8ToCYRU. Any other
    ''' tag, including 0, is passed to GetAdequateAscii as its second argument.
    ''' </summary>
    Private Function CYRUToLAT1250(ByVal Source As String, Optional ByVal ConvDj As Boolean = False) As String
        Dim s_Tmp As String
        Dim i As Long
        Dim s_Char As String

        Dim outStr As String
        
        Dim lc_LenOfString As Long, lc_LenOutStr As Long
        Dim lc_AscToTest As Long, lc_AscToTest_P1 As Long
        Dim lc_CurrentOutStrPos As Long
        Dim lc_LenOfChar As Long
        
        lc_LenOfString = Len(Source)
        lc_LenOutStr = 2 * lc_LenOfString
        outStr = Space(lc_LenOutStr)
        
        lc_CurrentOutStrPos = 1
        For i = 1 To lc_LenOfString
            ' Cleared on every step so that a trailing unpaired unit (odd source length) skips the
            ' If below and writes nothing; Len of the empty string is 0, so that unit is dropped.
            s_Char = ""
            lc_AscToTest = AscW(Mid(Source, i, 1))
            
            If i < lc_LenOfString Then
                lc_AscToTest_P1 = AscW(Mid(Source, i + 1, 1))
                
                ' For tag 1 the prefix lookup uses the fixed second index 1 instead of m_DestCol;
                ' mapDC replaces map when m_blnDC is set, and a negative entry means no prefix is
                ' added.
                If lc_AscToTest_P1 = 1 Then
                    s_Char = ChrW(GetAdequateAscii(lc_AscToTest, lc_AscToTest_P1, 2, 8, 1, 2, 1))
                    If Not m_MapIndex = 0 Then
                        If m_blnDC Then
                            If mapDC(m_MapIndex, 1, 2) >= 0 Then s_Char = ChrW(mapDC(m_MapIndex, 1, 2)) & s_Char
                        Else
                            If map(m_MapIndex, 1, 2) >= 0 Then s_Char = ChrW(map(m_MapIndex, 1, 2)) & s_Char
                        End If
                    End If
                ElseIf lc_AscToTest_P1 = 4 Then
                    ' Tag 4 marks a folded digraph: codes 9, 10, 15, 89, 90 and 95 are the exact
                    ' pairs LATUTF8ToCYRU emits, restored here as two-letter strings without any
                    ' table lookup.
                    Select Case lc_AscToTest
                    Case 9
                        s_Char = "LJ"
                    Case 10
                        s_Char = "NJ"
                    Case 15
                        s_Char = "DŽ"
                    Case 89
                        s_Char = "lj"
                    Case 90
                        s_Char = "nj"
                    Case 95
                        s_Char = "dž"
                    Case Else
                        ' Other codes carrying tag 4 fall back to a lookup with 4 as second
                        ' argument.
                        s_Char = ChrW(GetAdequateAscii(lc_AscToTest, 4, 0, 0, 0, 0, 0))
                    End Select
                Else
                    ' For any other tag no prefix is added, so the pair yields a single character.
                    s_Char = ChrW(GetAdequateAscii(lc_AscToTest, lc_AscToTest_P1, 0, 0, 0, 0, 0))
                    
                End If
                ' The tag unit is consumed whatever the branch, keeping steps aligned on pair
                ' boundaries; for example ChrW(9) & ChrW(4) is one step producing "LJ".
                i = i + 1
            End If
            lc_LenOfChar = Len(s_Char)
            Mid(outStr, lc_CurrentOutStrPos, lc_LenOfChar) = s_Char
            lc_CurrentOutStrPos = lc_CurrentOutStrPos + lc_LenOfChar
        Next i
        
        ' Each pair yields at most two characters against four allocated spaces, so the writes
        ' stay inside the buffer until this trim.
        outStr = Left(outStr, lc_CurrentOutStrPos - 1)
        
        CYRUToLAT1250 = outStr
    End Function
    ''' <summary>
    ''' Converts the pairwise form one unit at a time without requiring pairs: a code followed by 0
    ''' or 4 is read as a pair, while any other following unit is left to be read as a code on the
    ''' next step. Every lookup passes 2 as third argument. A found row may prepend a unit from map
    ''' or mapDC at m_DestCol, third index 2.
    ''' </summary>
    Private Function CYRUToCYR1251(ByVal Source As String, Optional ByVal ConvDj As Boolean = False) As String
        Dim s_Tmp As String
        Dim i As Long
        Dim s_Char As String

        Dim outStr As String
        
        Dim lc_LenOfString As Long, lc_LenOutStr As Long
        Dim lc_AscToTest As Long, lc_AscToTest_P1 As Long
        Dim lc_DCIsMaped As Boolean, l_CapsOn As Boolean
        Dim lc_CurrentOutStrPos As Long
        Dim lc_LenOfChar As Long
        
        lc_LenOfString = Len(Source)
        lc_LenOutStr = 2 * lc_LenOfString
        outStr = Space(lc_LenOutStr)
        
        lc_CurrentOutStrPos = 1
        For i = 1 To lc_LenOfString
            lc_AscToTest = AscW(Mid(Source, i, 1))
            
            If i < lc_LenOfString Then
                lc_AscToTest_P1 = AscW(Mid(Source, i + 1, 1))
                
                ' Only tags 0 and 4 are recognised here; after a code followed by 1, the 1 is read
                ' as a code of its own on the next step.
                If lc_AscToTest_P1 = 0 OrElse lc_AscToTest_P1 = 4 Then
                    ' The tag is consumed before the lookup: ChrW(9) & ChrW(4) is one step with
                    ' tag 4, whereas ChrW(9) & "A" takes two steps, each a single-unit lookup with
                    ' -1.
                    i = i + 1
                    s_Char = ChrW(GetAdequateAscii(lc_AscToTest, lc_AscToTest_P1, 2, 0, 0, 0, 0))
                    ' When a row was found, a non-negative entry in the selected table is placed
                    ' before the looked-up unit, giving two output characters; otherwise the step
                    ' writes one.
                    If Not m_MapIndex = 0 Then
                        If m_blnDC Then
                            If mapDC(m_MapIndex, m_DestCol, 2) >= 0 Then s_Char = ChrW(mapDC(m_MapIndex, m_DestCol, 2)) & s_Char
                        Else
                            If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                                s_Char = ChrW(map(m_MapIndex, m_DestCol, 2)) & s_Char
                            End If
                        End If
                    End If
                Else
                    ' The next unit is not a tag, so only the current unit is looked up, with -1
                    ' as second argument, and i stays so that the next step reads that unit.
                    s_Char = ChrW(GetAdequateAscii(lc_AscToTest, -1, 2, 0, 0, 0, 0))
                    If Not m_MapIndex = 0 Then
                        If m_blnDC Then
                            If mapDC(m_MapIndex, m_DestCol, 2) >= 0 Then s_Char = ChrW(mapDC(m_MapIndex, m_DestCol, 2)) & s_Char
                        Else
                            If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                                s_Char = ChrW(map(m_MapIndex, m_DestCol, 2)) & s_Char
                            End If
                        End If
                    End If
                End If
                
            Else
                ' The last unit has no successor and is looked up alone.
                s_Char = ChrW(GetAdequateAscii(lc_AscToTest, -1, 2, 0, 0, 0, 0))
                If Not m_MapIndex = 0 Then
                    If m_blnDC Then
                        If mapDC(m_MapIndex, m_DestCol, 2) >= 0 Then s_Char = ChrW(mapDC(m_MapIndex, m_DestCol, 2)) & s_Char
                    Else
                        If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                            s_Char = ChrW(map(m_MapIndex, m_DestCol, 2)) & s_Char
                        End If
                    End If
                End If
            End If
            ' At most two characters per source unit are written, which fits the buffer of twice
            ' the source length.
            lc_LenOfChar = Len(s_Char)
            Mid(outStr, lc_CurrentOutStrPos, lc_LenOfChar) = s_Char
            lc_CurrentOutStrPos = lc_CurrentOutStrPos + lc_LenOfChar
        Next i
        
        outStr = Left(outStr, lc_CurrentOutStrPos - 1)
        
        CYRUToCYR1251 = outStr
    End Function
    ''' <summary>
    ''' Uses the same steps and arguments as CYRUToCYR1251, so with the same module state
    ''' (m_DestCol, m_blnDC, m_MapIndex handling and the tables) both return the same result; any
    ''' difference between the two targets comes from that state.
    ''' </summary>
    Private Function CYRUToYUSCIICYR(ByVal Source As String, Optional ByVal ConvDj As Boolean = False) As String
        Dim s_Tmp As String
        Dim i As Long
        Dim s_Char As String

        Dim outStr As String
        
        Dim lc_LenOfString As Long, lc_LenOutStr As Long
        Dim lc_AscToTest As Long, lc_AscToTest_P1 As Long
        Dim lc_DCIsMaped As Boolean, l_CapsOn As Boolean
        Dim lc_CurrentOutStrPos As Long
        Dim lc_LenOfChar As Long
        
        lc_LenOfString = Len(Source)
        lc_LenOutStr = 2 * lc_LenOfString
        outStr = Space(lc_LenOutStr)
        
        lc_CurrentOutStrPos = 1
        For i = 1 To lc_LenOfString
            lc_AscToTest = AscW(Mid(Source, i, 1))
            
            If i < lc_LenOfString Then
                lc_AscToTest_P1 = AscW(Mid(Source, i + 1, 1))
                
                ' Tags 0 and 4 are consumed together with their code, exactly as in CYRUToCYR1251.
                If lc_AscToTest_P1 = 0 OrElse lc_AscToTest_P1 = 4 Then
                    i = i + 1
                    s_Char = ChrW(GetAdequateAscii(lc_AscToTest, lc_AscToTest_P1, 2, 0, 0, 0, 0))
                    If Not m_MapIndex = 0 Then
                        If m_blnDC Then
                            If mapDC(m_MapIndex, m_DestCol, 2) >= 0 Then s_Char = ChrW(mapDC(m_MapIndex, m_DestCol, 2)) & s_Char
                        Else
                            If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                                s_Char = ChrW(map(m_MapIndex, m_DestCol, 2)) & s_Char
                            End If
                        End If
                    End If
                Else
                    ' A unit not followed by a tag is looked up alone with -1, and the following
                    ' unit is read on the next step.
                    s_Char = ChrW(GetAdequateAscii(lc_AscToTest, -1, 2, 0, 0, 0, 0))
                    If Not m_MapIndex = 0 Then
                        If m_blnDC Then
                            If mapDC(m_MapIndex, m_DestCol, 2) >= 0 Then s_Char = ChrW(mapDC(m_MapIndex, m_DestCol, 2)) & s_Char
                        Else
                            If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                                s_Char = ChrW(map(m_MapIndex, m_DestCol, 2)) & s_Char
                            End If
                        End If
                    End If
                End If
            Else
                ' The last unit has no successor and is looked up alone.
                s_Char = ChrW(GetAdequateAscii(lc_AscToTest, -1, 2, 0, 0, 0, 0))
                If Not m_MapIndex = 0 Then
                    If m_blnDC Then
                        If mapDC(m_MapIndex, m_DestCol, 2) >= 0 Then s_Char = ChrW(mapDC(m_MapIndex, m_DestCol, 2)) & s_Char
                    Else
                        If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                            s_Char = ChrW(map(m_MapIndex, m_DestCol, 2)) & s_Char
                        End If
                    End If
                End If
            End If
            lc_LenOfChar = Len(s_Char)
            Mid(outStr, lc_CurrentOutStrPos, lc_LenOfChar) = s_Char
            lc_CurrentOutStrPos = lc_CurrentOutStrPos + lc_LenOfChar
        Next i
        
        ' Trims to the written length; an empty source returns an empty string.
        outStr = Left(outStr, lc_CurrentOutStrPos - 1)
        
        CYRUToYUSCIICYR = outStr
    End Function
End Module
