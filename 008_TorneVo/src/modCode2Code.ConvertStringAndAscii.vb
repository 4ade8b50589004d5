Partial Module modCode2Code


    ' =======================================================================
    '                                 YUSCIILAT
    ' =======================================================================
    Private Function YUSCIILATToAMERICKI(Source As String, Optional ConvDj As Boolean = False) As String
        ' The route goes through LAT1250 because LAT1250ToAMERICKI only replaces Windows-1250
        ' letters. The inner ConvertString call does the map lookup.
        YUSCIILATToAMERICKI = LAT1250ToAMERICKI(ConvertString(Source, TextType.YUSCIILAT, TextType.LAT1250, ConvDj), ConvDj)
    End Function


    ' =======================================================================
    '                                 YUSCIICYR
    ' =======================================================================
    Private Function YUSCIICYRToAMERICKI(Source As String, Optional ConvDj As Boolean = False) As String
        ' Same two-step route as the YUSCIILAT routine above: the inner call turns YUSCII Cyrillic
        ' text into Windows-1250 Latin, and only then are diacritics stripped. The inner call has
        ' LAT1250 as its destination, so it never comes back to an AMERICKI case and the recursion
        ' ends after one level.
        YUSCIICYRToAMERICKI = LAT1250ToAMERICKI(ConvertString(Source, TextType.YUSCIICYR, TextType.LAT1250, ConvDj), ConvDj)
    End Function


    ' =======================================================================
    '                                 LATU
    ' =======================================================================
    Private Function LATUToAMERICKI(Source As String, Optional ConvDj As Boolean = False) As String
        ' Trace for ConvertString(s, LATU, AMERICKI): the LATU branch sets m_SourceCol to 8 and
        ' sorts at level 2, then this routine calls ConvertString(s, LATU, LAT1250), which sets
        ' the source column again, sorts again, sets m_DestCol 1 and level 1 and runs
        ' LATUToLAT1250 before the diacritics are removed.
        LATUToAMERICKI = LAT1250ToAMERICKI(ConvertString(Source, TextType.LATU, TextType.LAT1250, ConvDj), ConvDj)
    End Function


    ' =======================================================================
    '                                 LATUTF8
    ' =======================================================================
    Private Function LATUTF8ToAMERICKI(Source As String, Optional ConvDj As Boolean = False) As String
        ' Here the inner call takes the LATUTF8 branch, with m_SourceCol 6 and a level 1 sort,
        ' before the shared Windows-1250 stripping step runs on the string it returns.
        LATUTF8ToAMERICKI = LAT1250ToAMERICKI(ConvertString(Source, TextType.LATUTF8, TextType.LAT1250, ConvDj), ConvDj)
    End Function


    ' =======================================================================
    '                                 LAT1250
    ' =======================================================================
    Private Function LAT1250ToAMERICKI(Source As String, Optional ConvDj As Boolean = False) As String
        ' Diacritics are stripped by plain replacement, and every other character passes through
        ' unchanged. Replace compares binary by default, so upper and lower case each need their
        ' own call.
        LAT1250ToAMERICKI = Source

        ' Č and Ć both become C, so the two letters cannot be told apart afterwards and no later
        ' conversion can restore them; "Ćuprija" and "Čuprija" both give "Cuprija".
        LAT1250ToAMERICKI = Replace(LAT1250ToAMERICKI, "Č", "C")
        LAT1250ToAMERICKI = Replace(LAT1250ToAMERICKI, "č", "c")
        ' Case is kept letter by letter: "ć" gives "c" and "Ć" gives "C", so the case pattern of
        ' the input word survives for these single letters.
        LAT1250ToAMERICKI = Replace(LAT1250ToAMERICKI, "Ć", "C")
        LAT1250ToAMERICKI = Replace(LAT1250ToAMERICKI, "ć", "c")
        ' Š and š map to S and s one for one, so these replacements do not change the string
        ' length.
        LAT1250ToAMERICKI = Replace(LAT1250ToAMERICKI, "Š", "S")
        LAT1250ToAMERICKI = Replace(LAT1250ToAMERICKI, "š", "s")
        ' Ž and ž also map one for one, so up to here each output character sits at the same index
        ' as its input character; only the Đ and đ calls below shift positions.
        LAT1250ToAMERICKI = Replace(LAT1250ToAMERICKI, "Ž", "Z")
        LAT1250ToAMERICKI = Replace(LAT1250ToAMERICKI, "ž", "z")
        ' Đ becomes two letters, so the output can be longer than the input: "Đurđa" (5 chars)
        ' becomes "DJurdja" (7). An upper-case Đ always gives "DJ", even before lower-case
        ' letters. No replacement produces one of the searched letters, so the order of these
        ' calls does not change the result.
        LAT1250ToAMERICKI = Replace(LAT1250ToAMERICKI, "Đ", "DJ")
        ' Each đ adds one character, so a word with n of them grows by n; "međa" (4 characters)
        ' becomes "medja" (5).
        LAT1250ToAMERICKI = Replace(LAT1250ToAMERICKI, "đ", "dj")
    End Function


    ' =======================================================================
    '                                 CYRU
    ' =======================================================================
    Private Function CYRUToAMERICKI(Source As String, Optional ConvDj As Boolean = False) As String
        ' Cyrillic is turned into LAT1250 first. The ASCII step would pass Cyrillic letters
        ' through unchanged.
        CYRUToAMERICKI = LAT1250ToAMERICKI(ConvertString(Source, TextType.CYRU, TextType.LAT1250, ConvDj), ConvDj)
    End Function


    ' =======================================================================
    '                                 CYRUTF8
    ' =======================================================================
    Private Function CYRUTF8ToAMERICKI(Source As String, Optional ConvDj As Boolean = False) As String
        ' The CYRUTF8 branch of the inner call sets m_SourceCol 5 and sorts at level 1, unlike
        ' CYRU, which sorts at level 2.
        CYRUTF8ToAMERICKI = LAT1250ToAMERICKI(ConvertString(Source, TextType.CYRUTF8, TextType.LAT1250, ConvDj), ConvDj)
    End Function


    ' =======================================================================
    '                                 CYROFFICE
    ' =======================================================================
    Private Function CYROFFICEToAMERICKI(Source As String, Optional ConvDj As Boolean = False) As String
        ' Goes through the CYROFFICE branch with m_SourceCol 4; any Đ or đ the map produces in the
        ' Latin result ends up as DJ or dj in the ASCII output.
        CYROFFICEToAMERICKI = LAT1250ToAMERICKI(ConvertString(Source, TextType.CYROFFICE, TextType.LAT1250, ConvDj), ConvDj)
    End Function


    ' =======================================================================
    '                                 CYR1251
    ' =======================================================================
    Private Function CYR1251ToAMERICKI(Source As String, Optional ConvDj As Boolean = False) As String
        ' Same route with CYR1251 as the inner source, taking column 2; the intermediate Latin
        ' string lives only inside this expression and is not kept in any module field.
        CYR1251ToAMERICKI = LAT1250ToAMERICKI(ConvertString(Source, TextType.CYR1251, TextType.LAT1250, ConvDj), ConvDj)
    End Function


    ' =======================================================================
    '                                 CONVERT STRING
    ' =======================================================================
    Public Function ConvertString(Source As String, SrcTextType As TextType, DestTextType As TextType, Optional ConvDj As Boolean = False) As String
        ' This is the default result. A destination type that no branch below matches leaves the
        ' input unchanged.
        ConvertString = Source

        ' If text types are equal no need for transformation
        If SrcTextType = DestTextType Then
            ConvertString = Source
            ' Equal types return before the map check below, so no map is built, no sort runs and
            ' m_SourceCol, m_DestCol and m_DestLevel keep whatever an earlier call left in them.
            Exit Function
        End If

        ' If we haven't created the map
        If Not m_blnCreatedMap Then InitializeMap()

        ' Every branch sets the column fields before calling the pair routine, so they already
        ' hold this call's values when that routine runs. Keep that order when adding a type.
        Select Case SrcTextType
        Case TextType.LAT1250
            ' Column numbers follow one fixed layout in every branch: 1 LAT1250, 2 CYR1251, 3 both
            ' YUSCII forms, 4 CYROFFICE, 5 CYRUTF8, 6 LATUTF8, 7 CYRU, 8 LATU; a type gets the
            ' same number as source and as destination.
            m_SourceCol = 1
            ' The map is sorted by the source type on every call, because an earlier call may have
            ' left it sorted for another source.
            SortMap(SrcTextType, 1)
            ' The destination is chosen only after the sort, so every pair routine in this inner
            ' Select runs on a map already sorted for the LAT1250 source.
            Select Case DestTextType
            Case TextType.LAT1250
                m_DestCol = 1
                m_DestLevel = 1
                ConvertString = LAT1250ToLAT1250(Source, ConvDj)
            Case TextType.CYR1251
                m_DestCol = 2
                m_DestLevel = 1
                ' Trace for LAT1250 to CYR1251: m_SourceCol 1, map sorted for LAT1250 at level 1,
                ' then m_DestCol 2 and m_DestLevel 1 are set before LAT1250ToCYR1251 runs.
                ConvertString = LAT1250ToCYR1251(Source, ConvDj)
            Case TextType.YUSCIICYR
                m_DestCol = 3
                m_DestLevel = 1
                ' This case and the YUSCIILAT case below leave the same three field values, 1, 3
                ' and 1, so the fields alone don't tell which YUSCII alphabet was asked for.
                ConvertString = LAT1250ToYUSCIICYR(Source, ConvDj)
            Case TextType.YUSCIILAT
                ' Both YUSCII forms use map column 3, as destination and as source. Which alphabet
                ' comes out depends on the pair routine called, not on the column.
                m_DestCol = 3
                m_DestLevel = 1
                ConvertString = LAT1250ToYUSCIILAT(Source, ConvDj)
            Case TextType.CYROFFICE
                m_DestCol = 4
                m_DestLevel = 1
                ConvertString = LAT1250ToCYROFFICE(Source, ConvDj)
            Case TextType.CYRUTF8
                m_DestCol = 5
                m_DestLevel = 1
                ' CYRUTF8 and LATUTF8 are destinations at level 1, unlike the CYRU and LATU pair,
                ' which take level 2 below.
                ConvertString = LAT1250ToCYRUTF8(Source, ConvDj)
            Case TextType.LATUTF8
                m_DestCol = 6
                m_DestLevel = 1
                ConvertString = LAT1250ToLATUTF8(Source, ConvDj)
            Case TextType.CYRU
                m_DestCol = 7
                ' CYRU and LATU take level 2. All other destinations take level 1.
                m_DestLevel = 2
                ConvertString = LAT1250ToCYRU(Source, ConvDj)
            Case TextType.LATU
                m_DestCol = 8
                m_DestLevel = 2
                ' LATU closes the column layout at 8, the highest column number set anywhere in
                ' this function.
                ConvertString = LAT1250ToLATU(Source, ConvDj)
            Case TextType.AMERICKI
                ' Only the ten diacritic letters are replaced. The column fields set for earlier
                ' calls are left as they were.
                ConvertString = LAT1250ToAMERICKI(Source, ConvDj)
            End Select
        Case TextType.CYR1251
            m_SourceCol = 2
            ' CYR1251 sorts with column 2 at level 1, so the map is put in order for this source
            ' before any pair routine in the branch runs.
            SortMap(SrcTextType, 1)
            Select Case DestTextType
            Case TextType.LAT1250
                m_DestCol = 1
                m_DestLevel = 1
                ' Each destination case in this branch sets the same m_DestCol and m_DestLevel
                ' values as in the LAT1250 branch; only m_SourceCol differs.
                ConvertString = CYR1251ToLAT1250(Source, ConvDj)
            Case TextType.CYR1251
                m_DestCol = 2
                m_DestLevel = 1
                ConvertString = CYR1251ToCYR1251(Source, ConvDj)
            Case TextType.YUSCIICYR
                m_DestCol = 3
                m_DestLevel = 1
                ConvertString = CYR1251ToYUSCIICYR(Source, ConvDj)
            Case TextType.YUSCIILAT
                m_DestCol = 3
                m_DestLevel = 1
                ConvertString = CYR1251ToYUSCIILAT(Source, ConvDj)
            Case TextType.CYROFFICE
                m_DestCol = 4
                m_DestLevel = 1
                ConvertString = CYR1251ToCYROFFICE(Source, ConvDj)
            Case TextType.CYRUTF8
                m_DestCol = 5
                m_DestLevel = 1
                ConvertString = CYR1251ToCYRUTF8(Source, ConvDj)
            Case TextType.LATUTF8
                m_DestCol = 6
                m_DestLevel = 1
                ConvertString = CYR1251ToLATUTF8(Source, ConvDj)
            Case TextType.CYRU
                m_DestCol = 7
                m_DestLevel = 2
                ' CYR1251 to CYRU sorts the source at level 1 but sets destination level 2, so the
                ' destination level depends only on the destination type.
                ConvertString = CYR1251ToCYRU(Source, ConvDj)
            Case TextType.LATU
                m_DestCol = 8
                m_DestLevel = 2
                ConvertString = CYR1251ToLATU(Source, ConvDj)
            ' No columns are set for AMERICKI. The ...ToAMERICKI routine calls ConvertString again
            ' with LAT1250 as the destination, and that call sets the fields and re-sorts the map
            ' itself.
            Case TextType.AMERICKI
                ConvertString = CYR1251ToAMERICKI(Source, ConvDj)
            End Select
        Case TextType.YUSCIICYR
            ' Source column 3 serves both YUSCII forms; the sort call still passes YUSCIICYR as
            ' its type argument.
            m_SourceCol = 3
            SortMap(SrcTextType, 1)
            Select Case DestTextType
            Case TextType.LAT1250
                m_DestCol = 1
                m_DestLevel = 1
                ConvertString = YUSCIICYRToLAT1250(Source, ConvDj)
            Case TextType.CYR1251
                m_DestCol = 2
                m_DestLevel = 1
                ConvertString = YUSCIICYRToCYR1251(Source, ConvDj)
            Case TextType.YUSCIICYR
                m_DestCol = 3
                m_DestLevel = 1
                ConvertString = YUSCIICYRToYUSCIICYR(Source, ConvDj)
            Case TextType.YUSCIILAT
                m_DestCol = 3
                m_DestLevel = 1
                ' Source and destination columns are both 3 here; only YUSCIICYRToYUSCIILAT itself
                ' changes the alphabet.
                ConvertString = YUSCIICYRToYUSCIILAT(Source, ConvDj)
            Case TextType.CYROFFICE
                m_DestCol = 4
                m_DestLevel = 1
                ConvertString = YUSCIICYRToCYROFFICE(Source, ConvDj)
            Case TextType.CYRUTF8
                m_DestCol = 5
                m_DestLevel = 1
                ConvertString = YUSCIICYRToCYRUTF8(Source, ConvDj)
            Case TextType.LATUTF8
                m_DestCol = 6
                m_DestLevel = 1
                ConvertString = YUSCIICYRToLATUTF8(Source, ConvDj)
            Case TextType.CYRU
                m_DestCol = 7
                m_DestLevel = 2
                ConvertString = YUSCIICYRToCYRU(Source, ConvDj)
            Case TextType.LATU
                m_DestCol = 8
                m_DestLevel = 2
                ConvertString = YUSCIICYRToLATU(Source, ConvDj)
            Case TextType.AMERICKI
                ' Trace: YUSCIICYRToAMERICKI calls ConvertString(Source, YUSCIICYR, LAT1250),
                ' which comes back into this same branch, sorts again, sets m_DestCol 1 and level
                ' 1, and returns Latin text for the diacritic stripping.
                ConvertString = YUSCIICYRToAMERICKI(Source, ConvDj)
            End Select
        Case TextType.YUSCIILAT
            ' This uses the same column and sort as YUSCIICYR, so both YUSCII sources share one
            ' ordering of the map.
            m_SourceCol = 3
            SortMap(SrcTextType, 1)
            Select Case DestTextType
            Case TextType.LAT1250
                m_DestCol = 1
                m_DestLevel = 1
                ConvertString = YUSCIILATToLAT1250(Source, ConvDj)
            Case TextType.CYR1251
                m_DestCol = 2
                m_DestLevel = 1
                ConvertString = YUSCIILATToCYR1251(Source, ConvDj)
            Case TextType.YUSCIICYR
                m_DestCol = 3
                m_DestLevel = 1
                ' YUSCIILAT to YUSCIICYR again leaves source and destination column at 3, the
                ' mirror of the matching case in the branch above.
                ConvertString = YUSCIILATToYUSCIICYR(Source, ConvDj)
            Case TextType.YUSCIILAT
                m_DestCol = 3
                m_DestLevel = 1
                ConvertString = YUSCIILATToYUSCIILAT(Source, ConvDj)
            Case TextType.CYROFFICE
                m_DestCol = 4
                m_DestLevel = 1
                ConvertString = YUSCIILATToCYROFFICE(Source, ConvDj)
            Case TextType.CYRUTF8
                m_DestCol = 5
                m_DestLevel = 1
                ConvertString = YUSCIILATToCYRUTF8(Source, ConvDj)
            Case TextType.LATUTF8
                m_DestCol = 6
                m_DestLevel = 1
                ConvertString = YUSCIILATToLATUTF8(Source, ConvDj)
            Case TextType.CYRU
                m_DestCol = 7
                m_DestLevel = 2
                ConvertString = YUSCIILATToCYRU(Source, ConvDj)
            Case TextType.LATU
                m_DestCol = 8
                m_DestLevel = 2
                ConvertString = YUSCIILATToLATU(Source, ConvDj)
            Case TextType.AMERICKI
                ConvertString = YUSCIILATToAMERICKI(Source, ConvDj)
            End Select
        Case TextType.CYROFFICE
            m_SourceCol = 4
            ' CYROFFICE sorts with column 4; of the Cyrillic sources CYR1251, YUSCIICYR,
            ' CYROFFICE, CYRUTF8 and CYRU, only CYRU sorts at level 2.
            SortMap(SrcTextType, 1)
            Select Case DestTextType
            Case TextType.LAT1250
                m_DestCol = 1
                m_DestLevel = 1
                ConvertString = CYROFFICEToLAT1250(Source, ConvDj)
            Case TextType.CYR1251
                m_DestCol = 2
                m_DestLevel = 1
                ConvertString = CYROFFICEToCYR1251(Source, ConvDj)
            Case TextType.YUSCIICYR
                m_DestCol = 3
                m_DestLevel = 1
                ConvertString = CYROFFICEToYUSCIICYR(Source, ConvDj)
            Case TextType.YUSCIILAT
                m_DestCol = 3
                m_DestLevel = 1
                ConvertString = CYROFFICEToYUSCIILAT(Source, ConvDj)
            Case TextType.CYROFFICE
                m_DestCol = 4
                m_DestLevel = 1
                ConvertString = CYROFFICEToCYROFFICE(Source, ConvDj)
            Case TextType.CYRUTF8
                m_DestCol = 5
                m_DestLevel = 1
                ConvertString = CYROFFICEToCYRUTF8(Source, ConvDj)
            Case TextType.LATUTF8
                m_DestCol = 6
                m_DestLevel = 1
                ConvertString = CYROFFICEToLATUTF8(Source, ConvDj)
            Case TextType.CYRU
                m_DestCol = 7
                m_DestLevel = 2
                ConvertString = CYROFFICEToCYRU(Source, ConvDj)
            Case TextType.LATU
                m_DestCol = 8
                m_DestLevel = 2
                ConvertString = CYROFFICEToLATU(Source, ConvDj)
            Case TextType.AMERICKI
                ConvertString = CYROFFICEToAMERICKI(Source, ConvDj)
            End Select
        Case TextType.CYRUTF8
            m_SourceCol = 5
            ' CYRUTF8 takes column 5 here as source, the same number it gets as a destination in
            ' every other branch.
            SortMap(SrcTextType, 1)
            Select Case DestTextType
            Case TextType.LAT1250
                m_DestCol = 1
                m_DestLevel = 1
                ConvertString = CYRUTF8ToLAT1250(Source, ConvDj)
            Case TextType.CYR1251
                m_DestCol = 2
                m_DestLevel = 1
                ConvertString = CYRUTF8ToCYR1251(Source, ConvDj)
            Case TextType.YUSCIICYR
                m_DestCol = 3
                m_DestLevel = 1
                ConvertString = CYRUTF8ToYUSCIICYR(Source, ConvDj)
            Case TextType.YUSCIILAT
                m_DestCol = 3
                m_DestLevel = 1
                ConvertString = CYRUTF8ToYUSCIILAT(Source, ConvDj)
            Case TextType.CYROFFICE
                m_DestCol = 4
                m_DestLevel = 1
                ConvertString = CYRUTF8ToCYROFFICE(Source, ConvDj)
            Case TextType.CYRUTF8
                m_DestCol = 5
                m_DestLevel = 1
                ConvertString = CYRUTF8ToCYRUTF8(Source, ConvDj)
            Case TextType.LATUTF8
                m_DestCol = 6
                m_DestLevel = 1
                ConvertString = CYRUTF8ToLATUTF8(Source, ConvDj)
            Case TextType.CYRU
                m_DestCol = 7
                m_DestLevel = 2
                ConvertString = CYRUTF8ToCYRU(Source, ConvDj)
            Case TextType.LATU
                m_DestCol = 8
                m_DestLevel = 2
                ' The LATU destination keeps level 2 even when the source sorted at level 1, as
                ' CYRUTF8 does here.
                ConvertString = CYRUTF8ToLATU(Source, ConvDj)
            Case TextType.AMERICKI
                ConvertString = CYRUTF8ToAMERICKI(Source, ConvDj)
            End Select
        Case TextType.LATUTF8
            m_SourceCol = 6
            ' LATUTF8 sorts with column 6 at level 1, unlike LATU, which sorts at level 2 further
            ' down.
            SortMap(SrcTextType, 1)
            Select Case DestTextType
            Case TextType.LAT1250
                m_DestCol = 1
                m_DestLevel = 1
                ConvertString = LATUTF8ToLAT1250(Source, ConvDj)
            Case TextType.CYR1251
                m_DestCol = 2
                m_DestLevel = 1
                ConvertString = LATUTF8ToCYR1251(Source, ConvDj)
            Case TextType.YUSCIICYR
                m_DestCol = 3
                m_DestLevel = 1
                ConvertString = LATUTF8ToYUSCIICYR(Source, ConvDj)
            Case TextType.YUSCIILAT
                m_DestCol = 3
                m_DestLevel = 1
                ConvertString = LATUTF8ToYUSCIILAT(Source, ConvDj)
            Case TextType.CYROFFICE
                m_DestCol = 4
                m_DestLevel = 1
                ConvertString = LATUTF8ToCYROFFICE(Source, ConvDj)
            Case TextType.CYRUTF8
                m_DestCol = 5
                m_DestLevel = 1
                ConvertString = LATUTF8ToCYRUTF8(Source, ConvDj)
            Case TextType.LATUTF8
                m_DestCol = 6
                m_DestLevel = 1
                ConvertString = LATUTF8ToLATUTF8(Source, ConvDj)
            Case TextType.CYRU
                m_DestCol = 7
                m_DestLevel = 2
                ConvertString = LATUTF8ToCYRU(Source, ConvDj)
            Case TextType.LATU
                m_DestCol = 8
                m_DestLevel = 2
                ConvertString = LATUTF8ToLATU(Source, ConvDj)
            Case TextType.AMERICKI
                ' LATUTF8ToAMERICKI re-enters this branch with LAT1250 as destination, so the
                ' fields and the sort it relies on are set by that nested call, not by this case.
                ConvertString = LATUTF8ToAMERICKI(Source, ConvDj)
            End Select
        Case TextType.CYRU
            m_SourceCol = 7
            ' The Unicode source types sort at level 2, the same level set when they are a
            ' destination.
            SortMap(SrcTextType, 2)
            ' The ten destinations below are the same as in every other branch; only m_SourceCol 7
            ' and the level 2 sort differ.
            Select Case DestTextType
            Case TextType.LAT1250
                m_DestCol = 1
                m_DestLevel = 1
                ConvertString = CYRUToLAT1250(Source, ConvDj)
            Case TextType.CYR1251
                m_DestCol = 2
                m_DestLevel = 1
                ConvertString = CYRUToCYR1251(Source, ConvDj)
            Case TextType.YUSCIICYR
                m_DestCol = 3
                m_DestLevel = 1
                ConvertString = CYRUToYUSCIICYR(Source, ConvDj)
            Case TextType.YUSCIILAT
                m_DestCol = 3
                m_DestLevel = 1
                ConvertString = CYRUToYUSCIILAT(Source, ConvDj)
            Case TextType.CYROFFICE
                m_DestCol = 4
                m_DestLevel = 1
                ConvertString = CYRUToCYROFFICE(Source, ConvDj)
            Case TextType.CYRUTF8
                m_DestCol = 5
                m_DestLevel = 1
                ConvertString = CYRUToCYRUTF8(Source, ConvDj)
            Case TextType.LATUTF8
                m_DestCol = 6
                m_DestLevel = 1
                ConvertString = CYRUToLATUTF8(Source, ConvDj)
            Case TextType.CYRU
                m_DestCol = 7
                m_DestLevel = 2
                ' Source and destination both sit in column 7 at level 2 here.
                ConvertString = CYRUToCYRU(Source, ConvDj)
            Case TextType.LATU
                m_DestCol = 8
                m_DestLevel = 2
                ' CYRU to LATU moves between columns 7 and 8, both at level 2, so source sort and
                ' destination use the same level.
                ConvertString = CYRUToLATU(Source, ConvDj)
            Case TextType.AMERICKI
                ConvertString = CYRUToAMERICKI(Source, ConvDj)
            End Select
        Case TextType.LATU
            m_SourceCol = 8
            ' LATU is the second source sorted at level 2; every sort in this function passes
            ' either 1 or 2 as the level.
            SortMap(SrcTextType, 2)
            Select Case DestTextType
            Case TextType.LAT1250
                m_DestCol = 1
                m_DestLevel = 1
                ' LATU to LAT1250 is also the inner step that LATUToAMERICKI runs before it strips
                ' diacritics.
                ConvertString = LATUToLAT1250(Source, ConvDj)
            Case TextType.CYR1251
                m_DestCol = 2
                m_DestLevel = 1
                ConvertString = LATUToCYR1251(Source, ConvDj)
            Case TextType.YUSCIICYR
                m_DestCol = 3
                m_DestLevel = 1
                ConvertString = LATUToYUSCIICYR(Source, ConvDj)
            Case TextType.YUSCIILAT
                m_DestCol = 3
                m_DestLevel = 1
                ConvertString = LATUToYUSCIILAT(Source, ConvDj)
            Case TextType.CYROFFICE
                m_DestCol = 4
                m_DestLevel = 1
                ConvertString = LATUToCYROFFICE(Source, ConvDj)
            Case TextType.CYRUTF8
                m_DestCol = 5
                m_DestLevel = 1
                ConvertString = LATUToCYRUTF8(Source, ConvDj)
            Case TextType.LATUTF8
                m_DestCol = 6
                m_DestLevel = 1
                ConvertString = LATUToLATUTF8(Source, ConvDj)
            Case TextType.CYRU
                m_DestCol = 7
                m_DestLevel = 2
                ConvertString = LATUToCYRU(Source, ConvDj)
            Case TextType.LATU
                m_DestCol = 8
                m_DestLevel = 2
                ConvertString = LATUToLATU(Source, ConvDj)
            Case TextType.AMERICKI
                ConvertString = LATUToAMERICKI(Source, ConvDj)
            End Select
        ' AMERICKI is plain ASCII, a subset of LAT1250, so each route re-enters ConvertString as a
        ' LAT1250 conversion. No column is set and no sort is done in this branch itself.
        Case TextType.AMERICKI
            ' Trace for AMERICKI to CYRU: AMERICKIToCYRU calls ConvertString(Source, LAT1250,
            ' CYRU), which sets m_SourceCol 1, sorts for LAT1250 at level 1, sets m_DestCol 7 and
            ' level 2, and runs LAT1250ToCYRU.
            Select Case DestTextType
            Case TextType.LAT1250
                ' This route returns Source directly without using the map, yet the map was still
                ' built by the check above.
                ConvertString = AMERICKIToLAT1250(Source, ConvDj)
            Case TextType.CYR1251
                ConvertString = AMERICKIToCYR1251(Source, ConvDj)
            Case TextType.YUSCIICYR
                ' Both YUSCII destinations reached from ASCII go through LAT1250 and end in column
                ' 3, told apart only by the pair routine the nested call picks.
                ConvertString = AMERICKIToYUSCIICYR(Source, ConvDj)
            Case TextType.YUSCIILAT
                ConvertString = AMERICKIToYUSCIILAT(Source, ConvDj)
            Case TextType.CYROFFICE
                ConvertString = AMERICKIToCYROFFICE(Source, ConvDj)
            Case TextType.CYRUTF8
                ConvertString = AMERICKIToCYRUTF8(Source, ConvDj)
            Case TextType.LATUTF8
                ConvertString = AMERICKIToLATUTF8(Source, ConvDj)
            Case TextType.CYRU
                ConvertString = AMERICKIToCYRU(Source, ConvDj)
            Case TextType.LATU
                ConvertString = AMERICKIToLATU(Source, ConvDj)
            Case TextType.AMERICKI
                ConvertString = AMERICKIToAMERICKI(Source, ConvDj)
            End Select
        ' An unknown source type comes back unchanged, but the map has already been built by the
        ' check above.
        Case Else
            ConvertString = Source
        End Select
    End Function


    ' =======================================================================
    '                                 AMERICKI
    ' =======================================================================
    Private Function AMERICKIToYUSCIILAT(Source As String, Optional ConvDj As Boolean = False) As String
        ' ConvDj is passed on unchanged to the LAT1250 conversion. That nested call overwrites the
        ' module column fields.
        AMERICKIToYUSCIILAT = ConvertString(Source, TextType.LAT1250, TextType.YUSCIILAT, ConvDj)
    End Function

    ''' <summary>
    ''' Hands ASCII text to ConvertString as LAT1250, since the AMERICKI branch sets no map column
    ''' of its own; the call ends in the LAT1250 branch with m_DestCol 3 and level 1.
    ''' </summary>
    Private Function AMERICKIToYUSCIICYR(Source As String, Optional ConvDj As Boolean = False) As String
        AMERICKIToYUSCIICYR = ConvertString(Source, TextType.LAT1250, TextType.YUSCIICYR, ConvDj)
    End Function

    ''' <summary>
    ''' ASCII to LATUTF8 goes through the LAT1250 branch, which sets m_DestCol 6 at level 1 before
    ''' LAT1250ToLATUTF8 runs.
    ''' </summary>
    Private Function AMERICKIToLATUTF8(Source As String, Optional ConvDj As Boolean = False) As String
        AMERICKIToLATUTF8 = ConvertString(Source, TextType.LAT1250, TextType.LATUTF8, ConvDj)
    End Function

    ''' <summary>
    ''' The nested call lands on m_DestCol 8 and level 2, the same values any source gets for a LATU
    ''' destination.
    ''' </summary>
    Private Function AMERICKIToLATU(Source As String, Optional ConvDj As Boolean = False) As String
        AMERICKIToLATU = ConvertString(Source, TextType.LAT1250, TextType.LATU, ConvDj)
    End Function

    ''' <summary>
    ''' ASCII text is already valid LAT1250, so the input is returned as it is.
    ''' </summary>
    Private Function AMERICKIToLAT1250(Source As String, Optional ConvDj As Boolean = False) As String
        AMERICKIToLAT1250 = Source
    End Function

    ''' <summary>
    ''' Ends in LAT1250ToCYRUTF8 with m_DestCol 5; after the call m_SourceCol is 1, because the
    ''' AMERICKI branch sets no source column.
    ''' </summary>
    Private Function AMERICKIToCYRUTF8(Source As String, Optional ConvDj As Boolean = False) As String
        AMERICKIToCYRUTF8 = ConvertString(Source, TextType.LAT1250, TextType.CYRUTF8, ConvDj)
    End Function

    ''' <summary>
    ''' Produces Cyrillic from ASCII through the LAT1250 branch with m_DestCol 7 and level 2; ConvDj
    ''' passes through unchanged.
    ''' </summary>
    Private Function AMERICKIToCYRU(Source As String, Optional ConvDj As Boolean = False) As String
        AMERICKIToCYRU = ConvertString(Source, TextType.LAT1250, TextType.CYRU, ConvDj)
    End Function

    ''' <summary>
    ''' Same delegation for CYROFFICE, which lands on m_DestCol 4 at level 1 in the nested call.
    ''' </summary>
    Private Function AMERICKIToCYROFFICE(Source As String, Optional ConvDj As Boolean = False) As String
        AMERICKIToCYROFFICE = ConvertString(Source, TextType.LAT1250, TextType.CYROFFICE, ConvDj)
    End Function

    ''' <summary>
    ''' For CYR1251 the nested call sets m_DestCol 2; after it returns, the module fields still hold
    ''' those values until the next conversion overwrites them.
    ''' </summary>
    Private Function AMERICKIToCYR1251(Source As String, Optional ConvDj As Boolean = False) As String
        AMERICKIToCYR1251 = ConvertString(Source, TextType.LAT1250, TextType.CYR1251, ConvDj)
    End Function

    ''' <summary>
    ''' The equal-type check in ConvertString returns first, so the input comes back unchanged
    ''' either way.
    ''' </summary>
    Private Function AMERICKIToAMERICKI(Source As String, Optional ConvDj As Boolean = False) As String
        AMERICKIToAMERICKI = Source
    End Function


End Module
