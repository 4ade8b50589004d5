Option Strict Off
Option Explicit On
Partial Module modCode2Code
	''' <summary>
	''' Fills the map and mapDC lookup tables, indexed (row, column, layer). Layer 1 holds the
	''' letter codes and layer 2 the accent entries. map uses rows 1 to 54 and mapDC rows 1 to 6,
	''' each with columns 1 to 8. Only the cells listed here are written, so any cell not assigned
	''' keeps whatever value it held before this call.
	''' </summary>
	Private Sub InitializeMap()
		
		' The value is typed as literal characters, not built from numeric codes. Re-saving this
		' source file in another text encoding would change the header without any visible edit,
		' so leave these characters exactly as they are.
		UNICODEHEADER = "˙ţ"
		
		' Same as the Unicode header: the literal characters are the value. The file must be saved
		' in an encoding that keeps them byte for byte.
		UTF8HEADER = "ď»ż"
		
		'-------------------****LATIN TO CYRILLIC FIRST CODE PAGE 1251
		'ascii code
		map(1, 1, 1) = 97
		
		'ANSI code
		map(1, 2, 1) = 341
		
		'Unicode
		map(1, 3, 1) = 97
		
		'Windows 1250
		map(1, 4, 1) = 1072
		
		'Macintosh
		map(1, 5, 1) = 176
		
		'IBM DOS
		map(1, 6, 1) = 97
		
		'nosimvola
		map(1, 7, 1) = 4
		
		'nomoderne
		map(1, 8, 1) = 0
		
		
		' Rows come in pairs: an odd row holds a lowercase letter and the next even row its
		' capital. For rows whose column 8 is 0, columns 1, 3 and 6 hold the same value. Here that
		' is 65 in all three, against 97 in row 1.
		map(2, 1, 1) = 65
		map(2, 2, 1) = 340
		map(2, 3, 1) = 65
		' Column 4 differs by 32 between the two rows of this pair (1072 - 1040). That offset does
		' not hold for every pair, so case must be found through the paired rows, not by
		' arithmetic.
		map(2, 4, 1) = 1040
		map(2, 5, 1) = 144
		map(2, 6, 1) = 65
		map(2, 7, 1) = 4
		map(2, 8, 1) = 0
		
		map(3, 1, 1) = 98
		map(3, 2, 1) = 225
		map(3, 3, 1) = 98
		map(3, 4, 1) = 1073
		map(3, 5, 1) = 177
		map(3, 6, 1) = 98
		map(3, 7, 1) = 4
		map(3, 8, 1) = 0
		
		map(4, 1, 1) = 66
		map(4, 2, 1) = 193
		map(4, 3, 1) = 66
		map(4, 4, 1) = 1041
		map(4, 5, 1) = 8216
		map(4, 6, 1) = 66
		map(4, 7, 1) = 4
		map(4, 8, 1) = 0
		
		
		map(5, 1, 1) = 118
		map(5, 2, 1) = 226
		map(5, 3, 1) = 118
		map(5, 4, 1) = 1074
		map(5, 5, 1) = 731
		map(5, 6, 1) = 118
		map(5, 7, 1) = 4
		map(5, 8, 1) = 0
		
		map(6, 1, 1) = 86
		map(6, 2, 1) = 194
		map(6, 3, 1) = 86
		map(6, 4, 1) = 1042
		map(6, 5, 1) = 8217
		map(6, 6, 1) = 86
		map(6, 7, 1) = 4
		map(6, 8, 1) = 0
		
		
		map(7, 1, 1) = 103
		map(7, 2, 1) = 259
		map(7, 3, 1) = 103
		map(7, 4, 1) = 1075
		map(7, 5, 1) = 322
		map(7, 6, 1) = 103
		map(7, 7, 1) = 4
		map(7, 8, 1) = 0
		
		map(8, 1, 1) = 71
		map(8, 2, 1) = 258
		map(8, 3, 1) = 71
		map(8, 4, 1) = 1043
		map(8, 5, 1) = 8220
		map(8, 6, 1) = 71
		map(8, 7, 1) = 4
		map(8, 8, 1) = 0
		
		
		map(9, 1, 1) = 100
		map(9, 2, 1) = 228
		map(9, 3, 1) = 100
		map(9, 4, 1) = 1076
		map(9, 5, 1) = 180
		map(9, 6, 1) = 100
		map(9, 7, 1) = 4
		map(9, 8, 1) = 0
		
		map(10, 1, 1) = 68
		map(10, 2, 1) = 196
		map(10, 3, 1) = 68
		map(10, 4, 1) = 1044
		map(10, 5, 1) = 8221
		map(10, 6, 1) = 68
		map(10, 7, 1) = 4
		map(10, 8, 1) = 0
		
		
		' This is the first row with column 8 set to 1. In such rows columns 1, 3 and 6 no longer
		' agree. Column 1 is 273, above the 7-bit range. Column 3 is 124, a punctuation code
		' rather than a letter, so text built from column 3 shows punctuation for this letter.
		map(11, 1, 1) = 273
		map(11, 2, 1) = 144
		map(11, 3, 1) = 124
		' Here the lowercase-to-capital offset in column 4 is 80 (1106 - 1026), not the 32 of rows
		' 1 and 2. Any code that changes case by adding or subtracting 32 gets this pair wrong.
		map(11, 4, 1) = 1106
		' Column 5 value 8217 also appears in row 6. A lookup from a column 5 code back to a row
		' cannot tell rows 6 and 11 apart.
		map(11, 5, 1) = 8217
		map(11, 6, 1) = 8216
		map(11, 7, 1) = 4 'ovi slova nemaju latinski ekvivalent
		' Column 8 is the field that separates these rows from the plain ones. Column 7 is 4 in
		' every layer 1 row of map and mapDC, so it cannot be used to tell them apart.
		map(11, 8, 1) = 1 'moderni
		
		
		map(12, 1, 1) = 272
		' Column 2 is not limited to 0 to 255. 8364 does not fit in one byte, so this column must
		' be stored and compared in a type wider than a byte.
		map(12, 2, 1) = 8364
		map(12, 3, 1) = 92
		map(12, 4, 1) = 1026
		map(12, 5, 1) = 8218
		map(12, 6, 1) = 144
		map(12, 7, 1) = 4 'ovi slova nemaju latinski ekvivalent
		map(12, 8, 1) = 1 'moderni
		
		map(13, 1, 1) = 101
		map(13, 2, 1) = 314
		map(13, 3, 1) = 101
		map(13, 4, 1) = 1077
		map(13, 5, 1) = 181
		map(13, 6, 1) = 101
		map(13, 7, 1) = 4
		map(13, 8, 1) = 0
		
		map(14, 1, 1) = 69
		map(14, 2, 1) = 313
		map(14, 3, 1) = 69
		map(14, 4, 1) = 1045
		map(14, 5, 1) = 8226
		map(14, 6, 1) = 69
		map(14, 7, 1) = 4
		map(14, 8, 1) = 0
		
		
		' Column 1 differs by only 1 between this row and row 16 (382 and 381), where plain rows
		' differ by 32. Case for these letters is known only from the row pairing.
		map(15, 1, 1) = 382
		' 263 in column 2 is also the column 1 value of row 41, and row 16's 262 matches row 42's
		' column 1. The same number means different letters in different columns, so every search
		' must name the column it reads.
		map(15, 2, 1) = 263
		map(15, 3, 1) = 96
		' 1078 and 1046 in the next row keep the offset of 32 even though this pair has column 8
		' set. The two case offsets do not follow the column 8 flag.
		map(15, 4, 1) = 1078
		map(15, 5, 1) = 182
		map(15, 6, 1) = 318
		map(15, 7, 1) = 4
		map(15, 8, 1) = 1
		
		map(16, 1, 1) = 381
		map(16, 2, 1) = 262
		map(16, 3, 1) = 64
		map(16, 4, 1) = 1046
		map(16, 5, 1) = 8211
		map(16, 6, 1) = 733
		map(16, 7, 1) = 4
		map(16, 8, 1) = 1
		
		
		map(17, 1, 1) = 122
		map(17, 2, 1) = 231
		map(17, 3, 1) = 122
		map(17, 4, 1) = 1079
		map(17, 5, 1) = 183
		map(17, 6, 1) = 122
		map(17, 7, 1) = 4
		map(17, 8, 1) = 0
		
		map(18, 1, 1) = 90
		map(18, 2, 1) = 199
		map(18, 3, 1) = 90
		map(18, 4, 1) = 1047
		map(18, 5, 1) = 8212
		map(18, 6, 1) = 90
		map(18, 7, 1) = 4
		map(18, 8, 1) = 0
		
		
		map(19, 1, 1) = 105
		map(19, 2, 1) = 269
		map(19, 3, 1) = 105
		map(19, 4, 1) = 1080
		map(19, 5, 1) = 184
		map(19, 6, 1) = 105
		map(19, 7, 1) = 4
		map(19, 8, 1) = 0
		
		map(20, 1, 1) = 73
		map(20, 2, 1) = 268
		map(20, 3, 1) = 73
		map(20, 4, 1) = 1048
		map(20, 5, 1) = 152
		map(20, 6, 1) = 73
		map(20, 7, 1) = 4
		map(20, 8, 1) = 0
		
		map(21, 1, 1) = 106
		map(21, 2, 1) = 317
		map(21, 3, 1) = 106
		map(21, 4, 1) = 1112
		' Column 5 value 152 also appears in row 20. A reverse lookup on column 5 returns the same
		' result for both rows.
		map(21, 5, 1) = 152
		map(21, 6, 1) = 106
		map(21, 7, 1) = 4
		map(21, 8, 1) = 0
		
		
		map(22, 1, 1) = 74
		map(22, 2, 1) = 321
		map(22, 3, 1) = 74
		map(22, 4, 1) = 1032
		' Column 5 value 136 also appears in row 53.
		map(22, 5, 1) = 136
		map(22, 6, 1) = 74
		map(22, 7, 1) = 4
		map(22, 8, 1) = 0
		
		
		map(23, 1, 1) = 107
		map(23, 2, 1) = 281
		map(23, 3, 1) = 107
		map(23, 4, 1) = 1082
		map(23, 5, 1) = 351
		map(23, 6, 1) = 107
		map(23, 7, 1) = 4
		map(23, 8, 1) = 0
		
		map(24, 1, 1) = 75
		map(24, 2, 1) = 280
		map(24, 3, 1) = 75
		map(24, 4, 1) = 1050
		' Column 5 value 353 also appears in mapDC row 3, column 5. A search of column 5 across
		' both tables can match either.
		map(24, 5, 1) = 353
		map(24, 6, 1) = 75
		map(24, 7, 1) = 4
		map(24, 8, 1) = 0
		
		
		map(25, 1, 1) = 108
		map(25, 2, 1) = 235
		map(25, 3, 1) = 108
		map(25, 4, 1) = 1083
		map(25, 5, 1) = 187
		map(25, 6, 1) = 108
		map(25, 7, 1) = 4
		map(25, 8, 1) = 0
		
		map(26, 1, 1) = 76
		map(26, 2, 1) = 203
		map(26, 3, 1) = 76
		map(26, 4, 1) = 1051
		map(26, 5, 1) = 8250
		map(26, 6, 1) = 76
		map(26, 7, 1) = 4
		map(26, 8, 1) = 0
		
		
		map(27, 1, 1) = 109
		map(27, 2, 1) = 283
		map(27, 3, 1) = 109
		map(27, 4, 1) = 1084
		map(27, 5, 1) = 317
		map(27, 6, 1) = 109
		map(27, 7, 1) = 4
		map(27, 8, 1) = 0
		
		map(28, 1, 1) = 77
		map(28, 2, 1) = 282
		map(28, 3, 1) = 77
		map(28, 4, 1) = 1052
		map(28, 5, 1) = 347
		map(28, 6, 1) = 77
		map(28, 7, 1) = 4
		map(28, 8, 1) = 0
		
		
		map(29, 1, 1) = 110
		map(29, 2, 1) = 237
		map(29, 3, 1) = 110
		map(29, 4, 1) = 1085
		map(29, 5, 1) = 733
		map(29, 6, 1) = 110
		map(29, 7, 1) = 4
		map(29, 8, 1) = 0
		
		map(30, 1, 1) = 78
		map(30, 2, 1) = 205
		map(30, 3, 1) = 78
		map(30, 4, 1) = 1053
		map(30, 5, 1) = 357
		map(30, 6, 1) = 78
		map(30, 7, 1) = 4
		map(30, 8, 1) = 0
		
		map(31, 1, 1) = 111
		map(31, 2, 1) = 238
		map(31, 3, 1) = 111
		map(31, 4, 1) = 1086
		map(31, 5, 1) = 318
		map(31, 6, 1) = 111
		map(31, 7, 1) = 4
		map(31, 8, 1) = 0
		
		map(32, 1, 1) = 79
		map(32, 2, 1) = 206
		map(32, 3, 1) = 79
		map(32, 4, 1) = 1054
		map(32, 5, 1) = 382
		map(32, 6, 1) = 79
		map(32, 7, 1) = 4
		map(32, 8, 1) = 0
		
		map(33, 1, 1) = 112
		map(33, 2, 1) = 271
		map(33, 3, 1) = 112
		map(33, 4, 1) = 1087
		map(33, 5, 1) = 380
		map(33, 6, 1) = 112
		map(33, 7, 1) = 4
		map(33, 8, 1) = 0
		
		map(34, 1, 1) = 80
		map(34, 2, 1) = 270
		map(34, 3, 1) = 80
		map(34, 4, 1) = 1055
		' Column 5 value 378 also appears in mapDC row 5, column 5.
		map(34, 5, 1) = 378
		map(34, 6, 1) = 80
		map(34, 7, 1) = 4
		map(34, 8, 1) = 0
		
		map(35, 1, 1) = 114
		map(35, 2, 1) = 273
		map(35, 3, 1) = 114
		map(35, 4, 1) = 1088
		map(35, 5, 1) = 8364
		map(35, 6, 1) = 114
		map(35, 7, 1) = 4
		map(35, 8, 1) = 0
		
		map(36, 1, 1) = 82
		map(36, 2, 1) = 272
		map(36, 3, 1) = 82
		map(36, 4, 1) = 1056
		map(36, 5, 1) = 160
		map(36, 6, 1) = 82
		map(36, 7, 1) = 4
		map(36, 8, 1) = 0
		
		
		map(37, 1, 1) = 115
		map(37, 2, 1) = 324
		map(37, 3, 1) = 115
		map(37, 4, 1) = 1089
		map(37, 5, 1) = 129
		map(37, 6, 1) = 115
		map(37, 7, 1) = 4
		map(37, 8, 1) = 0
		
		map(38, 1, 1) = 83
		map(38, 2, 1) = 323
		map(38, 3, 1) = 83
		map(38, 4, 1) = 1057
		map(38, 5, 1) = 711
		map(38, 6, 1) = 83
		map(38, 7, 1) = 4
		map(38, 8, 1) = 0
		
		map(39, 1, 1) = 116
		map(39, 2, 1) = 328
		map(39, 3, 1) = 116
		map(39, 4, 1) = 1090
		' Column 5 value 8218 also appears in row 12.
		map(39, 5, 1) = 8218
		map(39, 6, 1) = 116
		map(39, 7, 1) = 4
		map(39, 8, 1) = 0
		
		map(40, 1, 1) = 84
		map(40, 2, 1) = 327
		map(40, 3, 1) = 84
		map(40, 4, 1) = 1058
		map(40, 5, 1) = 728
		map(40, 6, 1) = 84
		map(40, 7, 1) = 4
		map(40, 8, 1) = 0
		
		' Another row with column 8 set. Column 3 is 125 here and 93 in row 42, the same
		' punctuation scheme as rows 11 and 12.
		map(41, 1, 1) = 263
		map(41, 2, 1) = 382
		map(41, 3, 1) = 125
		map(41, 4, 1) = 1115
		' Column 5 value 8250 also appears in row 26.
		map(41, 5, 1) = 8250
		map(41, 6, 1) = 8225
		map(41, 7, 1) = 4
		map(41, 8, 1) = 1
		
		map(42, 1, 1) = 262
		map(42, 2, 1) = 381
		map(42, 3, 1) = 93
		map(42, 4, 1) = 1035
		map(42, 5, 1) = 8249
		map(42, 6, 1) = 8224
		map(42, 7, 1) = 4
		map(42, 8, 1) = 1
		
		map(43, 1, 1) = 117
		map(43, 2, 1) = 243
		map(43, 3, 1) = 117
		map(43, 4, 1) = 1091
		map(43, 5, 1) = 131
		map(43, 6, 1) = 117
		map(43, 7, 1) = 4
		map(43, 8, 1) = 0
		
		map(44, 1, 1) = 85
		map(44, 2, 1) = 211
		map(44, 3, 1) = 85
		map(44, 4, 1) = 1059
		map(44, 5, 1) = 321
		map(44, 6, 1) = 85
		map(44, 7, 1) = 4
		map(44, 8, 1) = 0
		
		map(45, 1, 1) = 102
		map(45, 2, 1) = 244
		map(45, 3, 1) = 102
		map(45, 4, 1) = 1092
		map(45, 5, 1) = 8222
		map(45, 6, 1) = 102
		map(45, 7, 1) = 4
		map(45, 8, 1) = 0
		
		map(46, 1, 1) = 70
		map(46, 2, 1) = 212
		map(46, 3, 1) = 70
		map(46, 4, 1) = 1060
		map(46, 5, 1) = 164
		map(46, 6, 1) = 70
		map(46, 7, 1) = 4
		map(46, 8, 1) = 0
		
		map(47, 1, 1) = 104
		map(47, 2, 1) = 337
		map(47, 3, 1) = 104
		map(47, 4, 1) = 1093
		map(47, 5, 1) = 8230
		map(47, 6, 1) = 104
		map(47, 7, 1) = 4
		map(47, 8, 1) = 0
		
		map(48, 1, 1) = 72
		map(48, 2, 1) = 336
		map(48, 3, 1) = 72
		map(48, 4, 1) = 1061
		map(48, 5, 1) = 260
		map(48, 6, 1) = 72
		map(48, 7, 1) = 4
		map(48, 8, 1) = 0
		
		map(49, 1, 1) = 99
		map(49, 2, 1) = 246
		map(49, 3, 1) = 99
		map(49, 4, 1) = 1094
		map(49, 5, 1) = 8224
		map(49, 6, 1) = 99
		map(49, 7, 1) = 4
		map(49, 8, 1) = 0
		
		map(50, 1, 1) = 67
		map(50, 2, 1) = 214
		map(50, 3, 1) = 67
		map(50, 4, 1) = 1062
		map(50, 5, 1) = 166
		map(50, 6, 1) = 67
		map(50, 7, 1) = 4
		map(50, 8, 1) = 0
		
		
		' Rows 51 to 54 are the last rows with column 8 set to 1. The full set is rows 11, 12, 15,
		' 16, 41, 42 and 51 to 54, and column 3 holds a punctuation code in every one of them.
		map(51, 1, 1) = 269
		map(51, 2, 1) = 247
		map(51, 3, 1) = 126
		map(51, 4, 1) = 1095
		map(51, 5, 1) = 8225
		' Column 6 for the rows with column 8 set holds values unrelated to column 1 (356 here
		' against 269 in column 1). Column 6 is equal to column 1 only for plain rows.
		map(51, 6, 1) = 356
		map(51, 7, 1) = 4
		map(51, 8, 1) = 1
		
		map(52, 1, 1) = 268
		map(52, 2, 1) = 215
		map(52, 3, 1) = 94
		map(52, 4, 1) = 1063
		map(52, 5, 1) = 167
		map(52, 6, 1) = 346
		map(52, 7, 1) = 4
		map(52, 8, 1) = 1
		
		map(53, 1, 1) = 353
		map(53, 2, 1) = 345
		map(53, 3, 1) = 123
		map(53, 4, 1) = 1096
		map(53, 5, 1) = 136
		map(53, 6, 1) = 711
		map(53, 7, 1) = 4
		map(53, 8, 1) = 1
		
		
		' Closes map layer 1. Any new letter added to map must also get a layer 2 row with the
		' same row number, because both layers are filled for rows 1 to 54.
		map(54, 1, 1) = 352
		map(54, 2, 1) = 344
		map(54, 3, 1) = 91
		map(54, 4, 1) = 1064
		map(54, 5, 1) = 168
		map(54, 6, 1) = 160
		map(54, 7, 1) = 4
		map(54, 8, 1) = 1
		
		
		'-------------------****LATIN TO CYRILLIC SECOND CODE PAGE 1251 - *SUB RUTINA
		
		
		'-------------------**DC OPOZICIJA
		mapDC(1, 1, 1) = -1
		' mapDC uses the same eight columns as map but numbers its rows from 1 again. Row 1 here
		' is not the same letter as row 1 of map, so the table name is part of the key. Rows pair
		' lowercase and capital as in map.
		mapDC(1, 2, 1) = 353
		' q, w and x (and their capitals below) are the only Latin letters besides y that no map
		' row uses in column 3. Codes read from column 3 therefore never collide between map and
		' mapDC.
		mapDC(1, 3, 1) = Asc("q") 'Ascii kod neke od crkvenih slova
		' Column 4 values in mapDC (1113, 1033, 1114, 1034, 1119, 1039) appear in no map row.
		' Column 4 is therefore unique across both tables. Each lowercase-to-capital pair here
		' differs by 80.
		mapDC(1, 4, 1) = 1113 'Crkveno
		' Column 5 reaches 8482 and 8240 here, again beyond one byte.
		mapDC(1, 5, 1) = 8482
		' -1 here is not a character code. Every mapDC row has -1 in column 6, so reading column 6
		' for these letters yields no DOS code, and callers must check for -1 before using it.
		mapDC(1, 6, 1) = -1
		mapDC(1, 7, 1) = 4
		mapDC(1, 8, 1) = 0
		
		mapDC(2, 1, 1) = 0
		' Column 2 values 353 and 352 in rows 1 and 2 are also the column 1 values of map rows 53
		' and 54. This is another case where a number is only meaningful together with its table
		' and column.
		mapDC(2, 2, 1) = 352
		mapDC(2, 3, 1) = Asc("Q") 'Ascii kod neke od crkvenih slova
		mapDC(2, 4, 1) = 1033 ' Crkveno
		mapDC(2, 5, 1) = 8240
		mapDC(2, 6, 1) = -1
		mapDC(2, 7, 1) = 4
		mapDC(2, 8, 1) = 0
		
		mapDC(3, 1, 1) = 0
		' Column 2 value 347 equals column 5 of map row 28, and 346 in row 4 equals column 6 of
		' map row 52. Searching several columns at once would match the wrong letter.
		mapDC(3, 2, 1) = 347
		mapDC(3, 3, 1) = Asc("w") 'Ascii kod neke od crkvenih slova
		mapDC(3, 4, 1) = 1114 ' Crkveno
		' Column 5 value 353 also appears in map row 24, column 5.
		mapDC(3, 5, 1) = 353
		mapDC(3, 6, 1) = -1
		mapDC(3, 7, 1) = 4
		mapDC(3, 8, 1) = 0
		
		mapDC(4, 1, 1) = 0
		mapDC(4, 2, 1) = 346
		mapDC(4, 3, 1) = Asc("W") 'Ascii kod neke od crkvenih slova
		mapDC(4, 4, 1) = 1034 ' Crkveno
		mapDC(4, 5, 1) = 352
		mapDC(4, 6, 1) = -1
		mapDC(4, 7, 1) = 4
		mapDC(4, 8, 1) = 0
		
		
		mapDC(5, 1, 1) = 0
		' Columns 2 and 5 hold the same value in rows 5 and 6 (378 and 377). 378 is also map row
		' 34's column 5, so column 5 lookups over both tables are ambiguous for this letter.
		mapDC(5, 2, 1) = 378
		mapDC(5, 3, 1) = Asc("x") 'Ascii kod neke od crkvenih slova
		mapDC(5, 4, 1) = 1119 ' Crkveno
		mapDC(5, 5, 1) = 378
		mapDC(5, 6, 1) = -1
		mapDC(5, 7, 1) = 4
		mapDC(5, 8, 1) = 0
		
		mapDC(6, 1, 1) = 0
		mapDC(6, 2, 1) = 377
		mapDC(6, 3, 1) = Asc("X") 'Ascii kod neke od crkvenih slova
		mapDC(6, 4, 1) = 1039 ' Crkveno
		mapDC(6, 5, 1) = 377
		mapDC(6, 6, 1) = -1
		mapDC(6, 7, 1) = 4
		mapDC(6, 8, 1) = 0
		
		
		'akcenti
		'1	oštar
		'2	teži
		'3	vrška
		
		'----***ASCII code
		map(1, 1, 2) = -1
		
		'----***ANSI code
		map(1, 2, 2) = -1
		
		'----***Unicode
		map(1, 3, 2) = -1
		
		'----***windows 1250
		map(1, 4, 2) = -1
		
		'----***Macintosh
		map(1, 5, 2) = 272
		
		'----***pc8
		map(1, 6, 2) = -1
		
		'----***nosimvola
		map(1, 7, 2) = Asc("0")
		
		'latin ASCII code
		map(1, 8, 2) = Asc("a")
		
		
		'----***ASCII code
		map(2, 1, 2) = -1
		
		'----***ANSI code
		map(2, 2, 2) = -1
		
		'----***Unicode
		map(2, 3, 2) = -1
		
		'----***windows 1250
		map(2, 4, 2) = -1
		
		'----***Macintosh
		map(2, 5, 2) = 272
		
		'----***pc8
		map(2, 6, 2) = -1
		
		'----***nosimvola
		map(2, 7, 2) = 16
		
		'latin ASCII code
		map(2, 8, 2) = Asc("A")
		
		
		'----***ASCII code
		map(3, 1, 2) = -1
		
		'----***ANSI code
		map(3, 2, 2) = -1
		
		'----***Unicode
		map(3, 3, 2) = -1
		
		'----***windows 1250
		map(3, 4, 2) = -1
		
		'----***Macintosh
		map(3, 5, 2) = 272
		
		'----***pc8
		map(3, 6, 2) = -1
		
		'----***nosimvola
		map(3, 7, 2) = 49
		
		'latin ASCII code
		map(3, 8, 2) = Asc("b")
		
		'----***ASCII code
		map(4, 1, 2) = -1
		
		'----***ANSI code
		map(4, 2, 2) = -1
		
		'----***Unicode
		map(4, 3, 2) = -1
		
		'----***windows 1250
		map(4, 4, 2) = -1
		
		'----***Macintosh
		map(4, 5, 2) = 272
		
		'----***pc8
		map(4, 6, 2) = -1
		
		'----***nosimvola
		map(4, 7, 2) = 17
		
		'latin ASCII code
		map(4, 8, 2) = Asc("B")
		
		'----***ASCII code
		map(5, 1, 2) = -1
		
		'----***ANSI code
		map(5, 2, 2) = -1
		
		'----***Unicode
		map(5, 3, 2) = -1
		
		'----***windows 1250
		map(5, 4, 2) = -1
		
		'----***Macintosh
		map(5, 5, 2) = 272
		
		'----***pc8
		map(5, 6, 2) = -1
		
		'----***nosimvola
		map(5, 7, 2) = 50
		
		'latin ASCII code
		map(5, 8, 2) = Asc("v")
		
		'----***ASCII code
		map(6, 1, 2) = -1
		
		'----***ANSI code
		map(6, 2, 2) = -1
		
		'----***Unicode
		map(6, 3, 2) = -1
		
		'----***windows 1250
		map(6, 4, 2) = -1
		
		'----***Macintosh
		map(6, 5, 2) = 272
		
		'----***pc8
		map(6, 6, 2) = -1
		
		'----***nosimvola
		map(6, 7, 2) = 18
		
		'latin ASCII code
		map(6, 8, 2) = Asc("V")
		
		'----***ASCII code
		map(7, 1, 2) = -1
		
		'----***ANSI code
		map(7, 2, 2) = -1
		
		'----***Unicode
		map(7, 3, 2) = -1
		
		'----***windows 1250
		map(7, 4, 2) = -1
		
		'----***Macintosh
		map(7, 5, 2) = 272
		
		'----***pc8
		map(7, 6, 2) = -1
		
		'----***nosimvola
		map(7, 7, 2) = 51
		
		'latin ASCII code
		map(7, 8, 2) = Asc("g")
		
		'----***ASCII code
		map(8, 1, 2) = -1
		
		'----***ANSI code
		map(8, 2, 2) = -1
		
		'----***Unicode
		map(8, 3, 2) = -1
		
		'----***windows 1250
		map(8, 4, 2) = -1
		
		'----***Macintosh
		map(8, 5, 2) = 272
		
		'----***pc8
		map(8, 6, 2) = -1
		
		'----***nosimvola
		map(8, 7, 2) = 19
		
		'latin ASCII code
		map(8, 8, 2) = Asc("G")
		
		'nemaju latinski ekvivalent - zato koeficient 4
		'prvi algoritam
		
		'Pravopisna tilda fonta mora se
		'posebno prepisivati za svaki font
		
		'nema ekvivalenta
		map(9, 1, 2) = -1
		
		'nema ekvivalenta
		map(9, 2, 2) = -1
		
		'nema ekvivalenta
		map(9, 3, 2) = -1
		
		'----***windows 1250
		map(9, 4, 2) = -1
		
		'----***Macintosh
		map(9, 5, 2) = 272
		
		'----***pc8
		map(9, 6, 2) = -1
		
		'----***nosimvola
		map(9, 7, 2) = 52
		'latin ASCII code
		map(9, 8, 2) = Asc("d")
		
		'nema ekvivalenta
		map(10, 1, 2) = -1
		
		'nema ekvivalenta
		map(10, 2, 2) = -1
		
		'nema ekvivalenta
		map(10, 3, 2) = -1
		
		'windows 1250
		map(10, 4, 2) = -1
		
		'----***Macintosh
		map(10, 5, 2) = 272
		
		'----***pc8
		map(10, 6, 2) = -1
		
		'----***nosimvola
		map(10, 7, 2) = 20
		
		'latin ASCII code
		map(10, 8, 2) = Asc("D")
		
		'nema ekvivalenta
		map(11, 1, 2) = -1
		
		'nema ekvivalenta
		map(11, 2, 2) = -1
		
		'nema ekvivalenta
		map(11, 3, 2) = -1
		
		'windows 1250
		map(11, 4, 2) = -1
		
		'----***Macintosh
		map(11, 5, 2) = 323
		
		'----***pc8
		map(11, 6, 2) = 196
		
		'----***nosimvola
		map(11, 7, 2) = &H52 'je
		'latin ASCII code
		map(11, 8, 2) = &H11
		
		
		'nema ekvivalenta
		map(12, 1, 2) = -1
		
		'nema ekvivalenta
		map(12, 2, 2) = -1
		
		'nema ekvivalenta
		map(12, 3, 2) = -1
		
		'windows 1250
		map(12, 4, 2) = -1
		
		'----***Macintosh
		map(12, 5, 2) = &H110
		
		'----***pc8
		map(12, 6, 2) = &HC4
		
		'----***nosimvola
		map(12, 7, 2) = &H2 'je
		
		'latin ASCII code
		map(12, 8, 2) = &H10
		
		'navodnik u drugoj poziciji
		map(13, 1, 2) = -1
		
		'nema ekvivalenta
		map(13, 2, 2) = -1
		
		'nema ekvivalenta
		map(13, 3, 2) = -1
		
		'windows 1250
		map(13, 4, 2) = -1
		
		'----***Macintosh
		map(13, 5, 2) = &H110
		
		'----***pc8
		map(13, 6, 2) = -1
		
		'----***nosimvola
		map(13, 7, 2) = Asc("5")
		
		'latin ASCII code
		map(13, 8, 2) = Asc("e")
		
		'----------------------------------------navodnik
		
		'navodnik u drugoj poziciji
		map(14, 1, 2) = -1
		
		'nema ekvivalenta
		map(14, 2, 2) = -1
		
		'nema ekvivalenta
		map(14, 3, 2) = -1
		
		'windows 1250
		map(14, 4, 2) = -1
		
		'----***Macintosh
		map(14, 5, 2) = &H110
		
		'----***pc8
		map(14, 6, 2) = -1
		
		'----***nosimvola
		map(14, 7, 2) = 21
		
		'latin ASCII code
		map(14, 8, 2) = Asc("E")
		
		'----------------------------------------
		
		'pravopisna tilda
		'nema ekvivalenta
		map(15, 1, 2) = -1
		
		'nema ekvivalenta
		map(15, 2, 2) = -1
		
		'nema ekvivalenta
		map(15, 3, 2) = -1
		
		'windows 1250
		map(15, 4, 2) = -1
		
		'----***Macintosh
		map(15, 5, 2) = &H110
		
		'----***pc8
		map(15, 6, 2) = &H139
		
		'----***nosimvola
		map(15, 7, 2) = Asc("6")
		
		'latin ASCII code
		map(15, 8, 2) = Asc("~")
		
		'nema ekvivalenta
		map(16, 1, 2) = -1
		
		'nema ekvivalenta
		map(16, 2, 2) = -1
		
		'nema ekvivalenta
		map(16, 3, 2) = -1
		
		'windows 1250
		map(16, 4, 2) = -1
		
		'----***Macintosh
		map(16, 5, 2) = &H110
		
		'----***pc8
		map(16, 6, 2) = &H139
		
		'----***nosimvola
		map(16, 7, 2) = 22
		
		'latin ASCII code
		map(16, 8, 2) = 125
		
		
		'nema ekvivalenta
		map(17, 1, 2) = -1
		
		'nema ekvivalenta
		map(17, 2, 2) = -1
		
		'nema ekvivalenta
		map(17, 3, 2) = -1
		
		'windows 1250
		map(17, 4, 2) = -1
		
		'----***Macintosh
		map(17, 5, 2) = 272
		
		'----***pc8
		map(17, 6, 2) = -1
		
		'----***nosimvola
		map(17, 7, 2) = Asc("7")
		
		'latin ASCII code
		map(17, 8, 2) = Asc("z")
		
		'nema ekvivalenta
		map(18, 1, 2) = -1
		
		'nema ekvivalenta
		map(18, 2, 2) = -1
		
		'nema ekvivalenta
		map(18, 3, 2) = -1
		
		'windows 1250
		map(18, 4, 2) = -1
		
		'----***Macintosh
		map(18, 5, 2) = 272
		
		'----***pc8
		map(18, 6, 2) = -1
		
		'----***nosimvola
		map(18, 7, 2) = 23
		
		'latin ASCII code
		map(18, 8, 2) = Asc("Z")
		
		'nema ekvivalenta
		map(19, 1, 2) = -1
		
		'nema ekvivalenta
		map(19, 2, 2) = -1
		
		'nema ekvivalenta
		map(19, 3, 2) = -1
		
		'windows 1250
		map(19, 4, 2) = -1
		
		'----***Macintosh
		map(19, 5, 2) = 272
		
		'----***pc8
		map(19, 6, 2) = -1
		
		'----***nosimvola
		map(19, 7, 2) = Asc("8")
		
		'latin ASCII code
		map(19, 8, 2) = Asc("i")
		
		'nema ekvivalenta
		map(20, 1, 2) = -1
		
		'nema ekvivalenta
		map(20, 2, 2) = -1
		
		'nema ekvivalenta
		map(20, 3, 2) = -1
		
		'windows 1250
		map(20, 4, 2) = -1
		
		'----***Macintosh
		map(20, 5, 2) = 272
		
		'----***pc8
		map(20, 6, 2) = -1
		
		'----***nosimvola
		map(20, 7, 2) = 24
		
		'latin ASCII code
		map(20, 8, 2) = Asc("I")
		
		'nema ekvivalenta
		map(21, 1, 2) = -1
		
		'nema ekvivalenta
		map(21, 2, 2) = -1
		
		'nema ekvivalenta
		map(21, 3, 2) = -1
		
		'windows 1250
		map(21, 4, 2) = -1
		
		'----***Macintosh
		map(21, 5, 2) = 323
		
		'----***pc8
		map(21, 6, 2) = -1
		
		'----***nosimvola
		map(21, 7, 2) = 88
		
		'latin ASCII code
		map(21, 8, 2) = Asc("j")
		
		'nema ekvivalenta
		map(22, 1, 2) = -1
		
		'nema ekvivalenta
		map(22, 2, 2) = -1
		
		'nema ekvivalenta
		map(22, 3, 2) = -1
		
		'windows 1250
		map(22, 4, 2) = -1
		
		'----***Macintosh
		map(22, 5, 2) = 272
		
		'----***pc8
		map(22, 6, 2) = -1
		
		'----***nosimvola
		map(22, 7, 2) = 8
		
		'latin ASCII code
		map(22, 8, 2) = Asc("J")
		
		'nema ekvivalenta
		map(23, 1, 2) = -1
		
		'nema ekvivalenta
		map(23, 2, 2) = -1
		
		'nema ekvivalenta
		map(23, 3, 2) = -1
		
		'windows 1250
		map(23, 4, 2) = -1
		
		'----***Macintosh
		map(23, 5, 2) = 272
		
		'----***pc8
		map(23, 6, 2) = -1
		
		'----***nosimvola
		map(23, 7, 2) = 58
		
		'latin ASCII code
		map(23, 8, 2) = Asc("k")
		
		
		'nema ekvivalenta
		map(24, 1, 2) = -1
		
		'nema ekvivalenta
		map(24, 2, 2) = -1
		
		'nema ekvivalenta
		map(24, 3, 2) = -1
		
		'windows 1250
		map(24, 4, 2) = -1
		
		'----***Macintosh
		map(24, 5, 2) = 272
		
		'----***pc8
		map(24, 6, 2) = -1
		
		'----***nosimvola
		map(24, 7, 2) = 26
		
		'latin ASCII code
		map(24, 8, 2) = Asc("K")
		
		'nema ekvivalenta
		map(25, 1, 2) = -1
		
		'nema ekvivalenta
		map(25, 2, 2) = -1
		
		'nema ekvivalenta
		map(25, 3, 2) = -1
		
		'windows 1250
		map(25, 4, 2) = -1
		
		'----***Macintosh
		map(25, 5, 2) = 272
		
		'----***pc8
		map(25, 6, 2) = -1
		
		'----***nosimvola
		map(25, 7, 2) = 59
		
		'latin ASCII code
		map(25, 8, 2) = Asc("l")
		
		'nema ekvivalenta
		map(26, 1, 2) = -1
		
		'nema ekvivalenta
		map(26, 2, 2) = -1
		
		'nema ekvivalenta
		map(26, 3, 2) = -1
		
		'windows 1250
		map(26, 4, 2) = -1
		
		'----***Macintosh
		map(26, 5, 2) = 272
		
		'----***pc8
		map(26, 6, 2) = -1
		
		'----***nosimvola
		map(26, 7, 2) = 27
		
		'latin ASCII code
		map(26, 8, 2) = Asc("L")
		
		'nema ekvivalenta
		map(27, 1, 2) = -1
		
		'nema ekvivalenta
		map(27, 2, 2) = -1
		
		'nema ekvivalenta
		map(27, 3, 2) = -1
		
		'windows 1250
		map(27, 4, 2) = -1
		
		'----***Macintosh
		map(27, 5, 2) = 272
		
		'----***pc8
		map(27, 6, 2) = -1
		
		'----***nosimvola
		map(27, 7, 2) = 60
		
		'latin ASCII code
		map(27, 8, 2) = Asc("m")
		
		'nema ekvivalenta
		map(28, 1, 2) = -1
		
		'nema ekvivalenta
		map(28, 2, 2) = -1
		
		'nema ekvivalenta
		map(28, 3, 2) = -1
		
		'windows 1250
		map(28, 4, 2) = -1
		
		'----***Macintosh
		map(28, 5, 2) = 272
		
		'----***pc8
		map(28, 6, 2) = -1
		
		'----***nosimvola
		map(28, 7, 2) = 28
		
		'latin ASCII code
		map(28, 8, 2) = Asc("M")
		
		'nema ekvivalenta
		map(29, 1, 2) = -1
		
		'nema ekvivalenta
		map(29, 2, 2) = -1
		
		'nema ekvivalenta
		map(29, 3, 2) = -1
		
		'windows 1250
		map(29, 4, 2) = -1
		
		'----***Macintosh
		map(29, 5, 2) = 272
		
		'----***pc8
		map(29, 6, 2) = -1
		
		'----***nosimvola
		map(29, 7, 2) = 61
		
		'latin ASCII code
		map(29, 8, 2) = Asc("n")
		
		'nema ekvivalenta
		map(30, 1, 2) = -1
		
		'nema ekvivalenta
		map(30, 2, 2) = -1
		
		'nema ekvivalenta
		map(30, 3, 2) = -1
		
		'windows 1250
		map(30, 4, 2) = -1
		
		'----***Macintosh
		map(30, 5, 2) = 272
		
		'----***pc8
		map(30, 6, 2) = -1
		
		'----***nosimvola
		map(30, 7, 2) = 29
		
		'latin ASCII code
		map(30, 8, 2) = Asc("N")
		
		'nema ekvivalenta
		map(31, 1, 2) = -1
		
		'nema ekvivalenta
		map(31, 2, 2) = -1
		
		'nema ekvivalenta
		map(31, 3, 2) = -1
		
		'windows 1250
		map(31, 4, 2) = -1
		
		'----***Macintosh
		map(31, 5, 2) = 272
		
		'----***pc8
		map(31, 6, 2) = -1
		
		'----***nosimvola
		map(31, 7, 2) = 62
		
		'latin ASCII code
		map(31, 8, 2) = Asc("o")
		
		'nema ekvivalenta
		map(32, 1, 2) = -1
		
		'nema ekvivalenta
		map(32, 2, 2) = -1
		
		'nema ekvivalenta
		map(32, 3, 2) = -1
		
		'windows 1250
		map(32, 4, 2) = -1
		
		'----***Macintosh
		map(32, 5, 2) = 272
		
		'----***pc8
		map(32, 6, 2) = -1
		
		'----***nosimvola
		map(32, 7, 2) = 30
		
		'latin ASCII code
		map(32, 8, 2) = Asc("O")
		
		'nema ekvivalenta
		map(33, 1, 2) = -1
		
		'nema ekvivalenta
		map(33, 2, 2) = -1
		
		'nema ekvivalenta
		map(33, 3, 2) = -1
		
		'windows 1250
		map(33, 4, 2) = -1
		
		'----***Macintosh
		map(33, 5, 2) = 272
		
		'----***pc8
		map(33, 6, 2) = -1
		
		'----***nosimvola
		map(33, 7, 2) = Asc("?")
		
		'latin ASCII code
		map(33, 8, 2) = Asc("p")
		
		'nema ekvivalenta
		map(34, 1, 2) = -1
		
		'nema ekvivalenta
		map(34, 2, 2) = -1
		
		'nema ekvivalenta
		map(34, 3, 2) = -1
		
		'windows 1250
		map(34, 4, 2) = -1
		
		'----***Macintosh
		map(34, 5, 2) = 272
		
		'----***pc8
		map(34, 6, 2) = -1
		
		'----***nosimvola
		map(34, 7, 2) = 31
		
		'latin ASCII code
		map(34, 8, 2) = Asc("P")
		
		'nema ekvivalenta
		map(35, 1, 2) = -1
		
		'nema ekvivalenta
		map(35, 2, 2) = -1
		
		'nema ekvivalenta
		map(35, 3, 2) = -1
		
		'windows 1250
		map(35, 4, 2) = -1
		
		'----***Macintosh
		map(35, 5, 2) = 323
		
		'----***pc8
		map(35, 6, 2) = -1
		
		'----***nosimvola
		map(35, 7, 2) = 64
		
		'latin ASCII code
		map(35, 8, 2) = Asc("r")
		
		'nema ekvivalenta
		map(36, 1, 2) = -1
		
		'nema ekvivalenta
		map(36, 2, 2) = -1
		
		'nema ekvivalenta
		map(36, 3, 2) = -1
		
		'windows 1250
		map(36, 4, 2) = -1
		
		'----***Macintosh
		map(36, 5, 2) = 272
		
		'----***pc8
		map(36, 6, 2) = -1
		
		'----***nosimvola
		map(36, 7, 2) = 32
		
		'latin ASCII code
		map(36, 8, 2) = Asc("R")
		
		'nema ekvivalenta
		map(37, 1, 2) = -1
		
		'nema ekvivalenta
		map(37, 2, 2) = -1
		
		'nema ekvivalenta
		map(37, 3, 2) = -1
		
		'windows 1250
		map(37, 4, 2) = -1
		
		'----***Macintosh
		map(37, 5, 2) = 323
		
		'----***pc8
		map(37, 6, 2) = -1
		
		'----***nosimvola
		map(37, 7, 2) = Asc("A")
		
		'latin ASCII code
		map(37, 8, 2) = Asc("s")
		
		'nema ekvivalenta
		map(38, 1, 2) = -1
		
		'nema ekvivalenta
		map(38, 2, 2) = -1
		
		'nema ekvivalenta
		map(38, 3, 2) = -1
		
		'windows 1250
		map(38, 4, 2) = -1
		
		'----***Macintosh
		map(38, 5, 2) = 272
		
		'----***pc8
		map(38, 6, 2) = -1
		
		'----***nosimvola
		map(38, 7, 2) = Asc("!")
		
		'latin ASCII code
		map(38, 8, 2) = Asc("S")
		
		'nema ekvivalenta
		map(39, 1, 2) = -1
		
		'nema ekvivalenta
		map(39, 2, 2) = -1
		
		'nema ekvivalenta
		map(39, 3, 2) = -1
		
		'windows 1250
		map(39, 4, 2) = -1
		
		'----***Macintosh
		map(39, 5, 2) = 323
		
		'----***pc8
		map(39, 6, 2) = -1
		
		'----***nosimvola
		map(39, 7, 2) = Asc("B")
		
		'latin ASCII code
		map(39, 8, 2) = Asc("t")
		
		'nema ekvivalenta
		map(40, 1, 2) = -1
		
		'nema ekvivalenta
		map(40, 2, 2) = -1
		
		'nema ekvivalenta
		map(40, 3, 2) = -1
		
		'windows 1250
		map(40, 4, 2) = -1
		
		'----***Macintosh
		map(40, 5, 2) = 272
		
		'----***pc8
		map(40, 6, 2) = -1
		
		'----***nosimvola
		map(40, 7, 2) = 34
		
		'latin ASCII code
		map(40, 8, 2) = Asc("T")
		
		'nema ekvivalenta
		map(41, 1, 2) = -1
		
		'nema ekvivalenta
		map(41, 2, 2) = -1
		
		'nema ekvivalenta
		map(41, 3, 2) = -1
		
		'windows 1250
		map(41, 4, 2) = -1
		
		'----***Macintosh
		map(41, 5, 2) = 323
		
		'----***pc8
		map(41, 6, 2) = 196
		
		'----***nosimvola
		map(41, 7, 2) = Asc("[")
		
		'latin ASCII code
		map(41, 8, 2) = 7
		
		'nema ekvivalenta
		map(42, 1, 2) = -1
		
		'nema ekvivalenta
		map(42, 2, 2) = -1
		
		'nema ekvivalenta
		map(42, 3, 2) = -1
		
		'windows 1250
		map(42, 4, 2) = -1
		
		'----***Macintosh
		map(42, 5, 2) = 272
		
		'----***pc8
		map(42, 6, 2) = 196
		
		'----***nosimvola
		map(42, 7, 2) = 11
		
		'latin ASCII code
		map(42, 8, 2) = 6
		
		
		'nema ekvivalenta
		map(43, 1, 2) = -1
		
		'nema ekvivalenta
		map(43, 2, 2) = -1
		
		'nema ekvivalenta
		map(43, 3, 2) = -1
		
		'windows 1250
		map(43, 4, 2) = -1
		
		'----***Macintosh
		map(43, 5, 2) = 323
		
		'----***pc8
		map(43, 6, 2) = -1
		
		'----***nosimvola
		map(43, 7, 2) = Asc("C")
		
		'latin ASCII code
		map(43, 8, 2) = Asc("u")
		
		'nema ekvivalenta
		map(44, 1, 2) = -1
		
		'nema ekvivalenta
		map(44, 2, 2) = -1
		
		'nema ekvivalenta
		map(44, 3, 2) = -1
		
		'windows 1250
		map(44, 4, 2) = -1
		
		'----***Macintosh
		map(44, 5, 2) = 272
		
		'----***pc8
		map(44, 6, 2) = -1
		
		'----***nosimvola
		map(44, 7, 2) = Asc("#")
		
		'latin ASCII code
		map(44, 8, 2) = Asc("U")
		
		'nema ekvivalenta
		map(45, 1, 2) = -1
		
		'nema ekvivalenta
		map(45, 2, 2) = -1
		
		'nema ekvivalenta
		map(45, 3, 2) = -1
		
		'windows 1250
		map(45, 4, 2) = -1
		
		'----***Macintosh
		map(45, 5, 2) = 323
		
		'----***pc8
		map(45, 6, 2) = -1
		
		'----***nosimvola
		map(45, 7, 2) = Asc("D")
		
		'latin ASCII code
		map(45, 8, 2) = Asc("f")
		
		'nema ekvivalenta
		map(46, 1, 2) = -1
		
		'nema ekvivalenta
		map(46, 2, 2) = -1
		
		'nema ekvivalenta
		map(46, 3, 2) = -1
		
		'windows 1250
		map(46, 4, 2) = -1
		
		'----***Macintosh
		map(46, 5, 2) = 272
		
		'----***pc8
		map(46, 6, 2) = -1
		
		'----***nosimvola
		map(46, 7, 2) = Asc("$")
		
		'latin ASCII code
		map(46, 8, 2) = Asc("F")
		
		'nema ekvivalenta
		map(47, 1, 2) = -1
		
		'nema ekvivalenta
		map(47, 2, 2) = -1
		
		'nema ekvivalenta
		map(47, 3, 2) = -1
		
		'windows 1250
		map(47, 4, 2) = -1
		
		'----***Macintosh
		map(47, 5, 2) = 323
		
		'----***pc8
		map(47, 6, 2) = -1
		
		'----***nosimvola
		map(47, 7, 2) = Asc("E")
		
		'latin ASCII code
		map(47, 8, 2) = Asc("h")
		
		'nema ekvivalenta
		map(48, 1, 2) = -1
		
		'nema ekvivalenta
		map(48, 2, 2) = -1
		
		'nema ekvivalenta
		map(48, 3, 2) = -1
		
		'windows 1250
		map(48, 4, 2) = -1
		
		'----***Macintosh
		map(48, 5, 2) = 272
		
		'----***pc8
		map(48, 6, 2) = -1
		
		'----***nosimvola
		map(48, 7, 2) = Asc("%")
		
		'latin ASCII code
		map(48, 8, 2) = Asc("H")
		
		'nema ekvivalenta
		map(49, 1, 2) = -1
		
		'nema ekvivalenta
		map(49, 2, 2) = -1
		
		'nema ekvivalenta
		map(49, 3, 2) = -1
		
		'windows 1250
		map(49, 4, 2) = -1
		
		'----***Macintosh
		map(49, 5, 2) = 323
		
		'----***pc8
		map(49, 6, 2) = -1
		
		'----***nosimvola
		map(49, 7, 2) = Asc("F")
		
		'latin ASCII code
		map(49, 8, 2) = Asc("c")
		
		'nema ekvivalenta
		map(50, 1, 2) = -1
		
		'nema ekvivalenta
		map(50, 2, 2) = -1
		
		'nema ekvivalenta
		map(50, 3, 2) = -1
		
		'windows 1250
		map(50, 4, 2) = -1
		
		'----***Macintosh
		map(50, 5, 2) = 272
		
		'----***pc8
		map(50, 6, 2) = -1
		
		'----***nosimvola
		map(50, 7, 2) = Asc("&")
		
		'latin ASCII code
		map(50, 8, 2) = Asc("C")
		
		
		'nema ekvivalenta
		map(51, 1, 2) = -1
		
		'nema ekvivalenta
		map(51, 2, 2) = -1
		
		'nema ekvivalenta
		map(51, 3, 2) = -1
		
		'windows 1250
		map(51, 4, 2) = -1
		
		'----***Macintosh
		map(51, 5, 2) = 323
		
		'----***pc8
		map(51, 6, 2) = 196
		
		'----***nosimvola
		map(51, 7, 2) = Asc("G")
		
		'latin ASCII code
		map(51, 8, 2) = 13
		
		'nema ekvivalenta
		map(52, 1, 2) = -1
		
		'nema ekvivalenta
		map(52, 2, 2) = -1
		
		'nema ekvivalenta
		map(52, 3, 2) = -1
		
		'windows 1250
		map(52, 4, 2) = -1
		
		'----***Macintosh
		map(52, 5, 2) = 272
		
		'----***pc8
		map(52, 6, 2) = 196
		
		'----***nosimvola
		map(52, 7, 2) = Asc("'")
		
		'latin ASCII code
		map(52, 8, 2) = 12
		
		'nema ekvivalenta
		map(53, 1, 2) = -1
		
		'nema ekvivalenta
		map(53, 2, 2) = -1
		
		'nema ekvivalenta
		map(53, 3, 2) = -1
		
		'windows 1250
		map(53, 4, 2) = -1
		
		'----***Macintosh
		map(53, 5, 2) = 323
		
		'----***pc8
		map(53, 6, 2) = 313
		
		'----***nosimvola
		map(53, 7, 2) = Asc("H")
		
		'latin ASCII code
		map(53, 8, 2) = Asc("a")
		
		'nema ekvivalenta
		map(54, 1, 2) = -1
		
		'nema ekvivalenta
		map(54, 2, 2) = -1
		
		'nema ekvivalenta
		map(54, 3, 2) = -1
		
		'windows 1250
		map(54, 4, 2) = -1
		
		'----***Macintosh
		map(54, 5, 2) = 272
		
		'----***pc8
		map(54, 6, 2) = 313
		
		'----***nosimvola
		map(54, 7, 2) = Asc("(")
		
		'latin ASCII code
		map(54, 8, 2) = Asc("`")
		
		
		'-------------***SUB RUTINA
		'-------------***DC OPOZICIJA
		
		'nema ekvivalenta
		mapDC(1, 1, 2) = -1
		
		'nema ekvivalenta
		mapDC(1, 2, 2) = -1
		
		'nema ekvivalenta
		mapDC(1, 3, 2) = -1
		
		'windows 1250
		mapDC(1, 4, 2) = -1
		
		'----***Macintosh
		mapDC(1, 5, 2) = 323
		
		'----***pc8
		mapDC(1, 6, 2) = -1
		
		'----***nosimvola
		mapDC(1, 7, 2) = Asc("Y")
		
		'latin ASCII code
		mapDC(1, 8, 2) = 0
		
		'nema ekvivalenta
		mapDC(2, 1, 2) = -1
		
		'nema ekvivalenta
		mapDC(2, 2, 2) = -1
		
		'nema ekvivalenta
		mapDC(2, 3, 2) = -1
		
		'windows 1250
		mapDC(2, 4, 2) = -1
		
		'----***Macintosh
		mapDC(2, 5, 2) = 272
		
		'----***pc8
		mapDC(2, 6, 2) = -1
		
		'----***nosimvola
		mapDC(2, 7, 2) = 9
		
		'latin ASCII code
		mapDC(2, 8, 2) = 0
		
		'nema ekvivalenta
		mapDC(3, 1, 2) = -1
		
		'nema ekvivalenta
		mapDC(3, 2, 2) = -1
		
		'nema ekvivalenta
		mapDC(3, 3, 2) = -1
		
		'windows 1250
		mapDC(3, 4, 2) = -1
		
		'----***Macintosh
		mapDC(3, 5, 2) = 323
		
		'----***pc8
		mapDC(3, 6, 2) = -1
		
		'----***nosimvola
		mapDC(3, 7, 2) = Asc("Z")
		
		'latin ASCII code
		mapDC(3, 8, 2) = 0
		
		'nema ekvivalenta
		mapDC(4, 1, 2) = -1
		
		'nema ekvivalenta
		mapDC(4, 2, 2) = -1
		
		'nema ekvivalenta
		mapDC(4, 3, 2) = -1
		
		'windows 1250
		mapDC(4, 4, 2) = -1
		
		'----***Macintosh
		mapDC(4, 5, 2) = 272
		
		'----***pc8
		mapDC(4, 6, 2) = -1
		
		'----***nosimvola
		mapDC(4, 7, 2) = 10
		
		'latin ASCII code
		mapDC(4, 8, 2) = 0
		
		'nema ekvivalenta
		mapDC(5, 1, 2) = -1
		
		'nema ekvivalenta
		mapDC(5, 2, 2) = -1
		
		'nema ekvivalenta
		mapDC(5, 3, 2) = -1
		
		'windows 1250
		mapDC(5, 4, 2) = -1
		
		'----***Macintosh
		mapDC(5, 5, 2) = 323
		
		'----***pc8
		mapDC(5, 6, 2) = -1
		
		'----***nosimvola
		mapDC(5, 7, 2) = Asc("_")
		
		'latin ASCII code
		mapDC(5, 8, 2) = 0
		
		'nema ekvivalenta
		mapDC(6, 1, 2) = -1
		
		'nema ekvivalenta
		mapDC(6, 2, 2) = -1
		
		'nema ekvivalenta
		mapDC(6, 3, 2) = -1
		
		'windows 1250
		mapDC(6, 4, 2) = -1
		
		'----***Macintosh
		mapDC(6, 5, 2) = 272
		
		'----***pc8
		mapDC(6, 6, 2) = -1
		
		'----***nosimvola
		mapDC(6, 7, 2) = 15
		
		'latin ASCII code
		mapDC(6, 8, 2) = 0
		
		
		'---*** inticijalizacija je kompletirana
		m_blnCreatedMap = True
		
		' By this point m_blnCreatedMap has just been set to True, after every table entry. If any
		' assignment above throws, the flag is never set and the tables may be partly filled.
		Exit Sub
		
	End Sub
End Module
