Option Compare Binary

Partial Module modCode2Code

    ''' <summary>
    ''' Default character wheels, exposed as public constants; each begins with a single leading
    ''' character joined by &amp; to the rest of its sequence.
    ''' </summary>
    Public Const DEF_WHEEL1 As String = "č" & "ABCžDEFGHIJKLMNOČPQRSTVUWXYZ_12345ć67890qwerštyuiopaŠsd!@#$%^&*(),. ~`-=\?/'""fghjđklzxcvbĐnmŽ"
    Public Const DEF_WHEEL2 As String = "Ž" & "IžWEHJKTLZVOPFG_1234567890qweČrBNMQRYćUASDXCfghšjklzxc ~Š`-=\?/'""!@#$%^&*(),.vđbnmtyuiopasĐdč"
    Public Const DEF_PASSWORD As String = "FIREBLADE"
    ''' <summary>
    ''' Digit-only wheel constants, kept beside the full wheels above.
    ''' </summary>
    Public Const DEF_WHEEL_1_DIGITS_ONLY As String = "1357924680"
    Public Const DEF_WHEEL_2_DIGITS_ONLY As String = "098127634"


    Private UNICODEHEADER As String
    Private UTF8HEADER As String

    Private m_blnCreatedMap As Boolean
    Private m_SrcTextType As TextType
    Private m_SourceCol As Long
    Private m_SourceLevel As Long
    Private m_DestLevel As Long

    ''' <summary>
    ''' Shared lookup table, read below as map(m_MapIndex, m_DestCol, slot). LAT1250ToCYRU appends
    ''' slot 1 after the converted character, and LAT1250ToCYRUTF8 puts slot 2 in front of it. An
    ''' entry below zero adds nothing. Because the test is If (m_MapIndex), row 0 is never read by
    ''' these functions.
    ''' </summary>
    Private map(0 To 54, 0 To 8, 0 To 2) As Long
    ''' <summary>
    ''' Smaller 7 x 9 x 3 table with the same last two dimensions as map; it is not read by the
    ''' three functions in this part of the module.
    ''' </summary>
    Dim mapDC(0 To 6, 0 To 8, 0 To 2) As Long

    '-----------------------LAT1250ToCYRUTF8
    Private Function LAT1250ToCYRUTF8(ByVal Source As String, Optional ByVal ConvDj As Boolean = False) As String
        Dim SourceLen As Long
        Dim DestLen As Long
        Dim I As Long
        Dim j As Long
        Dim k As Long
        Dim Result As String
        Dim buffer As String
        Dim SourceChar As Long
        Dim SecondChar As Long

        SourceLen = Len(Source)
        ' Four slots per source character cover the worst case: each pass writes at most two
        ' characters and NoConv text is copied one for one, so Mid never writes past the end of
        ' Result.
        Result = Space(4 * SourceLen)

        ' j is the next free 1-based position in Result. It only moves forward, so j - 1 is always
        ' the count of characters written so far.
        j = 1
        For I = 1 To SourceLen
            buffer = ""
            'zelimo da sacuvamo i dozvolimo citanje NoConv, a kodira se po izboru ukljuceno ili iskljuceno
            If Mid(Source, I, 9) = "<<NoConv:" Then
                ' A block is honoured only when ">>" occurs after the nine-character prefix.
                ' Otherwise InStr returns 0 and the marker text is converted like ordinary
                ' characters.
                If InStr(I + 9, Source, ">>", vbBinaryCompare) > I Then
                    For k = (I + 9) To SourceLen
                        If Mid(Source, k, 2) = ">>" Then
                            I = k + 2
                            Exit For
                        Else
                            Mid(Result, j, 1) = Mid(Source, k, 1)
                            j = j + 1
                        End If
                    Next k
                End If
            End If
            If I > SourceLen Then Exit For

            SourceChar = AscW(Mid(Source, I, 1))
            Select Case SourceChar
                ' Only these six letters can start a digraph. The next character is peeked at but
                ' not consumed unless a digraph is recognised.
                Case 68, 76, 78, 100, 108, 110 'D L N d l n
                    ' At the last character there is nothing to peek at, so SecondChar becomes 0.
                    ' That matches none of j, J, ž or Ž and falls through to the plain conversion.
                    If I < SourceLen Then
                        SecondChar = AscW(Mid(Source, I + 1, 1))
                    Else
                        SecondChar = 0
                    End If
                    Select Case SecondChar
                        Case 106 'j
                            Select Case SourceChar
                                Case 68 'D
                                    If ConvDj Then
                                        buffer = "Đ‚"
                                        I = I + 1
                                        DestLen = 2
                                    Else
                                        buffer = "Đ" & ChrW(&H201D)
                                        DestLen = 2
                                    End If
                                Case 76 'L
                                    buffer = "Đ‰"
                                    I = I + 1
                                    DestLen = 2
                                Case 78 'N
                                    buffer = "ĐŠ"
                                    I = I + 1
                                    DestLen = 2
                                Case 100 'd
                                    If ConvDj Then
                                        buffer = "Ń’"
                                        I = I + 1
                                        DestLen = 2
                                    Else
                                        buffer = "Đ´"
                                        DestLen = 2
                                    End If
                                Case 108 'l
                                    buffer = "Ń™"
                                    I = I + 1
                                    DestLen = 2
                                Case 110 'n
                                    buffer = "Ńš"
                                    I = I + 1
                                    DestLen = 2
                                Case Else
                                    buffer = ChrW(GetAdequateAscii(SourceChar, -1, 0, 0, 0, 0, 0))
                                    If (m_MapIndex) Then
                                        If (map(m_MapIndex, m_DestCol, 2) >= 0) Then
                                            buffer = ChrW(map(m_MapIndex, m_DestCol, 2)) + buffer
                                        End If
                                    End If
                                    DestLen = Len(buffer)
                            End Select

                        Case 74 'J
                            Select Case SourceChar
                                Case 68 'D
                                    If ConvDj Then
                                        buffer = "Đ‚"
                                        I = I + 1
                                        DestLen = 2
                                    Else
                                        buffer = "Đ" & ChrW(&H201D)
                                        DestLen = 2
                                    End If
                                Case 76 'L
                                    buffer = "Đ‰"
                                    I = I + 1
                                    DestLen = 2
                                Case 78 'N
                                    buffer = "ĐŠ"
                                    I = I + 1
                                    DestLen = 2
                                Case 100 'd
                                    buffer = "Đ´"
                                    DestLen = 2
                                Case 108 'l
                                    buffer = "Đ»"
                                    DestLen = 2
                                Case 110 'n
                                    buffer = "Đ˝"
                                    DestLen = 2
                            End Select

                        ' ž completes only Dž and dž. For L, N, l or n the first letter is
                        ' converted alone and the ž waits for the next pass.
                        Case 382 'ž
                            Select Case SourceChar
                                Case 68 'D
                                    buffer = "ĐŹ"
                                    I = I + 1
                                    DestLen = 2
                                Case 100 'd
                                    buffer = "Ńź"
                                    I = I + 1
                                    DestLen = 2
                                Case Else
                                    buffer = ChrW(GetAdequateAscii(SourceChar, -1, 0, 0, 0, 0, 0))
                                    If (m_MapIndex) Then
                                        If (map(m_MapIndex, m_DestCol, 2) >= 0) Then
                                            buffer = ChrW(map(m_MapIndex, m_DestCol, 2)) + buffer
                                        End If
                                    End If
                                    DestLen = Len(buffer)
                            End Select

                        ' Uppercase Ž merges only with uppercase D; "dŽ" takes the Case Else path.
                        Case 381 'Ž
                            Select Case SourceChar
                                Case 68 'D
                                    buffer = "ĐŹ"
                                    I = I + 1
                                    DestLen = 2
                                Case Else
                                    buffer = ChrW(GetAdequateAscii(SourceChar, -1, 0, 0, 0, 0, 0))
                                    If (m_MapIndex) Then
                                        If (map(m_MapIndex, m_DestCol, 2) >= 0) Then
                                            buffer = ChrW(map(m_MapIndex, m_DestCol, 2)) + buffer
                                        End If
                                    End If
                                    DestLen = Len(buffer)
                            End Select

                        Case Else
                            ' Fallback for a letter that forms no digraph. The GetAdequateAscii
                            ' character is used, prefixed by map slot 2 when m_MapIndex is nonzero
                            ' and the entry is not negative, so DestLen is 1 or 2.
                            buffer = ChrW(GetAdequateAscii(SourceChar, -1, 0, 0, 0, 0, 0))
                            If (m_MapIndex) Then
                                If (map(m_MapIndex, m_DestCol, 2) >= 0) Then
                                    buffer = ChrW(map(m_MapIndex, m_DestCol, 2)) + buffer
                                End If
                            End If
                            DestLen = Len(buffer)
                    End Select

                Case Else
                    buffer = ChrW(GetAdequateAscii(SourceChar, -1, 0, 0, 0, 0, 0))
                    If (m_MapIndex) Then
                        If (map(m_MapIndex, m_DestCol, 2) >= 0) Then
                            buffer = ChrW(map(m_MapIndex, m_DestCol, 2)) + buffer
                        End If
                    End If
                    DestLen = Len(buffer)
            End Select
            ' DestLen must equal the length of buffer, or j would drift from the data actually
            ' written.
            Mid(Result, j, DestLen) = buffer
            j = j + DestLen
        Next I
        ' Trims the unused padding. For an empty Source the loop never runs, j stays 1 and the
        ' result is "".
        Result = Left(Result, j - 1)
        LAT1250ToCYRUTF8 = Result
    End Function

    ''' <summary>
    ''' Follows the same scanning and digraph rules as LAT1250ToCYRUTF8, but every output code is
    ''' stored as two characters: low byte first, then high byte. The result is a
    ''' one-byte-per-character image of 16-bit little-endian text, so each consumed source unit
    ''' yields exactly one such pair.
    ''' </summary>
    Private Function LAT1250ToCYRU(ByVal Source As String, Optional ByVal ConvDj As Boolean = False) As String
        Dim SourceLen As Long
        Dim DestLen As Long
        Dim I As Long
        Dim j As Long
        Dim k As Long
        Dim Result As String
        Dim buffer As String
        Dim SourceChar As Long
        Dim SecondChar As Long

        SourceLen = Len(Source)
        ' Each pass writes one two-character pair and NoConv copies two characters per source
        ' character, so four slots per source character are ample.
        Result = Space(4 * SourceLen)

        j = 1
        For I = 1 To SourceLen
            buffer = ""

            'zelimo da sacuvamo i dozvolimo citanje NoConv, a kodira se po izboru ukljuceno ili iskljuceno
            If Mid(Source, I, 9) = "<<NoConv:" Then
                If InStr(I + 9, Source, ">>", vbBinaryCompare) > I Then
                    For k = (I + 9) To SourceLen
                        If Mid(Source, k, 2) = ">>" Then
                            I = k + 2
                            Exit For
                        Else
                            ' Splits each kept character into its low and high byte. Example: "A"
                            ' (65) becomes ChrW(65) & ChrW(0), and a character with code 1026
                            ' becomes ChrW(2) & ChrW(4).
                            Mid(Result, j, 2) = ChrW(AscW(Mid(Source, k, 1)) And &HFF) & ChrW(AscW(Mid(Source, k, 1)) \ 256)
                            j = j + 2
                        End If
                    Next k
                End If
            End If
            If I > SourceLen Then Exit For

            SourceChar = AscW(Mid(Source, I, 1))
            Select Case SourceChar
                Case 68, 76, 78, 100, 108, 110 'D L N d l n
                    If I < SourceLen Then
                        SecondChar = AscW(Mid(Source, I + 1, 1))
                    Else
                        SecondChar = 0
                    End If
                    Select Case SecondChar
                        ' Each digraph pair encodes the same code that LAT1250ToCYROFFICE writes
                        ' as a single character. For example, &H5A, &H4 for "nj" is &H045A = 1114,
                        ' and &H9, &H4 for "Lj" is &H0409 = 1033.
                        Case 106 'j
                            Select Case SourceChar
                                Case 68 'D
                                    If ConvDj Then
                                        buffer = ChrW(&H2) & ChrW(&H4)
                                        I = I + 1
                                        DestLen = 2
                                    Else
                                        ' Without ConvDj, the D alone becomes the pair &H14, &H4
                                        ' and the j stays for the next pass, matching the
                                        ' behaviour of LAT1250ToCYRUTF8.
                                        buffer = ChrW(&H14) & ChrW(&H4)
                                        DestLen = 2
                                    End If
                                Case 76 'L
                                    buffer = ChrW(&H9) & ChrW(&H4)
                                    I = I + 1
                                    DestLen = 2
                                Case 78 'N
                                    buffer = ChrW(&HA) & ChrW(&H4)
                                    I = I + 1
                                    DestLen = 2
                                Case 100 'd
                                    If ConvDj Then
                                        buffer = ChrW(&H52) & ChrW(&H4)
                                        I = I + 1
                                        DestLen = 2
                                    Else
                                        buffer = ChrW(&H34) & ChrW(&H4)
                                        DestLen = 2
                                    End If
                                Case 108 'l
                                    buffer = ChrW(&H59) & ChrW(&H4)
                                    I = I + 1
                                    DestLen = 2
                                Case 110 'n
                                    buffer = ChrW(&H5A) & ChrW(&H4)
                                    I = I + 1
                                    DestLen = 2
                                Case Else
                                    ' Fallback: the GetAdequateAscii character is the low byte,
                                    ' and map slot 1 is appended as its high byte when m_MapIndex
                                    ' is nonzero and the entry is not negative. With m_MapIndex 0
                                    ' a null is appended, so the pair reads as a code below 256.
                                    ' With a negative entry only one character is written.
                                    buffer = ChrW(GetAdequateAscii(SourceChar, -1, 0, 0, 0, 0, 0))
                                    If (m_MapIndex) Then
                                        If (map(m_MapIndex, m_DestCol, 1) >= 0) Then
                                            buffer = buffer & ChrW(map(m_MapIndex, m_DestCol, 1))
                                        End If
                                    Else
                                        buffer = buffer + vbNullChar
                                    End If
                                    DestLen = Len(buffer)
                            End Select

                        Case 74 'J
                            Select Case SourceChar
                                Case 68 'D
                                    If ConvDj Then
                                        buffer = ChrW(&H2) & ChrW(&H4)
                                        I = I + 1
                                        DestLen = 2
                                    Else
                                        buffer = ChrW(&H14) & ChrW(&H4)
                                        DestLen = 2
                                    End If
                                Case 76 'L
                                    buffer = ChrW(&H9) & ChrW(&H4)
                                    I = I + 1
                                    DestLen = 2
                                Case 78 'N
                                    buffer = ChrW(&HA) & ChrW(&H4)
                                    I = I + 1
                                    DestLen = 2
                                Case 100 'd
                                    buffer = ChrW(&H34) & ChrW(&H4)
                                    DestLen = 2
                                Case 108 'l
                                    buffer = ChrW(&H3B) & ChrW(&H4)
                                    DestLen = 2
                                Case 110 'n
                                    buffer = ChrW(&H3D) & ChrW(&H4)
                                    DestLen = 2
                            End Select

                        ' Dž and dž become &HF, &H4 and &H5F, &H4, the byte pairs of 1039 and
                        ' 1119.
                        Case 382 'ž
                            Select Case SourceChar
                                Case 68 'D
                                    buffer = ChrW(&HF) & ChrW(&H4)
                                    I = I + 1
                                    DestLen = 2
                                Case 100 'd
                                    buffer = ChrW(&H5F) & ChrW(&H4)
                                    I = I + 1
                                    DestLen = 2
                                Case Else
                                    buffer = ChrW(GetAdequateAscii(SourceChar, -1, 0, 0, 0, 0, 0))
                                    If (m_MapIndex) Then
                                        If (map(m_MapIndex, m_DestCol, 1) >= 0) Then
                                            buffer = buffer & ChrW(map(m_MapIndex, m_DestCol, 1))
                                        End If
                                    Else
                                        buffer = buffer + vbNullChar
                                    End If
                                    DestLen = Len(buffer)
                            End Select

                        Case 381 'Ž
                            Select Case SourceChar
                                Case 68 'D
                                    buffer = ChrW(&HF) & ChrW(&H4)
                                    I = I + 1
                                    DestLen = 2
                                Case Else
                                    buffer = ChrW(GetAdequateAscii(SourceChar, -1, 0, 0, 0, 0, 0))
                                    If (m_MapIndex) Then
                                        If (map(m_MapIndex, m_DestCol, 1) >= 0) Then
                                            buffer = buffer & ChrW(map(m_MapIndex, m_DestCol, 1))
                                        End If
                                    Else
                                        buffer = buffer + vbNullChar
                                    End If
                                    DestLen = Len(buffer)
                            End Select

                        Case Else
                            buffer = ChrW(GetAdequateAscii(SourceChar, -1, 0, 0, 0, 0, 0))
                            If (m_MapIndex) Then
                                If (map(m_MapIndex, m_DestCol, 1) >= 0) Then
                                    buffer = buffer & ChrW(map(m_MapIndex, m_DestCol, 1))
                                End If
                            Else
                                buffer = buffer + vbNullChar
                            End If
                            DestLen = Len(buffer)
                    End Select

                Case Else
                    ' Same fallback as above for any character that cannot start a digraph,
                    ' including every non-letter.
                    buffer = ChrW(GetAdequateAscii(SourceChar, -1, 0, 0, 0, 0, 0))
                    If (m_MapIndex) Then
                        If (map(m_MapIndex, m_DestCol, 1) >= 0) Then
                            buffer = buffer & ChrW(map(m_MapIndex, m_DestCol, 1))
                        End If
                    Else
                        buffer = buffer + vbNullChar
                    End If
                    DestLen = Len(buffer)
            End Select
            ' DestLen is 2 for every digraph and for the null-padded fallback, so j keeps to even
            ' offsets from 1 except after a one-character fallback.
            Mid(Result, j, DestLen) = buffer
            j = j + DestLen
        Next I
        ' Removes the padding; an empty Source again yields "".
        Result = Left(Result, j - 1)
        LAT1250ToCYRU = Result
    End Function

    ''' <summary>
    ''' Uses the same NoConv handling and digraph detection, but emits plain characters by code:
    ''' each consumed source unit becomes exactly one output character. No map lookup is made; any
    ''' letter that does not merge goes through GetAdequateAscii.
    ''' </summary>
    Private Function LAT1250ToCYROFFICE(ByVal Source As String, Optional ByVal ConvDj As Boolean = False) As String
        Dim SourceLen As Long
        Dim I As Long
        Dim j As Long
        Dim k As Long
        Dim Result As String
        Dim buffer As String
        Dim SourceChar As Long
        Dim SecondChar As Long

        SourceLen = Len(Source)
        ' Output never exceeds one character per source character, so two slots per source
        ' character leave spare room.
        Result = Space(2 * SourceLen)

        j = 1
        For I = 1 To SourceLen
            buffer = ""
            'zelimo da sacuvamo i dozvolimo citanje NoConv, a kodira se po izboru ukljuceno ili iskljuceno
            If Mid(Source, I, 9) = "<<NoConv:" Then
                If InStr(I + 9, Source, ">>", vbBinaryCompare) > I Then
                    For k = (I + 9) To SourceLen
                        If Mid(Source, k, 2) = ">>" Then
                            I = k + 2
                            Exit For
                        Else
                            Mid(Result, j, 1) = Mid(Source, k, 1)
                            j = j + 1
                        End If
                    Next k
                End If
            End If
            If I > SourceLen Then Exit For

            SourceChar = AscW(Mid(Source, I, 1))
            Select Case SourceChar
                Case 68, 76, 78, 100, 108, 110 'D L N d l n
                    If I < SourceLen Then
                        SecondChar = AscW(Mid(Source, I + 1, 1))
                    Else
                        SecondChar = 0
                    End If
                    Select Case SecondChar
                        Case 106 'j
                            Select Case SourceChar
                                Case 68 'D
                                    ' Without ConvDj, "Dj" gives the GetAdequateAscii form of D,
                                    ' and the j is converted on the next pass rather than skipped.
                                    If ConvDj Then
                                        buffer = ChrW(1026)
                                        I = I + 1
                                    Else
                                        buffer = ChrW(GetAdequateAscii(SourceChar, -1, 0, 0, 0, 0, 0))
                                    End If
                                Case 76 'L
                                    buffer = ChrW(1033)
                                    I = I + 1
                                Case 78 'N
                                    buffer = ChrW(1034)
                                    I = I + 1
                                Case 100 'd
                                    If ConvDj Then
                                        buffer = ChrW(1106)
                                        I = I + 1
                                    Else
                                        buffer = ChrW(GetAdequateAscii(SourceChar, -1, 0, 0, 0, 0, 0))
                                    End If
                                Case 108 'l
                                    buffer = ChrW(1113)
                                    I = I + 1
                                Case 110 'n
                                    buffer = ChrW(1114)
                                    I = I + 1
                                Case Else
                                    buffer = ChrW(GetAdequateAscii(SourceChar, -1, 0, 0, 0, 0, 0))
                            End Select

                        ' Only L, N, and D with ConvDj merge before an uppercase J, giving 1033,
                        ' 1034 and 1026. In "dJ", "lJ" and "nJ" each letter is converted
                        ' separately.
                        Case 74 'J
                            Select Case SourceChar
                                Case 68 'D
                                    If ConvDj Then
                                        buffer = ChrW(1026)
                                        I = I + 1
                                    Else
                                        buffer = ChrW(GetAdequateAscii(SourceChar, -1, 0, 0, 0, 0, 0))
                                    End If
                                Case 76 'L
                                    buffer = ChrW(1033)
                                    I = I + 1
                                Case 78 'N
                                    buffer = ChrW(1034)
                                    I = I + 1
                                Case 100 'd
                                    buffer = ChrW(GetAdequateAscii(SourceChar, -1, 0, 0, 0, 0, 0))
                                Case 108 'l
                                    buffer = ChrW(GetAdequateAscii(SourceChar, -1, 0, 0, 0, 0, 0))
                                Case 110 'n
                                    buffer = ChrW(GetAdequateAscii(SourceChar, -1, 0, 0, 0, 0, 0))
                            End Select

                        ' Dž gives 1039 and dž gives 1119. Both consume the ž by bumping I.
                        Case 382 'ž
                            Select Case SourceChar
                                Case 68 'D
                                    buffer = ChrW(1039)
                                    I = I + 1
                                Case 100 'd
                                    buffer = ChrW(1119)
                                    I = I + 1
                                Case Else
                                    buffer = ChrW(GetAdequateAscii(SourceChar, -1, 0, 0, 0, 0, 0))
                            End Select

                        ' Only an uppercase D merges with Ž; any other first letter is converted
                        ' alone.
                        Case 381 'Ž
                            Select Case SourceChar
                                Case 68 'D
                                    buffer = ChrW(1039)
                                    I = I + 1
                                Case Else
                                    buffer = ChrW(GetAdequateAscii(SourceChar, -1, 0, 0, 0, 0, 0))
                            End Select

                        Case Else
                            buffer = ChrW(GetAdequateAscii(SourceChar, -1, 0, 0, 0, 0, 0))
                    End Select

                Case Else
                    buffer = ChrW(GetAdequateAscii(SourceChar, -1, 0, 0, 0, 0, 0))
            End Select
            ' Every branch leaves buffer as one character, so j steps by exactly one per pass.
            Mid(Result, j, 1) = buffer
            j = j + 1
        Next I
        ' The trimmed length equals the number of consumed source units plus the NoConv characters
        ' copied.
        Result = Left(Result, j - 1)
        LAT1250ToCYROFFICE = Result
    End Function

End Module
