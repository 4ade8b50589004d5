' Converts text in the CYROFFICE form into other encodings, one private function per target. Each
' function except the identity one walks the source one character at a time and picks a
' replacement string, mostly through GetAdequateAscii with a target table. It writes that string
' into a space-filled buffer at a running position and finally trims the buffer to the characters
' actually written. The UTF-8 and U variants also read m_MapIndex, m_blnDC, m_DestCol, map and
' mapDC, which are set outside these functions, so that state must be prepared before they are
' called.
Option Strict Off
Option Explicit On

Imports ADODB
Partial Module modCode2Code

	
	''' <summary>
	''' Spells out four Cyrillic letters as Latin two-letter forms and sends every other character
	''' through GetAdequateAscii with the AscLatn.Business table.
	''' </summary>
	Private Function CYROFFICEToLAT1250(ByVal Source As String, Optional ByVal ConvDj As Boolean = False) As String
		
		Dim i As Long
		Dim c As String
		Dim srcLen As Long
		Dim destLen As Long
		Dim AsciiCode As Long
		Dim rzlt As String
		Dim CurrLen As Long
		
		srcLen = Len(Source)
		' One source character yields at most two output characters here, so twice the source
		' length always fits; the Mid statement never grows a string, so a smaller buffer would
		' silently cut output.
		destLen = 2 * srcLen
		rzlt = Space(destLen)
		
		Dim pos As Long
		pos = 1
		For i = 1 To srcLen
			
			AsciiCode = AscW(Mid(Source, i, 1))
			Select Case AsciiCode
				Case Asc1CY.Lje_up
					c = "LJ"
				Case Asc1CY.Lje_low
					c = "lj"
				Case Asc1CY.Nje_up
					c = "NJ"
				Case Asc1CY.Nje_low
					c = "nj"
				Case Asc1CY.Dzhe_low
					c = "dž"
				Case Asc1CY.Dzhe_up
					c = "DŽ"
				Case Else
					' The -1 second argument is used for single characters; CYRUTF8ToLAT1250
					' passes the lead code of a pair in this position instead.
					c = ChrW(GetAdequateAscii(AsciiCode, -1, AscLatn.Business, 0, 0, 0, 0))
			End Select
			
			CurrLen = Len(c)
			' Overwrites the buffer in place at pos, which avoids building the result by repeated
			' concatenation.
			Mid(rzlt, pos, CurrLen) = c
			
			pos = pos + CurrLen
			
		Next 
		
		' pos is one past the last written character; for an empty source it stays 1, so Left(...,
		' 0) returns an empty string.
		rzlt = Left(rzlt, pos - 1)
		CYROFFICEToLAT1250 = rzlt
		
	End Function
	
	''' <summary>
	''' Maps each character through the AscCy.MS table, one output character per input character.
	''' </summary>
	Private Function CYROFFICEToCYR1251(ByVal Source As String, Optional ByVal ConvDj As Boolean = False) As String
		Dim i As Long
		Dim c As String
		Dim srcLen As Long
		Dim destLen As Long
		Dim rzlt As String
		Dim CurrLen As Long
		
		srcLen = Len(Source)
		destLen = 2 * srcLen
		rzlt = Space(destLen)
		
		Dim pos As Long
		pos = 1
		For i = 1 To srcLen
			
			c = ChrW(GetAdequateAscii(AscW(Mid(Source, i, 1)), -1, AscCy.MS, 0, 0, 0, 0))
			
			CurrLen = Len(c)
			Mid(rzlt, pos, CurrLen) = c
			
			pos = pos + CurrLen
			
		Next 
		
		rzlt = Left(rzlt, pos - 1)
		CYROFFICEToCYR1251 = rzlt
	End Function
	
	''' <summary>
	''' Its body is the same as CYROFFICEToCYR1251 and uses the same AscCy.MS table, so for a given
	''' source both return the same text.
	''' </summary>
	Private Function CYROFFICEToYUSCIICYR(ByVal Source As String, Optional ByVal ConvDj As Boolean = False) As String
		
		Dim i As Long
		Dim c As String
		Dim srcLen As Long
		Dim destLen As Long
		Dim rzlt As String
		Dim CurrLen As Long
		
		srcLen = Len(Source)
		destLen = 2 * srcLen
		rzlt = Space(destLen)
		
		Dim pos As Long
		pos = 1
		For i = 1 To srcLen
			
			c = ChrW(GetAdequateAscii(AscW(Mid(Source, i, 1)), -1, AscCy.MS, 0, 0, 0, 0))
			
			CurrLen = Len(c)
			Mid(rzlt, pos, CurrLen) = c
			
			
			pos = pos + CurrLen
			
		Next 
		
		
		rzlt = Left(rzlt, pos - 1)
		CYROFFICEToYUSCIICYR = rzlt
		
		
	End Function
	
	Private Function CYROFFICEToYUSCIILAT(ByVal Source As String, Optional ByVal ConvDj As Boolean = False) As String
		Dim i As Long
		Dim c As String
		Dim srcLen As Long
		Dim destLen As Long
		Dim AsciiCode As Long
		Dim rzlt As String
		Dim CurrLen As Long
		
		srcLen = Len(Source)
		destLen = 2 * srcLen
		rzlt = Space(destLen)
		
		Dim pos As Long
		pos = 1
		For i = 1 To srcLen
			
			AsciiCode = AscW(Mid(Source, i, 1))
			Select Case AsciiCode
				Case Asc1CY.Lje_up
					c = "LJ"
				Case Asc1CY.Lje_low
					c = "lj"
				Case Asc1CY.Nje_up
					c = "NJ"
				Case Asc1CY.Nje_low
					c = "nj"
				Case Asc1CY.Dzhe_low
					' These two replacements differ from the ones in CYROFFICEToLAT1250; the other
					' four letters use the same digraphs.
					c = "d`"
				Case Asc1CY.Dzhe_up
					c = "D@"
				Case Else
					c = ChrW(GetAdequateAscii(AsciiCode, -1, AscLatn.Business, 0, 0, 0, 0))
			End Select
			
			CurrLen = Len(c)
			Mid(rzlt, pos, CurrLen) = c
			
			
			pos = pos + CurrLen
			
		Next 
		
		
		rzlt = Left(rzlt, pos - 1)
		CYROFFICEToYUSCIILAT = rzlt
		
		
	End Function
	
	''' <summary>
	''' Source and target are the same form, so the text is returned unchanged.
	''' </summary>
	Private Function CYROFFICEToCYROFFICE(ByVal Source As String, Optional ByVal ConvDj As Boolean = False) As String
		CYROFFICEToCYROFFICE = Source
		
	End Function
	
	Private Function CYROFFICEToCYRUTF8(ByVal Source As String, Optional ByVal ConvDj As Boolean = False) As String
		
		Dim i As Long
		Dim c As String
		Dim srcLen As Long
		Dim destLen As Long
		Dim rzlt As String
		Dim CurrLen As Long
		
		srcLen = Len(Source)
		destLen = 2 * srcLen
		rzlt = Space(destLen)
		
		Dim pos As Long
		pos = 1
		For i = 1 To srcLen
			
			c = ChrW(GetAdequateAscii(AscW(Mid(Source, i, 1)), -1, AscCy.MS, 0, 0, 0, 0))
			' A nonzero m_MapIndex selects a row whose UTF8 column, if not negative, is put before
			' the character; m_blnDC chooses mapDC over map.
			If m_MapIndex Then
				
				If m_blnDC Then
					If mapDC(m_MapIndex, m_DestCol, MapKolone.UTF8) >= 0 Then c = ChrW(mapDC(m_MapIndex, m_DestCol, MapKolone.UTF8)) & c
				Else
					If map(m_MapIndex, m_DestCol, MapKolone.UTF8) >= 0 Then c = ChrW(map(m_MapIndex, m_DestCol, MapKolone.UTF8)) & c
				End If
			End If
			
			
			CurrLen = Len(c)
			Mid(rzlt, pos, CurrLen) = c
			
			
			pos = pos + CurrLen
			
		Next 
		
		
		rzlt = Left(rzlt, pos - 1)
		CYROFFICEToCYRUTF8 = rzlt
		
	End Function
	
	Private Function CYROFFICEToLATUTF8(ByVal Source As String, Optional ByVal ConvDj As Boolean = False) As String
		
		Dim i As Long
		Dim c As String
		Dim srcLen As Long
		Dim destLen As Long
		Dim AsciiCode As Long
		Dim rzlt As String
		Dim CurrLen As Long
		
		srcLen = Len(Source)
		' A replacement can be three characters long in this function, so the buffer is four times
		' the source length.
		destLen = 4 * srcLen
		rzlt = Space(destLen)
		
		Dim pos As Long
		pos = 1
		For i = 1 To srcLen
			
			AsciiCode = AscW(Mid(Source, i, 1))
			Select Case AsciiCode
				Case Asc1CY.Lje_up
					c = "LJ"
				Case Asc1CY.Lje_low
					c = "lj"
				Case Asc1CY.Nje_up
					c = "NJ"
				Case Asc1CY.Nje_low
					c = "nj"
				Case Asc1CY.Dzhe_low
					c = "dĹľ"
				Case Asc1CY.Dzhe_up
					c = "DĹ˝"
				Case Else
					c = ChrW(GetAdequateAscii(AsciiCode, -1, AscLatn.Business, 0, 0, 0, 0))
					' Only map is read in this branch, whatever the value of m_blnDC.
					If m_MapIndex Then
						If map(m_MapIndex, m_DestCol, MapKolone.UTF8) >= 0 Then c = ChrW(map(m_MapIndex, m_DestCol, MapKolone.UTF8)) & c
					End If
			End Select
			
			CurrLen = Len(c)
			Mid(rzlt, pos, CurrLen) = c
			
			
			pos = pos + CurrLen
			
		Next 
		
		rzlt = Left(rzlt, pos - 1)
		CYROFFICEToLATUTF8 = rzlt
		
	End Function
	
	''' <summary>
	''' Emits each character followed by a second unit, giving two units per source character.
	''' </summary>
	Private Function CYROFFICEToCYRU(ByVal Source As String, Optional ByVal ConvDj As Boolean = False) As String
		
		Dim i As Long
		Dim c As String
		Dim srcLen As Long
		Dim destLen As Long
		Dim rzlt As String
		Dim CurrLen As Long
		
		srcLen = Len(Source)
		destLen = 4 * srcLen
		rzlt = Space(destLen)
		
		Dim pos As Long
		pos = 1
		For i = 1 To srcLen
			
			c = ChrW(GetAdequateAscii(AscW(Mid(Source, i, 1)), -1, AscCy.MS, 0, 0, 0, 0))
			
			' With a map row the second unit comes from the UTF16 column and is appended after the
			' character, the reverse of the UTF-8 path; a negative entry leaves the character
			' alone.
			If m_MapIndex Then
				If m_blnDC Then
					If mapDC(m_MapIndex, m_DestCol, MapKolone.UTF16) >= 0 Then c = c & ChrW(mapDC(m_MapIndex, m_DestCol, MapKolone.UTF16))
				Else
					If map(m_MapIndex, m_DestCol, MapKolone.UTF16) >= 0 Then c = c & ChrW(map(m_MapIndex, m_DestCol, MapKolone.UTF16))
				End If
			Else
				' Without a map row a null character fills the second unit.
				c = c & vbNullChar
			End If
			
			CurrLen = Len(c)
			Mid(rzlt, pos, CurrLen) = c
			
			pos = pos + CurrLen
			
		Next 
		
		rzlt = Left(rzlt, pos - 1)
		CYROFFICEToCYRU = rzlt
	End Function
	
	''' <summary>
	''' Latin variant of the two-unit output: each digraph letter gets its own second unit, so a
	''' digraph takes four units.
	''' </summary>
	Private Function CYROFFICEToLATU(ByVal Source As String, Optional ByVal ConvDj As Boolean = False) As String
		
		Dim i As Long
		Dim c As String
		Dim srcLen As Long
		Dim destLen As Long
		Dim AsciiCode As Long
		Dim rzlt As String
		Dim CurrLen As Long
		
		srcLen = Len(Source)
		destLen = 4 * srcLen
		rzlt = Space(destLen)
		
		Dim pos As Long
		pos = 1
		For i = 1 To srcLen
			
			AsciiCode = AscW(Mid(Source, i, 1))
			Select Case AsciiCode
				Case Asc1CY.Lje_up
					c = "L" & vbNullChar & "J" & vbNullChar
				Case Asc1CY.Lje_low
					c = "l" & vbNullChar & "j" & vbNullChar
				Case Asc1CY.Nje_up
					c = "N" & vbNullChar & "J" & vbNullChar
				Case Asc1CY.Nje_low
					c = "n" & vbNullChar & "j" & vbNullChar
				Case Asc1CY.Dzhe_low
					c = "d" & vbNullChar & "~" & ChrW(1)
				Case Asc1CY.Dzhe_up
					c = "D" & vbNullChar & "}" & ChrW(1)
				Case Else
					c = ChrW(GetAdequateAscii(AsciiCode, -1, AscLatn.Business, 0, 0, 0, 0))
					If m_MapIndex Then
						If m_blnDC Then
							If mapDC(m_MapIndex, m_DestCol, MapKolone.UTF16) >= 0 Then c = c & ChrW(mapDC(m_MapIndex, m_DestCol, MapKolone.UTF16))
						Else
							If map(m_MapIndex, m_DestCol, MapKolone.UTF16) >= 0 Then c = c & ChrW(map(m_MapIndex, m_DestCol, MapKolone.UTF16))
						End If
					Else
						c = c & vbNullChar
					End If
			End Select
			
			CurrLen = Len(c)
			Mid(rzlt, pos, CurrLen) = c
			
			pos = pos + CurrLen
			
		Next 
		
		rzlt = Left(rzlt, pos - 1)
		CYROFFICEToLATU = rzlt
	End Function
	
	
	''' <summary>
	''' Reads the source as pairs: a lead code of 272, 323, 196 or 313 makes the next character part
	''' of the same symbol, and any other code is converted on its own.
	''' </summary>
	Private Function CYRUTF8ToLAT1250(ByVal Source As String, Optional ByVal ConvDj As Boolean = False) As String
		Dim i As Long
		Dim c As String
		Dim srcLen As Long
		Dim destLen As Long
		Dim AsciiCode As Long
		Dim AsciiLat As Long
		Dim rzlt As String
		Dim CurrLen As Long
		
		srcLen = Len(Source)
		destLen = 2 * srcLen
		rzlt = Space(destLen)
		
		Dim pos As Long
		pos = 1
		For i = 1 To srcLen
			
			AsciiCode = AscW(Mid(Source, i, 1))
			Select Case AsciiCode
				Case 272
					' Advancing i consumes the trail character, so the loop skips it. When the
					' lead is the last character, i stays put and the lead is read again as its
					' own trail; for example, a source ending in 272 reaches Case Else with 272 in
					' both arguments.
					If i < srcLen Then i = i + 1
					AsciiCode = AscW(Mid(Source, i, 1))
					Select Case AsciiCode
						Case 352
							c = "NJ"
						Case 377
							c = "DŽ"
						Case 8240
							c = "LJ"
						Case Else
							' Pairs not listed above pass the lead code as the second argument, so
							' GetAdequateAscii sees the whole pair.
							c = ChrW(GetAdequateAscii(AsciiCode, 272, AscLatn.Business, 0, 0, 0, 0))
					End Select
					
				Case 323
					If i < srcLen Then i = i + 1
					AsciiCode = AscW(Mid(Source, i, 1))
					Select Case AsciiCode
						Case 353
							c = "nj"
						Case 378
							c = "dž"
						Case 8482
							c = "lj"
						Case Else
							c = ChrW(GetAdequateAscii(AsciiCode, 323, AscLatn.Business, 0, 0, 0, 0))
					End Select
					
				' These leads use the AscLatn.Free table with the nonzero trailing arguments
				' shown, unlike the other branches.
				Case 196, 313
					AsciiLat = AsciiCode
					If i < srcLen Then i = i + 1
					AsciiCode = AscW(Mid(Source, i, 1))
					c = ChrW(GetAdequateAscii(AsciiCode, AsciiLat, AscLatn.Free, 6, 1, 1, 1))
					If m_MapIndex Then
						
						If m_blnDC Then
							' This lookup indexes the map by MapKolone.UTF16 rather than
							' m_DestCol, and the value found is placed before the converted
							' character.
							If mapDC(m_MapIndex, MapKolone.UTF16, MapKolone.UTF8) >= 0 Then c = ChrW(mapDC(m_MapIndex, MapKolone.UTF16, MapKolone.UTF8)) & c
						Else
							If map(m_MapIndex, MapKolone.UTF16, MapKolone.UTF8) >= 0 Then c = ChrW(map(m_MapIndex, MapKolone.UTF16, MapKolone.UTF8)) & c
						End If
					End If
				' Characters with none of the lead codes map singly, as in CYROFFICEToLAT1250.
				Case Else
					c = ChrW(GetAdequateAscii(AsciiCode, -1, AscLatn.Business, 0, 0, 0, 0))
			End Select
			CurrLen = Len(c)
			Mid(rzlt, pos, CurrLen) = c
			
			pos = pos + CurrLen
			
		Next 
		
		rzlt = Left(rzlt, pos - 1)
		CYRUTF8ToLAT1250 = rzlt
		
	End Function

End Module
