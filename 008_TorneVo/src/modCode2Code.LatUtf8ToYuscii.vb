' Converts strings one character at a time through GetAdequateAscii, which takes either a single
' code with -1 as its partner or a pair of codes. The module-level m_MapIndex and m_DestCol are
' read right after each call; when m_MapIndex is nonzero and map holds a non-negative entry, that
' entry is put in front of the looked-up character. Codes 196 and 313 are looked up together with
' the character that follows them. The Cyrillic variant also folds certain two- and three-code
' sequences into single letters, while the Latin variant does only the pair lookup.
Option Explicit On

Partial Module modCode2Code
	'===================================================
	' Knjiga: "Personalni računarski sistem GALVEREN-REZ OS"
	' Predmet: SUBP GALVEREN-REZ OS
	' Verzija: 2.31
	' Datum: april 1995. godine
	' Fajl: modCode2Code.bas
	'-------------------------------------------------
	' Svrha:	OPŠTI REŽIM
	' Procedure: Code to code conversion functions
	'-------------------------------------------------

	' *** GLOBALNE PROMENLJIVE

	Private Function LATUTF8ToYUSCIICYR(ByVal Source As String, Optional ByVal ConvDj As Boolean = False) As String
		Dim x, i, j, texts, cc As Long
		Dim Dest As String
		Dim s As String
		Dim tmp As String
		x = Len(Source)
		' Each iteration writes at most two characters, an optional map prefix plus one looked-up
		' character, so a 3-character source needs at most 6 and the Mid statement below never
		' runs past the end. An empty Source skips the loop and returns an empty string.
		tmp = Space(x * 2)
		i = 1
		For cc = 1 To x
			j = AscW(Mid(Source, cc, 1))
			Select Case j
				Case 196, 313
					' The follower is passed first and the lead code second. It is consumed only
					' when m_MapIndex comes back nonzero; otherwise it is read again on the next
					' iteration as a character of its own.
					If cc < x Then
						texts = AscW(Mid(Source, cc + 1, 1))
						s = ChrW(GetAdequateAscii(texts, j, 0, 0, 0, 0, 0))
						If m_MapIndex <> 0 Then
							cc = cc + 1
							If map(m_MapIndex, m_DestCol, 2) >= 0 Then s = ChrW(map(m_MapIndex, m_DestCol, 2)) & s
						End If
					Else
						' A 196 or 313 at the very end has no partner, so it is looked up alone.
						s = ChrW(GetAdequateAscii(j, -1, 0, 0, 0, 0, 0))
						If m_MapIndex <> 0 Then
							If map(m_MapIndex, m_DestCol, 2) >= 0 Then s = ChrW(map(m_MapIndex, m_DestCol, 2)) & s
						End If
					End If
				Case 100
					' Two more characters are needed here. For example, in a 5-character source
					' with 100, 313, 318 at positions 2 to 4, the result is "x", cc becomes 4, and
					' the loop resumes at 5.
					If cc + 1 < x Then
						texts = AscW(Mid(Source, cc + 1, 1))
						If texts = 313 Then
							texts = AscW(Mid(Source, cc + 2, 1))
							If texts = 318 Then
								s = "x"
								cc = cc + 2
							Else
								s = ChrW(GetAdequateAscii(j, -1, 0, 0, 0, 0, 0))
								If m_MapIndex <> 0 Then
									If map(m_MapIndex, m_DestCol, 2) >= 0 Then s = ChrW(map(m_MapIndex, m_DestCol, 2)) & s
								End If
							End If
						Else
							s = ChrW(GetAdequateAscii(j, -1, 0, 0, 0, 0, 0))
							If m_MapIndex <> 0 Then
								If map(m_MapIndex, m_DestCol, 2) >= 0 Then s = ChrW(map(m_MapIndex, m_DestCol, 2)) & s
							End If
						End If
					Else
						s = ChrW(GetAdequateAscii(j, -1, 0, 0, 0, 0, 0))
						If m_MapIndex <> 0 Then
							If map(m_MapIndex, m_DestCol, 2) >= 0 Then s = ChrW(map(m_MapIndex, m_DestCol, 2)) & s
						End If
					End If
				Case 68
					If cc + 1 < x Then
						texts = AscW(Mid(Source, cc + 1, 1))
						If texts = 313 Then
							texts = AscW(Mid(Source, cc + 2, 1))
							' Unlike case 100, the code 733 is also accepted as the third code.
							If texts = 318 Or texts = 733 Then
								s = "X"
								cc = cc + 2
							Else
								s = ChrW(GetAdequateAscii(j, -1, 0, 0, 0, 0, 0))
								If m_MapIndex <> 0 Then
									If map(m_MapIndex, m_DestCol, 2) >= 0 Then s = ChrW(map(m_MapIndex, m_DestCol, 2)) & s
								End If
							End If
						Else
							s = ChrW(GetAdequateAscii(j, -1, 0, 0, 0, 0, 0))
							If m_MapIndex <> 0 Then
								If map(m_MapIndex, m_DestCol, 2) >= 0 Then s = ChrW(map(m_MapIndex, m_DestCol, 2)) & s
							End If
						End If
					Else
						s = ChrW(GetAdequateAscii(j, -1, 0, 0, 0, 0, 0))
						If m_MapIndex <> 0 Then
							If map(m_MapIndex, m_DestCol, 2) >= 0 Then s = ChrW(map(m_MapIndex, m_DestCol, 2)) & s
						End If
					End If
				Case 108
					' Only one follower is needed, so the test is cc < x.
					If cc < x Then
						texts = AscW(Mid(Source, cc + 1, 1))
						If texts = 106 Then
							s = "q"
							cc = cc + 1
						Else
							s = ChrW(GetAdequateAscii(j, -1, 0, 0, 0, 0, 0))
							If m_MapIndex <> 0 Then
								If map(m_MapIndex, m_DestCol, 2) >= 0 Then s = ChrW(map(m_MapIndex, m_DestCol, 2)) & s
							End If
						End If
					Else
						s = ChrW(GetAdequateAscii(j, -1, 0, 0, 0, 0, 0))
						If m_MapIndex <> 0 Then
							If map(m_MapIndex, m_DestCol, 2) >= 0 Then s = ChrW(map(m_MapIndex, m_DestCol, 2)) & s
						End If
					End If
				Case 76
					If cc < x Then
						texts = AscW(Mid(Source, cc + 1, 1))
						' The follower may be either 106 or 74.
						If texts = 106 Or texts = 74 Then
							s = "Q"
							cc = cc + 1
						Else
							s = ChrW(GetAdequateAscii(j, -1, 0, 0, 0, 0, 0))
							If m_MapIndex <> 0 Then
								If map(m_MapIndex, m_DestCol, 2) >= 0 Then s = ChrW(map(m_MapIndex, m_DestCol, 2)) & s
							End If
						End If
					Else
						s = ChrW(GetAdequateAscii(j, -1, 0, 0, 0, 0, 0))
						If m_MapIndex <> 0 Then
							If map(m_MapIndex, m_DestCol, 2) >= 0 Then s = ChrW(map(m_MapIndex, m_DestCol, 2)) & s
						End If
					End If
				' The rule for 110 is the same as for 108 and gives "w"; 78 below also accepts 74
				' and gives "W".
				Case 110
					If cc < x Then
						texts = AscW(Mid(Source, cc + 1, 1))
						If texts = 106 Then
							s = "w"
							cc = cc + 1
						Else
							s = ChrW(GetAdequateAscii(j, -1, 0, 0, 0, 0, 0))
							If m_MapIndex <> 0 Then
								If map(m_MapIndex, m_DestCol, 2) >= 0 Then s = ChrW(map(m_MapIndex, m_DestCol, 2)) & s
							End If
						End If
					Else
						s = ChrW(GetAdequateAscii(j, -1, 0, 0, 0, 0, 0))
						If m_MapIndex <> 0 Then
							If map(m_MapIndex, m_DestCol, 2) >= 0 Then s = ChrW(map(m_MapIndex, m_DestCol, 2)) & s
						End If
					End If
				Case 78
					If cc < x Then
						texts = AscW(Mid(Source, cc + 1, 1))
						If (texts = 106 Or texts = 74) Then
							s = "W"
							cc = cc + 1
						Else
							s = ChrW(GetAdequateAscii(j, -1, 0, 0, 0, 0, 0))
							If m_MapIndex <> 0 Then
								If map(m_MapIndex, m_DestCol, 2) >= 0 Then s = ChrW(map(m_MapIndex, m_DestCol, 2)) & s
							End If
						End If
					Else
						s = ChrW(GetAdequateAscii(j, -1, 0, 0, 0, 0, 0))
						If m_MapIndex <> 0 Then
							If map(m_MapIndex, m_DestCol, 2) >= 0 Then s = ChrW(map(m_MapIndex, m_DestCol, 2)) & s
						End If
					End If
				Case Else
					s = ChrW(GetAdequateAscii(j, -1, 0, 0, 0, 0, 0))
					If m_MapIndex <> 0 Then
						If map(m_MapIndex, m_DestCol, 2) >= 0 Then s = ChrW(map(m_MapIndex, m_DestCol, 2)) & s
					End If
			End Select
			' j is reused as the length of s, which is 1 or 2, and i moves past what was written.
			j = Len(s)
			Mid(tmp, i, j) = s
			i = i + j
		Next cc
		' i is one past the last written position, so Left drops the unused spaces at the end of
		' the buffer.
		tmp = Left(tmp, i - 1)
		Return tmp
	End Function

	Private Function LATUTF8ToYUSCIILAT(ByVal Source As String, Optional ByVal ConvDj As Boolean = False) As String
		' The Latin conversion uses the same buffer and the same pair handling for 196 and 313,
		' but it does no sequence folding.
		Dim x, i, j, cc As Long
		Dim Dest As String
		Dim s As String
		Dim tmp As String
		x = Len(Source)
		tmp = Space(x * 2)
		i = 1
		For cc = 1 To x
			j = AscW(Mid(Source, cc, 1))
			Select Case j
				Case 196, 313
					If cc < x Then
						s = ChrW(GetAdequateAscii(AscW(Mid(Source, cc + 1, 1)), j, 0, 0, 0, 0, 0))
						If m_MapIndex <> 0 Then
							cc = cc + 1
							If map(m_MapIndex, m_DestCol, 2) >= 0 Then s = ChrW(map(m_MapIndex, m_DestCol, 2)) & s
						End If
					Else
						s = ChrW(GetAdequateAscii(j, -1, 0, 0, 0, 0, 0))
						If m_MapIndex <> 0 Then
							If map(m_MapIndex, m_DestCol, 2) >= 0 Then s = ChrW(map(m_MapIndex, m_DestCol, 2)) & s
						End If
					End If
				Case Else
					s = ChrW(GetAdequateAscii(j, -1, 0, 0, 0, 0, 0))
					If m_MapIndex <> 0 Then
						If map(m_MapIndex, m_DestCol, 2) >= 0 Then s = ChrW(map(m_MapIndex, m_DestCol, 2)) & s
					End If
			End Select
			j = Len(s)
			Mid(tmp, i, j) = s
			i = i + j
		Next cc
		tmp = Left(tmp, i - 1)
		Return tmp
	End Function
End Module
