' Builds lab-result data for export and formats individual result values for printing.
' DodajParametarsku reads result rows for the given visit-analysis and parameter IIDs and emits
' one JSON object per distinct row IID. It passes each row's fields to
' FormatirajVrednostBHMRezultata for the printable value and to FormatirajRefVrednostiBHMRezultata
' for the reference range. SpisakIID turns the caller's comma lists into SQL IN lists.
' IzgradiPotpis and RemoveInvalidChars are independent string helpers; IzgradiPotpis reads and
' then restores the shared g_rsKorisnik recordset.
Partial Module modTorneVo
    'Deklaracije globalnih varijabli


    Public Function DodajParametarsku(ByVal sIIDPoseteAnalize As String, ByVal sIIDPAHP As String) As String

        Dim rs As ADODB.Recordset

        Dim sSQL As String
        Dim sPomStr As String
        Dim iPom As Long

        Dim sHemPar As String
        Dim sPomocni As String
        Dim sFormat As String
        Dim sJM As String
        Dim sKriticanN As String
        Dim sPrintVrednost As String
        Dim sVremeKontrole As String
        Dim sIID As String
        Dim sEksSifra As String
        Dim s As String = ""

        Dim sPodaciVratitiNaParametriOn As String
        Dim sRefVrednosti As String
        ' The inner join to HemPar supplies EksSifra, so rows whose HemPar has no HemPar record
        ' are dropped. The left join to Korisnik keeps uncontrolled rows, with JMBGKontrolisao
        ' left null.
        sSQL = "Select vPosetaAnalizaHemPar.IID, vPosetaAnalizaHemPar.NexTExIID, vPosetaAnalizaHemPar.HemPar,HemPar.EksSifra,vPosetaAnalizaHemPar.SNexT,vPosetaAnalizaHemPar.NazivHemPar"
        sSQL = sSQL & ", vPosetaAnalizaHemPar.VrednostT, vPosetaAnalizaHemPar.NumFormat, vPosetaAnalizaHemPar.PrintVrednost, vPosetaAnalizaHemPar.PrirodaVrednosti, vPosetaAnalizaHemPar.StampaRefVrednosti, vPosetaAnalizaHemPar.NapomenaHP, vPosetaAnalizaHemPar.StilStampeNule, vPosetaAnalizaHemPar.ObavezanUnos, "
        sSQL = sSQL & "vPosetaAnalizaHemPar.Znak, vPosetaAnalizaHemPar.VrednostN, vPosetaAnalizaHemPar.JM, "
        sSQL = sSQL & "vPosetaAnalizaHemPar.DonjaVrednostN, vPosetaAnalizaHemPar.GornjaVrednostN, vPosetaAnalizaHemPar.Kontrolisao, Korisnik.JMBG AS JMBGKontrolisao, vPosetaAnalizaHemPar.VremeKontrole, "
        sSQL = sSQL & "vPosetaAnalizaHemPar.UGranicama, vPosetaAnalizaHemPar.Izmeren, vPosetaAnalizaHemPar.Kontrolisan, vPosetaAnalizaHemPar.Napomena "
        sSQL = sSQL & "FROM (vPosetaAnalizaHemPar INNER JOIN HemPar ON vPosetaAnalizaHemPar.HemPar=HemPar.HemPar) LEFT JOIN Korisnik ON vPosetaAnalizaHemPar.Kontrolisao=Korisnik.Korisnik "
        ' Both filters must match: a row is returned only if its visit analysis is in the first
        ' list and its own IID is in the second.
        sSQL = sSQL & "WHERE vPosetaAnalizaHemPar.IIDPoseteAnalize IN(" & SpisakIID(sIIDPoseteAnalize) & ") And vPosetaAnalizaHemPar.IID IN(" & SpisakIID(sIIDPAHP) & ")"

        ' The client-side keyset cursor gives a usable RecordCount, which the loop guard below
        ' relies on.
        rs = zrGetRs(conn, sSQL, ADODB.CursorLocationEnum.adUseClient, 10, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic, False)

        sPomocni = ""
        With rs
            If .RecordCount > 0 Then
                Do While Not .EOF
                    ' Skips rows whose IID was already emitted. With s = ",5,7", the probe for 7
                    ' is ",7," inside ",,5,7,", so it is found and skipped; the surrounding commas
                    ' stop 7 from matching 17.
                    If InStr(1, "," & s & ",", "," & .Fields("IID").Value & ",") = 0 Then
                        sHemPar = ""
                        sEksSifra = ""
                        sJM = ""
                        sKriticanN = ""
                        sFormat = ""
                        sPrintVrednost = ""
                        sVremeKontrole = ""
                        sRefVrednosti = ""

                        ' The external code EksSifra, not the row IID, becomes
                        ' lab_tests_results_id in the output.
                        sIID = "" & rs.Fields("EksSifra").Value
                        sPomStr = "" & rs.Fields("SNexT").Value

                        ' Code and name both come from the SNexT text, looked up under the keys
                        ' EksHemParCode and EksHemParNaziv. Empty strings are passed as defaults
                        ' when a key is absent.
                        sHemPar = zrDesc(sPomStr, "EksHemParCode", "", False)
                        sEksSifra = zrDesc(sPomStr, "EksHemParNaziv", "", False)

                        ' A null VrednostN becomes "0", so a missing number takes the zero-value
                        ' branches of the formatter. The empty language argument means localized
                        ' texts are used only when g_DefLang is set.
                        sPodaciVratitiNaParametriOn = FormatirajVrednostBHMRezultata("" & .Fields("HemPar").Value, "" & .Fields("Izmeren").Value, _
                                                                                     "" & .Fields("Kontrolisan").Value, "" & .Fields("NumFormat").Value, _
                                                                                     "" & .Fields("PrirodaVrednosti").Value, "" & .Fields("Znak").Value, _
                                                                                      zrNz(.Fields("VrednostN").Value, CStr(0)), _
                                                                                     "" & .Fields("VrednostT").Value, "" & .Fields("Napomena").Value, _
                                                                                     "" & .Fields("PrintVrednost").Value, "" & .Fields("StilStampeNule").Value, _
                                                                                     "" & .Fields("ObavezanUnos").Value, "", g_ZamenaTackeZarezomPriStampiLabRezultata)


                        sJM = "" & rs.Fields("JM").Value

                        'Nova logika za format ispisivanja vrednosti
                        sFormat = "" & rs.Fields("NumFormat").Value

                        ' The same fallback is used inside FormatirajVrednostBHMRezultata, so the
                        ' decimal count here follows the format that actually printed the value.
                        If sFormat = "" Then
                            sFormat = g_FormatIspisivanjaLabRezultata
                        End If

                        ' Only numeric results get a printf-style format. The digit count is the
                        ' length of the segment msSegment returns from the format split on ".": a
                        ' two-character segment gives "%.2F". Text results send an empty format.
                        If .Fields("PrirodaVrednosti").Value = "N" Then
                            iPom = Len(msSegment(sFormat, ".", "", False, 0))
                            sKriticanN = "%." & iPom & "F"
                        End If

                        ' UGranicama values 3, 4 and 7 flag the result as critical ("D"); every
                        ' other value, including null, gives "N".
                        Select Case .Fields("UGranicama").Value
                            Case "3", "4", "7"
                                sPrintVrednost = "D"
                            Case Else
                                sPrintVrednost = "N"
                        End Select

                        ' An uncontrolled row with a null VremeKontrole gets the placeholder date
                        ' 01.01.1900, formatted as "01.01.1900 00:00:00" rather than left empty.
                        sVremeKontrole = Format(CDate(zrNz(rs.Fields("VremeKontrole").Value, "01.01.1900")), "dd.MM.yyyy HH:mm:ss")


                        ' The second argument is True only when Izmeren is "4", the same code the
                        ' value formatter treats as measured.
                        sRefVrednosti = FormatirajRefVrednostiBHMRezultata("" & .Fields("HemPar").Value, IIf("" & .Fields("Izmeren").Value = "4", True, False), _
                                                                                         zrNz(.Fields("VrednostN").Value, CStr(0)), _
                                                                                         zrNz(.Fields("DonjaVrednostN").Value, CStr(0)), _
                                                                                         zrNz(.Fields("GornjaVrednostN").Value, CStr(0)), _
                                                                                         "" & .Fields("NumFormat").Value, "" & .Fields("PrirodaVrednosti").Value, _
                                                                                         "" & .Fields("StampaRefVrednosti").Value, _
                                                                                         zrLTrim("" & .Fields("NapomenaHP").Value, "*", ";", False), g_ZamenaTackeZarezomPriStampiLabRezultata)

                        ' Each object is followed by a comma. The trailing one is removed after
                        ' the loop.
                        sPomocni = sPomocni & "{"
                        sPomocni = sPomocni & GetJSONStr("lab_tests_results_id", sIID, True, modCode2Code.TextType.AMERICKI)
                        sPomocni = sPomocni & "," & GetJSONStr("laboratory_tests_code", sHemPar, True, modCode2Code.TextType.AMERICKI)
                        sPomocni = sPomocni & "," & GetJSONStr("laboratory_tests_name", sEksSifra, True, modCode2Code.TextType.AMERICKI)
                        sPomocni = sPomocni & "," & GetJSONStr("value", sPodaciVratitiNaParametriOn, True, modCode2Code.TextType.AMERICKI)
                        sPomocni = sPomocni & "," & GetJSONStr("format", sKriticanN, True, modCode2Code.TextType.AMERICKI)
                        sPomocni = sPomocni & "," & GetJSONStr("unit_of_measurement", sJM, True, modCode2Code.TextType.AMERICKI)
                        sPomocni = sPomocni & "," & GetJSONStr("critical_value", sPrintVrednost, True, modCode2Code.TextType.AMERICKI)
                        sPomocni = sPomocni & "," & GetJSONStr("time_completed", sVremeKontrole, True, modCode2Code.TextType.AMERICKI)
                        sPomocni = sPomocni & "," & GetJSONStr("reference", sRefVrednosti, True, modCode2Code.TextType.AMERICKI)
                        sPomocni = sPomocni & "},"

                        ' Records the IID only after its object is written, so the duplicate check
                        ' above sees it on later rows.
                        s = s & "," & .Fields("IID").Value
                    End If
                    .MoveNext()
                Loop
            End If
        End With

        ' The result is comma-separated objects without enclosing brackets. It is an empty string
        ' when no rows match.
        sPomocni = zrRTrim(sPomocni, ",", ";", False)

        rs.Close()
        rs = Nothing

        DodajParametarsku = sPomocni

    End Function

    ''' <summary>
    ''' Builds the body of a SQL IN list from a comma-separated string. Integer items stay bare and
    ''' everything else is quoted: "12, -3, a'b" becomes "12,-3,'a''b'". An empty input yields the
    ''' single item ''.
    ''' </summary>
    Friend Function SpisakIID(ByVal sLista As String) As String
        Dim sDelovi() As String = Split(sLista, ",")
        Dim i As Integer
        Dim lBroj As Long
        For i = 0 To UBound(sDelovi)
            sDelovi(i) = Trim(sDelovi(i))
            ' Items are trimmed first because the parse allows only a leading sign, not
            ' surrounding spaces. Doubling apostrophes keeps quoted text from ending the SQL
            ' literal early.
            If Not Long.TryParse(sDelovi(i), System.Globalization.NumberStyles.AllowLeadingSign, System.Globalization.CultureInfo.InvariantCulture, lBroj) Then
                sDelovi(i) = "'" & Replace(sDelovi(i), "'", "''") & "'"
            End If
        Next
        Return Join(sDelovi, ",")
    End Function

    ''' <summary>
    ''' Returns the prefix, signature and suffix of the given user, joined by CRLF where the prefix
    ''' and suffix are non-empty. Returns an empty string if the user is not found or the name is
    ''' empty.
    ''' </summary>
    Public Function IzgradiPotpis(ByVal sKorisnik As String) As String

        'Arguments:     CRec.Izmena [Char(1)]: Da li se iz Masterice menja CRec [nije u upotrebi]
        '   Kor.Potpis [Memo]: Potpis korisnika, orginalno
        '   Kor.Prefiks [Char(4)]: Prefiks potpisa
        '   Kor.Sufiks [Char(4)]: Sufiks potpisa
        '   Kor.Widget, Kor.Task [Integer, Char(2000)]: Elementi radnog prostora korisnika
        'Purpose:       Gradi potpis [promenljivu Kor.IME]
        'Returns:       Kor.IME [String] - ceo potpis
        'Calls:         funkcije: IIf
        '   promenljive modula: Kor.
        'Date Created:  28.Apr.04     Last Revision: nikad

        Dim res As String
        Dim sPomKorisnik, sPomBOF As String

        res = ""
        ' g_rsKorisnik is shared, so its filter and position are saved and put back before
        ' returning.
        sPomKorisnik = g_rsKorisnik.Filter
        sPomBOF = g_rsKorisnik.AbsolutePosition
        ' The Korisnik<>'' clause keeps an empty argument from matching users with a blank name.
        g_rsKorisnik.Filter = "Korisnik='" & Replace(sKorisnik, "'", "''") & "' AND Korisnik<>''"
        With g_rsKorisnik
            If Not (.BOF Or .EOF) Then
                res = IIf("" & .Fields("Prefiks").Value <> "", "" & .Fields("Prefiks").Value & vbCrLf, "") & .Fields("Potpis").Value _
                & IIf("" & .Fields("Sufiks").Value <> "", vbCrLf & .Fields("Sufiks").Value, "")
            End If
        End With
        IzgradiPotpis = res
        ' The filter is restored before the position, because changing the filter moves the
        ' cursor. Errors are ignored, so a position that no longer exists under the old filter
        ' does not stop the function.
        On Error Resume Next
        g_rsKorisnik.Filter = sPomKorisnik
        g_rsKorisnik.AbsolutePosition = sPomBOF
        On Error GoTo 0

    End Function

    ''' <summary>
    ''' Keeps only the characters of sFrom that occur in sValidChars. With a text compare, case is
    ''' ignored, so a valid "a" also keeps "A". An empty sValidChars removes every character.
    ''' </summary>
    Public Function RemoveInvalidChars(ByVal sFrom As String, ByVal sValidChars As String, _
                                           ByVal lCompare As CompareMethod) As String

        'Function:      RemoveInvalidChars
        'Purpose:       Removes from string any characters that are not existing in sValidChars string.
        'Arguments:     sFrom This string must pass filter condition - only characters from sValidChars remains after removing.
        '               sValidChars String with valid characters that passed filter from sFrom string.
        '               lCompare Compare method used.
        'Returns:       Cleaned string
        'Revisions:     17.09.2003 Documented, fixed negative return value if null string passed.

        Dim lValidLen As Integer
        Dim lGetCounter As Integer
        Dim chValidItem As String
        Dim lSourceLen As Integer
        Dim lCopyCounter As Integer
        Dim chSourceItem As String
        Dim sSourceCopy As String
        Dim sStringRemoveChars As String

        'Local variable initializations
        RemoveInvalidChars = sFrom

        ' An empty input is returned unchanged.
        If Len(sFrom) = 0 Then
            Exit Function
        End If

        RemoveInvalidChars = sFrom

        sSourceCopy = sFrom

        sStringRemoveChars = sSourceCopy

        lValidLen = Len(sValidChars)

        ' First pass: stripping every valid character from a copy leaves exactly the invalid
        ' characters. For "a1b2" with valid "ab", the leftover is "12". The loop ends early once
        ' nothing is left.
        For lGetCounter = 1 To lValidLen
            chValidItem = Mid$(sValidChars, lGetCounter, 1)
            sStringRemoveChars = Replace$(sStringRemoveChars, chValidItem, "", 1, -1, lCompare)

            If Len(sStringRemoveChars) = 0 Then
                Exit For
            End If

        Next lGetCounter

        ' Nothing invalid was found, so the original string is returned unchanged.
        If Len(sStringRemoveChars) = 0 Then
            Exit Function
        End If

        lSourceLen = Len(sStringRemoveChars)

        ' Second pass: each leftover character is removed from the source, turning "a1b2" into
        ' "ab". Repeated leftovers only cause redundant replaces.
        For lCopyCounter = 1 To lSourceLen

            chSourceItem = Mid$(sStringRemoveChars, lCopyCounter, 1)

            sSourceCopy = Replace$(sSourceCopy, chSourceItem, "", 1, -1, lCompare)

        Next lCopyCounter

        RemoveInvalidChars = sSourceCopy

    End Function

    ''' <summary>
    ''' Returns the printable text of one result. An unmeasured result prints its note, an empty
    ''' string (when ObavezanUnos is "N") or the not-measured text. A measured but unverified result
    ''' does the same with the unverified text. A verified result gets its value, optionally
    ''' prefixed by the sign, then followed by the note.
    ''' </summary>
    Function FormatirajVrednostBHMRezultata(ByVal sHemPar As String, ByVal sIzmeren As String, _
                                            ByVal sKontrolisan As String, ByVal sNumFormat As String, ByVal sPrirodaVrednosti As String, _
                                            ByVal sZnak As String, ByVal dVrednostN As Double, _
                                            ByVal sVrednostT As String, ByVal sNapomena As String, _
                                            ByVal sPrintVrednost As String, ByVal sStilStampeNule As String, ByVal sObavezanUnos As String, _
                                            ByVal sLang As String, ByVal sZTZ As String) As String


        Dim sPomPV As String
        Dim sPomFormat As String
        Dim sPomTK As String
        Dim sPomNulu As String
        Dim sPomZTZ As String
        Dim sPomOdsecanje As String
        Dim sTekstZaNeizmerenParametar As String = g_TekstZaNeizmerenParametar
        Dim sTekstZaNeverifikovanParametar As String = g_TekstZaNeverifikovanParametar

        ' When a language applies, both fallback texts are replaced by LangRec lookups. An
        ' explicit sLang takes priority over g_DefLang.
        If sLang <> "" Or g_DefLang <> "" Then
            If sLang = "" Then sLang = g_DefLang
            sTekstZaNeizmerenParametar = "" & zrGetFieldValue("LangRec", "LangRec", "Lang='" & Replace(sLang, "'", "''") & "' AND Rec='TekstZaNeizmerenParametar' AND Namena='OpstiParametar'", conn, SQLServer, "")
            sTekstZaNeverifikovanParametar = "" & zrGetFieldValue("LangRec", "LangRec", "Lang='" & Replace(sLang, "'", "''") & "' AND Rec='TekstZaNeverifikovanParametar' AND Namena='OpstiParametar'", conn, SQLServer, "")
        End If

        If sStilStampeNule = "" Then
            sPomNulu = g_StilStampeNule
        Else
            sPomNulu = sStilStampeNule
        End If

        If sZTZ = "" Then
            sPomZTZ = g_ZamenaTackeZarezomPriStampiLabRezultata
        Else
            sPomZTZ = sZTZ
        End If

        ' A global not-measured text of "VREDNOST" makes every result count as measured, whatever
        ' sIzmeren holds.
        If sIzmeren = "4" Or g_TekstZaNeizmerenParametar = "VREDNOST" Then
            ' Kontrolisan codes 4 and 2 count as verified. A global unverified text of "VREDNOST"
            ' makes every measured result count as verified.
            If sKontrolisan = "4" Or sKontrolisan = "2" Or g_TekstZaNeverifikovanParametar = "VREDNOST" Then

                sPomPV = sPrintVrednost
                sPomTK = sNapomena

                ' A non-empty PrintVrednost is printed exactly as stored, with no number
                ' formatting and no sign prefix, though the note is still appended.
                If sPomPV = "" Then
                    sPomFormat = sNumFormat
                    If sPomFormat = "" Then
                        sPomFormat = g_FormatIspisivanjaLabRezultata
                    End If
                    sPomOdsecanje = g_OdsecanjeTrailingNulaPriStampiLabRezultata

                    Select Case True
                        ' A nonzero number with no text is always formatted as a number. When both
                        ' a number and text are present, the value nature picks between them: "N"
                        ' prints the number, anything else prints the text.
                        Case dVrednostN <> 0 And sVrednostT = ""
                            'logika koju sam definisao po pitanju prirode vrednosti i njenog popunjavanja, vrednosti su int. ili fix dec.(num)
                            sPomFormat = OdrediNumFormatHemPar(sHemPar, dVrednostN, sPomFormat)
                            sPomPV = HemFormat(dVrednostN, sPomFormat, sPomZTZ, sPomOdsecanje)

                        Case dVrednostN = 0 And sVrednostT <> ""
                            sPomPV = sVrednostT
                            If sLang <> "" Or g_DefLang <> "" Then
                            End If

                        Case dVrednostN <> 0 And sVrednostT <> ""
                            If sPrirodaVrednosti = "N" Then
                                'logika koju sam definisao po pitanju prirode vrednosti i njenog popunjavanja
                                sPomFormat = OdrediNumFormatHemPar(sHemPar, dVrednostN, sPomFormat)
                                sPomPV = HemFormat(dVrednostN, sPomFormat, sPomZTZ, sPomOdsecanje)
                            Else
                                sPomPV = sVrednostT
                                If sLang <> "" Or g_DefLang <> "" Then
                                End If

                            End If


                        ' With neither value present, text results print nothing. Numeric results
                        ' depend on the zero style, and any other value nature leaves the result
                        ' empty.
                        Case dVrednostN = 0 And sVrednostT = ""
                            Select Case UCase(sPrirodaVrednosti)
                                Case "T"
                                    sPomPV = ""
                                Case "N"
                                    ' Style "1" prints the note in place of the zero and clears
                                    ' sPomTK so the note is not appended a second time. Style "2"
                                    ' prints a formatted zero. Other styles print nothing.
                                    Select Case sPomNulu
                                        Case "1"
                                            If sNapomena <> "" Then
                                                sPomPV = sNapomena
                                            Else
                                                sPomPV = ""
                                            End If
                                            sPomTK = ""
                                        Case "2"
                                            'logika koju sam definisao po pitanju prirode vrednosti i njenog popunjavanja
                                            sPomFormat = OdrediNumFormatHemPar(sHemPar, dVrednostN, sPomFormat)
                                            sPomPV = HemFormat(dVrednostN, sPomFormat, sPomZTZ, sPomOdsecanje)
                                    End Select
                            End Select
                    End Select
                    ' The sign is added only to a non-empty value, so "<" and a formatted 5.5 give
                    ' "< " followed by the number.
                    If sZnak <> "" And sPomPV <> "" Then
                        sPomPV = sZnak & " " & sPomPV
                    End If
                End If

                ' The note follows the value after two spaces. When the value is empty, the final
                ' Trim removes the leading spaces.
                If sPomTK <> "" Then
                    sPomPV = sPomPV & "  " & sPomTK
                End If
            Else
                ' Measured but unverified: the note wins, then an optional entry prints empty,
                ' else the localized unverified text.
                If sNapomena <> "" Then
                    sPomPV = sNapomena
                Else
                    If sObavezanUnos = "N" Then
                        sPomPV = ""
                    Else
                        sPomPV = sTekstZaNeverifikovanParametar
                    End If
                End If
            End If
        Else
            ' Not measured: the same order, ending with the not-measured text.
            If sNapomena <> "" Then
                sPomPV = sNapomena
            Else
                If sObavezanUnos = "N" Then
                    sPomPV = ""
                Else
                    sPomPV = sTekstZaNeizmerenParametar
                End If
            End If
        End If
        ' Trim also turns a value left unassigned by the branches above into an empty string.
        sPomPV = Trim(sPomPV)

        FormatirajVrednostBHMRezultata = sPomPV

    End Function

End Module
