' Runs one timer tick of result processing. It stops the timer, switches to a new numbered log
' file every 100 ticks, and opens the database connection. It then loads result-formatting
' settings and two recordsets into module globals, works out cut-off timestamps from the
' configured delays, checks referral dates and sends any pending electronic results. Within this
' method the timer is restarted only when the connection fails to open. The helper functions swap
' the decimal point and comma, round-trip a string through UTF-8, and convert files to and from
' Base64 text.
Imports System.IO
Imports System.ServiceProcess
Imports System.Text
Imports System.Timers
Imports ADODB

Partial Module modMedicRez
    '------------------------------------------------------------------------------------------------------------------------------------------------------------------
    '------------------------------------------------------------------------------------------------------------------------------------------------------------------
    '--------------------------------------------------------------V path I------------------------------------------------------------------------------------
    '------------------------------------------------------------------------------------------------------------------------------------------------------------------
    '------------------------------------------------------------------------------------------------------------------------------------------------------------------
    Private a As Long

    ''' <summary>
    ''' The passed timer is stopped and disabled first so that a long run cannot overlap the next
    ''' Elapsed event. bInTimer marks that a run is in progress and is cleared when the method ends.
    ''' </summary>
    Public Sub ObradamvTimera(pSender As Object, pArgs As ElapsedEventArgs, ByRef mvTimer As Timer)
        mvTimer.Stop()
        mvTimer.Enabled = False
        bInTimer = True

        ' a counts ticks and wraps from 100 back to 0, so the Mod test is true only on the 100th,
        ' 200th and later calls. It is not true on the first call, so until then g_LogFile keeps
        ' whatever value it already had.
        a = a + 1
        If a >= 100 Then a = 0
        If a Mod 100 = 0 Then
            g_LogRbr = g_LogRbr + 1
            ' g_LogRbr cycles through 1 to 10000. For example, a value of 42 gives
            ' MedicRez0042.LOG in the LOGREZ folder under the application base directory.
            If g_LogRbr >= 10001 Then g_LogRbr = 1

            g_LogFile = zrRTrim(System.AppDomain.CurrentDomain.BaseDirectory, "\", ";", False) & "\LOGREZ\MedicRez" & Format(g_LogRbr, "0000") & ".LOG"
            ' Deletes any earlier log with the same number so that the log starts over. Errors
            ' such as a missing file are ignored.
            On Error Resume Next
            Kill(g_LogFile)
            On Error GoTo 0
        End If

        WF(g_LogFile, Now() & " ConnTimer Otvaranje konekcije na NexTLAB bazu...")
        ' The settings reads, recordset loads and sending below all use conn, so they run only
        ' when OpenConn reports success.
        g_bConnOpen = OpenConn()
        If g_bConnOpen = True Then
            ' Citamo podesavanja o formatiranju rezultata
            g_FormatIspisivanjaLabRezultata = zrGetFieldValue("Vrednost", "GeneralSekcijaParametara", "Parametar='FormatIspisivanjaLabRezultata'", conn, SQLServer, "").ToString() & ""
            g_RefVrednostiStilStampe = zrGetFieldValue("Vrednost", "GeneralSekcijaParametara", "Parametar='RefVrednostiStilStampe'", conn, SQLServer, "").ToString() & ""
            g_RefVrednostiStilStampeNule = zrGetFieldValue("Vrednost", "GeneralSekcijaParametara", "Parametar='RefVrednostiStilStampeNule'", conn, SQLServer, "").ToString() & ""
            g_StilStampeNule = zrGetFieldValue("Vrednost", "GeneralSekcijaParametara", "Parametar='StilStampeNule'", conn, SQLServer, "").ToString() & ""
            g_StilStampeRezultataBHMParametara = zrGetFieldValue("Vrednost", "GeneralSekcijaParametara", "Parametar='StilStampeRezultataBHMParametara'", conn, SQLServer, "").ToString() & ""
            g_TekstZaNeizmerenParametar = zrGetFieldValue("Vrednost", "GeneralSekcijaParametara", "Parametar='TekstZaNeizmerenParametar'", conn, SQLServer, "").ToString() & ""
            g_TekstZaNeverifikovanParametar = zrGetFieldValue("Vrednost", "GeneralSekcijaParametara", "Parametar='TekstZaNeverifikovanParametar'", conn, SQLServer, "").ToString() & ""
            g_StampaNapomeneHemParRefVrednost = zrGetFieldValue("Vrednost", "GeneralSekcijaParametara", "Parametar='StampaNapomeneHemParRefVrednost'", conn, SQLServer, "").ToString() & ""
            g_StampaNekontrolisanihNalaza = zrGetFieldValue("Vrednost", "GeneralSekcijaParametara", "Parametar='StampaNekontrolisanihNalaza'", conn, SQLServer, "").ToString() & ""
            g_OdsecanjeTrailingNulaPriStampiLabRezultata = zrGetFieldValue("Vrednost", "GeneralSekcijaParametara", "Parametar='OdsecanjeTrailingNulaPriStampiLabRezultata'", conn, SQLServer, "").ToString() & ""
            g_ZamenaTackeZarezomPriStampiLabRezultata = zrGetFieldValue("Vrednost", "GeneralSekcijaParametara", "Parametar='ZamenaTackeZarezomPriStampiLabRezultata'", conn, SQLServer, "").ToString() & ""

            g_DefLang = zrGetFieldValue("Vrednost", "GeneralSekcijaParametara", "Parametar='DefLang'", conn, SQLServer, "").ToString() & ""

            ' Both recordsets are stored in globals, where the result-sending code can reuse them
            ' after this method returns.
            g_rsKorisnik = zrGetRs(conn, "SELECT * FROM Korisnik WHERE Korisnik<>''", CursorLocationEnum.adUseClient, 100, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic, False)

            g_rsHemParVrednostFormat = zrGetRs(conn, "SELECT HemParVrednostFormat.* FROM HemParVrednostFormat WHERE HemPar<>'' AND NumFormat<>'' ORDER BY HemPar,VrednostOd", CursorLocationEnum.adUseClient, 1000, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockReadOnly, False)
            ' Records whether any per-parameter number-format ranges exist, so later formatting
            ' can tell whether there is anything to look up.
            If g_rsHemParVrednostFormat.RecordCount > 0 Then
                g_bImaOpsegeFormataHemPar = True
            Else
                g_bImaOpsegeFormataHemPar = False
            End If

            Dim rsKandidatZaESlanje As Recordset
            Dim DatumTime As Date = DateTime.Now

            ' These are cleared on every run, so a delay of zero leaves its cut-off empty instead
            ' of keeping a stale value.
            g_VremeVerifikacijeDo = ""
            g_VremeVerifikacijeHitanDo = ""
            g_VremeVerifikacijeCriticalDo = ""

            g_VremeStampeDo = ""
            g_VremeStampeHitanDo = ""
            g_VremeStampeCriticalDo = ""

            ' The cut-off for old data is always 12 hours before the moment captured in DatumTime.
            g_VremeBajatOd = DateAdd(DateInterval.Hour, -12, DatumTime).ToString

            ' Each cut-off is now minus the delay in minutes, stored as a string in the current
            ' culture's format. For example, a 30-minute delay at 10:00 gives 09:30.
            If g_VerifikacijaDelay <> 0 Then g_VremeVerifikacijeDo = DateAdd(DateInterval.Minute, -1 * g_VerifikacijaDelay, DatumTime).ToString
            If g_VerifikacijaHitanDelay <> 0 Then g_VremeVerifikacijeHitanDo = DateAdd(DateInterval.Minute, -1 * g_VerifikacijaHitanDelay, DatumTime).ToString
            If g_VerifikacijaCriticalDelay <> 0 Then g_VremeVerifikacijeCriticalDo = DateAdd(DateInterval.Minute, -1 * g_VerifikacijaCriticalDelay, DatumTime).ToString

            If g_StampaDelay <> 0 Then g_VremeStampeDo = DateAdd(DateInterval.Minute, -1 * g_StampaDelay, DatumTime).ToString
            If g_StampaHitanDelay <> 0 Then g_VremeStampeHitanDo = DateAdd(DateInterval.Minute, -1 * g_StampaHitanDelay, DatumTime).ToString
            If g_StampaCriticalDelay <> 0 Then g_VremeStampeCriticalDo = DateAdd(DateInterval.Minute, -1 * g_StampaCriticalDelay, DatumTime).ToString

            ProveriDatumeUputa()

            ' The candidates recordset is used only if it exists and is open. It is closed even
            ' when it has no rows.
            rsKandidatZaESlanje = DajKandidateZaESlanje(0, "")
            If Not rsKandidatZaESlanje Is Nothing Then
                If rsKandidatZaESlanje.State = ObjectStateEnum.adStateOpen Then
                    If rsKandidatZaESlanje.RecordCount > 0 Then
                        PosaljiERezultat(rsKandidatZaESlanje)
                    End If

                    rsKandidatZaESlanje.Close()
                End If
            End If

            rsKandidatZaESlanje = Nothing
        Else
            ' This is the only place in this method that re-enables the timer, using
            ' g_TimerInterval. After a successful run the timer stays stopped here.
            mvTimer.Enabled = True
            mvTimer.Interval = g_TimerInterval
            mvTimer.Start()
        End If

        bInTimer = False
    End Sub


    '------------------------------------------------------------------------------------------------------------------------------------------------------------------
    '------------------------------------------------------------------------------------------------------------------------------------------------------------------
    '--------------------------------------------------------------^ path I ------------------------------------------------------------------------------------
    '------------------------------------------------------------------------------------------------------------------------------------------------------------------
    '------------------------------------------------------------------------------------------------------------------------------------------------------------------

    Public Function ZTZ(sBroj As String) As String
        ' Swaps '.' and ',' only when the decimal separator is a comma. Chr(1) holds the points
        ' while the commas are converted, so the first replacement is not undone. For example,
        ' "1,234.5" becomes "1.234,5". Any other separator leaves the string unchanged.
        If g_NumberDecimalSeparator = "," Then
            sBroj = Replace(sBroj, ".", Chr(1))
            sBroj = Replace(sBroj, ",", ".")
            sBroj = Replace(sBroj, Chr(1), ",")
        End If
        ZTZ = sBroj
    End Function

    Public Function ConvertToUTF8(ByVal str As String) As String
        ' http://www.joelonsoftware.com/articles/Unicode.html

        Dim utf8Encoding As UTF8Encoding = New UTF8Encoding(True)
        ' Encoding and then decoding with the same UTF8Encoding returns a well-formed string
        ' unchanged. The BOM flag affects only GetPreamble, not GetBytes.
        Dim encodedBytes As Byte() = utf8Encoding.GetBytes(str)
        Dim decodedString As String = utf8Encoding.GetString(encodedBytes)

        Return decodedString
    End Function

    Public Sub DecodeFile(ByVal srcFile As String, ByVal destFile As String)

        ' Reads the whole source file as text and decodes it as Base64. Invalid Base64 throws
        ' before the destination file is touched.
        Dim s As StreamReader = New StreamReader(srcFile)
        Dim cod_string = s.ReadToEnd
        s.Close()

        Dim ConvertedByte() As Byte
        ConvertedByte = Convert.FromBase64String(cod_string)

        Dim cF As String
        cF = destFile

        ' Any existing destination file is removed before the decoded bytes are written.
        If IO.File.Exists(cF) Then
            IO.File.Delete(cF)
        End If


        'this creates the file in the location
        Dim fs As System.IO.FileStream = New System.IO.FileStream(cF, System.IO.FileMode.Create)
        fs.Write(ConvertedByte, 0, ConvertedByte.Length)
        fs.Close()
    End Sub

    Public Function EncodeFile(ByVal srcFile As String, ByVal destfile As String) As String

        Dim fs As FileStream = New FileStream(srcFile, FileMode.Open)

        ' The buffer length equals the file length, so an empty file gives a zero-length array and
        ' an empty Base64 string.
        Dim b(fs.Length - 1) As Byte
        fs.Read(b, 0, fs.Length)
        fs.Close()

        Dim enc_image As String = Convert.ToBase64String(b)

        ' The Base64 text is written to destfile only when a path is given, and it is returned in
        ' every case.
        If destfile <> "" Then
            'then we write the string out to a file
            Dim sr As StreamWriter = New StreamWriter(destfile, False)
            sr.Write(enc_image)
            sr.Close()
        End If

        Return enc_image

    End Function

End Module
