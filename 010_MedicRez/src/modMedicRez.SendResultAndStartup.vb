' Exports laboratory results as XML files and sets up the process that does so. Pocetak must run
' first: it fills the globals that PosaljiERezultat reads, including the log file, the results and
' XML log folders and SQLServer. It also loads the INI sections, archives old logs and derives
' timer and delay settings. PosaljiERezultat takes a recordset of visit and RBr pairs and, for
' each pair, queries the matching analyses and parameters. It gathers their IIDs and passes them
' to NapraviResultXML, writes the returned XML to disk, then tags the exported rows in the
' database.
Imports System.IO
Partial Module modMedicRez

    ''' <summary>
    ''' Blocks until OpenConn succeeds, then consumes rsERezultat to EOF; since it is ByRef, the
    ''' caller's recordset is left at its end. Each pair is handled on its own: a failed query is
    ''' logged and the loop moves on. It always returns Nothing, so callers depend only on its side
    ''' effects.
    ''' </summary>
    Public Function PosaljiERezultat(ByRef rsERezultat As ADODB.Recordset)
        Dim db As String
        Dim sResults As String
        Dim i As Long
        Dim sRBr As String
        Dim sEnd As String
        Dim dEnd As Date

        Dim rsA As ADODB.Recordset
        Dim rs As ADODB.Recordset

        GetSysTime()

        ' The flag is reset so the loop below always calls OpenConn at least once; it retries
        ' every second with no upper limit.
        g_bConnOpen = False
        WF(g_LogFile, Now() & " Slanje dohvacenih kandidata - otvaranje konekcije na WelnoVik bazu...")
        Do While g_bConnOpen = False
            g_bConnOpen = OpenConn()
            If g_bConnOpen = False Then
                Threading.Thread.Sleep(1000)
            End If
        Loop

        Do While rsERezultat.EOF = False
            ' zrNz supplies 0 or "" when a field is null, so a row lacking either value still
            ' produces a query rather than an exception.
            i = zrNz(rsERezultat.Fields.Item("IID").Value, 0)
            sRBr = zrNz(rsERezultat.Fields.Item("RBr").Value, "")


            ' Aggregates the latest timestamps for the visit's non-deleted analyses with this RBr.
            ' Parameter rows count only when controlled ('4' or '2'), measured ('4') and not
            ' deleted. The IS NULL branch keeps analyses that have no parameter row at all via the
            ' LEFT JOIN. Single quotes in RBr are doubled so it stays a valid literal.
            db = "SELECT MAX(PosetaAnalizaHemPar.VremeKontrole) AS MAXVremeKontrole, " _
                & "MAX(PosetaAnaliza.VremeKontrole) AS MAXVremeKontroleAnalize, " _
                & "MAX(PosetaAnaliza.VremeAddNew) AS MAXVremeUnosaAnalize, " _
                & "MAX(PosetaAnalizaHemPar.VremeMerenja) AS MAXVremeMerenja" _
                & " FROM PosetaAnaliza WITH (NOLOCK) LEFT JOIN PosetaAnalizaHemPar WITH (NOLOCK) ON PosetaAnaliza.IID=PosetaAnalizaHemPar.IIDPoseteAnalize" _
                & " WHERE PosetaAnaliza.IIDPosete=" & i _
                & " AND PosetaAnaliza.RBr='" & Replace(sRBr, "'", "''") & "'" _
                & " AND PosetaAnaliza.Brisan<>'D'" _
                & " AND PosetaAnaliza.IID<>0" _
                & " AND (((PosetaAnalizaHemPar.Kontrolisan='4' OR PosetaAnalizaHemPar.Kontrolisan='2') AND PosetaAnalizaHemPar.Izmeren='4' AND PosetaAnalizaHemPar.Brisan<>'D' AND PosetaAnalizaHemPar.IID<>0)" _
                & " OR PosetaAnalizaHemPar.IID IS NULL) "

            rsA = New ADODB.Recordset
            rsA.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            rsA.LockType = ADODB.LockTypeEnum.adLockOptimistic
            rsA.CursorType = ADODB.CursorTypeEnum.adOpenKeyset
            ' Err.Number and Err.Description are copied before On Error GoTo 0, because that
            ' statement clears the Err object.
            On Error Resume Next
            rsA.Open(db, conn)
            Dim lErr As Long = Err.Number
            Dim sErr As String = Err.Description
            On Error GoTo 0
            ' Detaches the client-side cursor from the connection; its rows remain readable for
            ' the checks below.
            rsA.ActiveConnection = Nothing
            If lErr = 0 Then
                sEnd = ""
                dEnd = Now()
                If rsA.BOF = False And rsA.EOF = False Then
                    ' 01.01.1900 serves as the floor value, so a missing timestamp can never win
                    ' the maximum comparison further down.
                    Dim dtVremeKontrole As Date = CDate("01.01.1900")
                    If rsA.Fields("MAXVremeKontrole").Value Is Nothing Then
                        dtVremeKontrole = CDate("01.01.1900")
                    ElseIf IsDBNull(rsA.Fields("MAXVremeKontrole").Value) Then
                        dtVremeKontrole = CDate("01.01.1900")
                    ElseIf String.IsNullOrEmpty(rsA.Fields("MAXVremeKontrole").Value) Then
                        dtVremeKontrole = CDate("01.01.1900")
                    Else
                        dtVremeKontrole = rsA.Fields("MAXVremeKontrole").Value
                    End If
                    Dim dtVremeMerenja As Date = CDate("01.01.1900")
                    If rsA.Fields("MAXVremeMerenja").Value Is Nothing Then
                        dtVremeMerenja = CDate("01.01.1900")
                    ElseIf IsDBNull(rsA.Fields("MAXVremeMerenja").Value) Then
                        dtVremeMerenja = CDate("01.01.1900")
                    ElseIf String.IsNullOrEmpty(rsA.Fields("MAXVremeMerenja").Value) Then
                        dtVremeMerenja = CDate("01.01.1900")
                    Else
                        dtVremeMerenja = rsA.Fields("MAXVremeMerenja").Value
                    End If


                    Dim dtVremeKontroleAnalize As Date = CDate("01.01.1900")
                    If rsA.Fields("MAXVremeKontroleAnalize").Value Is Nothing Then
                        dtVremeKontroleAnalize = CDate("01.01.1900")
                    ElseIf IsDBNull(rsA.Fields("MAXVremeKontroleAnalize").Value) Then
                        dtVremeKontroleAnalize = CDate("01.01.1900")
                    ElseIf String.IsNullOrEmpty(rsA.Fields("MAXVremeKontroleAnalize").Value) Then
                        dtVremeKontroleAnalize = CDate("01.01.1900")
                    Else
                        dtVremeKontroleAnalize = rsA.Fields("MAXVremeKontroleAnalize").Value
                    End If

                    Dim dtVremeUnosaAnalize As Date = CDate("01.01.1900")
                    If rsA.Fields("MAXVremeUnosaAnalize").Value Is Nothing Then
                        dtVremeUnosaAnalize = CDate("01.01.1900")
                    ElseIf IsDBNull(rsA.Fields("MAXVremeUnosaAnalize").Value) Then
                        dtVremeUnosaAnalize = CDate("01.01.1900")
                    ElseIf String.IsNullOrEmpty(rsA.Fields("MAXVremeUnosaAnalize").Value) Then
                        dtVremeUnosaAnalize = CDate("01.01.1900")
                    Else
                        dtVremeUnosaAnalize = rsA.Fields("MAXVremeUnosaAnalize").Value
                    End If

                    ' dEnd ends up as the largest of the four timestamps. For example, entry
                    ' 10:00, measurement 10:05, control 10:07 and analysis control null (1900)
                    ' give 10:07.
                    dEnd = dtVremeUnosaAnalize
                    If dtVremeMerenja > dEnd Then
                        dEnd = dtVremeMerenja
                    End If
                    If dtVremeKontrole > dEnd Then
                        dEnd = dtVremeKontrole
                    End If
                    If dtVremeKontroleAnalize > dEnd Then
                        dEnd = dtVremeKontroleAnalize
                    End If
                    ' The separators are stripped from the dd.MM.yyyy HH:mm:ss text, leaving the
                    ' digits in ddMMyyyyHHmmss order.
                    sEnd = dEnd.ToString("dd.MM.yyyy HH:mm:ss")
                    sEnd = Replace(Replace(Replace(Replace(sEnd, "-", ""), ":", ""), ".", ""), " ", "")
                End If
                rsA.Close()

                ' A static, read-only client cursor is used so RecordCount below reflects the full
                ' row count.
                rs = New ADODB.Recordset
                rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient
                rs.LockType = ADODB.LockTypeEnum.adLockReadOnly
                rs.CursorType = ADODB.CursorTypeEnum.adOpenStatic
                ' Inner joins require a protocol, a referral matched on both visit and RBr, an
                ' analysis and its catalog entry. Parameters, the controlling user and parameter
                ' definitions are left-joined, so an analysis without parameters still yields one
                ' row with null parameter columns.
                db = "SELECT Poseta.IID AS IIDPosete, PosetaUput.EksID AS IntIDUputa, PosetaUput.BrojUputa AS EksIDUputa, Poseta.BrojUzorka, " _
                    & "PosetaAnaliza.Analiza, PosetaAnaliza.EksID AS EksIDAnalize, PosetaAnaliza.VremeKontrole AS VremeKontroleAnalize, " _
                    & "PosetaAnaliza.IID AS IIDPA, " _
                    & "PosetaAnaliza.Kolicina, Analiza.ZURZZOSifra, " _
                    & "PosetaAnalizaHemPar.*, Korisnik.JMBG AS JMBGKontrolisao, HemPar.NumFormat, HemPar.Komentar, " _
                    & "HemPar.StilStampeNule, HemPar.NormalUCASElcase, HemPar.PrirodaVrednosti, " _
                    & "HemPar.Napomena AS NapomenaHP " _
                    & "FROM ((((((ProtokolPrijema WITH (NOLOCK) INNER JOIN Poseta WITH (NOLOCK) ON ProtokolPrijema.IID=Poseta.IIDProtokola) " _
                    & "INNER JOIN PosetaUput WITH (NOLOCK) ON Poseta.IID=PosetaUput.IIDPosete) " _
                    & "INNER JOIN PosetaAnaliza WITH (NOLOCK) ON PosetaUput.IIDPosete=PosetaAnaliza.IIDPosete AND PosetaUput.RBr=PosetaAnaliza.RBr) " _
                    & "INNER JOIN Analiza ON PosetaAnaliza.Analiza=Analiza.Analiza) " _
                    & "LEFT JOIN PosetaAnalizaHemPar WITH (NOLOCK) ON PosetaAnaliza.IID=PosetaAnalizaHemPar.IIDPoseteAnalize) " _
                    & "LEFT JOIN Korisnik ON PosetaAnalizaHemPar.Kontrolisao=Korisnik.Korisnik) " _
                    & "LEFT JOIN HemPar ON PosetaAnalizaHemPar.HemPar=HemPar.HemPar "
                ' g_WHERE is appended verbatim after AND, so it must hold a non-empty, valid SQL
                ' condition or the query fails and is only logged.
                db = db _
                    & " WHERE  Poseta.IID=" & i _
                    & " AND PosetaUput.RBr='" & Replace(sRBr, "'", "''") & "'" _
                    & " AND " & g_WHERE
                ' Rows are grouped by analysis and then ordered by parameter, each ascending by
                ' IID.
                db = db & " ORDER BY " _
                    & " CASE " _
                    & " WHEN (PosetaAnaliza.IID IS NULL) THEN 2" _
                    & " ELSE 1" _
                    & " END," _
                    & " PosetaAnaliza.IID ASC," _
                    & " PosetaAnalizaHemPar.IID ASC"
                On Error Resume Next
                rs.Open(db, conn)
                lErr = Err.Number
                sErr = Err.Description
                On Error GoTo 0
                If lErr = 0 Then
                    GetSysTime()
                    WF(g_LogFile, Now() & " Broj analiza/parametara: " & rs.RecordCount)
                    Dim sFileName As String
                    Dim dtED As Date
                    Dim sIIDs As String = ""
                    Dim sIIDsAP As String = ""

                    If rs.RecordCount > 0 Then

                        ' The file name is taken from the first row, because the cursor sits there
                        ' right after Open. A fresh GetSysTime() value keeps repeated exports of
                        ' the same visit from sharing a name.
                        sFileName = rs.Fields("IntIDUputa").Value & "_" _
                            & rs.Fields("EksIDUputa").Value & "_" _
                            & rs.Fields("IIDPosete").Value & "_" _
                            & sRBr & "_BrojUzorka_" _
                            & rs.Fields("BrojUzorka").Value & "_" _
                            & GetSysTime() & ".XML"
                        Dim sFileResults As String = g_RezultatiPath & "\" & sFileName

                        ' Builds two distinct, comma-joined ID lists: one for analyses (IIDPA) and
                        ' one for parameter rows (IID from PosetaAnalizaHemPar.*).
                        Do While rs.EOF = False
                            Dim aIID As Long = 0
                            On Error Resume Next
                            ' Errors are suppressed around each field read, so a failed read
                            ' leaves the ID at 0; zero IDs, including null parameter IIDs, are
                            ' never added.
                            aIID = zrNz(rs.Fields.Item("IIDPA").Value, 0)
                            On Error GoTo 0
                            If aIID <> 0 Then
                                ' Wrapping both sides in commas makes the test match whole IDs
                                ' only. For example, with sIIDs ",5,12", searching ",1," inside
                                ' ",,5,12," finds nothing, so 1 is added and not mistaken for part
                                ' of 12.
                                If InStr("," & sIIDs & ",", "," & aIID & ",") = 0 Then
                                    sIIDs = sIIDs & "," & aIID
                                End If
                            End If
                            Dim iIID As Long = 0
                            On Error Resume Next
                            iIID = zrNz(rs.Fields.Item("IID").Value, 0)
                            On Error GoTo 0
                            If iIID <> 0 Then
                                If InStr("," & sIIDsAP & ",", "," & iIID & ",") = 0 Then
                                    sIIDsAP = sIIDsAP & "," & iIID
                                End If
                            End If
                            rs.MoveNext()
                        Loop
                        ' Each list begins with a comma from the appends above; both pass through
                        ' zrTrim with "," before they are embedded in the IN clauses below.
                        sIIDs = zrTrim(sIIDs, ",", ";", False)
                        sIIDsAP = zrTrim(sIIDsAP, ",", ";", False)
                        ' An empty result clears both lists, so nothing is tagged as exported when
                        ' no XML was written.
                        sResults = NapraviResultXML(i, sIIDs, sIIDsAP, "WELROVIA", "")
                        If sResults <> "" Then
                            ' A copy under the same file name goes to the XML log folder only when
                            ' one is configured.
                            If g_XMLLogFolder <> "" Then
                                StringToFile(g_XMLLogFolder & "\" & sFileName, sResults, False)
                            End If
                            StringToFile(sFileResults, sResults, False)
                        Else
                            sIIDs = ""
                            sIIDsAP = ""
                        End If
                    End If
                    ' With zero rows the lists stay empty, so the updates below are skipped.
                    rs.Close()

                    ' A single timestamp is shared by both updates, so analyses and parameters
                    ' exported together carry the same time.
                    dtED = Now()
                    If sIIDs <> "" Then
                        ' Analyses are tagged 'E' with the export time; a failure is logged with
                        ' its SQL and not raised.
                        db = "UPDATE PosetaAnaliza SET EksImpEks='E',EksImpEksTime=" & zrSqlDate(dtED, SQLServer) _
                            & " WHERE PosetaAnaliza.IID IN(" & sIIDs & ")"
                        On Error Resume Next
                        conn.Execute(db)
                        If Err.Number <> 0 Then
                            WF(g_LogFile, Err.Number & " - " & Err.Description & vbCrLf & db)
                        End If
                        ' Parameter rows are tagged only inside the analysis branch, i.e. only
                        ' when at least one analysis ID was collected.
                        If sIIDsAP <> "" Then
                            On Error GoTo 0
                            db = "UPDATE PosetaAnalizaHemPar SET Tag='E',TagTime=" & zrSqlDate(dtED, SQLServer) _
                                & " WHERE PosetaAnalizaHemPar.IID IN(" & sIIDsAP & ")"
                            On Error Resume Next
                            conn.Execute(db)
                            If Err.Number <> 0 Then
                                WF(g_LogFile, Err.Number & " - " & Err.Description & vbCrLf & db)
                            End If
                            On Error GoTo 0
                        End If
                    End If
                Else
                    WF(g_LogFile, lErr & " - " & sErr & vbCrLf & db)
                End If
            Else
                WF(g_LogFile, lErr & " - " & sErr & vbCrLf & db)
            End If

            rsERezultat.MoveNext()
            ' Waits 200 ms between pairs.
            Threading.Thread.Sleep(200)
        Loop
        Return Nothing
    End Function
    ''' <summary>
    ''' Must run before PosaljiERezultat, which relies on g_LogFile, g_RezultatiPath, g_XMLLogFolder
    ''' and SQLServer set here. The culture formats are captured first so the startup log line can
    ''' report them.
    ''' </summary>
    Sub Pocetak()
        Dim cINI As String
        Dim cINIWELROVIA As String
        Dim cINIOptions As String
        Dim stmp As String
        Dim fileNames As String()
        Dim file As String

        ' This timestamp names the archive subfolder for earlier logs; stmp is reused later for
        ' INI values.
        stmp = Format(Now(), "yyyyMMddHHmmss")

        g_NumberDecimalSeparator = System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator.ToString
        g_DateFormat = System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.ShortDatePattern.ToString()
        g_TimeFormat = System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.LongTimePattern.ToString()

        bInTimer = False
        g_LogRbr = 1
        ' Trailing backslashes are trimmed from the base directory before "\LOGREZ" is appended,
        ' so the path never contains a doubled separator.
        g_LogFolder = zrRTrim(System.AppDomain.CurrentDomain.BaseDirectory, "\", ";", False) & "\" & "LOGREZ"

        Dim histLogFolder As String = g_LogFolder & "\" & stmp
        If Not System.IO.Directory.Exists(g_LogFolder) Then
            System.IO.Directory.CreateDirectory(g_LogFolder)
        End If
        If Not System.IO.Directory.Exists(histLogFolder) Then
            System.IO.Directory.CreateDirectory(histLogFolder)
        End If

        ' Only top-level .LOG files are moved into the archive, so each run starts with an empty
        ' log folder while earlier archive subfolders stay in place.
        fileNames = System.IO.Directory.GetFiles(g_LogFolder, "*.LOG", System.IO.SearchOption.TopDirectoryOnly)
        For Each file In fileNames
            My.Computer.FileSystem.MoveFile(file, histLogFolder & "\" & System.IO.Path.GetFileName(file))
        Next file

        ' With g_LogRbr = 1 this yields MedicRez0001.LOG.
        g_LogFile = g_LogFolder _
            & "\" & "MedicRez" _
            & Format(g_LogRbr, "0000") & ".LOG"
        ' Kill raises an error when the file is absent; that error is ignored.
        On Error Resume Next
        Kill(g_LogFile)
        On Error GoTo 0

        g_INIPath = IO.Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "MedicRez.INI")
        ' "[]" is appended so the last section is still followed by a "[", the end marker
        ' msSegment is given for every section.
        g_INI = System.IO.File.ReadAllText(g_INIPath) & vbCrLf & "[]"

        ' SQLServer is later passed to zrSqlDate when formatting the export time.
        SQLServer = 1
        cINI = msSegment(g_INI, "[WELNOVIK]", "[", False, 0) & vbCrLf

        cINIWELROVIA = msSegment(g_INI, "[WELROVIA]", "[", False, 0) & vbCrLf
        cINIOptions = msSegment(g_INI, "[OPTIONS]", "[", False, 0) & vbCrLf

        ' Logging is switched on for TRUE, D (case-insensitive) or a missing value; any other
        ' value leaves g_bLog as it was.
        stmp = msSegment(cINIOptions, "Log=", vbCrLf, False, 1)
        If UCase(stmp) = "TRUE" Or UCase(stmp) = "D" Or stmp = "" Then
            g_bLog = True
        End If
        g_XMLLogFolder = msSegment(cINIOptions, "XMLLogFolder=", vbCrLf, False, 1)
        g_RezultatiPath = msSegment(cINIWELROVIA, "RezultatiPath=", vbCrLf, False, 0)

        ' The value is given in seconds and converted to milliseconds, capped at 300000; 0,
        ' missing or non-numeric input (Val gives 0) means 60000. For example, 90 becomes 90000
        ' and 400 becomes 300000.
        stmp = msSegment(cINIOptions, "TimerInterval=", vbCrLf, False, 0)
        g_TimerInterval = Val(stmp)
        If g_TimerInterval = 0 Then
            g_TimerInterval = 60000
        Else
            g_TimerInterval = Val(stmp) * 1000
            If g_TimerInterval > 300000 Then
                g_TimerInterval = 300000
            End If
        End If
        ' Same conversion as above, but both the default and the cap are 120000.
        stmp = msSegment(cINIOptions, "TimerCheckInterval=", vbCrLf, False, 0)
        g_TimerCheckInterval = Val(stmp)
        If g_TimerCheckInterval = 0 Then
            g_TimerCheckInterval = 120000
        Else
            g_TimerCheckInterval = Val(stmp) * 1000
            If g_TimerCheckInterval > 120000 Then
                g_TimerCheckInterval = 120000
            End If
        End If
        stmp = msSegment(cINIOptions, "TimerCheckCount=", vbCrLf, False, 0)
        ' Zero or missing becomes 1; other values, including negatives, are kept as read.
        g_TimerCheckCount = Val(stmp)
        If g_TimerCheckCount = 0 Then
            g_TimerCheckCount = 1
        End If

        SQLServerName = ""
        SQLServerName = msSegment(cINI, "SQLServer=", vbCrLf, False, 0)
        DBName = msSegment(cINI, "DBName=", vbCrLf, False, 0)
        saPWD = msSegment(cINI, "saPWD=", vbCrLf, False, 0)

        stmp = msSegment(cINIOptions, "PoslovniceProtokola=", vbCrLf, False, 0)
        ' Spaces are removed so "1, 2" is stored as "1,2".
        g_sPoslovniceProtokola = Replace(Trim(stmp), " ", "")

        stmp = msSegment(cINIOptions, "VerifikacijaDelay=", vbCrLf, False, 0)
        ' Values above 60 are divided by 60, so 120 becomes 2; values up to 60 are kept as read.
        ' The five delays below follow the same rule.
        g_VerifikacijaDelay = Val(stmp)
        If g_VerifikacijaDelay > 60 Then
            g_VerifikacijaDelay = g_VerifikacijaDelay / 60
        End If

        stmp = msSegment(cINIOptions, "VerifikacijaHitanDelay=", vbCrLf, False, 0)
        g_VerifikacijaHitanDelay = Val(stmp)
        If g_VerifikacijaHitanDelay > 60 Then
            g_VerifikacijaHitanDelay = g_VerifikacijaHitanDelay / 60
        End If

        stmp = msSegment(cINIOptions, "VerifikacijaCriticalDelay=", vbCrLf, False, 0)
        g_VerifikacijaCriticalDelay = Val(stmp)
        If g_VerifikacijaCriticalDelay > 60 Then
            g_VerifikacijaCriticalDelay = g_VerifikacijaCriticalDelay / 60
        End If

        stmp = msSegment(cINIOptions, "StampaDelay=", vbCrLf, False, 0)
        g_StampaDelay = Val(stmp)
        If g_StampaDelay > 60 Then
            g_StampaDelay = g_StampaDelay / 60
        End If

        stmp = msSegment(cINIOptions, "StampaHitanDelay=", vbCrLf, False, 0)
        g_StampaHitanDelay = Val(stmp)
        If g_StampaHitanDelay > 60 Then
            g_StampaHitanDelay = g_StampaHitanDelay / 60
        End If

        stmp = msSegment(cINIOptions, "StampaCriticalDelay=", vbCrLf, False, 0)
        g_StampaCriticalDelay = Val(stmp)
        If g_StampaCriticalDelay > 60 Then
            g_StampaCriticalDelay = g_StampaCriticalDelay / 60
        End If

        ' When both main delays are zero, verification falls back to 15 (urgent 2, critical 15)
        ' and the print urgent and critical delays are cleared.
        If (g_StampaDelay = 0) And (g_VerifikacijaDelay = 0) Then
            g_StampaHitanDelay = 0
            g_StampaCriticalDelay = 0

            g_VerifikacijaDelay = 15
            g_VerifikacijaHitanDelay = 2
            g_VerifikacijaCriticalDelay = 15
        End If
        ' A missing urgent delay becomes 2 and a missing critical delay takes the main value; both
        ' are then capped at the main delay. For example, main 1 and urgent 0 gives urgent 2, then
        ' capped to 1.
        If g_VerifikacijaDelay <> 0 Then
            If g_VerifikacijaHitanDelay = 0 Then
                g_VerifikacijaHitanDelay = 2
            End If
            If g_VerifikacijaCriticalDelay = 0 Then
                g_VerifikacijaCriticalDelay = g_VerifikacijaDelay
            End If
            If g_VerifikacijaHitanDelay > g_VerifikacijaDelay Then
                g_VerifikacijaHitanDelay = g_VerifikacijaDelay
            End If
            If g_VerifikacijaCriticalDelay > g_VerifikacijaDelay Then
                g_VerifikacijaCriticalDelay = g_VerifikacijaDelay
            End If
        End If
        ' Print delays get the same defaults and caps as the verification delays above.
        If g_StampaDelay <> 0 Then
            If g_StampaHitanDelay = 0 Then
                g_StampaHitanDelay = 2
            End If
            If g_StampaCriticalDelay = 0 Then
                g_StampaCriticalDelay = g_StampaDelay
            End If
            If g_StampaHitanDelay > g_StampaDelay Then
                g_StampaHitanDelay = g_StampaDelay
            End If
            If g_StampaCriticalDelay > g_StampaDelay Then
                g_StampaCriticalDelay = g_StampaDelay
            End If
        End If

        WF(g_LogFile, Now() & " Počeo...NumberDecimalSeparator= " & g_NumberDecimalSeparator _
  & " DateFormat= " & g_DateFormat _
  & " TimeFormat= " & g_TimeFormat)

    End Sub
End Module
