' Converts text between LAT1250, CYR1251 and the other listed forms by translating character codes
' through the shared tables map and mapDC, which are indexed by row, column and level. SortMap
' orders the rows of both tables on one column and level and caches that choice.
' GetAdequateAscii's binary search depends on that ascending order, so binary-path lookups are
' only reliable after SortMap has sorted on the column and level they read. GetAdequateAscii
' returns the translated code and leaves the matching row in m_MapIndex and the table it came from
' in m_blnDC, which some converters read straight after each call. Each converter walks its source
' one character at a time, handles multi-character cases itself, writes into a padded buffer at a
' running position and trims the unused tail at the end.
Partial Module modCode2Code

    ''' <summary>
    ''' Sorts the rows of mapDC and then map into ascending order on column n at the given level,
    ''' with n chosen from SrcTextType. The work is skipped when the type and level equal those
    ''' cached from the previous call, so calling it before every conversion is cheap.
    ''' </summary>
    Private Sub SortMap(ByVal SrcTextType As TextType, ByVal Level As Long)
        Dim i As Long
        Dim j As Long
        Dim k As Long
        Dim l As Long
        Dim m As Long
        Dim n As Long

        ' m_SrcTextType and m_SourceLevel are updated before sorting and act as the cache key for
        ' the check above.
        If m_SrcTextType <> SrcTextType Or m_SourceLevel <> Level Then
            m_SrcTextType = SrcTextType
            m_SourceLevel = Level
            ' Picks the column used as the sort key. Both YUSCII types share column 3 and so share
            ' one order, and a type not listed leaves n at 0.
            Select Case SrcTextType
                Case TextType.LAT1250
                    n = 1
                Case TextType.CYR1251
                    n = 2
                Case TextType.YUSCIICYR, TextType.YUSCIILAT
                    n = 3
                Case TextType.CYROFFICE
                    n = 4
                Case TextType.CYRUTF8
                    n = 5
                Case TextType.LATUTF8
                    n = 6
                Case TextType.CYRU
                    n = 7
                Case TextType.LATU
                    n = 8
            End Select
            ' Exchange sort: for each position i, any later row with a smaller key is swapped into
            ' i, so after pass i that position holds the smallest remaining key. Equal keys are
            ' never swapped because the test is strict. Example with keys 5,3,4: i=1 swaps in 3
            ' giving 3,5,4, then i=2 swaps 5 and 4 giving 3,4,5.
            For i = 1 To UBound(mapDC) - 1
                For j = i + 1 To UBound(mapDC)
                    If mapDC(j, n, Level) < mapDC(i, n, Level) Then
                        ' Whole rows are exchanged so a row's entries for every column and level
                        ' numbered from 1 stay together; m serves as the Long swap temporary.
                        For k = 1 To UBound(mapDC, 2)
                            For l = 1 To UBound(mapDC, 3)
                                m = mapDC(j, k, l)
                                mapDC(j, k, l) = mapDC(i, k, l)
                                mapDC(i, k, l) = m
                            Next l
                        Next k
                    End If
                Next j
            Next i
            ' map is sorted on the same column and level as mapDC, so a combined search in
            ' GetAdequateAscii can move from one table to the other without resorting.
            For i = 1 To UBound(map) - 1
                For j = i + 1 To UBound(map)
                    If map(j, n, Level) < map(i, n, Level) Then
                        For k = 1 To UBound(map, 2)
                            For l = 1 To UBound(map, 3)
                                m = map(j, k, l)
                                map(j, k, l) = map(i, k, l)
                                map(i, k, l) = m
                            Next l
                        Next k
                    End If
                Next j
            Next i
        End If
    End Sub

    ''' <summary>
    ''' Translates one code through the tables and returns the entry in the destination column and
    ''' level of the matching row, or Argument unchanged on a miss. As side effects it sets
    ''' m_MapIndex to the matching row (0 when none) and sets m_blnDC to True only when the row came
    ''' from mapDC. Because both are reset on entry, they describe only the most recent lookup. A
    ''' DodatniArgument of 0 or more must also equal the row's entry at a second level derived from
    ''' the source level.
    ''' </summary>
    Private Function GetAdequateAscii(ByVal Argument As Long, Optional ByVal DodatniArgument As Long = -1, Optional ByVal SearchIn As Long = 0, Optional ByVal SourceCol As Long = 0, Optional ByVal DestCol As Long = 0, Optional ByVal SourceLevel As Long = 0, Optional ByVal DestLevel As Long = 0) As Long
        Dim lb As Long
        Dim ub As Long
        Dim m As Long
        Dim VisinskiArgument As Long
        Dim i As Long
        Dim RetVal As Long

        ' Reset first so a miss leaves m_MapIndex at 0 and m_blnDC False, which callers test to
        ' detect no match.
        m_blnDC = False
        m_MapIndex = 0
        RetVal = Argument
        lb = 1
        ' Any nonzero SourceCol, DestCol or DestLevel selects the explicit-column linear search,
        ' but SourceLevel alone does not. Calls that leave all three at 0 take the binary search
        ' on the module's m_SourceCol, m_SourceLevel, m_DestCol and m_DestLevel settings.
        If (SourceCol Or DestCol Or DestLevel) Then 'Opto-pretraksiva 
            If DodatniArgument >= 0 Then
                ' Levels 1 and 2 are paired with each other as the level checked against
                ' DodatniArgument, and any other source level compares at level 0. With a negative
                ' DodatniArgument this block is skipped and VisinskiArgument stays 0.
                If SourceLevel = 1 Then
                    VisinskiArgument = 2
                ElseIf SourceLevel = 2 Then
                    VisinskiArgument = 1
                Else
                    VisinskiArgument = 0
                End If
            End If
            If SearchIn = 0 Then 'map
                ' Linear scan takes the first matching row in table order, so it needs no sorting;
                ' DodatniArgument is not checked in this branch.
                For i = 1 To UBound(map)
                    If Argument = map(i, SourceCol, SourceLevel) Then
                        RetVal = map(i, DestCol, DestLevel)
                        m_MapIndex = i
                        Exit For
                    End If
                Next i
            ElseIf SearchIn = 1 Then 'mapDC
                For i = 1 To UBound(mapDC)
                    If Argument = mapDC(i, SourceCol, SourceLevel) Then
                        RetVal = mapDC(i, DestCol, DestLevel)
                        m_MapIndex = i
                        m_blnDC = True
                        Exit For
                    End If
                Next i
            ElseIf SearchIn = 2 Then 'Prvo u Map onda u MapDC
                ' This first pass over map requires both the key and DodatniArgument to match.
                ' With the default of -1, VisinskiArgument stays 0, so a row matches only if its
                ' level-0 entry equals -1.
                For i = 1 To UBound(map)
                    If Argument = map(i, SourceCol, SourceLevel) Then
                        If DodatniArgument = map(i, SourceCol, VisinskiArgument) Then
                            RetVal = map(i, DestCol, DestLevel)
                            m_MapIndex = i
                            Exit For
                        End If
                    End If
                Next i
                ' mapDC is searched only when map had no hit, and this fallback matches on the key
                ' alone, ignoring DodatniArgument.
                If m_MapIndex = 0 Then
                    For i = 1 To UBound(mapDC)
                        If Argument = mapDC(i, SourceCol, SourceLevel) Then
                            RetVal = mapDC(i, DestCol, DestLevel)
                            m_MapIndex = i
                            m_blnDC = True
                            Exit For
                        End If
                    Next i
                End If
            End If
        Else
            'Pretrazivanje Binarnom pretragom
            If SearchIn = 0 Then
                ' Binary search over rows lb..ub of map, assuming rows ascend on m_SourceCol at
                ' m_SourceLevel; without that order present keys can be missed. Example: lb=1,
                ' ub=10 gives m=(9\2)+1=5, and if Argument is larger, lb becomes 6 and the next m
                ' is (4\2)+6=8.
                ub = UBound(map)
                m = ((ub - lb) \ 2) + lb
                If DodatniArgument >= 0 Then
                    If m_SourceLevel = 1 Then
                        VisinskiArgument = 2
                    ElseIf m_SourceLevel = 2 Then
                        VisinskiArgument = 1
                    Else
                        VisinskiArgument = 0
                    End If
                    Do
                        If Argument = map(m, m_SourceCol, m_SourceLevel) Then
                            ' A key hit at m can still fail DodatniArgument, because several rows
                            ' may share the same key.
                            If DodatniArgument = map(m, m_SourceCol, VisinskiArgument) Then
                                RetVal = map(m, m_DestCol, m_DestLevel)
                                m_MapIndex = m
                                Exit Do
                            End If
                            ' Rows with equal keys sit together in sorted order, and narrowing
                            ' only drops strictly smaller or larger keys, so every candidate lies
                            ' in lb..ub. A hit jumps straight to t and the result is returned.
                            For i = lb To ub
                                If Argument = map(i, m_SourceCol, m_SourceLevel) Then
                                    If DodatniArgument = map(i, m_SourceCol, VisinskiArgument) Then
                                        RetVal = map(i, m_DestCol, m_DestLevel)
                                        m_MapIndex = i
                                        GoTo t
                                    End If
                                End If
                            Next i
                            ' The key was found but no row matched DodatniArgument, so the search
                            ' stops with m_MapIndex 0 and RetVal still Argument.
                            Exit Do
                        Else
                            ' A positive difference means the key lies above m, so the lower bound
                            ' moves past it; otherwise the upper bound moves below it.
                            If Argument - map(m, m_SourceCol, m_SourceLevel) > 0 Then
                                lb = m + 1
                            Else
                                ub = m - 1
                            End If
                        End If
                        ' The midpoint is recomputed from the narrowed window. The loop ends once
                        ' ub < lb, meaning a miss.
                        m = ((ub - lb) \ 2) + lb
                    Loop Until ub < lb
                Else
                    ' Without DodatniArgument the first key hit reached by bisection is taken, so
                    ' with duplicate keys it may be any one of them. The same holds for the mapDC
                    ' loop below.
                    Do
                        If Argument = map(m, m_SourceCol, m_SourceLevel) Then
                            RetVal = map(m, m_DestCol, m_DestLevel)
                            m_MapIndex = m
                            Exit Do
                        Else
                            If Argument - map(m, m_SourceCol, m_SourceLevel) > 0 Then
                                lb = m + 1
                            Else
                                ub = m - 1
                            End If
                        End If
                        m = ((ub - lb) \ 2) + lb
                    Loop Until ub < lb
                End If
            ElseIf SearchIn = 1 Then
                ' Same search on mapDC, with each hit also setting m_blnDC.
                ub = UBound(mapDC)
                m = ((ub - lb) \ 2) + lb
                If DodatniArgument >= 0 Then
                    If m_SourceLevel = 1 Then
                        VisinskiArgument = 2
                    ElseIf m_SourceLevel = 2 Then
                        VisinskiArgument = 1
                    Else
                        VisinskiArgument = 0
                    End If
                    Do
                        If Argument = mapDC(m, m_SourceCol, m_SourceLevel) Then
                            If DodatniArgument = mapDC(m, m_SourceCol, VisinskiArgument) Then
                                RetVal = mapDC(m, m_DestCol, m_DestLevel)
                                m_MapIndex = m
                                m_blnDC = True
                                Exit Do
                            End If
                            For i = lb To ub
                                If Argument = mapDC(i, m_SourceCol, m_SourceLevel) Then
                                    If DodatniArgument = mapDC(i, m_SourceCol, VisinskiArgument) Then
                                        RetVal = mapDC(i, m_DestCol, m_DestLevel)
                                        m_MapIndex = i
                                        m_blnDC = True
                                        GoTo t
                                    End If
                                End If
                            Next i
                            Exit Do
                        Else
                            If Argument - mapDC(m, m_SourceCol, m_SourceLevel) > 0 Then
                                lb = m + 1
                            Else
                                ub = m - 1
                            End If
                        End If
                        m = ((ub - lb) \ 2) + lb
                    Loop Until ub < lb
                Else
                    Do
                        If Argument = mapDC(m, m_SourceCol, m_SourceLevel) Then
                            RetVal = mapDC(m, m_DestCol, m_DestLevel)
                            m_MapIndex = m
                            m_blnDC = True
                            Exit Do
                        Else
                            If Argument - mapDC(m, m_SourceCol, m_SourceLevel) > 0 Then
                                lb = m + 1
                            Else
                                ub = m - 1
                            End If
                        End If
                        m = ((ub - lb) \ 2) + lb
                    Loop Until ub < lb
                End If
            ElseIf SearchIn = 2 Then
                ' Combined search: map first, then the mapDC fallback after tDC. Both are binary
                ' and, unlike the linear combined search, both honour DodatniArgument.
                ub = UBound(map)
                m = ((ub - lb) \ 2) + lb
                If DodatniArgument >= 0 Then
                    If m_SourceLevel = 1 Then
                        VisinskiArgument = 2
                    ElseIf m_SourceLevel = 2 Then
                        VisinskiArgument = 1
                    Else
                        VisinskiArgument = 0
                    End If
                    Do
                        If Argument = map(m, m_SourceCol, m_SourceLevel) Then
                            If DodatniArgument = map(m, m_SourceCol, VisinskiArgument) Then
                                RetVal = map(m, m_DestCol, m_DestLevel)
                                m_MapIndex = m
                                Exit Do
                            End If
                            For i = lb To ub
                                If Argument = map(i, m_SourceCol, m_SourceLevel) Then
                                    If DodatniArgument = map(i, m_SourceCol, VisinskiArgument) Then
                                        RetVal = map(i, m_DestCol, m_DestLevel)
                                        m_MapIndex = i
                                        ' Jumping to tDC rather than t gives the same result,
                                        ' because m_MapIndex is now nonzero and the mapDC fallback
                                        ' is skipped.
                                        GoTo tDC
                                    End If
                                End If
                            Next i
                            Exit Do
                        Else
                            If Argument - map(m, m_SourceCol, m_SourceLevel) > 0 Then
                                lb = m + 1
                            Else
                                ub = m - 1
                            End If
                        End If
                        m = ((ub - lb) \ 2) + lb
                    Loop Until ub < lb
                Else
                    Do
                        If Argument = map(m, m_SourceCol, m_SourceLevel) Then
                            RetVal = map(m, m_DestCol, m_DestLevel)
                            m_MapIndex = m
                            Exit Do
                        Else
                            If Argument - map(m, m_SourceCol, m_SourceLevel) > 0 Then
                                lb = m + 1
                            Else
                                ub = m - 1
                            End If
                        End If
                        m = ((ub - lb) \ 2) + lb
                    Loop Until ub < lb
                End If
tDC:
                ' Reached after a miss in map. lb and ub must be reset to mapDC's full range
                ' because the map search left them narrowed.
                If m_MapIndex = 0 Then
                    lb = 1
                    ub = UBound(mapDC)
                    m = ((ub - lb) \ 2) + lb
                    If DodatniArgument >= 0 Then
                        If m_SourceLevel = 1 Then
                            VisinskiArgument = 2
                        ElseIf m_SourceLevel = 2 Then
                            VisinskiArgument = 1
                        Else
                            VisinskiArgument = 0
                        End If
                        Do
                            If Argument = mapDC(m, m_SourceCol, m_SourceLevel) Then
                                If DodatniArgument = mapDC(m, m_SourceCol, VisinskiArgument) Then
                                    RetVal = mapDC(m, m_DestCol, m_DestLevel)
                                    m_MapIndex = m
                                    m_blnDC = True
                                    Exit Do
                                End If
                                For i = lb To ub
                                    If Argument = mapDC(i, m_SourceCol, m_SourceLevel) Then
                                        If DodatniArgument = mapDC(i, m_SourceCol, VisinskiArgument) Then
                                            RetVal = mapDC(i, m_DestCol, m_DestLevel)
                                            m_MapIndex = i
                                            m_blnDC = True
                                            GoTo t
                                        End If
                                    End If
                                Next i
                                Exit Do
                            Else
                                If Argument - mapDC(m, m_SourceCol, m_SourceLevel) > 0 Then
                                    lb = m + 1
                                Else
                                    ub = m - 1
                                End If
                            End If
                            m = ((ub - lb) \ 2) + lb
                        Loop Until ub < lb
                    Else
                        Do
                            If Argument = mapDC(m, m_SourceCol, m_SourceLevel) Then
                                RetVal = mapDC(m, m_DestCol, m_DestLevel)
                                m_MapIndex = m
                                m_blnDC = True
                                Exit Do
                            Else
                                If Argument - mapDC(m, m_SourceCol, m_SourceLevel) > 0 Then
                                    lb = m + 1
                                Else
                                    ub = m - 1
                                End If
                            End If
                            m = ((ub - lb) \ 2) + lb
                        Loop Until ub < lb
                    End If
                End If
            End If
        End If
t:
        GetAdequateAscii = RetVal
    End Function

    ' Functions space optimized using efficient buffer :
    Private Function LAT1250ToLAT1250(ByVal Source As String, Optional ByVal ConvDj As Boolean = False) As String
        Dim Destination As String

        ' Source and destination forms are the same, so the input is returned unchanged; ConvDj is
        ' ignored.
        Destination = Source
        LAT1250ToLAT1250 = Destination
    End Function
    ''' <summary>
    ''' Converts LAT1250 text to YUSCIICYR. Six starting codes may combine with the following code
    ''' into one output character, and every other code is mapped alone through GetAdequateAscii's
    ''' binary path.
    ''' </summary>
    Private Function LAT1250ToYUSCIICYR(ByVal Source As String, Optional ByVal ConvDj As Boolean = False) As String
        Dim LenSource As Long
        Dim Destination As String
        Dim i As Long
        Dim ConvChar As String
        Dim AscLat As Long
        Dim AscLatVise As Long
        Dim Current As Long

        LenSource = Len(Source)
        ' Each step writes exactly one character, so 2*LenSource always suffices. Current tracks
        ' the write position separately from i because a pair consumes two inputs for one output.
        Destination = Space(2 * LenSource)
        Current = 1
        For i = 1 To LenSource
            ConvChar = ""
            AscLat = AscW(Mid(Source, i, 1))
            Select Case AscLat
                ' Only these six codes can begin a pair, and the following code decides. At the
                ' last position the lookahead is 0, which falls to Case Else and maps the code
                ' alone.
                Case 68, 76, 78, 100, 108, 110
                    If i < LenSource Then
                        AscLatVise = AscW(Mid(Source, i + 1, 1))
                    Else
                        AscLatVise = 0
                    End If
                    Select Case AscLatVise
                        ' Before a following 74, codes 76 and 78 become "Q" and "W" and skip the
                        ' next code. Code 68 does so as "\" only when ConvDj is True, otherwise it
                        ' writes "D". Codes 100, 108 and 110 are written as literal "d", "l", "n",
                        ' and the next code is converted on its own step.
                        Case 74
                            Select Case AscLat
                                Case 68
                                    If ConvDj Then ConvChar = "\" : i += 1 Else ConvChar = "D"
                                Case 76
                                    ' Adding 1 to the For counter inside the body makes the loop's
                                    ' own step pass over the second code. For example, codes 76,74
                                    ' produce a single "Q" and Current advances once.
                                    ConvChar = "Q" : i += 1
                                Case 78
                                    ConvChar = "W" : i += 1
                                Case 100
                                    ConvChar = "d"
                                Case 108
                                    ConvChar = "l"
                                Case 110
                                    ConvChar = "n"
                            End Select
                        ' Before a following 106, 108 and 110 become "q" and "w", and 100 becomes
                        ' "|" only when ConvDj is True. Without ConvDj, 68 and 100 write "D" and
                        ' "d" and leave the next code for the following step.
                        Case 106
                            Select Case AscLat
                                Case 68
                                    If ConvDj Then ConvChar = "\" : i += 1 Else ConvChar = "D"
                                Case 76
                                    ConvChar = "Q" : i += 1
                                Case 78
                                    ConvChar = "W" : i += 1
                                Case 100
                                    If ConvDj Then ConvChar = "|" : i += 1 Else ConvChar = "d"
                                Case 108
                                    ConvChar = "q" : i += 1
                                Case 110
                                    ConvChar = "w" : i += 1
                                Case Else
                                    ConvChar = ChrW(GetAdequateAscii(AscLat))
                            End Select
                        ' A following 381 or 382 after 68 becomes "X", and 382 after 100 becomes
                        ' "x". Any other starting code is mapped alone, and the next code is
                        ' handled on the following step.
                        Case 381
                            If AscLat = 68 Then
                                ConvChar = "X" : i += 1
                            Else
                                ConvChar = ChrW(GetAdequateAscii(AscLat))
                            End If
                        Case 382
                            If AscLat = 68 Then
                                ConvChar = "X" : i += 1
                            ElseIf AscLat = 100 Then
                                ConvChar = "x" : i += 1
                            Else
                                ConvChar = ChrW(GetAdequateAscii(AscLat))
                            End If
                        Case Else
                            ConvChar = ChrW(GetAdequateAscii(AscLat))
                    End Select
                Case Else
                    ConvChar = ChrW(GetAdequateAscii(AscLat))
            End Select
            ' ConvChar is always one character here, so a one-character Mid assignment is enough.
            Mid(Destination, Current, 1) = ConvChar
            Current = Current + 1
        Next i
        ' Current - 1 is the count of characters written, so this trims the padding; for an empty
        ' Source it gives an empty string.
        Destination = Left(Destination, Current - 1)

        LAT1250ToYUSCIICYR = Destination
    End Function
    ''' <summary>
    ''' Maps each code one-to-one through GetAdequateAscii with no pair handling, so the output has
    ''' exactly the input's length; ConvDj is unused.
    ''' </summary>
    Private Function LAT1250ToYUSCIILAT(ByVal Source As String, Optional ByVal ConvDj As Boolean = False) As String
        Dim LenSource As Long
        Dim Destination As String
        Dim i As Long
        Dim ConvChar As String

        LenSource = Len(Source)
        Destination = Space(2 * LenSource)
        For i = 1 To LenSource
            ConvChar = ChrW(GetAdequateAscii(AscW(Mid(Source, i, 1))))
            Mid(Destination, i, 1) = ConvChar
        Next i
        ' After the loop i is LenSource + 1, so exactly LenSource characters are kept. For an
        ' empty Source the loop never runs, i stays 1 and the result is empty.
        Destination = Left(Destination, i - 1)

        LAT1250ToYUSCIILAT = Destination
    End Function
    ''' <summary>
    ''' Maps each code through GetAdequateAscii and, when the lookup hit a row, puts that row's
    ''' level-2 entry for the destination column in front, giving one or two characters per input.
    ''' </summary>
    Private Function LAT1250ToLATUTF8(ByVal Source As String, Optional ByVal ConvDj As Boolean = False) As String
        Dim LenSource As Long
        Dim Destination As String
        Dim i As Long
        Dim ConvChar As String
        Dim LenConvChar As Long
        Dim Current As Long

        LenSource = Len(Source)
        Destination = Space(4 * LenSource)
        Current = 1
        For i = 1 To LenSource
            ConvChar = ChrW(GetAdequateAscii(AscW(Mid(Source, i, 1))))
            ' m_MapIndex must be read right after the lookup because the next call resets it. With
            ' default arguments the lookup searches map only, so the index refers to map. A
            ' negative level-2 entry means no prefix.
            If m_MapIndex Then
                If map(m_MapIndex, m_DestCol, 2) >= 0 Then ConvChar = ChrW(map(m_MapIndex, m_DestCol, 2)) & ConvChar
            End If
            LenConvChar = Len(ConvChar)
            Mid(Destination, Current, LenConvChar) = ConvChar
            Current = Current + LenConvChar
        Next i
        Destination = Left(Destination, Current - 1)

        LAT1250ToLATUTF8 = Destination
    End Function
    ''' <summary>
    ''' Like LAT1250ToLATUTF8, but the extra character comes from level 1 and is placed after the
    ''' mapped code. A matched row with a negative level-1 entry yields a single character.
    ''' </summary>
    Private Function LAT1250ToLATU(ByVal Source As String, Optional ByVal ConvDj As Boolean = False) As String
        Dim LenSource As Long
        Dim Destination As String
        Dim i As Long
        Dim ConvChar As String
        Dim LenConvChar As Long
        Dim Current As Long

        LenSource = Len(Source)
        Destination = Space(4 * LenSource)
        Current = 1
        For i = 1 To LenSource
            ConvChar = ChrW(GetAdequateAscii(AscW(Mid(Source, i, 1))))
            If m_MapIndex Then
                If map(m_MapIndex, m_DestCol, 1) >= 0 Then ConvChar = ConvChar & ChrW(map(m_MapIndex, m_DestCol, 1))
            Else
                ' A code with no matching row gets vbNullChar appended, so unmatched input always
                ' takes two characters.
                ConvChar = ConvChar & vbNullChar
            End If
            LenConvChar = Len(ConvChar)
            Mid(Destination, Current, LenConvChar) = ConvChar
            Current = Current + LenConvChar
        Next i
        Destination = Left(Destination, Current - 1)

        LAT1250ToLATU = Destination
    End Function

    ''' <summary>
    ''' Converts CYR1251 text to LAT1250. Six codes expand to fixed two-character strings written
    ''' directly, and every other code maps one-to-one through GetAdequateAscii. Since at most two
    ''' characters come from each input, the 2*LenSource buffer covers the worst case.
    ''' </summary>
    Private Function CYR1251ToLAT1250(ByVal Source As String, Optional ByVal ConvDj As Boolean = False) As String
        Dim LenSource As Long
        Dim Destination As String
        Dim i As Long
        Dim ConvChar As String
        Dim AscCyr As Long
        Dim LenConvChar As Long
        Dim Current As Long

        LenSource = Len(Source)
        Destination = Space(2 * LenSource)
        Current = 1
        For i = 1 To LenSource
            AscCyr = AscW(Mid(Source, i, 1))
            Select Case AscCyr
                Case 346
                    ConvChar = "NJ"
                Case 347
                    ConvChar = "nj"
                Case 352
                    ConvChar = "LJ"
                Case 353
                    ConvChar = "lj"
                Case 377
                    ConvChar = "DŽ"
                Case 378
                    ConvChar = "dž"
                Case Else
                    ConvChar = ChrW(GetAdequateAscii(AscCyr))
            End Select
            ' Len(ConvChar) is 1 or 2, and Current advances by it so outputs of either length are
            ' laid end to end.
            LenConvChar = Len(ConvChar)
            Mid(Destination, Current, LenConvChar) = ConvChar
            Current = Current + LenConvChar
        Next i
        Destination = Left(Destination, Current - 1)

        CYR1251ToLAT1250 = Destination
    End Function
    Private Function CYR1251ToCYR1251(ByVal Source As String, Optional ByVal ConvDj As Boolean = False) As String
        Dim Destination As String

        ' Source and destination forms are the same, so the input is returned unchanged; ConvDj is
        ' ignored.
        Destination = Source
        CYR1251ToCYR1251 = Destination
    End Function

    ''' <summary>
    ''' Handles the same six codes as CYR1251ToLAT1250, but maps them to the single characters "W",
    ''' "w", "Q", "q", "X", "x". These are the outputs LAT1250ToYUSCIICYR gives for its
    ''' corresponding pairs, so every input yields exactly one character.
    ''' </summary>
    Private Function CYR1251ToYUSCIICYR(ByVal Source As String, Optional ByVal ConvDj As Boolean = False) As String
        Dim LenSource As Long
        Dim Destination As String
        Dim i As Long
        Dim ConvChar As String
        Dim AscCyr As Long
        Dim LenConvChar As Long
        Dim Current As Long

        LenSource = Len(Source)
        Destination = Space(2 * LenSource)
        Current = 1
        For i = 1 To LenSource
            AscCyr = AscW(Mid(Source, i, 1))
            Select Case AscCyr
                Case 346
                    ConvChar = "W"
                Case 347
                    ConvChar = "w"
                Case 352
                    ConvChar = "Q"
                Case 353
                    ConvChar = "q"
                Case 377
                    ConvChar = "X"
                Case 378
                    ConvChar = "x"
                Case Else
                    ConvChar = ChrW(GetAdequateAscii(AscCyr))
            End Select
            LenConvChar = Len(ConvChar)
            Mid(Destination, Current, LenConvChar) = ConvChar
            Current = Current + LenConvChar
        Next i
        Destination = Left(Destination, Current - 1)

        CYR1251ToYUSCIICYR = Destination
    End Function
    ''' <summary>
    ''' The same six codes become two-character strings, with 377 and 378 written as "D@" and "d`";
    ''' all other codes map one-to-one.
    ''' </summary>
    Private Function CYR1251ToYUSCIILAT(ByVal Source As String, Optional ByVal ConvDj As Boolean = False) As String
        Dim LenSource As Long
        Dim Destination As String
        Dim i As Long
        Dim ConvChar As String
        Dim AscCyr As Long
        Dim LenConvChar As Long
        Dim Current As Long

        LenSource = Len(Source)
        Destination = Space(2 * LenSource)
        Current = 1
        For i = 1 To LenSource
            AscCyr = AscW(Mid(Source, i, 1))
            Select Case AscCyr
                Case 346
                    ConvChar = "NJ"
                Case 347
                    ConvChar = "nj"
                Case 352
                    ConvChar = "LJ"
                Case 353
                    ConvChar = "lj"
                Case 377
                    ConvChar = "D@"
                Case 378
                    ConvChar = "d`"
                Case Else
                    ConvChar = ChrW(GetAdequateAscii(AscCyr))
            End Select
            LenConvChar = Len(ConvChar)
            Mid(Destination, Current, LenConvChar) = ConvChar
            Current = Current + LenConvChar
        Next i
        Destination = Left(Destination, Current - 1)

        CYR1251ToYUSCIILAT = Destination
    End Function

    Private Function CYR1251ToCYROFFICE(ByVal Source As String, Optional ByVal ConvDj As Boolean = False) As String
        Dim LenSource As Long
        Dim Destination As String
        Dim i As Long
        Dim ConvChar As String
        Dim LenConvChar As Long
        Dim Current As Long

        LenSource = Len(Source)
        Destination = Space(2 * LenSource)
        Current = 1
        For i = 1 To LenSource
            ' SearchIn 2 with the column and level parameters left at 0 takes the binary path,
            ' trying map first and mapDC only on a miss. DodatniArgument keeps its default of -1,
            ' so no second-level check applies and the output length equals the input length.
            ConvChar = ChrW(GetAdequateAscii(AscW(Mid(Source, i, 1)), , 2))
            LenConvChar = Len(ConvChar)
            Mid(Destination, Current, LenConvChar) = ConvChar
            Current = Current + LenConvChar
        Next i
        Destination = Left(Destination, Current - 1)

        CYR1251ToCYROFFICE = Destination
    End Function
End Module
