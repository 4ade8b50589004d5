Partial Module modCode2Code
    ' Unicode codes of the Cyrillic letters that are two letters in Latin.
    Private Enum Asc1CY As Long
        Lje_up = 1033
        Nje_up = 1034
        Dzhe_up = 1039
        Lje_low = 1113
        Nje_low = 1114
        Dzhe_low = 1119
    End Enum

    ' SearchIn of GetAdequateAscii: 0 searches map, 2 map and then mapDC.
    Private Enum AscLatn As Long
        Business = 0
        Free = 2
    End Enum

    Private Enum AscCy As Long
        MS = 2
    End Enum

    ' Third index of map and mapDC: 1 the byte after a letter in UTF-16 output, 2 the prefix of a
    ' letter in UTF-8 text.
    Private Enum MapKolone As Long
        UTF16 = 1
        UTF8 = 2
    End Enum
End Module
