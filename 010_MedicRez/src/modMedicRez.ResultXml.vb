Partial Module modMedicRez

    ' The result of one referral as XML: its remark, finish flag, validator, order id and one result per
    ' listed parameter. "" when no listed analysis is verified.
    Public Function NapraviResultXML(ByVal lIIDPosete As Long, ByVal sIIDPA As String, ByVal sIIDPAHP As String, ByVal sZUEksTag As String, ByVal sRBrUputa As String) As String
        Dim str As String
        Dim rs As ADODB.Recordset, rs1 As ADODB.Recordset, rs2 As ADODB.Recordset
        Dim s As String = ""
        Dim bImaKandidataPosetaAnaliza As Boolean = False

        ' Counts the visit's analyses that are listed in sIIDPA, not marked 'D' in Brisan, and
        ' have Kontrolisana '4' or '6'; a non-empty sRBrUputa also limits them to that referral's
        ' RBr. sIIDPA goes into IN(...) exactly as given, so it must be a non-empty
        ' comma-separated list of ids. In sRBrUputa, apostrophes are doubled.
        str = "SELECT COUNT(*) AS BrojKandidata FROM PosetaAnaliza WHERE PosetaAnaliza.IIDPosete=" & lIIDPosete & IIf(sRBrUputa <> "", " AND PosetaAnaliza.RBr='" & Replace(sRBrUputa, "'", "''") & "'", "") & " AND (PosetaAnaliza.Kontrolisana='4' OR PosetaAnaliza.Kontrolisana='6') AND PosetaAnaliza.Brisan<>'D' AND PosetaAnaliza.IID IN(" & sIIDPA & ")"
        rs = zrGetRs(conn, str, ADODB.CursorLocationEnum.adUseClient, 1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockReadOnly, False)
        If rs.BOF = False And rs.EOF = False Then
            If CDbl(zrNz(rs.Fields("BrojKandidata").Value, 0)) > 0 Then
                bImaKandidataPosetaAnaliza = True
            End If
        End If
        rs.Close()

        ' The XML is built only when at least one listed analysis passed the check above;
        ' otherwise s stays "" and that is the return value.
        If bImaKandidataPosetaAnaliza = True Then
            ' Runs before the visit row is read on the next line, so anything it writes to the
            ' visit is already there when vPoseta is queried.
            modTorneVo.SrediKontrolisaoPosetu(conn, lIIDPosete)
            ' The LEFT JOIN on KontrolisaoBHM keeps the visit row even when no Korisnik matches;
            ' Prefiks, Potpis and Sufiks are then Null, and zrNz turns them into "" below.
            rs = zrGetRs(conn, "SELECT vPoseta.*,Korisnik.Prefiks, Korisnik.Potpis, Korisnik.Sufiks FROM vPoseta LEFT JOIN Korisnik ON vPoseta.KontrolisaoBHM=Korisnik.Korisnik WHERE vPoseta.IID=" & lIIDPosete, ADODB.CursorLocationEnum.adUseClient, 1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockReadOnly, False)
            ' Keeps only referral rows whose RBr belongs to one of the listed analyses. Only the
            ' current (first) row is read later, for orderId, so at least one matching row is
            ' expected.
            rs2 = zrGetRs(conn, "SELECT * FROM vPosetaUput WHERE IIDPosete=" & lIIDPosete & IIf(sRBrUputa <> "", " AND vPosetaUput.RBr='" & Replace(sRBrUputa, "'", "''") & "'", "") & " AND RBr IN(SELECT RBr FROM PosetaAnaliza WHERE PosetaAnaliza.IID IN(" & sIIDPA & "))", ADODB.CursorLocationEnum.adUseClient, 1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockReadOnly, False)

            Dim sHPNapomene As String = ""
            ' Group remarks are collected only when parameter ids are given; groups with an empty
            ' Napomena are excluded by the query itself.
            If sIIDPAHP <> "" Then
                str = "SELECT GrupaHemPar.Naziv AS NazivGrupeHemPar, PosetaGrupa.Napomena AS NapomenaGrupeHemPar FROM ((PosetaAnaliza INNER JOIN (HemPar INNER JOIN PosetaAnalizaHemPar ON HemPar.HemPar = PosetaAnalizaHemPar.HemPar) ON PosetaAnaliza.IID = PosetaAnalizaHemPar.IIDPoseteAnalize) INNER JOIN PosetaGrupa ON PosetaAnaliza.IIDPosete = PosetaGrupa.IIDPosete) INNER JOIN GrupaHemPar ON (GrupaHemPar.GrupaHemPar = PosetaGrupa.Grupa) AND (HemPar.GrupaHemPar = GrupaHemPar.GrupaHemPar) WHERE PosetaAnaliza.IIDPosete=" & lIIDPosete & " AND PosetaAnaliza.IIDPosete<>0 AND PosetaAnalizaHemPar.IID IN(" & sIIDPAHP & ") AND PosetaAnalizaHemPar.IID<>0 AND HemPar.HemPar<>'' AND GrupaHemPar.GrupaHemPar<>'' AND PosetaGrupa.Napomena<>'' GROUP BY GrupaHemPar.GrupaHemPar, GrupaHemPar.Naziv, PosetaGrupa.Napomena"
                rs1 = zrGetRs(conn, str, ADODB.CursorLocationEnum.adUseClient, 10, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic, False)
                If rs1.BOF = False And rs1.EOF = False Then
                    Do While rs1.EOF = False
                        ' Each group adds a " vbCrLf " separator followed by "GroupName: remark".
                        ' For two groups this gives two lines, which zrTrim then cleans with the
                        ' separator set used throughout this function.
                        sHPNapomene = sHPNapomene & " " & vbCrLf & " " & rs1.Fields("NazivGrupeHemPar").Value & ": " & rs1.Fields("NapomenaGrupeHemPar").Value
                        rs1.MoveNext()
                    Loop
                    sHPNapomene = zrTrim(sHPNapomene, " " & vbCrLf & " ; ;" & vbCrLf, ";", False)
                End If
                rs1.Close()
            End If

            ' Prefixing "" turns a Null field into an empty string, so the <> "" checks below work
            ' on Null too.
            Dim sNapomenaUzoraka As String = "" & rs.Fields("NapomenaUzoraka").Value
            Dim sKomentarRezultata As String = "" & rs.Fields("KomentarRezultata").Value
            Dim sStr As String = ""
            ' The remark is assembled in a fixed order: the result comment, then the sample note,
            ' then the group remarks. Each piece is appended after vbCrLf, and the running text
            ' goes through zrTrim after every append.
            If sKomentarRezultata <> "" Then
                sStr = zrTrim(sStr & vbCrLf & "Napomena rezultata: " & sKomentarRezultata, " " & vbCrLf & " ; ;" & vbCrLf, ";", False)
            End If
            If sNapomenaUzoraka <> "" Then
                sStr = zrTrim(sStr & vbCrLf & "Napomena uzoraka: " & sNapomenaUzoraka, " " & vbCrLf & " ; ;" & vbCrLf, ";", False)
            End If
            If sHPNapomene <> "" Then
                sStr = zrTrim(sStr & vbCrLf & sHPNapomene, " " & vbCrLf & " ; ;" & vbCrLf, ";", False)
            End If

            ' orderId is the number of this referral (vPosetaUput).
            Dim x As New XElement("labResult", _
                New XElement("remark", sStr), _
                New XElement("finish", IIf(rs.Fields("BHMKontrolisane").Value = "4", "Y", "N")), _
                New XElement("validatedBy", Trim(zrNz(rs.Fields("Prefiks").Value, "") & " " & zrNz(rs.Fields("Potpis").Value, "") & " " & zrNz(rs.Fields("Sufiks").Value, ""))), _
                New XElement("orderId", Val(zrNz(rs2.Fields("BrojUputa").Value, ""))), _
                DodajParametarskuXML(sIIDPA, sIIDPAHP))
            ' XElement.ToString does not emit an XML declaration, so a utf-8 declaration is
            ' prepended by hand on its own line.
            s = "<?xml version=""1.0"" encoding=""utf-8""?>" & vbCrLf & x.ToString()

            rs.Close()
            rs2.Close()
        End If

        ' The value is "" when no candidate analysis exists, otherwise the full XML document text.
        NapraviResultXML = s
    End Function

    ' One <result> per parameter row of the listed analyses and parameters.
    Private Function DodajParametarskuXML(ByVal sIIDPoseteAnalize As String, ByVal sIIDPAHP As String) As XElement
        Dim rs As ADODB.Recordset
        Dim sSQL As String
        Dim sPomStr As String
        Dim sFormat As String
        Dim sKriticanN As String
        Dim sPrintVrednost As String
        Dim s As String = ""
        Dim xResults As New XElement("results")

        ' Selects one row per parameter result together with its external code (HemPar.EksSifra).
        ' The INNER JOIN drops any result whose HemPar has no HemPar row. Both id lists pass
        ' through SpisakIID before they go into IN(...).
        sSQL = "Select vPosetaAnalizaHemPar.IID, vPosetaAnalizaHemPar.NexTExIID, vPosetaAnalizaHemPar.HemPar,HemPar.EksSifra,vPosetaAnalizaHemPar.SNexT,vPosetaAnalizaHemPar.NazivHemPar"
        sSQL = sSQL & ", vPosetaAnalizaHemPar.VrednostT, vPosetaAnalizaHemPar.NumFormat, vPosetaAnalizaHemPar.PrintVrednost, vPosetaAnalizaHemPar.PrirodaVrednosti, vPosetaAnalizaHemPar.StampaRefVrednosti, vPosetaAnalizaHemPar.NapomenaHP, vPosetaAnalizaHemPar.StilStampeNule, vPosetaAnalizaHemPar.ObavezanUnos, "
        sSQL = sSQL & "vPosetaAnalizaHemPar.Znak, vPosetaAnalizaHemPar.VrednostN, vPosetaAnalizaHemPar.JM, "
        sSQL = sSQL & "vPosetaAnalizaHemPar.DonjaVrednostN, vPosetaAnalizaHemPar.GornjaVrednostN, vPosetaAnalizaHemPar.Kontrolisao, Korisnik.JMBG AS JMBGKontrolisao, vPosetaAnalizaHemPar.VremeKontrole, "
        sSQL = sSQL & "vPosetaAnalizaHemPar.UGranicama, vPosetaAnalizaHemPar.Izmeren, vPosetaAnalizaHemPar.Kontrolisan, vPosetaAnalizaHemPar.Napomena "
        sSQL = sSQL & "FROM (vPosetaAnalizaHemPar INNER JOIN HemPar ON vPosetaAnalizaHemPar.HemPar=HemPar.HemPar) LEFT JOIN Korisnik ON vPosetaAnalizaHemPar.Kontrolisao=Korisnik.Korisnik "
        sSQL = sSQL & "WHERE vPosetaAnalizaHemPar.IIDPoseteAnalize IN(" & SpisakIID(sIIDPoseteAnalize) & ") And vPosetaAnalizaHemPar.IID IN(" & SpisakIID(sIIDPAHP) & ")"

        rs = zrGetRs(conn, sSQL, ADODB.CursorLocationEnum.adUseClient, 10, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic, False)

        With rs
            ' The client-side cursor makes RecordCount available before the loop, so an empty
            ' result simply yields an empty <results> element.
            If .RecordCount > 0 Then
                Do While Not .EOF
                    ' s collects the IIDs already written as ",id,id". Wrapping both sides in
                    ' commas keeps id 12 from matching inside 123. For example, with s = ",5,12",
                    ' the search for ",12," in ",,5,12," finds it and the row is skipped. Only the
                    ' first row for an IID is written.
                    If InStr(1, "," & s & ",", "," & .Fields("IID").Value & ",") = 0 Then
                        ' SNexT holds keyed data; zrDesc extracts the external code and name from
                        ' it for the two elements below.
                        sPomStr = "" & .Fields("SNexT").Value
                        sKriticanN = ""
                        ' The row's own NumFormat is used when present; otherwise the global lab
                        ' result format applies.
                        sFormat = "" & .Fields("NumFormat").Value
                        If sFormat = "" Then
                            sFormat = g_FormatIspisivanjaLabRezultata
                        End If
                        If .Fields("PrirodaVrednosti").Value = "N" Then
                            ' Only numeric parameters get a printf-style format. Its precision is
                            ' the length of the segment msSegment returns for the format split at
                            ' ".", so a two-character segment gives "%.2F". Text parameters get an
                            ' empty <format>.
                            sKriticanN = "%." & Len(msSegment(sFormat, ".", "", False, 0)) & "F"
                        End If
                        ' critical_value is "D" only for UGranicama values 3, 4 and 7; every other
                        ' value, including Null, gives "N".
                        Select Case .Fields("UGranicama").Value
                            Case "3", "4", "7"
                                sPrintVrednost = "D"
                            Case Else
                                sPrintVrednost = "N"
                        End Select

                        ' The value is formatted with an empty language, so
                        ' FormatirajVrednostBHMRezultata falls back to g_DefLang. time_completed
                        ' uses 01.01.1900 when VremeKontrole is Null. The reference is built as
                        ' measured only when Izmeren is "4", and NapomenaHP is first passed
                        ' through zrLTrim with "*".
                        xResults.Add(New XElement("result", _
                            New XElement("lab_tests_results_id", "" & .Fields("EksSifra").Value), _
                            New XElement("laboratory_tests_code", modTorneVo.zrDesc(sPomStr, "EksHemParCode", "", False)), _
                            New XElement("laboratory_tests_name", modTorneVo.zrDesc(sPomStr, "EksHemParNaziv", "", False)), _
                            New XElement("value", FormatirajVrednostBHMRezultata("" & .Fields("HemPar").Value, "" & .Fields("Izmeren").Value, _
                                "" & .Fields("Kontrolisan").Value, "" & .Fields("NumFormat").Value, _
                                "" & .Fields("PrirodaVrednosti").Value, "" & .Fields("Znak").Value, _
                                zrNz(.Fields("VrednostN").Value, CStr(0)), _
                                "" & .Fields("VrednostT").Value, "" & .Fields("Napomena").Value, _
                                "" & .Fields("PrintVrednost").Value, "" & .Fields("StilStampeNule").Value, _
                                "" & .Fields("ObavezanUnos").Value, "", g_ZamenaTackeZarezomPriStampiLabRezultata)), _
                            New XElement("format", sKriticanN), _
                            New XElement("unit_of_measurement", "" & .Fields("JM").Value), _
                            New XElement("critical_value", sPrintVrednost), _
                            New XElement("time_completed", Format(CDate(zrNz(.Fields("VremeKontrole").Value, "01.01.1900")), "dd.MM.yyyy HH:mm:ss")), _
                            New XElement("reference", FormatirajRefVrednostiBHMRezultata("" & .Fields("HemPar").Value, IIf("" & .Fields("Izmeren").Value = "4", True, False), _
                                zrNz(.Fields("VrednostN").Value, CStr(0)), _
                                zrNz(.Fields("DonjaVrednostN").Value, CStr(0)), _
                                zrNz(.Fields("GornjaVrednostN").Value, CStr(0)), _
                                "" & .Fields("NumFormat").Value, "" & .Fields("PrirodaVrednosti").Value, _
                                "" & .Fields("StampaRefVrednosti").Value, _
                                zrLTrim("" & .Fields("NapomenaHP").Value, "*", ";", False), g_ZamenaTackeZarezomPriStampiLabRezultata))))

                        ' The IID is recorded only after its <result> has been added, so the
                        ' duplicate check above sees it from the next row on.
                        s = s & "," & .Fields("IID").Value
                    End If
                    .MoveNext()
                Loop
            End If
        End With
        rs = Nothing

        DodajParametarskuXML = xResults
    End Function

    ' Result and reference value formatting, by this module's settings (GeneralSekcijaParametara, read on
    ' every tick).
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
        ' These defaults apply only when neither sLang nor g_DefLang is set.
        Dim sTekstZaNeizmerenParametar As String = g_TekstZaNeizmerenParametar
        Dim sTekstZaNeverifikovanParametar As String = g_TekstZaNeverifikovanParametar

        ' With a language, both texts come from LangRec for that language. If no such record
        ' exists, zrGetFieldValue returns its "" default, so an unmeasured or unverified mandatory
        ' parameter then prints empty.
        If sLang <> "" Or g_DefLang <> "" Then
            If sLang = "" Then sLang = g_DefLang
            sTekstZaNeizmerenParametar = "" & zrGetFieldValue("LangRec", "LangRec", "Lang='" & Replace(sLang, "'", "''") & "' AND Rec='TekstZaNeizmerenParametar' AND Namena='OpstiParametar'", conn, SQLServer, "")
            sTekstZaNeverifikovanParametar = "" & zrGetFieldValue("LangRec", "LangRec", "Lang='" & Replace(sLang, "'", "''") & "' AND Rec='TekstZaNeverifikovanParametar' AND Namena='OpstiParametar'", conn, SQLServer, "")
        End If

        ' The per-parameter zero style and the dot/comma setting override the globals only when
        ' they are non-empty.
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

        ' The global setting "VREDNOST" (checked on the global text, not the localized one) makes
        ' unmeasured and unverified parameters print their value as if measured and verified.
        If sIzmeren = "4" Or g_TekstZaNeizmerenParametar = "VREDNOST" Then
            ' Kontrolisan "4" or "2" counts as verified. Any other state prints the note, nothing,
            ' or the unverified text, as the Else branch below shows.
            If sKontrolisan = "4" Or sKontrolisan = "2" Or g_TekstZaNeverifikovanParametar = "VREDNOST" Then
                ' A stored PrintVrednost wins outright; the value is computed only when it is
                ' empty. The note in sPomTK is appended afterwards either way.
                sPomPV = sPrintVrednost
                sPomTK = sNapomena
                If sPomPV = "" Then
                    sPomFormat = sNumFormat
                    If sPomFormat = "" Then
                        sPomFormat = g_FormatIspisivanjaLabRezultata
                    End If
                    sPomOdsecanje = g_OdsecanjeTrailingNulaPriStampiLabRezultata
                    ' Select Case True takes the first case that holds. A non-zero number with no
                    ' text is formatted, and zero with text prints the text. When both are
                    ' present, numeric parameters ("N") print the number and all others print the
                    ' text.
                    Select Case True
                        Case dVrednostN <> 0 And sVrednostT = ""
                            sPomFormat = OdrediNumFormatHemPar(sHemPar, dVrednostN, sPomFormat)
                            sPomPV = modTorneVo.HemFormat(dVrednostN, sPomFormat, sPomZTZ, sPomOdsecanje)
                        Case dVrednostN = 0 And sVrednostT <> ""
                            sPomPV = sVrednostT
                        Case dVrednostN <> 0 And sVrednostT <> ""
                            If sPrirodaVrednosti = "N" Then
                                sPomFormat = OdrediNumFormatHemPar(sHemPar, dVrednostN, sPomFormat)
                                sPomPV = modTorneVo.HemFormat(dVrednostN, sPomFormat, sPomZTZ, sPomOdsecanje)
                            Else
                                sPomPV = sVrednostT
                            End If
                        ' With neither a number nor text, text parameters print nothing. Numeric
                        ' ones follow the zero style: "1" prints the note in place of the value
                        ' and clears sPomTK so the note is not appended twice; "2" prints a
                        ' formatted 0. Any other style or nature leaves the value empty.
                        Case dVrednostN = 0 And sVrednostT = ""
                            Select Case UCase(sPrirodaVrednosti)
                                Case "T"
                                    sPomPV = ""
                                Case "N"
                                    Select Case sPomNulu
                                        Case "1"
                                            If sNapomena <> "" Then
                                                sPomPV = sNapomena
                                            Else
                                                sPomPV = ""
                                            End If
                                            sPomTK = ""
                                        Case "2"
                                            sPomFormat = OdrediNumFormatHemPar(sHemPar, dVrednostN, sPomFormat)
                                            sPomPV = modTorneVo.HemFormat(dVrednostN, sPomFormat, sPomZTZ, sPomOdsecanje)
                                    End Select
                            End Select
                    End Select
                    ' The sign is added only to a non-empty value, with a space; for example Znak
                    ' "<" and "0.5" give "< 0.5".
                    If sZnak <> "" And sPomPV <> "" Then
                        sPomPV = sZnak & " " & sPomPV
                    End If
                End If

                ' The note follows the value after two spaces: "12.5" with the note "lipemic"
                ' becomes "12.5  lipemic".
                If sPomTK <> "" Then
                    sPomPV = sPomPV & "  " & sPomTK
                End If
            Else
                ' An unverified parameter prints its note if it has one. Otherwise it prints
                ' nothing when ObavezanUnos is "N", and the unverified text in every other case.
                If sNapomena <> "" Then
                    sPomPV = sNapomena
                ElseIf sObavezanUnos = "N" Then
                    sPomPV = ""
                Else
                    sPomPV = sTekstZaNeverifikovanParametar
                End If
            End If
        Else
            ' An unmeasured parameter follows the same rule: its note, else nothing when entry is
            ' not mandatory, else the unmeasured text.
            If sNapomena <> "" Then
                sPomPV = sNapomena
            ElseIf sObavezanUnos = "N" Then
                sPomPV = ""
            Else
                sPomPV = sTekstZaNeizmerenParametar
            End If
        End If

        ' Trim also turns a value that was never assigned into "".
        FormatirajVrednostBHMRezultata = Trim(sPomPV)
    End Function

    Public Function FormatirajRefVrednostiBHMRezultata(ByVal sHemPar As String, ByVal bIzmeren As Boolean, _
            ByVal dVrednostN As Double, ByVal dDonjaVrednostN As Double, ByVal dGornjaVrednostN As Double, ByVal sNumFormat As String, _
            ByVal sPrirodaVrednosti As String, ByVal sStampaRefVrednosti As String, ByVal sNapomenaHP As String, ByVal sZTZ As String) As String
        Dim sRet As String = ""
        Dim sRefVrFormatted As String = ""

        If sNumFormat = "" Then sNumFormat = g_FormatIspisivanjaLabRezultata

        ' "0.00" is kept only when the parameter is unmeasured and both limits are zero.
        Dim sNumFormatHP As String = "0.00"
        ' A measured parameter takes its format range from its own value, and an unmeasured one
        ' from the middle of its limits; for example 3.5 and 5.5 look up the range for 4.5.
        If bIzmeren Then
            sNumFormatHP = OdrediNumFormatHemPar(sHemPar, dVrednostN, sNumFormat)
        ElseIf (dDonjaVrednostN <> 0) Or (dGornjaVrednostN <> 0) Then
            sNumFormatHP = OdrediNumFormatHemPar(sHemPar, (dGornjaVrednostN + dDonjaVrednostN) / 2, sNumFormat)
        End If

        Dim sZameniTackaZarez As String = sZTZ
        If sZTZ = "" Then sZameniTackaZarez = g_ZamenaTackeZarezomPriStampiLabRezultata
        Dim sOdseciViskaNule As String = g_OdsecanjeTrailingNulaPriStampiLabRezultata

        Dim sDonjaVrednostFormat As String = ""
        Dim sGornjaVrednostFormat As String = ""
        ' A zero limit prints by g_RefVrednostiStilStampeNule: "1" gives a literal "0", "2" gives
        ' a formatted zero, and any other value leaves it empty.
        If dDonjaVrednostN <> 0 Then
            sDonjaVrednostFormat = modTorneVo.HemFormat(dDonjaVrednostN, sNumFormatHP, sZameniTackaZarez, sOdseciViskaNule)
        Else
            Select Case g_RefVrednostiStilStampeNule
                Case "1"
                    sDonjaVrednostFormat = "0"
                Case "2"
                    sDonjaVrednostFormat = modTorneVo.HemFormat(dDonjaVrednostN, sNumFormatHP, sZameniTackaZarez, sOdseciViskaNule)
            End Select
        End If
        If dGornjaVrednostN <> 0 Then
            sGornjaVrednostFormat = modTorneVo.HemFormat(dGornjaVrednostN, sNumFormatHP, sZameniTackaZarez, sOdseciViskaNule)
        Else
            Select Case g_RefVrednostiStilStampeNule
                Case "1"
                    sGornjaVrednostFormat = "0"
                Case "2"
                    sGornjaVrednostFormat = modTorneVo.HemFormat(dGornjaVrednostN, sNumFormatHP, sZameniTackaZarez, sOdseciViskaNule)
            End Select
        End If
        ' A range is printed only when at least one limit is non-zero. Style "1" uses strict signs
        ' for one-sided ranges and "3" uses inclusive ones; with low 0 and high 5 these give "<5"
        ' and "<=5". Style "2" always prints "low - high", so the zero side appears according to
        ' the zero style.
        If (dDonjaVrednostN <> 0) Or (dGornjaVrednostN <> 0) Then
            Select Case g_RefVrednostiStilStampe
                Case "1", "3"
                    If ((dDonjaVrednostN <> 0) And (dGornjaVrednostN <> 0)) Then
                        sRefVrFormatted = sDonjaVrednostFormat & " - " & sGornjaVrednostFormat
                    ElseIf dDonjaVrednostN <> 0 Then
                        sRefVrFormatted = IIf(g_RefVrednostiStilStampe = "1", ">", ">=") & sDonjaVrednostFormat
                    Else
                        sRefVrFormatted = IIf(g_RefVrednostiStilStampe = "1", "<", "<=") & sGornjaVrednostFormat
                    End If
                Case "2"
                    sRefVrFormatted = sDonjaVrednostFormat & " - " & sGornjaVrednostFormat
            End Select
        End If

        ' A leading "$" on the parameter note is removed and puts the note on a new line after the
        ' range instead of two spaces after it.
        Dim bDolar As Boolean = Left(sNapomenaHP, 1) = "$"
        If bDolar Then sNapomenaHP = Mid(sNapomenaHP, 2)
        ' StampaRefVrednosti "1" prints only the range, "2" only the note, and "3" both. Any other
        ' value prints the note when there is no range, both when
        ' g_StampaNapomeneHemParRefVrednost is "D", and otherwise just the range.
        Select Case UCase(sStampaRefVrednosti)
            Case "1"
                sRet = sRefVrFormatted
            Case "2"
                sRet = sNapomenaHP
            Case "3"
                sRet = Trim(sRefVrFormatted & IIf(bDolar, vbCrLf, "  ") & sNapomenaHP)
            Case Else
                If sRefVrFormatted = "" Then
                    sRet = sNapomenaHP
                ElseIf g_StampaNapomeneHemParRefVrednost = "D" Then
                    sRet = Trim(sRefVrFormatted & IIf(bDolar, vbCrLf, "  ") & sNapomenaHP)
                Else
                    sRet = sRefVrFormatted
                End If
        End Select

        FormatirajRefVrednostiBHMRezultata = Trim(sRet)
    End Function

    ''' <summary>
    ''' Returns sNumFormat unless the shared format-range recordset has a row for this parameter
    ''' whose range contains the value.
    ''' </summary>
    Function OdrediNumFormatHemPar(ByVal sHemPar As String, ByVal dVrednostN As Double, ByVal sNumFormat As String) As String
        Dim sRet As String = sNumFormat
        If sHemPar <> "" Then
            If g_bImaOpsegeFormataHemPar Then
                ' Filtering and sorting the shared recordset also moves it to its first row; the
                ' filter is still set on it after return.
                g_rsHemParVrednostFormat.Filter = "HemPar='" & sHemPar & "'"
                g_rsHemParVrednostFormat.Sort = "VrednostOd"
                Do While Not g_rsHemParVrednostFormat.EOF
                    Dim dOd As Double = g_rsHemParVrednostFormat!VrednostOd.Value
                    Dim dDo As Double = g_rsHemParVrednostFormat!VrednostDo.Value
                    ' A zero bound means that side is open, and rows with both bounds zero are
                    ' skipped. The first match in VrednostOd order wins. With rows (0,10,"0.00")
                    ' and (10,0,"0.0"), the value 15 gives "0.0" and the value 10 gives "0.00".
                    If (dOd <> 0 Or dDo <> 0) And (dOd = 0 Or dVrednostN >= dOd) And (dDo = 0 Or dVrednostN <= dDo) Then
                        sRet = "" & g_rsHemParVrednostFormat!NumFormat.Value
                        Exit Do
                    End If
                    g_rsHemParVrednostFormat.MoveNext()
                Loop
            End If
        End If
        OdrediNumFormatHemPar = sRet
    End Function

    ' Fills missing referral dates.
    Public Sub ProveriDatumeUputa()
        ' Retries OpenConn every five seconds and does not return until a connection opens.
        g_bConnOpen = False
        Do While Not g_bConnOpen
            g_bConnOpen = OpenConn()
            If Not (g_bConnOpen) Then System.Threading.Thread.Sleep(5000)
        Loop

        ' Each undated EUPUT row takes the date of the nearest dated row with a lower IID, or
        ' failing that, the nearest dated row with a higher one. Processing in ascending IID order
        ' lets a row filled in this loop serve the next one: with 1 dated and 2 and 3 undated, 2
        ' takes 1's date and 3 takes 2's.
        Dim sSQL As String = "SELECT EUPUT.IID" & _
                " FROM EUPUT" & _
                " WHERE EUPUT.IID <>0 AND EUPUT.Datum IS NULL" & _
                " ORDER BY EUPUT.IID"
        Dim rsPosetaUput As ADODB.Recordset
        rsPosetaUput = zrGetRs(conn, sSQL, ADODB.CursorLocationEnum.adUseClient, 10, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic, False)

        Dim rsEUPUT As ADODB.Recordset
        Do While Not rsPosetaUput.EOF
            sSQL = "SELECT TOP 1 EUPUT.Datum FROM EUPUT WHERE EUPUT.IID<" & rsPosetaUput!IID.Value & " AND EUput.Datum IS NOT NULL ORDER BY IID DESC"
            rsEUPUT = zrGetRs(conn, sSQL, ADODB.CursorLocationEnum.adUseClient, 10, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic, False)
            If Not (rsEUPUT.BOF Or rsEUPUT.EOF) Then
                sSQL = "UPDATE EUput SET Datum=" & zrSqlDate(rsEUPUT!Datum.Value, SQLServer) & " WHERE IID=" & rsPosetaUput!IID.Value
                conn.Execute(sSQL)
            Else
                ' The first lookup is closed before rsEUPUT is reused; the Close after the If then
                ' closes whichever lookup is open.
                rsEUPUT.Close()
                sSQL = "SELECT TOP 1 EUPUT.Datum FROM EUPUT WHERE EUPUT.IID>" & rsPosetaUput!IID.Value & " AND EUput.Datum IS NOT NULL ORDER BY IID ASC"
                rsEUPUT = zrGetRs(conn, sSQL, ADODB.CursorLocationEnum.adUseClient, 10, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic, False)
                If Not (rsEUPUT.BOF Or rsEUPUT.EOF) Then
                    sSQL = "UPDATE EUput SET Datum=" & zrSqlDate(rsEUPUT!Datum.Value, SQLServer) & " WHERE IID=" & rsPosetaUput!IID.Value
                    conn.Execute(sSQL)
                End If
            End If
            rsEUPUT.Close()
            rsPosetaUput.MoveNext()
        Loop
        rsPosetaUput.Close()

        ' Runs after EUPUT is filled, so dates set above also reach referrals whose DatumUputa is
        ' empty. If several EUput rows share a Broj, each is applied in turn, and the last update
        ' stays.
        sSQL = "SELECT PosetaUput.IIDPosete,PosetaUput.RBr,EUput.Datum" & _
                " FROM PosetaUput INNER JOIN EUPUT ON PosetaUput.BrojUputa=EUput.Broj" & _
                " WHERE PosetaUput.IIDPosete<>0 AND PosetaUput.RBr<>'' AND PosetaUput.BrojUputa<>''" & _
                " AND PosetaUput.DatumUputa IS NULL AND EUput.Datum IS NOT NULL"
        rsPosetaUput = zrGetRs(conn, sSQL, ADODB.CursorLocationEnum.adUseClient, 10, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic, False)
        Do While Not rsPosetaUput.EOF
            sSQL = "UPDATE PosetaUput SET DatumUputa=" & zrSqlDate(rsPosetaUput!Datum.Value, SQLServer) & " WHERE IIDPosete=" & rsPosetaUput!IIDPosete.Value & " AND RBr='" & Replace("" & rsPosetaUput!RBr.Value, "'", "''") & "'"
            conn.Execute(sSQL)
            rsPosetaUput.MoveNext()
        Loop
        rsPosetaUput.Close()

        ' Copies dates the same way to visits that carry a referral number and have no DatumUputa.
        sSQL = "SELECT Poseta.IID,EUput.Datum" & _
                " FROM Poseta INNER JOIN EUPUT ON Poseta.BrojUputa=EUput.Broj" & _
                " WHERE Poseta.IID<>0 AND Poseta.BrojUputa<>''" & _
                " AND Poseta.DatumUputa IS NULL AND EUput.Datum IS NOT NULL"
        rsPosetaUput = zrGetRs(conn, sSQL, ADODB.CursorLocationEnum.adUseClient, 10, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic, False)
        Do While Not rsPosetaUput.EOF
            sSQL = "UPDATE Poseta SET DatumUputa=" & zrSqlDate(rsPosetaUput!Datum.Value, SQLServer) & " WHERE IID=" & rsPosetaUput!IID.Value
            conn.Execute(sSQL)
            rsPosetaUput.MoveNext()
        Loop
        rsPosetaUput.Close()
    End Sub

End Module
