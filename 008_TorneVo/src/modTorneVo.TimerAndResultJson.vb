' Runs one timer tick of a lab-result sender, and holds helpers for building the result JSON.
' Every hundredth tick it moves logging to the next numbered log file. It then opens the database
' connection and loads display parameters, lookup recordsets and verification and print cutoff
' times into module globals. Next it tidies visit data and sends the candidate results, then
' deletes log files older than seven days. NapraviResultJSON needs the open global conn and reads
' g_sIZISRSUserID, which the timer handler loads. The other helpers swap decimal separators,
' round-trip text through UTF-8 and convert files to and from Base64.
Option Strict Off
Option Explicit On

Imports ADODB
Imports System.IO
Imports System.Text

Partial Module modTorneVo

    'Log vars  -- start
    'Log vars  -- end
    '
    '



    Sub ObradamvTimera(ByVal pSender As Object, ByVal pArgs As Timers.ElapsedEventArgs, ByRef mvTimer As Timers.Timer)
        ' Static, so the tick count survives between calls; it runs 1 to 99 and then wraps to 0.
        Static cc As Long

        ' The timer is stopped and bInTimer is raised for the whole tick so that ticks cannot
        ' overlap; only the failed-connection branch below starts the timer again.
        mvTimer.Stop()
        mvTimer.Enabled = False
        bInTimer = True

        cc = cc + 1
        If cc >= 100 Then cc = 0
        ' This is true only on the call that just wrapped cc to 0, so the log moves to a new slot
        ' on the 100th, 200th and later calls, and never on the first.
        If cc Mod 100 = 0 Then
            g_LogRbr = g_LogRbr + 1
            ' The slot number wraps from 10000 to 1. For example, 9999 becomes 10000
            ' (TorneVo10000.LOG), and the next rotation writes TorneVo0001.LOG.
            If g_LogRbr >= 10001 Then g_LogRbr = 1
            ' The log path is the base directory plus LOGREZ\TorneVo and a four-digit slot, so
            ' slot 7 gives TorneVo0007.LOG.
            g_LogFile = zrRTrim(AppDomain.CurrentDomain.BaseDirectory, "\", ";", False) & "\LOGREZ\TorneVo" & Format(g_LogRbr, "0000") & ".LOG"
            ' A reused slot is emptied before writing; the error is ignored when no file exists
            ' yet for that slot.
            On Error Resume Next
            Kill(g_LogFile)
            On Error GoTo 0
        End If
        WF(g_LogFile, Now & " ConnTimer Otvaranje konekcije na NexTLAB bazu...")
        g_bConnOpen = OpenConn()

        If g_bConnOpen = True Then
            ' Each parameter comes from the Vrednost column of GeneralSekcijaParametara for one
            ' Parametar name, and most are kept as strings in globals.
            g_sIZISRSSifraUstanove = zrGetFieldValue("Vrednost", "GeneralSekcijaParametara", "Parametar='IZISRSSifraUstanove'", conn, SQLServer, "")
            ' The user ID is taken from the Administrator row's SNexT field through zrDesc with
            ' the key IZISRSUserID; NapraviResultJSON later sends it as userId.
            g_sIZISRSUserID = zrDesc(zrGetFieldValue("SNexT", "Korisnik", "Korisnik='Administrator'", conn, SQLServer, ""), "IZISRSUserID", "", False)
            g_FormatIspisivanjaLabRezultata = zrGetFieldValue("Vrednost", "GeneralSekcijaParametara", "Parametar='FormatIspisivanjaLabRezultata'", conn, SQLServer, "").ToString & ""
            g_RefVrednostiStilStampe = zrGetFieldValue("Vrednost", "GeneralSekcijaParametara", "Parametar='RefVrednostiStilStampe'", conn, SQLServer, "").ToString & ""
            g_RefVrednostiStilStampeNule = zrGetFieldValue("Vrednost", "GeneralSekcijaParametara", "Parametar='RefVrednostiStilStampeNule'", conn, SQLServer, "").ToString & ""
            g_StilStampeNule = zrGetFieldValue("Vrednost", "GeneralSekcijaParametara", "Parametar='StilStampeNule'", conn, SQLServer, "").ToString & ""
            g_StilStampeRezultataBHMParametara = zrGetFieldValue("Vrednost", "GeneralSekcijaParametara", "Parametar='StilStampeRezultataBHMParametara'", conn, SQLServer, "").ToString & ""
            g_TekstZaNeizmerenParametar = zrGetFieldValue("Vrednost", "GeneralSekcijaParametara", "Parametar='TekstZaNeizmerenParametar'", conn, SQLServer, "").ToString & ""
            g_TekstZaNeverifikovanParametar = zrGetFieldValue("Vrednost", "GeneralSekcijaParametara", "Parametar='TekstZaNeverifikovanParametar'", conn, SQLServer, "").ToString & ""
            g_StampaNapomeneHemParRefVrednost = zrGetFieldValue("Vrednost", "GeneralSekcijaParametara", "Parametar='StampaNapomeneHemParRefVrednost'", conn, SQLServer, "").ToString & ""
            g_StampaNekontrolisanihNalaza = zrGetFieldValue("Vrednost", "GeneralSekcijaParametara", "Parametar='StampaNekontrolisanihNalaza'", conn, SQLServer, "").ToString & ""
            g_OdsecanjeTrailingNulaPriStampiLabRezultata = zrGetFieldValue("Vrednost", "GeneralSekcijaParametara", "Parametar='OdsecanjeTrailingNulaPriStampiLabRezultata'", conn, SQLServer, "").ToString & ""
            ' This flag is always set to "N" here and is not read from the parameter table.
            g_ZamenaTackeZarezomPriStampiLabRezultata = "N"
            g_DefLang = zrGetFieldValue("Vrednost", "GeneralSekcijaParametara", "Parametar='DefLang'", conn, SQLServer, "").ToString & ""

            g_rsKorisnik = zrGetRs(conn, "SELECT * FROM Korisnik WHERE Korisnik<>''", CursorLocationEnum.adUseClient, 100, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic, False)
            ' Rows come sorted by HemPar and then VrednostOd, so the ranges for each parameter are
            ' grouped in ascending order.
            g_rsHemParVrednostFormat = zrGetRs(conn, "SELECT HemParVrednostFormat.* FROM HemParVrednostFormat WHERE HemPar<>'' AND NumFormat<>'' ORDER BY HemPar,VrednostOd", CursorLocationEnum.adUseClient, 1000, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockReadOnly, False)
            ' The flag records whether any number-format ranges exist at all.
            If g_rsHemParVrednostFormat.RecordCount > 0 Then
                g_bImaOpsegeFormataHemPar = True
            Else
                g_bImaOpsegeFormataHemPar = False
            End If

            ' A single timestamp is used, so every cutoff below is measured from the same moment.
            Dim dtCurr As Date = Now
            ' An empty string means no cutoff, and a delay of 0 keeps it that way. For example, a
            ' delay of 15 at 10:30 gives a cutoff of 10:15.
            g_VremeVerifikacijeDo = ""
            g_VremeVerifikacijeHitanDo = ""
            g_VremeVerifikacijeCriticalDo = ""
            g_VremeStampeDo = ""
            g_VremeStampeHitanDo = ""
            g_VremeStampeCriticalDo = ""
            ' The stale threshold is always 14 hours before the timestamp, whatever the configured
            ' delays are.
            g_VremeBajatOd = DateAdd(DateInterval.Hour, -14, dtCurr).ToString

            If g_VerifikacijaDelay <> 0 Then g_VremeVerifikacijeDo = DateAdd(DateInterval.Minute, -1 * g_VerifikacijaDelay, dtCurr).ToString
            If g_VerifikacijaHitanDelay <> 0 Then g_VremeVerifikacijeHitanDo = DateAdd(DateInterval.Minute, -1 * g_VerifikacijaHitanDelay, dtCurr).ToString
            If g_VerifikacijaCriticalDelay <> 0 Then g_VremeVerifikacijeCriticalDo = DateAdd(DateInterval.Minute, -1 * g_VerifikacijaCriticalDelay, dtCurr).ToString
            If g_StampaDelay <> 0 Then g_VremeStampeDo = DateAdd(DateInterval.Minute, -1 * g_StampaDelay, dtCurr).ToString
            If g_StampaHitanDelay <> 0 Then g_VremeStampeHitanDo = DateAdd(DateInterval.Minute, -1 * g_StampaHitanDelay, dtCurr).ToString
            If g_StampaCriticalDelay <> 0 Then g_VremeStampeCriticalDo = DateAdd(DateInterval.Minute, -1 * g_StampaCriticalDelay, dtCurr).ToString

            SrediViseUputaPosete()
            SrediDupleHemPar()
            ' The send step runs only on a recordset that is open and has at least one row; in
            ' every case the recordset is released after the check.
            Dim rsS As ADODB.Recordset = DajKandidateZaESlanje(0, "")
            If rsS IsNot Nothing Then
                If rsS.State = ObjectStateEnum.adStateOpen Then
                    If rsS.RecordCount > 0 Then
                        PosaljiERezultat(rsS)
                    End If
                    rsS.Close()
                End If
            End If
            rsS = Nothing

        Else
            ' When the connection fails, the timer is restarted with g_TimerInterval so that the
            ' next attempt happens.
            mvTimer.Enabled = True
            mvTimer.Interval = g_TimerInterval
            mvTimer.Start()
        End If
        ' Cleanup runs whether or not the connection opened, and receives the date seven days back
        ' formatted with an empty format string.
        ObrisiBajateFajlove(g_LogFolder, Format(DateAdd(DateInterval.Day, -7, DateTime.Now), ""))
        ObrisiBajateFajlove(g_JSONLogFolder, Format(DateAdd(DateInterval.Day, -7, DateTime.Now), ""))

        ' Lowering the flag marks the end of the tick for code that checks bInTimer.
        bInTimer = False
    End Sub



    ''' <summary>
    ''' Swaps dots and commas only when the decimal separator is a comma, using Chr(1) as a
    ''' temporary marker so the two swaps don't undo each other. For example, "1.234,5" becomes
    ''' "1,234.5"; with any other separator the text comes back unchanged.
    ''' </summary>
    Function ZTZ(ByVal sBroj As String) As String
        If g_NumberDecimalSeparator = "," Then
            sBroj = Replace(sBroj, ".", Chr(1))
            sBroj = Replace(sBroj, ",", ".")
            sBroj = Replace(sBroj, Chr(1), ",")
        End If
        ZTZ = sBroj

    End Function


    ''' <summary>
    ''' Encodes and decodes with the same UTF8Encoding, so the result holds the same characters as
    ''' the input; the BOM flag affects only GetPreamble, not GetBytes.
    ''' </summary>
    Function ConvertToUTF8(ByVal str As String) As String
        Dim enc As New System.Text.UTF8Encoding(True)
        Dim encoded_bytes() As Byte = enc.GetBytes(str)
        Dim utf8 As String = enc.GetString(encoded_bytes)
        Return utf8
    End Function

    Public Sub DecodeFile(ByVal srcFile As String, ByVal destFile As String)
        ' read encoded file
        Dim sencode As StreamReader = New StreamReader(srcFile)
        ' The whole source file is read as one Base64 string, and FromBase64String throws if that
        ' text is not valid Base64.
        Dim encoded As String = sencode.ReadToEnd
        sencode.Close()
        ' decode string back to binary
        Dim data() As Byte = System.Convert.FromBase64String(encoded)
        ' write decoded file
        If File.Exists(destFile) Then
            ' Any existing target file is deleted before FileMode.Create writes the decoded bytes.
            File.Delete(destFile)
        End If
        Dim fOutput As FileStream = New FileStream(destFile, FileMode.Create)
        fOutput.Write(data, 0, data.Length)
        fOutput.Close()
    End Sub

    Public Function EncodeFile(ByVal srcFile As String, ByVal destfile As String) As String
        Dim fInput As System.IO.FileStream = New System.IO.FileStream(srcFile, System.IO.FileMode.Open)
        ' The buffer is sized from the stream length converted with CInt, so a file must fit
        ' within Integer range.
        Dim bData(CInt(fInput.Length) - 1) As Byte
        fInput.Read(bData, 0, CInt(fInput.Length))
        fInput.Close()
        Dim encoded As String = Convert.ToBase64String(bData)
        ' for testing just write file back to disk
        If destfile <> "" Then
            Dim s As StreamWriter = New StreamWriter(destfile, False)
            s.Write(encoded)
            s.Close()
        End If
        EncodeFile = encoded
    End Function

    ''' <summary>
    ''' Builds the JSON for one visit from the analysis IDs in sIIDPA and the optional parameter IDs
    ''' in sIIDPAHP. Both are pasted into IN(...), so they must be comma-separated ID lists, and
    ''' sIIDPA must not be empty. It returns an empty string when no analysis qualifies.
    ''' </summary>
    Public Function NapraviResultJSON(ByVal lIIDPosete As Long, ByVal sIIDPA As String, ByVal sIIDPAHP As String, ByVal sZUEksTag As String, ByVal sRBrUputa As String) As String
        Dim str As String
        Dim rs As Recordset, rs1 As Recordset, rs2 As Recordset
        Dim s As String

        Dim bImaKandidataPosetaAnaliza As Boolean

        ' Counts the listed analyses that are not deleted and whose Kontrolisana is 4 or 6. The
        ' count is narrowed to one referral only when sRBrUputa is set, and quotes inside it are
        ' doubled.
        str = "SELECT COUNT(*) AS BrojKandidata FROM PosetaAnaliza WHERE PosetaAnaliza.IIDPosete=" & lIIDPosete & IIf(sRBrUputa <> "", " AND PosetaAnaliza.RBr='" & Replace(sRBrUputa, "'", "''") & "'", "") & " AND (PosetaAnaliza.Kontrolisana='4' OR PosetaAnaliza.Kontrolisana='6') AND PosetaAnaliza.Brisan<>'D' AND PosetaAnaliza.IID IN(" & sIIDPA & ")"
        rs = zrGetRs(conn, str, CursorLocationEnum.adUseClient, 1, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockReadOnly, False)
        bImaKandidataPosetaAnaliza = False
        If rs.BOF = False And rs.EOF = False Then
            If CDbl(zrNz(rs.Fields("BrojKandidata").Value, 0)) > 0 Then
                bImaKandidataPosetaAnaliza = True
            End If
        End If
        rs.Close()

        s = ""

        If bImaKandidataPosetaAnaliza = True Then

            ' This runs before vPoseta is read, so the read below sees whatever it changes for the
            ' visit.
            SrediKontrolisaoPosetu(conn, lIIDPosete)
            rs = zrGetRs(conn, "SELECT vPoseta.*,Korisnik.Prefiks, Korisnik.Potpis, Korisnik.Sufiks FROM vPoseta LEFT JOIN Korisnik ON vPoseta.KontrolisaoBHM=Korisnik.Korisnik WHERE vPoseta.IID=" & lIIDPosete, CursorLocationEnum.adUseClient, 1, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockReadOnly, False)

            ' Referral rows are limited to the RBr values of the selected analyses, and the
            ' optional single-referral filter is applied too.
            rs2 = zrGetRs(conn, "SELECT * FROM vPosetaUput WHERE IIDPosete=" & lIIDPosete & IIf(sRBrUputa <> "", " AND vPosetaUput.RBr='" & Replace(sRBrUputa, "'", "''") & "'", "") & " AND RBr IN(SELECT RBr FROM PosetaAnaliza WHERE PosetaAnaliza.IID IN(" & sIIDPA & "))", CursorLocationEnum.adUseClient, 1, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockReadOnly, False)

            'Sredi napomene HemPar
            Dim sHPNapomene As String = ""
            If sIIDPAHP <> "" Then
                str = "SELECT GrupaHemPar.Naziv AS NazivGrupeHemPar, PosetaGrupa.Napomena AS NapomenaGrupeHemPar FROM ((PosetaAnaliza INNER JOIN (HemPar INNER JOIN PosetaAnalizaHemPar ON HemPar.HemPar = PosetaAnalizaHemPar.HemPar) ON PosetaAnaliza.IID = PosetaAnalizaHemPar.IIDPoseteAnalize) INNER JOIN PosetaGrupa ON PosetaAnaliza.IIDPosete = PosetaGrupa.IIDPosete) INNER JOIN GrupaHemPar ON (GrupaHemPar.GrupaHemPar = PosetaGrupa.Grupa) AND (HemPar.GrupaHemPar = GrupaHemPar.GrupaHemPar) WHERE PosetaAnaliza.IIDPosete=" & lIIDPosete & " AND PosetaAnaliza.IIDPosete<>0 AND PosetaAnalizaHemPar.IID IN(" & sIIDPAHP & ") AND PosetaAnalizaHemPar.IID<>0 AND HemPar.HemPar<>'' AND GrupaHemPar.GrupaHemPar<>'' AND PosetaGrupa.Napomena<>'' GROUP BY GrupaHemPar.GrupaHemPar, GrupaHemPar.Naziv, PosetaGrupa.Napomena"
                rs1 = zrGetRs(conn, str, CursorLocationEnum.adUseClient, 10, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic, False)
                If rs1.BOF = False And rs1.EOF = False Then
                    Do While rs1.EOF = False
                        ' Each group note is added as a line of the form "group name: note";
                        ' zrTrim then removes the leading separator characters and spaces.
                        sHPNapomene = sHPNapomene & " " & vbCrLf & " " & rs1.Fields("NazivGrupeHemPar").Value & ": " & rs1.Fields("NapomenaGrupeHemPar").Value
                        rs1.MoveNext()
                    Loop
                    sHPNapomene = zrTrim(sHPNapomene, " " & vbCrLf & " ; ;" & vbCrLf, ";", False)
                End If
                rs1.Close()
            End If
            '

            Dim sNapomenaUzoraka As String
            Dim sKomentarRezultata As String
            Dim sStr As String = ""
            '
            sNapomenaUzoraka = "" & rs.Fields("NapomenaUzoraka").Value
            sKomentarRezultata = "" & rs.Fields("KomentarRezultata").Value

            sStr = ""
            ' The remark puts the result comment first, then the sample note, then the group
            ' notes, each on its own line, and trims each part the same way.
            If sKomentarRezultata <> "" Then
                sStr = zrTrim(sStr & vbCrLf & "Napomena rezultata: " & sKomentarRezultata, " " & vbCrLf & " ; ;" & vbCrLf, ";", False)
            End If
            If sNapomenaUzoraka <> "" Then
                sStr = zrTrim(sStr & vbCrLf & "Napomena uzoraka: " & sNapomenaUzoraka, " " & vbCrLf & " ; ;" & vbCrLf, ";", False)
            End If
            If sHPNapomene <> "" Then
                sStr = zrTrim(sStr & vbCrLf & sHPNapomene, " " & vbCrLf & " ; ;" & vbCrLf, ";", False)
            End If

            s = "{"
                s = s & GetJSONStr("remark", sStr, True, modCode2Code.TextType.LAT1250)
                ' finish is "Y" only when BHMKontrolisane is "4"; any other value, such as "6",
                ' gives "N".
                s = s & "," & GetJSONStr("finish", IIf(rs.Fields("BHMKontrolisane").Value = "4", "Y", "N"), True, modCode2Code.TextType.LAT1250)
                ' Prefix, signature and suffix are joined with spaces and trimmed, so a missing
                ' prefix or suffix leaves no outer spaces.
                s = s & "," & GetJSONStr("validatedBy", Trim(zrNz(rs.Fields("Prefiks").Value, "") & " " & zrNz(rs.Fields("Potpis").Value, "") & " " & zrNz(rs.Fields("Sufiks").Value, "")), True, modCode2Code.TextType.LAT1250)
                ' Val takes the leading number from BrojUputa, so "12A" gives 12 and a non-numeric
                ' value gives 0.
                s = s & "," & GetJSONStr("orderId", Val(zrNz(rs2.Fields("BrojUputa").Value, "")), False, modCode2Code.TextType.LAT1250)
                s = s & "," & GetJSONStr("userId", g_sIZISRSUserID, False, modCode2Code.TextType.LAT1250)
                s = s & ",""results"" :["
                ' The results array holds whatever DodajParametarsku returns for the same ID
                ' lists.
                s = s & DodajParametarsku(sIIDPA, sIIDPAHP)
                s = s & "]"
            s = s & "}"

            rs2.Close()
            rs.Close()
        End If

        ' s is still empty here when no analysis qualified, because the JSON is only built inside
        ' the branch above.
        NapraviResultJSON = s
    End Function
End Module
