' Converts Latin-script text to Cyrillic by scanning it one character at a time. A few
' multi-character sequences become fixed output, and every other character goes through
' GetAdequateAscii, with an optional prefix character taken from the map array. LATUTF8ToCYROFFICE
' and LATUTF8ToCYRUTF8 run the same scan, lookups and lookahead rules, and differ only in the
' literals written for the recognised sequences: single Cyrillic letters in the first,
' two-character strings in the second. Both read state kept outside them: m_MapIndex, checked
' right after each GetAdequateAscii call to decide the match and the map row, and m_DestCol, which
' picks the map column. LATUTF8ToLATUTF8 returns its input unchanged.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Partial Module modCode2Code

''' <summary>
''' Builds the result in a preallocated buffer. Each input position yields sb, which is written at
''' NewPos, and NewPos then moves past it. A matched sequence advances i past the characters it
''' consumed, so they are not converted a second time.
''' </summary>
Private Function LATUTF8ToCYROFFICE(ByVal Source As String, Optional ByVal ConvDj As Boolean = False) As String
Dim i As Long
    
Dim ss As String
Dim sb As String
Dim k As Long
Dim Lenght As Long
Dim NewString As String
Dim NewPos As Long
Dim sOne As Long
Dim sOneNext As Long

    Lenght = Len(Source)
    ' Room for two output characters per input character, the most any single step writes here: a
    ' map prefix plus one looked-up character. Mid$ assignment never lengthens a string, so output
    ' beyond this size would be cut off.
    NewString = Space$(2 * Lenght)
    ' 1-based write position; after the loop, NewPos - 1 equals the number of characters actually
    ' written.
    NewPos = 1

    ' Changing i inside the loop is how consumed characters are skipped, because Next continues
    ' counting from the advanced value.
    For i = 1 To Lenght
        ' AscW returns the UTF-16 code unit, so every case below compares code points, not encoded
        ' bytes.
        sOne = AscW(Mid(Source, i, 1))
        Select Case sOne
        ' Codes 196 and 313 start a pair that is looked up as a whole, with the following
        ' character passed first and this one second.
        Case 196, 313 'DJ
            ' At the last character there is nothing to pair with, so it takes the
            ' single-character lookup in the Else branch.
            If i < Lenght Then
                sOneNext = AscW(Mid(Source, i + 1, 1))
                sb = ChrW(GetAdequateAscii(sOneNext, sOne, 0, 0, 0, 0, 0))
                
                ' A nonzero m_MapIndex after the pair lookup counts as a match, so the following
                ' character is consumed as well. When it is zero, the looked-up character is still
                ' emitted, but the following one is converted on its own in the next pass.
                If m_MapIndex Then
                    i = i + 1
                    ' A map entry of zero or more is put in front of sb as a character; a negative
                    ' entry means no prefix is added.
                    If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                    sb = ChrW(map(m_MapIndex, m_DestCol, 2)) & sb
                    End If
                End If
            Else
                ' Same single-character path as Case Else, with -1 in place of a second character.
                sb = ChrW(GetAdequateAscii(sOne, -1, 0, 0, 0, 0, 0))
                If m_MapIndex Then
                    If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                    sb = ChrW(map(m_MapIndex, m_DestCol, 2)) & sb
                    End If
                End If
            End If
        Case 100 'd
            ' The three-character sequence needs two more characters, so it is tried only when i +
            ' 1 < Lenght. With Lenght 5, for example, a d at position 4 falls through to the
            ' single-character path.
            If i + 1 < Lenght Then
                sOneNext = AscW(Mid(Source, i + 1, 1))
                
                If sOneNext = 313 Then
                    ' The second character must be 313; only after that check is the third
                    ' character read.
                    sOneNext = AscW(Mid(Source, i + 2, 1))
                    If sOneNext = 318 Then
                        ' Lowercase accepts only 318 as the third code. For codes 100, 313, 318
                        ' (Lenght 3), at i=1 both checks pass, i becomes 3, the loop ends and one
                        ' character is written.
                        sb = "џ"
                        i = i + 2
                    Else
                        ' Any other third code leaves the d to be converted alone, and the 313 is
                        ' handled by its own case in the next pass.
                        sb = ChrW(GetAdequateAscii(sOne, -1, 0, 0, 0, 0, 0))
                        If m_MapIndex Then
                            If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                            sb = ChrW(map(m_MapIndex, m_DestCol, 2)) & sb
                            End If
                        End If
                    End If
                Else
                    sb = ChrW(GetAdequateAscii(sOne, -1, 0, 0, 0, 0, 0))
                    If m_MapIndex Then
                        If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                        sb = ChrW(map(m_MapIndex, m_DestCol, 2)) & sb
                        End If
                    End If
                End If
            Else
                sb = ChrW(GetAdequateAscii(sOne, -1, 0, 0, 0, 0, 0))
                If m_MapIndex Then
                    If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                    sb = ChrW(map(m_MapIndex, m_DestCol, 2)) & sb
                    End If
                End If
            End If
        Case 68 'D
            If i + 1 < Lenght Then
                sOneNext = AscW(Mid(Source, i + 1, 1))
                
                If sOneNext = 313 Then
                    sOneNext = AscW(Mid(Source, i + 2, 1))
                    ' Unlike the lowercase case, uppercase also accepts 733 as the third code.
                    If sOneNext = 318 Or sOneNext = 733 Then
                        sb = "Џ"
                        i = i + 2
                    Else
                        sb = ChrW(GetAdequateAscii(sOne, -1, 0, 0, 0, 0, 0))
                        If m_MapIndex Then
                            If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                            sb = ChrW(map(m_MapIndex, m_DestCol, 2)) & sb
                            End If
                        End If
                    End If
                Else
                    sb = ChrW(GetAdequateAscii(sOne, -1, 0, 0, 0, 0, 0))
                    If m_MapIndex Then
                        If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                        sb = ChrW(map(m_MapIndex, m_DestCol, 2)) & sb
                        End If
                    End If
                End If
            Else
                sb = ChrW(GetAdequateAscii(sOne, -1, 0, 0, 0, 0, 0))
                If m_MapIndex Then
                    If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                    sb = ChrW(map(m_MapIndex, m_DestCol, 2)) & sb
                    End If
                End If
            End If
        Case 108 'l
            ' Only one following character is needed here, so the bound is i < Lenght rather than
            ' i + 1 < Lenght.
            If i < Lenght Then
                sOneNext = AscW(Mid(Source, i + 1, 1))
                
                ' Lowercase l pairs only with 106. For a three-character Source whose second code
                ' is 106, i=1 emits љ and jumps to 2, then Next makes i=3 and the last character
                ' is converted normally.
                If sOneNext = 106 Then
                    sb = "љ"
                    i = i + 1
                Else
                    sb = ChrW(GetAdequateAscii(sOne, -1, 0, 0, 0, 0, 0))
                    If m_MapIndex Then
                        If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                        sb = ChrW(map(m_MapIndex, m_DestCol, 2)) & sb
                        End If
                    End If
                End If
            Else
                sb = ChrW(GetAdequateAscii(sOne, -1, 0, 0, 0, 0, 0))
                If m_MapIndex Then
                    If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                    sb = ChrW(map(m_MapIndex, m_DestCol, 2)) & sb
                    End If
                End If
            End If
        Case 76 'L
            If i < Lenght Then
                sOneNext = AscW(Mid(Source, i + 1, 1))
                
                ' Uppercase L accepts 74 as well as 106, so either form of the second character
                ' yields Љ.
                If sOneNext = 106 Or sOneNext = 74 Then
                    sb = "Љ"
                    i = i + 1
                Else
                    sb = ChrW(GetAdequateAscii(sOne, -1, 0, 0, 0, 0, 0))
                    If m_MapIndex Then
                        If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                        sb = ChrW(map(m_MapIndex, m_DestCol, 2)) & sb
                        End If
                    End If
                End If
            Else
                sb = ChrW(GetAdequateAscii(sOne, -1, 0, 0, 0, 0, 0))
                If m_MapIndex Then
                    If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                    sb = ChrW(map(m_MapIndex, m_DestCol, 2)) & sb
                    End If
                End If
            End If
        ' n and N follow the same rules as l and L: one character of lookahead, 106 only for
        ' lowercase, and 106 or 74 for uppercase.
        Case 110 'n
            If i < Lenght Then
                sOneNext = AscW(Mid(Source, i + 1, 1))
                
                If sOneNext = 106 Then
                    sb = "њ"
                    i = i + 1
                Else
                    sb = ChrW(GetAdequateAscii(sOne, -1, 0, 0, 0, 0, 0))
                    If m_MapIndex Then
                        If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                        sb = ChrW(map(m_MapIndex, m_DestCol, 2)) & sb
                        End If
                    End If
                End If
            Else
                sb = ChrW(GetAdequateAscii(sOne, -1, 0, 0, 0, 0, 0))
                If m_MapIndex Then
                    If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                    sb = ChrW(map(m_MapIndex, m_DestCol, 2)) & sb
                    End If
                End If
            End If
        Case 78 'N
            If i < Lenght Then
                sOneNext = AscW(Mid(Source, i + 1, 1))
                
                If sOneNext = 106 Or sOneNext = 74 Then
                    sb = "Њ"
                    i = i + 1
                Else
                    sb = ChrW(GetAdequateAscii(sOne, -1, 0, 0, 0, 0, 0))
                    If m_MapIndex Then
                        If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                        sb = ChrW(map(m_MapIndex, m_DestCol, 2)) & sb
                        End If
                    End If
                End If
            Else
                sb = ChrW(GetAdequateAscii(sOne, -1, 0, 0, 0, 0, 0))
                If m_MapIndex Then
                    If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                    sb = ChrW(map(m_MapIndex, m_DestCol, 2)) & sb
                    End If
                End If
            End If
        ' Every character not handled above goes through the single-character lookup, plus the map
        ' prefix when the entry is zero or more.
        Case Else
            sb = ChrW(GetAdequateAscii(sOne, -1, 0, 0, 0, 0, 0))
            If m_MapIndex Then
                If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                sb = ChrW(map(m_MapIndex, m_DestCol, 2)) & sb
                End If
            End If
        End Select

        ' sb holds one or two characters, so k keeps NewPos in step with what was actually
        ' written.
        k = Len(sb)
        Mid$(NewString, NewPos, k) = sb
        NewPos = NewPos + k
    Next i
 
    ' Trims the unused padding. For an empty Source the loop never runs, NewPos stays 1, and the
    ' result is an empty string.
    NewString = Left$(NewString, NewPos - 1)
    LATUTF8ToCYROFFICE = NewString
End Function

''' <summary>
''' Same scan, lookups and lookahead bounds as LATUTF8ToCYROFFICE; only the literals emitted for the
''' recognised sequences differ, and each of them is two characters long.
''' </summary>
Private Function LATUTF8ToCYRUTF8(ByVal Source As String, Optional ByVal ConvDj As Boolean = False) As String
Dim i As Long
Dim ss As String
Dim sb As String
Dim k As Long
Dim Lenght As Long
Dim NewString As String
Dim NewPos As Long
Dim sOne As Long
Dim sOneNext As Long

    Lenght = Len(Source)
    ' The two-character literals still fit within two characters per input, since each one
    ' replaces two or three input characters.
    NewString = Space$(2 * Lenght)
    NewPos = 1

    For i = 1 To Lenght
        sOne = AscW(Mid(Source, i, 1))
        Select Case sOne
        ' As in the other converter, a nonzero m_MapIndex after the pair lookup consumes the
        ' following character, and a negative map entry adds no prefix.
        Case 196, 313 'DJ
            If i < Lenght Then
                sOneNext = AscW(Mid(Source, i + 1, 1))
                sb = ChrW(GetAdequateAscii(sOneNext, sOne, 0, 0, 0, 0, 0))
                If m_MapIndex Then
                    i = i + 1
                    If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                    sb = ChrW(map(m_MapIndex, m_DestCol, 2)) & sb
                    End If
                End If
               
            Else
                sb = ChrW(GetAdequateAscii(sOne, -1, 0, 0, 0, 0, 0))
                If m_MapIndex Then
                    If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                    sb = ChrW(map(m_MapIndex, m_DestCol, 2)) & sb
                    End If
                End If
            End If
        Case 100 'd
            ' Lookahead of two is required, so a d in the last two positions is always converted
            ' on its own.
            If i + 1 < Lenght Then
                sOneNext = AscW(Mid(Source, i + 1, 1))
                
                If sOneNext = 313 Then
                    sOneNext = AscW(Mid(Source, i + 2, 1))
                    If sOneNext = 318 Then
                        ' Three input characters become this two-character literal, so at this
                        ' point the output is one character shorter than the input consumed.
                        sb = "Ńź"
                        i = i + 2
                    Else
                        sb = ChrW(GetAdequateAscii(sOne, -1, 0, 0, 0, 0, 0))
                        If m_MapIndex Then
                            If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                            sb = ChrW(map(m_MapIndex, m_DestCol, 2)) & sb
                            End If
                        End If
                    End If
                Else
                    sb = ChrW(GetAdequateAscii(sOne, -1, 0, 0, 0, 0, 0))
                    If m_MapIndex Then
                        If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                        sb = ChrW(map(m_MapIndex, m_DestCol, 2)) & sb
                        End If
                    End If
                End If
            Else
                sb = ChrW(GetAdequateAscii(sOne, -1, 0, 0, 0, 0, 0))
                If m_MapIndex Then
                    If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                    sb = ChrW(map(m_MapIndex, m_DestCol, 2)) & sb
                    End If
                End If
            End If
        Case 68 'D
            If i + 1 < Lenght Then
                sOneNext = AscW(Mid(Source, i + 1, 1))
                
                If sOneNext = 313 Then
                    sOneNext = AscW(Mid(Source, i + 2, 1))
                    ' Uppercase again accepts 318 or 733 as the third code, while lowercase
                    ' accepts only 318.
                    If sOneNext = 318 Or sOneNext = 733 Then
                        sb = "ĐŹ"
                        i = i + 2
                    Else
                        sb = ChrW(GetAdequateAscii(sOne, -1, 0, 0, 0, 0, 0))
                        If m_MapIndex Then
                            If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                            sb = ChrW(map(m_MapIndex, m_DestCol, 2)) & sb
                            End If
                        End If
                    End If
                Else
                    sb = ChrW(GetAdequateAscii(sOne, -1, 0, 0, 0, 0, 0))
                    If m_MapIndex Then
                        If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                        sb = ChrW(map(m_MapIndex, m_DestCol, 2)) & sb
                        End If
                    End If
                End If
            Else
                sb = ChrW(GetAdequateAscii(sOne, -1, 0, 0, 0, 0, 0))
                If m_MapIndex Then
                    If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                    sb = ChrW(map(m_MapIndex, m_DestCol, 2)) & sb
                    End If
                End If
            End If
        Case 108 'l
            If i < Lenght Then
                sOneNext = AscW(Mid(Source, i + 1, 1))
                
                If sOneNext = 106 Then
                    ' Two input characters become two output characters. With a two-character
                    ' Source the buffer has length 4, NewPos ends at 3, and the result has length
                    ' 2.
                    sb = "Ń™"
                    i = i + 1
                Else
                    sb = ChrW(GetAdequateAscii(sOne, -1, 0, 0, 0, 0, 0))
                    If m_MapIndex Then
                        If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                        sb = ChrW(map(m_MapIndex, m_DestCol, 2)) & sb
                        End If
                    End If
                End If
            Else
                sb = ChrW(GetAdequateAscii(sOne, -1, 0, 0, 0, 0, 0))
                If m_MapIndex Then
                    If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                    sb = ChrW(map(m_MapIndex, m_DestCol, 2)) & sb
                    End If
                End If
            End If
        Case 76 'L
            If i < Lenght Then
                sOneNext = AscW(Mid(Source, i + 1, 1))
                
                ' Uppercase accepts 106 or 74 after the L, matching LATUTF8ToCYROFFICE.
                If sOneNext = 106 Or sOneNext = 74 Then
                    sb = "Đ‰"
                    i = i + 1
                Else
                    sb = ChrW(GetAdequateAscii(sOne, -1, 0, 0, 0, 0, 0))
                    If m_MapIndex Then
                        If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                        sb = ChrW(map(m_MapIndex, m_DestCol, 2)) & sb
                        End If
                    End If
                End If
            Else
                sb = ChrW(GetAdequateAscii(sOne, -1, 0, 0, 0, 0, 0))
                If m_MapIndex Then
                    If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                    sb = ChrW(map(m_MapIndex, m_DestCol, 2)) & sb
                    End If
                End If
            End If
        Case 110 'n
            If i < Lenght Then
                sOneNext = AscW(Mid(Source, i + 1, 1))
                
                If sOneNext = 106 Then
                    sb = "Ńš"
                    i = i + 1
                Else
                    sb = ChrW(GetAdequateAscii(sOne, -1, 0, 0, 0, 0, 0))
                    If m_MapIndex Then
                        If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                        sb = ChrW(map(m_MapIndex, m_DestCol, 2)) & sb
                        End If
                    End If
                End If
            Else
                sb = ChrW(GetAdequateAscii(sOne, -1, 0, 0, 0, 0, 0))
                If m_MapIndex Then
                    If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                    sb = ChrW(map(m_MapIndex, m_DestCol, 2)) & sb
                    End If
                End If
            End If
        Case 78 'N
            If i < Lenght Then
                sOneNext = AscW(Mid(Source, i + 1, 1))
                
                ' Uppercase accepts 106 or 74 after the N; both cases write the same two-character
                ' literal.
                If sOneNext = 106 Or sOneNext = 74 Then
                    sb = "ĐŠ"
                    i = i + 1
                Else
                    sb = ChrW(GetAdequateAscii(sOne, -1, 0, 0, 0, 0, 0))
                    If m_MapIndex Then
                        If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                        sb = ChrW(map(m_MapIndex, m_DestCol, 2)) & sb
                        End If
                    End If
                End If
            Else
                sb = ChrW(GetAdequateAscii(sOne, -1, 0, 0, 0, 0, 0))
                If m_MapIndex Then
                    If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                    sb = ChrW(map(m_MapIndex, m_DestCol, 2)) & sb
                    End If
                End If
            End If
        ' Fallback identical to LATUTF8ToCYROFFICE: single-character lookup with -1, then the
        ' optional map prefix.
        Case Else
            sb = ChrW(GetAdequateAscii(sOne, -1, 0, 0, 0, 0, 0))
            If m_MapIndex Then
                If map(m_MapIndex, m_DestCol, 2) >= 0 Then
                sb = ChrW(map(m_MapIndex, m_DestCol, 2)) & sb
                End If
            End If
        End Select

        ' Advances NewPos by the real length of sb, which is two for each literal above and one or
        ' two on the lookup paths.
        k = Len(sb)
        Mid$(NewString, NewPos, k) = sb
        NewPos = NewPos + k
    Next i
    ' Drops the padding left from the 2 * Lenght buffer, so the result is exactly the written
    ' characters.
    NewString = Left$(NewString, NewPos - 1)
    LATUTF8ToCYRUTF8 = NewString
End Function

''' <summary>
''' Returns Source unchanged; ConvDj has no effect, and neither GetAdequateAscii nor the map is
''' consulted.
''' </summary>
Private Function LATUTF8ToLATUTF8(ByVal Source As String, Optional ByVal ConvDj As Boolean = False) As String
    LATUTF8ToLATUTF8 = Source
End Function

End Module
