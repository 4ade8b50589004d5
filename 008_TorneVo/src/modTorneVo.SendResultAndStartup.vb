Imports ADODB
Imports System.IO
Imports System.Security.Cryptography.X509Certificates


Partial Module modTorneVo


    ''' <summary>
    ''' Takes the IID-RBr pairs that DajKandidateZaESlanje returns, reloads each pair's analysis and
    ''' parameter rows, posts them as JSON, and marks those rows as exported once the post is
    ''' confirmed. Because the recordset is passed ByRef and advanced to EOF, the caller's cursor is
    ''' used up. The query reuses g_WHERE from the last DajKandidateZaESlanje call; if g_WHERE is
    ''' empty, the SQL ends in a bare AND and the open fails.
    ''' </summary>
    Function PosaljiERezultat(ByRef rsERezultat As ADODB.Recordset)

        Dim sSQL As String
        Dim rsA As ADODB.Recordset
        Dim lIID As Long
        Dim sRBr As String

        ' These comma-joined ID lists, one per pair, feed the UPDATE ... IN (...) statements
        ' below. Emptying either list is how a failed step stops the rows from being marked.
        Dim sIIDPARun As String
        Dim sIIDPAHPRun As String

        Dim lIIDPA As Long
        Dim lIIDPAHP As Long

        Dim JSONData As String

        Dim errDescription As String

        Dim errNumber As Long
        Dim dIzmena As Date

        sIIDPARun = ""
        sIIDPAHPRun = ""

        GetSysTime()

        ' Forces a fresh connection attempt and retries every second with no limit, so this call
        ' blocks until OpenConn succeeds.
        g_bConnOpen = False
        WF(g_LogFile, Now & " Slanje dohvacenih kandidata - otvaranje konekcije na NexTLAB bazu...")
        Do While Not g_bConnOpen
            g_bConnOpen = OpenConn
            If Not g_bConnOpen Then
                System.Threading.Thread.Sleep(1000)
            End If
        Loop


        'PROLAZIMO KROZ REZULTATE

        Do While Not rsERezultat.EOF
            lIID = zrNz(rsERezultat.Fields("IID").Value, 0)
            sRBr = zrNz(rsERezultat.Fields("RBr").Value, "")

            rsA = New ADODB.Recordset
            rsA.CursorLocation = CursorLocationEnum.adUseClient
            rsA.LockType = LockTypeEnum.adLockReadOnly
            rsA.CursorType = ADODB.CursorTypeEnum.adOpenStatic

            ' Uses the same inner joins as the candidate query plus LEFT JOINs to Korisnik and
            ' HemPar, so parameter rows with no matching user or HemPar row are still returned,
            ' with nulls in those columns.
            sSQL = "SELECT ProtokolPrijema.Datum, Poseta.IID AS IIDPosete, Poseta.Prezime, Poseta.Ime, PosetaUput.BrojUputa, Poseta.BrojUzorka, " _
                & "PosetaAnaliza.Analiza, PosetaAnaliza.EksID AS EksIDAnalize, " _
                & "PosetaAnaliza.VremeKontrole AS VremeKontroleAnalize, " _
                & "PosetaAnaliza.IID AS IIDPA, PosetaAnaliza.Kolicina, " _
                & "Analiza.ZURZZOSifra, PosetaAnalizaHemPar.*, " _
                & "Korisnik.JMBG AS JMBGKontrolisao, HemPar.NumFormat, HemPar.Komentar, HemPar.StilStampeNule, " _
                & "HemPar.NormalUCASElcase, HemPar.PrirodaVrednosti, HemPar.Napomena AS NapomenaHP " _
                & "FROM ((((((ProtokolPrijema WITH (NOLOCK) " _
                & "INNER JOIN Poseta WITH (NOLOCK) ON ProtokolPrijema.IID=Poseta.IIDProtokola) " _
                & "INNER JOIN PosetaUput WITH (NOLOCK) ON Poseta.IID=PosetaUput.IIDPosete) " _
                & "INNER JOIN PosetaAnaliza WITH (NOLOCK) ON PosetaUput.IIDPosete=PosetaAnaliza.IIDPosete AND PosetaUput.RBr=PosetaAnaliza.RBr) " _
                & "INNER JOIN Analiza ON PosetaAnaliza.Analiza=Analiza.Analiza) " _
                & "INNER JOIN PosetaAnalizaHemPar WITH (NOLOCK) ON PosetaAnaliza.IID=PosetaAnalizaHemPar.IIDPoseteAnalize) " _
                & "LEFT JOIN Korisnik ON PosetaAnalizaHemPar.Kontrolisao=Korisnik.Korisnik) " _
                & "LEFT JOIN HemPar ON PosetaAnalizaHemPar.HemPar=HemPar.HemPar "
            ' Appending g_WHERE repeats the candidate filter for this one visit and referral, so
            ' only parameters that still qualify are sent. Rows already tagged 'E' drop out
            ' because of the Tag<>'E' condition.
            sSQL = sSQL _
                & " WHERE  Poseta.IID=" & lIID _
                & " AND PosetaUput.RBr='" & Replace(sRBr, "'", "''") & "' AND " & g_WHERE
            ' Sorting by analysis IID and then parameter IID keeps the collected ID lists, and the
            ' JSON built from them, in a stable order.
            sSQL = sSQL _
                & " ORDER BY  CASE  WHEN (PosetaAnaliza.IID IS NULL) THEN 2 ELSE 1 END, PosetaAnaliza.IID ASC, PosetaAnalizaHemPar.IID ASC"
            ' The open's error is captured into errNumber, so a bad query is logged in the Else
            ' branch and the loop moves on to the next pair instead of raising.
            On Error Resume Next
            rsA.Open(sSQL, conn)
            errNumber = Err.Number
            errDescription = Err.Description
            On Error GoTo 0
            If errNumber = 0 Then
                GetSysTime()
                WF(g_LogFile, Now & " Broj analiza/parametara: " & rsA.RecordCount)
                sIIDPARun = ""
                sIIDPAHPRun = ""
                If rsA.RecordCount > 0 Then
                    Dim sFileName As String
                    Dim sFilePath As String
                    ' The file name is built from the first row's visit date, surname plus name
                    ' run through ConvertString, referral number, visit IID, RBr, sample number
                    ' and a GetSysTime value. The same name is used for both the log copy and the
                    ' archive copy.
                    Dim sImePrezime As String = ConvertString("" & rsA.Fields("Prezime").Value & "" & rsA.Fields("Ime").Value, TextType.LAT1250, TextType.AMERICKI, False)
                    Dim sDatumPosete As String = Format(rsA.Fields("Datum").Value, "yyyyMMdd")
                    Dim sBrojUputa As String = "" & rsA.Fields("BrojUputa").Value
                    sFileName = sDatumPosete & "_" & sImePrezime & "_BrojUputa_" & sBrojUputa & "_IIDPosete_" & rsA.Fields("IIDPosete").Value & "_" & sRBr & "_BrojUzorka_" & rsA.Fields("BrojUzorka").Value & "_" & GetSysTime() & ".JSON"
                    sFilePath = g_LogFolder & "\" & sFileName
                    'BROJAC PROLAZIMA KROZ PARAMETRE
                    Do While Not rsA.EOF

                        ' lIIDPA is reset before the guarded read, so a failing field read under
                        ' Resume Next leaves 0 and the row adds nothing.
                        lIIDPA = 0
                        On Error Resume Next
                        lIIDPA = zrNz(rsA.Fields("IIDPA").Value, 0)
                        On Error GoTo 0
                        If lIIDPA <> 0 Then
                            ' Wrapping both the list and the ID in commas makes the match exact.
                            ' For example, the list ",5,112" becomes ",,5,112,", which does not
                            ' contain ",12,", so 12 is added; a second 112 is found and skipped.
                            If InStr("," & sIIDPARun & ",", "," & lIIDPA & ",") = 0 Then
                                sIIDPARun = sIIDPARun & "," & lIIDPA
                            End If
                        End If

                        lIIDPAHP = 0

                        On Error Resume Next
                        ' The IID column here comes from PosetaAnalizaHemPar.*, so it is the
                        ' parameter row's own ID, not the visit's.
                        lIIDPAHP = zrNz(rsA.Fields("IID").Value, 0)
                        On Error GoTo 0
                        If lIIDPAHP <> 0 Then
                            If InStr("," & sIIDPAHPRun & ",", "," & lIIDPAHP & ",") = 0 Then
                                sIIDPAHPRun = sIIDPAHPRun & "," & lIIDPAHP
                            End If
                        End If

                        rsA.MoveNext()
                    Loop
                    ' Both lists start with a comma, for example ",5,12". zrTrim is given the
                    ' comma before the text goes into IN (...).
                    sIIDPARun = zrTrim(sIIDPARun, ",", ";", False)
                    sIIDPAHPRun = zrTrim(sIIDPAHPRun, ",", ";", False)

                    'KREIRAJ JSON FILE

                    JSONData = NapraviResultJSON(lIID, sIIDPARun, sIIDPAHPRun, "GALVEREN", "" & rsERezultat.Fields("RBr").Value)

                    If JSONData <> "" Then

                        ' When logging is on, the payload is written to g_LogFolder before the
                        ' send, so it exists even if the send fails.
                        If g_bLog Then
                            StringToFile(sFilePath, JSONData, False)
                        End If

                        Dim objHttp As Object
                        Dim sURL As String

                        objHttp = Nothing
                        sURL = IZISRSURL & "/ords/ekarton/elab/v3/results"
                        ' A new ServerXMLHTTP object is made for each request, and option 3
                        ' selects the client certificate named by IZISRSCERT.
                        objHttp = CreateObject("MSXML2.ServerXMLHTTP.6.0")
                        objHttp.setOption(3, IZISRSCERT)
                        objHttp.open("POST", sURL)

                        Dim sVer As String
                        Dim sResponse As String
                        Dim bUspesnoUloeno As Boolean

                        WF(g_LogFile, vbCrLf & "Pred slanje uputnice " & sBrojUputa & vbCrLf)
                        ' If send or Status raises, sVer and sResponse stay empty, and the check
                        ' below falls through to the order lookup.
                        On Error Resume Next
                        sVer = ""
                        sResponse = ""
                        objHttp.send(JSONData)
                        sVer = objHttp.Status
                        errNumber = Err.Number
                        sResponse = objHttp.responseText
                        WF(g_LogFile, vbCrLf & "Nakon slanja uputnice " & sBrojUputa & "status:" & sVer & " response: " & vbCrLf & sResponse & IIf(Err.Number <> 0, vbCrLf & Err.Description, ""))
                        On Error GoTo 0
                        bUspesnoUloeno = False
                        ' The post counts as accepted when the response text contains Uspjesno or
                        ' Uspješno in any case, or the status is 200. Any other outcome queries
                        ' the order itself.
                        If InStr(sResponse, "Uspjesno", CompareMethod.Text) > 0 Or InStr(sResponse, "Uspješno", CompareMethod.Text) > 0 Or sVer = "200" Then
                            bUspesnoUloeno = True
                        Else

                            objHttp = Nothing
                            ' The order is looked up by institution code and referral number, not
                            ' by visit IID.
                            sURL = IZISRSURL & "/ords/ekarton/elab/v3/orders?p_ou_id=" & g_sIZISRSSifraUstanove & "&p_order_id=" & sBrojUputa
                            objHttp = CreateObject("MSXML2.ServerXMLHTTP.6.0")
                            objHttp.setOption(3, IZISRSCERT)
                            objHttp.open("GET", sURL)

                            WF(g_LogFile, vbCrLf & "Pred upit za uputnicu " & sBrojUputa & vbCrLf)
                            On Error Resume Next
                            sVer = ""
                            sResponse = ""
                            objHttp.send("")
                            sVer = objHttp.Status
                            errNumber = Err.Number
                            sResponse = objHttp.responseText
                            WF(g_LogFile, vbCrLf & "Nakon upita za uputnicu " & sBrojUputa & "status:" & sVer & " response: " & vbCrLf & sResponse & IIf(Err.Number <> 0, vbCrLf & Err.Description, ""))
                            On Error GoTo 0

                            ' The status field is uppercased, so "r" and "R" both count as
                            ' accepted; any other value, or a missing field, leaves the pair
                            ' unaccepted.
                            sVer = UCase(GetJSONVal(sResponse, "status", False))
                            If sVer = "R" Then
                                bUspesnoUloeno = True
                            End If
                        End If

                        ' Only an accepted send is archived to g_JSONLogFolder. Otherwise both
                        ' lists are cleared, the rows keep their tags, and they still match
                        ' g_WHERE on a later candidate query.
                        If bUspesnoUloeno Then
                            If g_JSONLogFolder <> "" Then
                                StringToFile(g_JSONLogFolder & "\" & sFileName, JSONData, False)
                            End If
                        Else
                            sIIDPARun = ""
                            sIIDPAHPRun = ""
                        End If

                    End If ' sJSONData <> ""

                End If 'rsA.RecordCount > 0
            Else
                ' A failed query is logged with its SQL, and clearing the lists skips the UPDATEs
                ' for this pair.
                WF(g_LogFile, errNumber & " - " & errDescription & vbCrLf & sSQL)
                sIIDPARun = ""
                sIIDPAHPRun = ""
            End If 'errNumber = 0

            ' Both UPDATEs share one timestamp, so the analysis and parameter rows of a pair carry
            ' the same export time.
            dIzmena = Now

            ' Parameter rows are tagged only inside this branch, so a pair with no analysis IDs
            ' tags none of its parameters. Setting Tag='E' is what keeps them out of later
            ' candidate queries.
            If sIIDPARun <> "" Then
                sSQL = "UPDATE PosetaAnaliza" _
                    & " Set EksImpEks='E',EksImpEksTime=" & zrSqlDate(dIzmena, SQLServer) _
                    & " WHERE PosetaAnaliza.IID IN(" & sIIDPARun & ")"

                ' UPDATE errors are logged and the loop continues with the next pair; nothing is
                ' rolled back.
                On Error Resume Next
                conn.Execute(sSQL)
                If Err.Number <> 0 Then
                    WF(g_LogFile, Err.Number & " - " & Err.Description & vbCrLf & sSQL)
                End If
                If sIIDPAHPRun <> "" Then
                    On Error GoTo 0
                    sSQL = "UPDATE PosetaAnalizaHemPar" _
                        & " SET Tag='E',TagTime=" & zrSqlDate(dIzmena, SQLServer) _
                        & " WHERE PosetaAnalizaHemPar.IID IN(" & sIIDPAHPRun & ")"
                    On Error Resume Next
                    conn.Execute(sSQL)
                    If Err.Number <> 0 Then
                        WF(g_LogFile, Err.Number & " - " & Err.Description & vbCrLf & sSQL)
                    End If

                    On Error GoTo 0
                End If
            End If 'sIIDPARun <> "" 
            ' rsA is closed only if it is open, because a failed Open leaves it closed.
            If rsA.State = ObjectStateEnum.adStateOpen Then
                rsA.Close()
            End If
            rsERezultat.MoveNext()
            ' Waits 200 ms between pairs, so each pair adds at least that delay to a batch.
            System.Threading.Thread.Sleep(200)
        Loop
    End Function

    ''' <summary>
    ''' Runs once at start. It reads the culture's number and date formats, moves old logs into a
    ''' per-start subfolder, then reads TorneVo.INI to set the logging, timer, database, branch,
    ''' delay and service URL globals that the send and candidate routines read.
    ''' </summary>
    Sub Pocetak(ByRef mvTimer As Timers.Timer)
        Dim sSegment As String
        Dim sINISegment As String
        Dim sTemp As String

        ' The timestamp has 14 digits (yyyyMMddHHmmss) and names this start's archive subfolder,
        ' so each restart gets its own.
        Dim sTS As String = Format(Now, "yyyyMMddHHmmss")

        g_NumberDecimalSeparator = System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator.ToString
        g_DateFormat = System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.ShortDatePattern.ToString
        g_TimeFormat = System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.LongTimePattern.ToString

        bInTimer = False

        g_LogRbr = 1

        g_LogFolder = zrRTrim(AppDomain.CurrentDomain.BaseDirectory, "\", ";", False) & "\LOGREZ"
        Dim g_LogFolderOD As String = g_LogFolder & "\" & sTS

        If Not Directory.Exists(g_LogFolder) Then
            Directory.CreateDirectory(g_LogFolder)
        End If

        If Not Directory.Exists(g_LogFolderOD) Then
            Directory.CreateDirectory(g_LogFolderOD)
        End If

        ' Only top-level *.LOG files are moved, so JSON copies written to g_LogFolder stay where
        ' they are.
        Dim files As String() = Directory.GetFiles(g_LogFolder, "*.LOG", SearchOption.TopDirectoryOnly)
        For Each sTemp In files

            My.Computer.FileSystem.MoveFile(sTemp, g_LogFolderOD & "\" & Path.GetFileName(sTemp))
        Next

        ' g_LogRbr was just set to 1, so every run logs to TorneVo0001.LOG. Kill runs under Resume
        ' Next, so a missing file is ignored.
        g_LogFile = g_LogFolder & "\TorneVo" & Format(g_LogRbr, "0000") & ".LOG"

        On Error Resume Next
        Kill(g_LogFile)
        On Error GoTo 0

        g_INIPath = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TorneVo.INI")
        ' Appending "[]" gives the last INI section a following "[" to stop at when segments are
        ' read up to "[".
        g_INI = System.IO.File.ReadAllText(g_INIPath) & vbCrLf & "[]"

        SQLServer = 1
        sINISegment = msSegment(g_INI, "[NEXTLAB]", "[", False, 0) & vbCrLf

        sSegment = msSegment(g_INI, "[OPTIONS]", "[", False, 0) & vbCrLf

        sTemp = msSegment(sSegment, "Log=", vbCrLf, False, 1)
        ' A value of TRUE or D, or a missing value, turns logging on; any other value leaves
        ' g_bLog as it was.
        If UCase(sTemp) = "TRUE" Or UCase(sTemp) = "D" Or sTemp = "" Then
            g_bLog = True
        End If

        g_JSONLogFolder = msSegment(sSegment, "JSONLogFolder=", vbCrLf, False, 1)

        ' The value is read as seconds. Zero, missing or non-numeric text (Val gives 0) means
        ' 60000 ms; otherwise it is multiplied by 1000 and capped at 300000. For example, 30 gives
        ' 30000 and 600 gives 300000.
        sTemp = msSegment(sSegment, "TimerInterval=", vbCrLf, False, 0)
        g_TimerInterval = Val(sTemp)
        If g_TimerInterval = 0 Then
            g_TimerInterval = 60000 '1 min
        Else
            g_TimerInterval = Val(sTemp) * 1000
            If g_TimerInterval > 60000 * 5 Then '5 min
                g_TimerInterval = 60000 * 5
            End If
        End If

        ' Works the same way with a 120000 ms default and cap. For example, 90 gives 90000 and 200
        ' gives 120000.
        sTemp = msSegment(sSegment, "TimerCheckInterval=", vbCrLf, False, 0)
        g_TimerCheckInterval = Val(sTemp)
        If g_TimerCheckInterval = 0 Then
            g_TimerCheckInterval = 120000 '2 min
        Else
            g_TimerCheckInterval = Val(sTemp) * 1000
            If g_TimerCheckInterval > 120000 Then '2min
                g_TimerCheckInterval = 120000 '2min
            End If
        End If

        ' A zero or missing count becomes 1, so at least one check is always configured.
        sTemp = msSegment(sSegment, "TimerCheckCount=", vbCrLf, False, 0)
        g_TimerCheckCount = Val(sTemp)
        If g_TimerCheckCount = 0 Then
            g_TimerCheckCount = 1
        End If

        SQLServerName = ""
        SQLServerName = msSegment(sINISegment, "SQLServer=", vbCrLf, False, 0)
        DBName = msSegment(sINISegment, "DBName=", vbCrLf, False, 0)
        saPWD = msSegment(sINISegment, "saPWD=", vbCrLf, False, 0)

        sTemp = msSegment(sSegment, "PoslovniceProtokola=", vbCrLf, False, 0)
        ' All spaces are removed, so "01, 05" becomes "01,05" before the candidate query turns it
        ' into an IN list.
        g_sPoslovniceProtokola = Replace(Trim(sTemp), " ", "")

        sTemp = msSegment(sSegment, "VerifikacijaDelay=", vbCrLf, False, 0)
        ' Values above 60 are divided by 60, while values up to 60 are kept. For example, 900
        ' becomes 15, 60 stays 60, and 61 becomes about 1.02. The same rule applies to the other
        ' five delays.
        g_VerifikacijaDelay = Val(sTemp)
        If g_VerifikacijaDelay > 60 Then
            g_VerifikacijaDelay = g_VerifikacijaDelay / 60
        End If
        sTemp = msSegment(sSegment, "VerifikacijaHitanDelay=", vbCrLf, False, 0)
        g_VerifikacijaHitanDelay = Val(sTemp)
        If g_VerifikacijaHitanDelay > 60 Then
            g_VerifikacijaHitanDelay = g_VerifikacijaHitanDelay / 60
        End If
        sTemp = msSegment(sSegment, "VerifikacijaCriticalDelay=", vbCrLf, False, 0)
        g_VerifikacijaCriticalDelay = Val(sTemp)
        If g_VerifikacijaCriticalDelay > 60 Then
            g_VerifikacijaCriticalDelay = g_VerifikacijaCriticalDelay / 60
        End If
        sTemp = msSegment(sSegment, "StampaDelay=", vbCrLf, False, 0)
        g_StampaDelay = Val(sTemp)
        If g_StampaDelay > 60 Then
            g_StampaDelay = g_StampaDelay / 60
        End If
        sTemp = msSegment(sSegment, "StampaHitanDelay=", vbCrLf, False, 0)
        g_StampaHitanDelay = Val(sTemp)
        If g_StampaHitanDelay > 60 Then
            g_StampaHitanDelay = g_StampaHitanDelay / 60
        End If
        sTemp = msSegment(sSegment, "StampaCriticalDelay=", vbCrLf, False, 0)
        g_StampaCriticalDelay = Val(sTemp)
        If g_StampaCriticalDelay > 60 Then
            g_StampaCriticalDelay = g_StampaCriticalDelay / 60
        End If

        ' If both base delays are 0, verification gets the defaults 15, 2 and 15, and the urgent
        ' and critical print delays are zeroed.
        If g_StampaDelay = 0 And g_VerifikacijaDelay = 0 Then
            g_StampaHitanDelay = 0
            g_StampaCriticalDelay = 0
            g_VerifikacijaDelay = 15
            g_VerifikacijaHitanDelay = 2
            g_VerifikacijaCriticalDelay = 15
        End If

        ' A missing urgent delay defaults to 2 and a missing critical delay to the base delay, and
        ' both are then capped at the base. For example, base 1 with urgent 0 gives 2, then the
        ' cap makes it 1.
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

        ' Print delays follow the same defaulting and capping rules as the verification delays.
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

        ' The production URL is the default and Test=D switches to the test URL. A non-empty
        ' IZISRSURL overrides both, while sTest is set to N for the log line.
        IZISRSURL = IZISRSPRODUCTIONURL

        Dim sTest As String

        sTest = msSegment(sSegment, "Test=", vbCrLf, False, 0)
        If sTest = "D" Then
            IZISRSURL = IZISRSTESTURL
        Else
            sTest = "N"
        End If
        sTemp = msSegment(sSegment, "IZISRSURL=", vbCrLf, False, 0)
        If sTemp <> "" Then IZISRSURL = sTemp

        WF(g_LogFile, Now & " Počeo... TestRežim=" & sTest & " NumberDecimalSeparator= " & g_NumberDecimalSeparator & " DateFormat= " & g_DateFormat & " TimeFormat= " & g_TimeFormat)
    End Sub
End Module
