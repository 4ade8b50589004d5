' Sends lab results for a batch of visits as HL7 ORU^R01 messages and records the delivery outcome
' back in the database. PosaljiERezultat first calls OpenConn once a second until it succeeds.
' Then, for each visit row in the passed recordset, it loads patient and referral data, takes the
' latest of four aggregated times, and builds MSH, PID and PV1 segments. It walks the visit's
' analysis and parameter rows in analysis order, emitting one ORC/OBR group per analysis with OBX
' lines per parameter and a closing LUSLUGA quantity OBX, and marks each row 'O' as it goes. An
' optional PDF group is appended, the message goes out through SendMsg, and the reply is mapped to
' a one-letter status written over the 'O' marks, with repeated partial replies counted in
' g_rsPartial.
Partial Module modTelreNix


    ''' <summary>
    ''' Consumes rsERezultat by moving it to EOF, so each row needs an IID field holding a
    ''' Poseta.IID. No return value is assigned; the work shows only in database updates, the shared
    ''' status globals and the calls made with g_LogFile.
    ''' </summary>
    Function PosaljiERezultat(ByRef rsERezultat As ADODB.Recordset)

        Dim sSQL As String
        Dim rsPoseta As ADODB.Recordset
        Dim rsAnalize As ADODB.Recordset
        Dim sERezultat As String
        Dim sERezultatAnaliza As String
        Dim sERezatlatParametar As String
        Dim sTemp As String
        Dim sTeloPoruke As String
        Dim sEksIDPosete As String
        Dim sStatus As String
        Dim sStatusPosete As String
        Dim lErr As Long
        Dim sErr As String
        Dim sEksImpMsgID As String
        Dim lIIDPA As Long
        Dim iPosetaIndeks As Long
        Dim iAnalizaIndeks As Long
        Dim sIIDPosetaSve As String

        Dim sTip As String
        Dim sJMBGKontrolisao As String
        Dim sZURZZOAnaliza As String
        Dim lKolicina As Long

        Dim sVrednostT As String
        Dim dVrednostN As Double
        Dim sZnak As String


        Dim dDonjaGranica As Double
        Dim dGornjaGranica As Double
        Dim sDonjaGranica As String
        Dim sGornjaGranica As String
        Dim sDeskriptor As String


        Dim sRezultat As String
        Dim sGranice As String

        Dim sMCB As String
        Dim sMCBImaHemPar As String

        Dim sVremeKontrole As String
        Dim dVremeKontrole As Date
        Dim dMAXVremeKontrole As Date
        Dim dMAXVremeKontroleAnalize As Date
        Dim dMAXVremeUnosaAnalize As Date
        Dim dMAXVremeMerenja As Date


        Dim rsKontrolisao As ADODB.Recordset

        Dim sPrirodaVrednostiNalaz As String

        Dim sPDFFileName As String
        Dim sPDFFileEncoded As String
        Dim sPDFFile As String
        Dim sOBXPDF As String

        Dim sFormatZaAnalizuParametar As String
        Dim sStilStampeNule As String

        Dim dVremeKontrolePrebacaj As Date
        ' For the first visit this value becomes the MSH control ID. It is replaced while each
        ' visit's body is built, so a later visit's MSH carries the value taken during the visit
        ' before it, while its own ORC and OBR segments get a fresh one.
        sEksImpMsgID = GetSysTime()


        ' Forcing the flag to False makes the loop below always call OpenConn, retried once a
        ' second with no upper limit, so the function blocks until a connection opens.
        g_bConnOpen = False

        WF(g_LogFile, Now() & " Slanje dohvacenih kandidata - otvaranje konekcije na WelnoVik bazu...")

        Do While g_bConnOpen = False
            g_bConnOpen = OpenConn()
            If g_bConnOpen = False Then
                System.Threading.Thread.Sleep(1000)
            End If
        Loop

        ' Per-visit counters and lists are reset here because they build up across the analyses of
        ' one visit only; sIIDPosetaSve collects the PosetaAnaliza IIDs whose status is written
        ' after the send.
        Do While Not rsERezultat.EOF
            sIIDPosetaSve = ""
            sZURZZOAnaliza = ""
            lKolicina = 0
            iPosetaIndeks = 0
            iAnalizaIndeks = 0

            WF(g_LogFile, Now & " Dohvatanje podataka za Posetu IIDPosete=" & rsERezultat.Fields("IID").Value)

            ' The inner joins to Lekar and Odeljenje mean that a visit whose referring doctor or
            ' department has no matching row returns nothing and falls into the no-information
            ' branch; rows flagged Brisan='D' are excluded.
            sSQL = "SELECT ProtokolPrijema.Datum,ProtokolPrijema.Poslovnica,Poseta.*, Lekar.JMBG AS JMBGLekaraUputa,Lekar.PrezimeIme AS PrezimeImeLekaraUputa,Odeljenje.Naziv AS NazivOdeljenjaUputa FROM ((ProtokolPrijema WITH (NOLOCK) INNER JOIN Poseta WITH (NOLOCK) ON ProtokolPrijema.IID=Poseta.IIDProtokola) INNER JOIN Lekar ON Poseta.LekarUputa=Lekar.Lekar) INNER JOIN Odeljenje ON Poseta.OdeljenjeUputa=Odeljenje.Odeljenje WHERE Poseta.IID=" & rsERezultat.Fields("IID").Value & " AND Poseta.Brisan<>'D'"

            rsPoseta = New ADODB.Recordset
            rsPoseta.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            rsPoseta.LockType = ADODB.LockTypeEnum.adLockOptimistic
            rsPoseta.CursorType = ADODB.CursorTypeEnum.adOpenKeyset

            ' Errors from Open are captured into lErr and sErr instead of being raised, and the
            ' branches below choose between logging and processing from lErr.
            On Error Resume Next
            rsPoseta.Open(sSQL, conn)
            lErr = Err.Number
            sErr = Err.Description
            On Error GoTo 0

            If lErr = 0 Then
                ' Detaching the client-side cursor keeps the visit row readable while the same
                ' connection runs the other queries and updates of this iteration.
                rsPoseta.ActiveConnection = Nothing
                If Not (rsPoseta.BOF Or rsPoseta.EOF) Then
                    WF(g_LogFile, Now() & " Pacijent: BrojUputa=" & rsPoseta("BrojUputa").Value & " JMBG=" & rsPoseta("JMBG").Value & " BZK=" & rsPoseta("BZK").Value & " LBO=" & rsPoseta("LBO").Value & " PrezimeIme=" & rsPoseta("Prezime").Value & " " & rsPoseta("Ime").Value & " DatumProtokola=" & rsPoseta("Datum").Value & " BrojUzorka=" & rsPoseta("BrojUzorka").Value & " MCBBrojUzorka=" & rsPoseta("MCBBrojUzorka").Value)

                    ' BrojUputa is the external visit ID placed in PV1, ORC and OBR.
                    sEksIDPosete = "" & rsPoseta("BrojUputa").Value

                    ' Returns one aggregate row of four latest timestamps over the visit's
                    ' analyses. The condition on the left-joined parameter table keeps analyses
                    ' with no parameters (IID IS NULL). Otherwise it keeps only parameters with
                    ' Kontrolisan and Izmeren both '4', Stampa not 'N', and not deleted.
                    sSQL = "SELECT MAX(PosetaAnalizaHemPar.VremeKontrole) AS MAXVremeKontrole, MAX(PosetaAnaliza.VremeKontrole) AS MAXVremeKontroleAnalize, MAX(PosetaAnaliza.VremeAddNew) AS MAXVremeUnosaAnalize, MAX(PosetaAnalizaHemPar.VremeMerenja) AS MAXVremeMerenja FROM PosetaAnaliza WITH (NOLOCK) LEFT JOIN PosetaAnalizaHemPar WITH (NOLOCK) ON PosetaAnaliza.IID=PosetaAnalizaHemPar.IIDPoseteAnalize WHERE PosetaAnaliza.IIDPosete=" & rsERezultat.Fields("IID").Value & " AND PosetaAnaliza.Brisan<>'D' AND PosetaAnaliza.IID<>0 AND ((PosetaAnalizaHemPar.Kontrolisan='4' AND PosetaAnalizaHemPar.Izmeren='4' AND PosetaAnalizaHemPar.Stampa<>'N' AND PosetaAnalizaHemPar.Brisan<>'D' AND PosetaAnalizaHemPar.IID<>0) OR PosetaAnalizaHemPar.IID IS NULL) "

                    rsAnalize = New ADODB.Recordset
                    rsAnalize.CursorLocation = ADODB.CursorLocationEnum.adUseClient
                    rsAnalize.LockType = ADODB.LockTypeEnum.adLockOptimistic
                    rsAnalize.CursorType = ADODB.CursorTypeEnum.adOpenKeyset

                    On Error Resume Next
                    rsAnalize.Open(sSQL, conn)
                    lErr = Err.Number
                    sErr = Err.Description
                    On Error GoTo 0

                    rsAnalize.ActiveConnection = Nothing

                    If lErr = 0 Then
                        sVremeKontrole = ""
                        dVremeKontrole = Now()
                        ' Each of the four maxima falls back to the same early floor date when it
                        ' is Nothing, DBNull or empty, so a missing time never wins the
                        ' comparisons below.
                        If Not (rsAnalize.BOF Or rsAnalize.EOF) Then
                            dMAXVremeKontrole = CDate("01.01.1900")
                            If rsAnalize("MAXVremeKontrole").Value Is Nothing Then
                                dMAXVremeKontrole = CDate("01.01.1900")
                            ElseIf IsDBNull(rsAnalize("MAXVremeKontrole").Value) Then
                                dMAXVremeKontrole = CDate("01.01.1900")
                            ElseIf String.IsNullOrEmpty(rsAnalize("MAXVremeKontrole").Value) Then
                                dMAXVremeKontrole = CDate("01.01.1900")
                            Else
                                dMAXVremeKontrole = rsAnalize("MAXVremeKontrole").Value
                            End If

                            dMAXVremeMerenja = CDate("01.01.1900")
                            If rsAnalize("MAXVremeMerenja").Value Is Nothing Then
                                dMAXVremeMerenja = CDate("01.01.1900")
                            ElseIf IsDBNull(rsAnalize("MAXVremeMerenja").Value) Then
                                dMAXVremeMerenja = CDate("01.01.1900")
                            ElseIf String.IsNullOrEmpty(rsAnalize("MAXVremeMerenja").Value) Then
                                dMAXVremeMerenja = CDate("01.01.1900")
                            Else
                                dMAXVremeMerenja = rsAnalize("MAXVremeMerenja").Value
                            End If

                            dMAXVremeKontroleAnalize = CDate("01.01.1900")
                            If rsAnalize("MAXVremeKontroleAnalize").Value Is Nothing Then
                                dMAXVremeKontroleAnalize = CDate("01.01.1900")
                            ElseIf IsDBNull(rsAnalize("MAXVremeKontroleAnalize").Value) Then
                                dMAXVremeKontroleAnalize = CDate("01.01.1900")
                            ElseIf String.IsNullOrEmpty(rsAnalize("MAXVremeKontroleAnalize").Value) Then
                                dMAXVremeKontroleAnalize = CDate("01.01.1900")
                            Else
                                dMAXVremeKontroleAnalize = rsAnalize("MAXVremeKontroleAnalize").Value
                            End If

                            dMAXVremeUnosaAnalize = CDate("01.01.1900")
                            If rsAnalize("MAXVremeUnosaAnalize").Value Is Nothing Then
                                dMAXVremeUnosaAnalize = CDate("01.01.1900")
                            ElseIf IsDBNull(rsAnalize("MAXVremeUnosaAnalize").Value) Then
                                dMAXVremeUnosaAnalize = CDate("01.01.1900")
                            ElseIf String.IsNullOrEmpty(rsAnalize("MAXVremeUnosaAnalize").Value) Then
                                dMAXVremeUnosaAnalize = CDate("01.01.1900")
                            Else
                                dMAXVremeUnosaAnalize = rsAnalize("MAXVremeUnosaAnalize").Value
                            End If

                            ' dVremeKontrole becomes the latest of the entry, measurement,
                            ' parameter control and analysis control times. Example: entry 10:00,
                            ' measurement 10:05, parameter control 10:20 and analysis control
                            ' 10:15 give 10:20.
                            dVremeKontrole = dMAXVremeUnosaAnalize

                            If dMAXVremeMerenja > dVremeKontrole Then
                                dVremeKontrole = dMAXVremeMerenja
                            End If

                            If dMAXVremeKontrole > dVremeKontrole Then
                                dVremeKontrole = dMAXVremeKontrole
                            End If

                            If dMAXVremeKontroleAnalize > dVremeKontrole Then
                                dVremeKontrole = dMAXVremeKontroleAnalize
                            End If
                            ' Formatting and then stripping '-', ':', '.' and spaces yields a
                            ' 14-digit ddMMyyyyHHmmss string. It is used in PV1 and in the OBX
                            ' time fields until a row overrides it. If the aggregate returns no
                            ' row, sVremeKontrole stays empty.
                            sVremeKontrole = dVremeKontrole.ToString("dd.MM.yyyy HH:mm:ss")
                            sVremeKontrole = Replace(Replace(Replace(Replace(sVremeKontrole, "-", ""), ":", ""), ".", ""), " ", "")
                        End If

                        rsAnalize.Close()

                        rsAnalize = Nothing
                        ' g_LISMsgID advances once for each visit that reaches this point, whether
                        ' or not a message is sent later.
                        g_LISMsgID = HL7InkrementirajMSGID(g_LISMsgID)

                        ' The birth date stays empty when the field is Nothing, DBNull, blank or
                        ' equal to the floor text; otherwise it is rewritten as yyyyMMdd for PID.
                        Dim sDatumRodjenja As String = ""
                        If Not rsPoseta.Fields("DatumRodjenja").Value Is Nothing Then
                            If Not IsDBNull(rsPoseta.Fields("DatumRodjenja").Value) Then
                                If "" & rsPoseta.Fields("DatumRodjenja").Value <> "01.01.1900" And "" & rsPoseta.Fields("DatumRodjenja").Value <> "" Then
                                    sDatumRodjenja = CDate(rsPoseta.Fields("DatumRodjenja").Value).ToString("yyyyMMdd")
                                End If
                            End If
                        End If


                        ' Under Resume Next, a statement that fails while reading a field is
                        ' skipped, and the message keeps the text it had before that statement.
                        On Error Resume Next
                        ' The custom format 'yyy' prints at least three year digits, so a
                        ' four-digit year appears in full and the timestamp reads yyyyMMddHHmmss.
                        sERezultat = SB + "MSH|^~\&|WelnoVik|WelnoVik|SELVETOR_HL7_SERVER|BMC^^|" + Now.ToString("yyyMMddHHmmss") + "||ORU^R01|" & sEksImpMsgID & "|2.3.1|||||852|||" + cR
                        ' Sex maps 'Ž' to F and 'M' to M; any other value leaves the field empty.
                        ' JMBG, IIDLica, name parts, address, e-mail, LBO and BZK go into fixed
                        ' pipe positions.
                        sERezultat = sERezultat & "PID||" & rsPoseta.Fields("JMBG").Value & "|" & rsPoseta.Fields("IIDLica").Value & "||" & rsPoseta.Fields("Prezime").Value & "^" & rsPoseta.Fields("Ime").Value & "^" & rsPoseta.Fields("ImeRoditelja").Value & "^^^^^||" & sDatumRodjenja & "|" & IIf(("" & rsPoseta.Fields("Pol").Value) = "Ž", "F", IIf(("" & rsPoseta.Fields("Pol").Value) = "M", "M", "")) & "|||" & rsPoseta.Fields("Adresa").Value & "|||" & rsPoseta.Fields("EMail").Value & "||||" & rsPoseta.Fields("LBO").Value & "|" & rsPoseta.Fields("BZK").Value & "|||||||||||" & cR
                        ' PV1 field positions depend on the exact number of SPIPE values between
                        ' items. Adding or dropping one moves the referring doctor, department,
                        ' external visit ID, control time and visit IID into other fields.
                        sERezultat = sERezultat & "PV1" & SPIPE & SPIPE & SPIPE & SPIPE & SPIPE & SPIPE & SPIPE & rsPoseta.Fields("JMBGLekaraUputa").Value & SCD & rsPoseta.Fields("PrezimeImeLekaraUputa").Value & _
                                     SPIPE & SPIPE & SPIPE & SPIPE & SPIPE & SPIPE & SPIPE & rsPoseta.Fields("NazivOdeljenjaUputa").Value & _
                                     SPIPE & SPIPE & SPIPE & SPIPE & SPIPE & sEksIDPosete & _
                                     SPIPE & SPIPE & SPIPE & SPIPE & SPIPE & SPIPE & SPIPE & SPIPE & SPIPE & SPIPE & _
                                     SPIPE & SPIPE & SPIPE & SPIPE & SPIPE & SPIPE & SPIPE & SPIPE & SPIPE & SPIPE & _
                                     SPIPE & SPIPE & SPIPE & SPIPE & SPIPE & sVremeKontrole & _
                                     SPIPE & SPIPE & SPIPE & SPIPE & SPIPE & SPIPE & rsPoseta.Fields("IID").Value & SPIPE & SPIPE & cR
                        lErr = Err.Number
                        sErr = Err.Description
                        On Error GoTo 0

                        ' A static read-only client cursor supplies RecordCount for the log line
                        ' before the rows are walked.
                        rsKontrolisao = New ADODB.Recordset
                        rsKontrolisao.CursorLocation = ADODB.CursorLocationEnum.adUseClient
                        rsKontrolisao.LockType = ADODB.LockTypeEnum.adLockReadOnly
                        rsKontrolisao.CursorType = ADODB.CursorTypeEnum.adOpenStatic

                        ' Returns one row per analysis and parameter. Through the left join, an
                        ' analysis without parameters gets a single row whose parameter columns,
                        ' including IID and HemPar, are null; the type test below relies on that.
                        sSQL = "SELECT Poseta.BrojUputa AS EksIDPosete, PosetaAnaliza.Analiza, PosetaAnaliza.EksID AS EksIDAnalize, PosetaAnaliza.VremeKontrole AS VremeKontroleAnalize, PosetaAnaliza.IID AS IIDPA, PosetaAnaliza.Kolicina, Analiza.ZURZZOSifra, Analiza.MCB, Analiza.MCBImaHemPar, PosetaAnalizaHemPar.*, Korisnik.JMBG AS JMBGKontrolisao, HemPar.NumFormat, HemPar.Komentar, HemPar.StilStampeNule, HemPar.NormalUCASElcase, HemPar.PrirodaVrednosti, HemPar.Napomena AS NapomenaHP FROM ((((Poseta WITH (NOLOCK) INNER JOIN PosetaAnaliza WITH (NOLOCK) ON Poseta.IID=PosetaAnaliza.IIDPosete) INNER JOIN Analiza ON PosetaAnaliza.Analiza=Analiza.Analiza) LEFT JOIN PosetaAnalizaHemPar WITH (NOLOCK) ON PosetaAnaliza.IID=PosetaAnalizaHemPar.IIDPoseteAnalize) LEFT JOIN Korisnik ON PosetaAnalizaHemPar.Kontrolisao=Korisnik.Korisnik) LEFT JOIN HemPar ON PosetaAnalizaHemPar.HemPar=HemPar.HemPar "



                        ' g_WHERE is appended verbatim as an extra filter, so it must be a
                        ' complete boolean SQL expression that is valid against these joined
                        ' tables.
                        sSQL = sSQL & " WHERE  Poseta.IID=" & rsPoseta.Fields("IID").Value & " AND " & g_WHERE

                        ' Ordering by PosetaAnaliza.IID keeps all rows of one analysis together.
                        ' The grouping below opens a new ORC/OBR whenever IIDPA changes, so
                        ' unsorted rows would split one analysis into several groups.
                        sSQL = sSQL & " ORDER BY  CASE  WHEN (PosetaAnaliza.IID IS NULL) THEN 2 ELSE 1 END, PosetaAnaliza.IID ASC, PosetaAnalizaHemPar.IID ASC"

                        On Error Resume Next
                        rsKontrolisao.Open(sSQL, conn)
                        lErr = Err.Number
                        sErr = Err.Description
                        On Error GoTo 0

                        If lErr = 0 Then
                            ' -1 marks that no analysis group is open yet, so the first row opens
                            ' a group without emitting a closing LUSLUGA OBX.
                            lIIDPA = -1
                            sTeloPoruke = ""
                            sOBXPDF = ""

                            ' A fresh ID for this visit's ORC and OBR segments; the MSH above has
                            ' already used the earlier value.
                            sEksImpMsgID = GetSysTime()
                            WF(g_LogFile, Now() & " Broj analiza/parametara: " & rsKontrolisao.RecordCount)
                            sERezultatAnaliza = ""
                            sZURZZOAnaliza = ""
                            lKolicina = 0
                            sJMBGKontrolisao = ""
                            sTip = ""
                            sMCB = ""
                            sMCBImaHemPar = ""
                            sFormatZaAnalizuParametar = ""
                            sStilStampeNule = ""
                            Do While Not rsKontrolisao.EOF
                                Dim iPunihBrojevaFormat As Integer
                                dVremeKontrolePrebacaj = Now()
                                sMCB = UCase("" & rsKontrolisao.Fields("MCB").Value)
                                sMCBImaHemPar = UCase("" & rsKontrolisao.Fields("MCBImaHemPar").Value)
                                ' The parameter's NumFormat is used when present; an empty value
                                ' falls back to g_FormatIspisivanjaLabRezultata and then to
                                ' '0.00'.
                                If Not rsKontrolisao.Fields("HemPar").Value Is Nothing Then
                                    sFormatZaAnalizuParametar = "" & rsKontrolisao.Fields("NumFormat").Value
                                End If
                                If sFormatZaAnalizuParametar = "" Then
                                    sFormatZaAnalizuParametar = g_FormatIspisivanjaLabRezultata
                                End If
                                If sFormatZaAnalizuParametar = "" Then
                                    sFormatZaAnalizuParametar = "0.00"
                                End If
                                ' The length of what msSegment returns for the format split at '.'
                                ' is passed to msFormat for this row's result and reference
                                ' limits.
                                iPunihBrojevaFormat = Len(msSegment(sFormatZaAnalizuParametar, ".", "", False, 0))

                                If Not rsKontrolisao.Fields("StilStampeNule").Value Is Nothing Then
                                    If Not IsDBNull(rsKontrolisao.Fields("StilStampeNule").Value) Then
                                        sStilStampeNule = zrNz(rsKontrolisao.Fields("StilStampeNule").Value, "") & ""
                                    End If
                                    If sStilStampeNule = "" Then
                                        sStilStampeNule = g_StilStampeNule
                                    End If
                                End If

                                ' Only rows without a parameter get a type. An MCB analysis
                                ' without parameters gives 'M', a non-MCB analysis gives 'U', and
                                ' an MCB analysis that has parameters gives ''. Rows with a
                                ' parameter stay ''.
                                sTip = ""
                                If IsDBNull(rsKontrolisao.Fields("IID").Value) Then
                                    If sMCB = "D" Then
                                        If sMCBImaHemPar = "D" Then
                                            sTip = ""
                                        Else
                                            sTip = "M"
                                        End If
                                    Else
                                        sTip = "U"
                                    End If
                                End If

                                ' sERezultatAnaliza lists 'analysis;parameter' lines, or
                                ' 'analysis;A<analysis>' for type 'M', and is only logged after
                                ' the loop.
                                If sTip = "M" Then
                                    sERezultatAnaliza = sERezultatAnaliza & vbCrLf & rsKontrolisao.Fields("Analiza").Value & ";A" & rsKontrolisao.Fields("Analiza").Value
                                Else
                                    sERezultatAnaliza = sERezultatAnaliza & vbCrLf & rsKontrolisao.Fields("Analiza").Value & ";" & rsKontrolisao.Fields("HemPar").Value
                                End If

                                ' On a new analysis, the previous group is closed with a LUSLUGA
                                ' OBX carrying that analysis's quantity and the last time and
                                ' controller seen, then a new ORC/OBR pair opens. Example: IIDPA
                                ' 5,5,7 gives OBR 1 with OBX 1 and 2 plus LUSLUGA OBX 3, then OBR
                                ' 2 with OBX 1 and, after the loop, LUSLUGA OBX 2.
                                If lIIDPA <> rsKontrolisao.Fields("IIDPA").Value Then
                                    If lIIDPA <> -1 Then
                                        iAnalizaIndeks = iAnalizaIndeks + 1
                                        sOBXPDF = "OBX|" & CStr(iAnalizaIndeks) & "|NM|LUSLUGA||" & CStr(lKolicina) & "||||||F|||" & sVremeKontrole & "||" & sJMBGKontrolisao & "||" & cR
                                        sTeloPoruke = sTeloPoruke & sOBXPDF
                                    End If

                                    iPosetaIndeks = iPosetaIndeks + 1
                                    iAnalizaIndeks = 0
                                    ' The ZURZZO code and the quantity (null read as 0) come from
                                    ' the analysis's first row and feed its closing OBX.
                                    ' sJMBGKontrolisao set here is overwritten by each row below.
                                    lIIDPA = rsKontrolisao.Fields("IIDPA").Value
                                    sZURZZOAnaliza = "" & rsKontrolisao.Fields("ZURZZOSifra").Value
                                    lKolicina = CType(zrNz(rsKontrolisao.Fields("Kolicina").Value, 0), Long)
                                    sJMBGKontrolisao = "" & rsKontrolisao.Fields("JMBGKontrolisao").Value
                                    ' ORC uses control code RE and the message ID twice; OBR
                                    ' numbers the group with iPosetaIndeks and carries the
                                    ' analysis code and the ZURZZO code.
                                    sTemp = "ORC|RE|" & sEksIDPosete & "|||||" & sEksImpMsgID & "||" & sEksImpMsgID & cR

                                    sTemp = sTemp & "OBR|" & CStr(iPosetaIndeks) & "|" & sEksIDPosete & "|" & rsKontrolisao.Fields("Analiza").Value & "|" & sZURZZOAnaliza & "|||" & sEksImpMsgID & "|" & cR
                                    sTeloPoruke = sTeloPoruke & sTemp

                                End If

                                ' OBX set IDs restart at 1 in each group because the counter was
                                ' zeroed when the group opened.
                                iAnalizaIndeks = iAnalizaIndeks + 1
                                Dim NumerickaSifraAnaliza As String = "" & rsKontrolisao.Fields("Analiza").Value
                                Dim NumerickaSifraParametar As String = "" & rsKontrolisao.Fields("HemPar").Value
                                If sTip = "M" Then
                                    NumerickaSifraParametar = NumerickaSifraAnaliza
                                End If
                                If sTip = "U" Then
                                    If g_RezultatParametarAnaliza = "R@" Then
                                        sERezatlatParametar = "R" & NumerickaSifraParametar & "@" & NumerickaSifraAnaliza
                                    Else
                                        sERezatlatParametar = "LUSLUGA_" & rsKontrolisao.Fields("ZURZZOSifra").Value & SCD & rsKontrolisao.Fields("ZURZZOSifra").Value
                                    End If
                                ElseIf sTip = "M" Then
                                    If g_RezultatParametarAnaliza = "R@" Then
                                        sERezatlatParametar = "R" & NumerickaSifraAnaliza & "@" & NumerickaSifraAnaliza
                                    Else
                                        sERezatlatParametar = "LUSLUGA_" & rsKontrolisao.Fields("ZURZZOSifra").Value & SCD & rsKontrolisao.Fields("ZURZZOSifra").Value
                                    End If
                                Else
                                    If g_RezultatParametarAnaliza = "R@" Then
                                        sERezatlatParametar = "R" & NumerickaSifraParametar & "@" & NumerickaSifraAnaliza
                                    Else
                                        sERezatlatParametar = NumerickaSifraAnaliza & "_" & NumerickaSifraParametar & SCD & NumerickaSifraParametar
                                    End If
                                End If


                                sRezultat = ""

                                ' An MCB analysis without parameters takes its text from
                                ' DajTekstMCBNalaza and is sent as a text (ST) value. Its limit
                                ' field becomes ' - ' because the two empty limit strings are
                                ' still joined.
                                If sMCB = "D" And sMCBImaHemPar <> "D" Then
                                    dVrednostN = 0
                                    sVrednostT = DajTekstMCBNalaza(conn, SQLServer, rsKontrolisao.Fields("IIDPA").Value, False) & ""
                                    sPrirodaVrednostiNalaz = "T"
                                    sZnak = ""
                                    sGranice = ""


                                    sRezultat = sVrednostT
                                    dDonjaGranica = 0
                                    dGornjaGranica = 0
                                    ' The time and controller come from the non-deleted
                                    ' PosetaAnalizaMCBNalaz row for this analysis, with Now and an
                                    ' empty JMBG as defaults; separators are stripped as for the
                                    ' visit time.
                                    sVremeKontrole = zrNz(zrGetFieldValue("VremeKontrole", "PosetaAnalizaMCBNalaz", "PosetaAnalizaMCBNalaz.IIDPoseteAnalize=" & rsKontrolisao.Fields("IIDPA").Value & " AND PosetaAnalizaMCBNalaz.Brisan<>'D' AND PosetaAnalizaMCBNalaz.IID<>0", conn, SQLServer, Now), Now)


                                    sVremeKontrole = Replace(Replace(Replace(Replace(sVremeKontrole, "-", ""), ":", ""), ".", ""), " ", "")

                                    sDonjaGranica = ""
                                    sGornjaGranica = ""


                                    sGranice = sDonjaGranica & " - " & sGornjaGranica

                                    ' For types 'U' and 'M' the quantity replaces the text, and a
                                    ' null quantity is sent as '1'.
                                    If sTip = "U" Or sTip = "M" Then
                                        If rsKontrolisao.Fields("Kolicina").Value Is Nothing Then
                                            sRezultat = "1"
                                        ElseIf IsDBNull(rsKontrolisao.Fields("Kolicina").Value) Then
                                            sRezultat = "1"
                                        Else
                                            sRezultat = ZTZ(rsKontrolisao.Fields("Kolicina").Value)
                                        End If
                                    End If
                                    sJMBGKontrolisao = zrNz(zrGetFieldValue("Korisnik.JMBG", "PosetaAnalizaMCBNalaz INNER JOIN Korisnik ON PosetaAnalizaMCBNalaz.Kontrolisao=Korisnik.Korisnik", "PosetaAnalizaMCBNalaz.IIDPoseteAnalize=" & rsKontrolisao.Fields("IIDPA").Value & " AND PosetaAnalizaMCBNalaz.Brisan<>'D' AND PosetaAnalizaMCBNalaz.IID<>0", conn, SQLServer, ""), "")
                                Else


                                    ' Val reads the numeric value with '.' as the decimal
                                    ' separator regardless of culture. Nothing or DBNull count as
                                    ' 0, so a stored zero and a missing value take the same path
                                    ' below.
                                    If rsKontrolisao.Fields("VrednostN").Value Is Nothing Then
                                        dVrednostN = 0
                                    ElseIf IsDBNull(rsKontrolisao.Fields("VrednostN").Value) Then
                                        dVrednostN = 0
                                    Else
                                        dVrednostN = Val(rsKontrolisao.Fields("VrednostN").Value)
                                    End If

                                    sZnak = "" & rsKontrolisao.Fields("Znak").Value
                                    sVrednostT = "" & rsKontrolisao.Fields("VrednostT").Value

                                    sPrirodaVrednostiNalaz = "" & rsKontrolisao.Fields("PrirodaVrednosti").Value

                                    sGranice = ""
                                    ' A numeric value alone is formatted, and a text value alone
                                    ' is sent as text. When both exist, the number is used if
                                    ' PrirodaVrednosti is 'N', otherwise the text. When neither
                                    ' exists, 'T' gives '', 'N' gives a formatted zero, and any
                                    ' other nature leaves ''. Example: VrednostN 5.2 with no text
                                    ' gives msFormat(5.2, ...).
                                    Select Case True
                                        Case dVrednostN <> 0 And sVrednostT = ""
                                            sRezultat = msFormat(dVrednostN, iPunihBrojevaFormat, g_NumberDecimalSeparator)
                                        Case dVrednostN = 0 And sVrednostT <> ""
                                            sRezultat = sVrednostT
                                        Case dVrednostN <> 0 And sVrednostT <> ""
                                            If sPrirodaVrednostiNalaz = "N" Then
                                                sRezultat = msFormat(dVrednostN, iPunihBrojevaFormat, g_NumberDecimalSeparator)
                                            Else
                                                sRezultat = sVrednostT
                                            End If
                                        Case dVrednostN = 0 And sVrednostT = ""
                                            Select Case UCase(sPrirodaVrednostiNalaz)
                                                Case "T"
                                                    sRezultat = ""
                                                Case "N"
                                                    sRezultat = msFormat(dVrednostN, iPunihBrojevaFormat, g_NumberDecimalSeparator)
                                            End Select
                                    End Select

                                    ' A sign is prefixed with a space only when a result exists,
                                    ' so '<' and '3' give '< 3'.
                                    If sZnak <> "" And sRezultat <> "" Then
                                        sRezultat = sZnak & " " & sRezultat
                                    End If


                                    ' Null limits become 0, and the code below treats 0 as an
                                    ' absent limit.
                                    If rsKontrolisao.Fields("DonjaVrednostN").Value Is Nothing Then
                                        dDonjaGranica = 0
                                    ElseIf IsDBNull(rsKontrolisao.Fields("DonjaVrednostN").Value) Then
                                        dDonjaGranica = 0
                                    Else
                                        dDonjaGranica = rsKontrolisao.Fields("DonjaVrednostN").Value
                                    End If

                                    If rsKontrolisao.Fields("GornjaVrednostN").Value Is Nothing Then
                                        dGornjaGranica = 0
                                    ElseIf IsDBNull(rsKontrolisao.Fields("GornjaVrednostN").Value) Then
                                        dGornjaGranica = 0
                                    Else
                                        dGornjaGranica = rsKontrolisao.Fields("GornjaVrednostN").Value
                                    End If

                                    sDeskriptor = "" & rsKontrolisao.Fields("NapomenaHP").Value

                                    ' The upper-cased nature decides the OBX value type: 'N' gives
                                    ' NM, anything else gives ST.
                                    sPrirodaVrednostiNalaz = UCase("" & rsKontrolisao.Fields("PrirodaVrednosti").Value)


                                    ' The row time prefers VremeKontrole, then VremeMerenja, else
                                    ' Now, each turned into text before separators are stripped.
                                    ' The value also carries into the next closing LUSLUGA OBX.
                                    sVremeKontrole = Now()
                                    If rsKontrolisao.Fields("VremeKontrole").Value Is Nothing Then
                                        If rsKontrolisao.Fields("VremeMerenja").Value Is Nothing Then
                                        ElseIf IsDBNull(rsKontrolisao.Fields("VremeMerenja").Value) Then
                                        Else
                                            sVremeKontrole = rsKontrolisao.Fields("VremeMerenja").Value
                                        End If
                                    Else
                                        If IsDBNull(rsKontrolisao.Fields("VremeKontrole").Value) Then
                                            If rsKontrolisao.Fields("VremeMerenja").Value Is Nothing Then
                                            ElseIf IsDBNull(rsKontrolisao.Fields("VremeMerenja").Value) Then
                                            Else
                                                sVremeKontrole = rsKontrolisao.Fields("VremeMerenja").Value
                                            End If
                                        Else
                                            sVremeKontrole = rsKontrolisao.Fields("VremeKontrole").Value
                                        End If
                                    End If

                                    sVremeKontrole = Replace(Replace(Replace(Replace(sVremeKontrole, "-", ""), ":", ""), ".", ""), " ", "")

                                    sDonjaGranica = ""
                                    sGornjaGranica = ""

                                    ' Limits are sent only if at least one is non-zero, and a zero
                                    ' side is left blank. An upper limit of 5 alone therefore
                                    ' gives ' - ' followed by the formatted 5. With both at zero
                                    ' the field stays empty.
                                    If dDonjaGranica <> 0 Or dGornjaGranica <> 0 Then
                                        If dDonjaGranica = 0 Then
                                            sDonjaGranica = ""
                                        Else
                                            sDonjaGranica = msFormat(dDonjaGranica, iPunihBrojevaFormat, g_NumberDecimalSeparator)
                                        End If

                                        If dGornjaGranica = 0 Then
                                            sGornjaGranica = ""
                                        Else
                                            sGornjaGranica = msFormat(dGornjaGranica, iPunihBrojevaFormat, g_NumberDecimalSeparator)
                                        End If
                                        sGranice = sDonjaGranica & " - " & sGornjaGranica
                                    End If


                                    ' Type 'U' rows send the analysis quantity, or '1' when it is
                                    ' null, in place of a measured value.
                                    If sTip = "U" Then
                                        If rsKontrolisao.Fields("Kolicina").Value Is Nothing Then
                                            sRezultat = "1"
                                        ElseIf IsDBNull(rsKontrolisao.Fields("Kolicina").Value) Then
                                            sRezultat = "1"
                                        Else
                                            sRezultat = rsKontrolisao.Fields("Kolicina").Value
                                        End If
                                    End If
                                    sJMBGKontrolisao = "" & rsKontrolisao.Fields("JMBGKontrolisao").Value
                                End If

                                ' JM and Metod are read from the PosetaAnalizaHemPar columns of
                                ' this row, and the time and controller come from the values
                                ' chosen above.
                                sOBXPDF = "OBX|" & CStr(iAnalizaIndeks) & "|" & IIf(sPrirodaVrednostiNalaz = "N", "NM", "ST") & _
                                          "|" & sERezatlatParametar & "||" & sRezultat & "|" & rsKontrolisao.Fields("JM").Value & "|" & sGranice & "||||F|||" & sVremeKontrole & "||" & sJMBGKontrolisao & "|" & rsKontrolisao.Fields("Metod").Value & "|" & cR

                                ' An OBX is kept when the parameter code is non-empty, which
                                ' covers parameter rows and type 'M', or for an MCB analysis
                                ' without parameters. Type 'U' rows add only their group's closing
                                ' LUSLUGA OBX.
                                If NumerickaSifraParametar <> "" Then
                                    sTeloPoruke = sTeloPoruke & sOBXPDF
                                Else
                                    If sMCB = "D" And sMCBImaHemPar <> "D" Then
                                        sTeloPoruke = sTeloPoruke & sOBXPDF
                                    End If
                                End If
                                ' Wrapping both sides in commas makes the search match whole IDs:
                                ' the list ',5,17' becomes ',,5,17,', which contains ',17,' but
                                ' not ',7,'.
                                If InStr(1, "," & sIIDPosetaSve & ",", "," & rsKontrolisao.Fields("IIDPA").Value & ",") = 0 Then
                                    sIIDPosetaSve = sIIDPosetaSve & "," & rsKontrolisao.Fields("IIDPA").Value
                                End If


                                ' Each analysis and parameter is marked 'O' while the message is
                                ' built; failures are logged and do not stop the loop. The final
                                ' status update below overwrites only parameter rows still tagged
                                ' 'O'.
                                dVremeKontrolePrebacaj = Now()
                                sSQL = "UPDATE PosetaAnaliza SET EksImpEks='O',EksImpEksTime=" & zrSqlDate(dVremeKontrolePrebacaj, SQLServer) & " WHERE IID=" & rsKontrolisao.Fields("IIDPA").Value

                                On Error Resume Next
                                conn.Execute(sSQL)
                                If Err.Number Then
                                    WF(g_LogFile, Err.Number & " - " & Err.Description & vbCrLf & sSQL)
                                End If
                                On Error GoTo 0


                                ' Only real parameter rows have a PosetaAnalizaHemPar IID to tag;
                                ' rows from analyses without parameters skip this update.
                                If Not rsKontrolisao.Fields("IID").Value Is Nothing Then
                                    If IsDBNull(rsKontrolisao.Fields("IID").Value) = False Then

                                        sSQL = "UPDATE PosetaAnalizaHemPar SET Tag='O',TagTime=" & zrSqlDate(dVremeKontrolePrebacaj, SQLServer) & " WHERE IID=" & rsKontrolisao.Fields("IID").Value

                                        On Error Resume Next
                                        conn.Execute(sSQL)
                                        If Err.Number Then
                                            WF(g_LogFile, Err.Number & " - " & Err.Description & vbCrLf & sSQL)
                                        End If
                                        On Error GoTo 0

                                    End If
                                End If

                                rsKontrolisao.MoveNext()

                            Loop
                            ' Closes the last open group. This runs even when the query returned
                            ' no rows, and then gives a LUSLUGA OBX with quantity 0 and set ID 1.
                            iAnalizaIndeks = iAnalizaIndeks + 1
                            sOBXPDF = "OBX|" & CStr(iAnalizaIndeks) & "|NM|LUSLUGA||" & CStr(lKolicina) & "||||||F|||" & sVremeKontrole & "||" & sJMBGKontrolisao & "||" & cR
                            sTeloPoruke = sTeloPoruke & sOBXPDF

                            ' Both lists pass through zrTrim with their delimiter before use;
                            ' sIIDPosetaSve then feeds the IN lists of the status updates.
                            sERezultatAnaliza = zrTrim(sERezultatAnaliza, vbCrLf, ";", False)
                            WF(g_LogFile, sERezultatAnaliza)
                            sIIDPosetaSve = zrTrim(sIIDPosetaSve, ",", ";", False)


                            sPDFFileEncoded = ""


                            ' Encoding is applied to the header and body before any PDF group is
                            ' added, so the encoded file text is never converted. Other
                            ' g_sRezEncoding values leave the text unchanged.
                            Select Case g_sRezEncoding
                                Case "LATUTF8"
                                    sERezultat = ConvertToUTF8(sERezultat)
                                    sTeloPoruke = ConvertToUTF8(sTeloPoruke)

                                Case "AMERICKI"
                                    sERezultat = modCode2Code.ConvertString(sERezultat, modCode2Code.TextType.LAT1250, modCode2Code.TextType.AMERICKI, False)
                                    sTeloPoruke = modCode2Code.ConvertString(sTeloPoruke, modCode2Code.TextType.LAT1250, modCode2Code.TextType.AMERICKI, False)
                            End Select

                            sOBXPDF = ""
                            If g_bSendPDF Then

                                sPDFFileName = zrNz(rsPoseta("PDFFileName").Value, "")

                                sPDFFile = ""
                                ' A blank file name leaves sPDFFile empty, so the next block also
                                ' runs and clears PDFFileName. An error from Dir is logged and
                                ' leaves the stored file name as it is.
                                If sPDFFileName <> "" Then
                                    On Error Resume Next
                                    ' Dir returns an empty string when no file matches, which
                                    ' leads to the branch that clears PDFVreme and PDFFileName.
                                    sPDFFile = Dir(sPDFFileName, FileAttribute.Normal)
                                    lErr = Err.Number
                                    sErr = Err.Description
                                    On Error GoTo 0
                                Else
                                    WF(g_LogFile, "Za Poseta.IID=" & rsPoseta("IID").Value & " nije popunjeno obelezje PDFFileName, azuriram PDFVreme na poseti na NULL.")
                                    conn.Execute("UPDATE Poseta SET PDFVreme=NULL WHERE IID=" & rsPoseta("IID").Value)
                                End If

                                If sPDFFile = "" And lErr = 0 Then
                                    WF(g_LogFile, "Za Poseta.IID=" & rsPoseta("IID").Value & " ne postoji fajl " & sPDFFileName & " na harddisku, azuriram PDFVreme na poseti na NULL.")
                                    conn.Execute("UPDATE Poseta SET PDFVreme=NULL,PDFFileName='' WHERE IID=" & rsPoseta("IID").Value)
                                ElseIf lErr <> 0 Then
                                    WF(g_LogFile, lErr & " - " & sErr & vbCrLf & sPDFFileName)
                                Else
                                    ' The PDF goes into its own ORC/OBR group as one ED-type OBX,
                                    ' followed by a further ORC/OBR pair with no OBX. These ORC
                                    ' segments have an empty control code, unlike the RE used for
                                    ' results, and iPosetaIndeks advances twice.
                                    sPDFFileEncoded = EncodeFile(sPDFFileName, "")

                                    iAnalizaIndeks = 1
                                    iPosetaIndeks = iPosetaIndeks + 1
                                    sOBXPDF = ""

                                    sOBXPDF = sOBXPDF & "ORC||" & sEksIDPosete & "|||||" & sEksImpMsgID & "||" & sEksImpMsgID & cR
                                    sOBXPDF = sOBXPDF & "OBR|" & CStr(iPosetaIndeks) & "|" & sEksIDPosete & "|||||" & sEksImpMsgID & "|" & cR
                                    sOBXPDF = sOBXPDF & "OBX|" & CStr(iAnalizaIndeks) & "|ED|||" & sPDFFileEncoded & "||||||F|||" & sVremeKontrole & "||||" & cR
                                    iPosetaIndeks = iPosetaIndeks + 1
                                    sOBXPDF = sOBXPDF & "ORC||" & sEksIDPosete & "|||||" & sEksImpMsgID & "||" & sEksImpMsgID & cR
                                    sOBXPDF = sOBXPDF & "OBR|" & CStr(iPosetaIndeks) & "|" & sEksIDPosete & "|||||" & sEksImpMsgID & "|" & cR
                                    sTeloPoruke = sTeloPoruke & sOBXPDF
                                End If

                            End If


                            ' ChrW(28) and vbCr are appended after the body to end the message.
                            sERezultat = sERezultat & sTeloPoruke
                            sERezultat = sERezultat & ChrW(28) & vbCr
                            ' Both globals are set before SendMsg is called.
                            g_StatusRez = STATUSREZ.WAITCONFIRMATION
                            g_lRadi = 0

                            ' When PDFs are required but none was encoded, the message is not sent
                            ' and the visit gets status 'D'.
                            If g_bSendPDF = True And sPDFFileEncoded = "" Then
                                sStatus = "NOPDF"
                            Else
                                sStatus = SendMsg(sERezultat)
                            End If

                            ' Any reply not listed, including an empty one, maps to 'T', the same
                            ' as a timeout.
                            Select Case sStatus
                                Case "NOPDF"
                                    sStatusPosete = "D"
                                Case "TIMEOUTEXPIRED"
                                    sStatusPosete = "T"
                                Case "REFUSED", "DENIED"
                                    sStatusPosete = "R"
                                Case "CONFIRMED"
                                    sStatusPosete = "E"
                                Case "PARTIAL"
                                    sStatusPosete = "P"
                                Case Else
                                    sStatusPosete = "T"
                            End Select


                            ' The filter narrows the shared g_rsPartial to this visit's counter
                            ' row, if one exists.
                            g_rsPartial.Filter = "IIDPosete=" & rsPoseta.Fields("IID").Value

                            ' Partial replies are counted per visit. The first creates a row at 0
                            ' and raises it to 1; after ten partials the count is 10, and the next
                            ' partial deletes the row and sets status 'C'. Any other status
                            ' deletes the counter, so counting starts over.
                            If sStatusPosete = "P" Then
                                If g_rsPartial.BOF Or g_rsPartial.EOF Then
                                    g_rsPartial.AddNew()
                                    g_rsPartial.Fields("IIDPosete").Value = rsPoseta.Fields("IID").Value
                                    g_rsPartial.Fields("BrojPokusaja").Value = 0
                                    g_rsPartial.Update()
                                End If
                                If g_rsPartial.Fields("BrojPokusaja").Value >= 10 Then
                                    g_rsPartial.Delete(ADODB.AffectEnum.adAffectCurrent)
                                    sStatusPosete = "C"
                                Else
                                    g_rsPartial.Fields("BrojPokusaja").Value = g_rsPartial.Fields("BrojPokusaja").Value + 1
                                    g_rsPartial.Update()
                                End If

                            Else
                                If Not (g_rsPartial.BOF Or g_rsPartial.EOF) Then
                                    g_rsPartial.Delete(ADODB.AffectEnum.adAffectCurrent)
                                End If
                            End If

                            dVremeKontrolePrebacaj = Now()

                            ' Nothing is written when the visit had no detail rows. Every
                            ' collected analysis gets the final status letter, and its parameter
                            ' rows get it only if they are still tagged 'O'.
                            If sIIDPosetaSve <> "" Then

                                sSQL = "UPDATE PosetaAnaliza SET EksImpEks='" & sStatusPosete & "',EksImpEksTime=" & zrSqlDate(dVremeKontrolePrebacaj, SQLServer) & " WHERE PosetaAnaliza.IID IN(" & sIIDPosetaSve & ")"

                                On Error Resume Next
                                conn.Execute(sSQL)
                                If Err.Number Then
                                    WF(g_LogFile, Err.Number & " - " & Err.Description & vbCrLf & sSQL)
                                End If
                                On Error GoTo 0

                                sSQL = "UPDATE PosetaAnalizaHemPar SET Tag='" & sStatusPosete & "',TagTime=" & zrSqlDate(dVremeKontrolePrebacaj, SQLServer) & " WHERE PosetaAnalizaHemPar.IIDPoseteAnalize IN(" & sIIDPosetaSve & ") AND PosetaAnalizaHemPar.Tag='O'"

                                On Error Resume Next
                                conn.Execute(sSQL)
                                If Err.Number Then
                                    WF(g_LogFile, Err.Number & " - " & Err.Description & vbCrLf & sSQL)
                                End If
                                On Error GoTo 0

                            End If

                            rsKontrolisao.Close()

                        Else
                            ' A failed detail query is only logged; the visit's rows keep their
                            ' current status and the loop moves on.
                            WF(g_LogFile, lErr & " - " & sErr & vbCrLf & sSQL)
                        End If


                    Else
                        ' If the timestamp query fails, message building is skipped for this
                        ' visit.
                        WF(g_LogFile, lErr & " - " & sErr & vbCrLf & sSQL)
                    End If


                Else
                    WF(g_LogFile, "Nema informacija o poseti IIDPosete=" & rsERezultat.Fields("IID").Value)
                End If
            Else
                ' If the visit query fails, only the error and the SQL are recorded before the
                ' next visit.
                WF(g_LogFile, lErr & " - " & sErr & vbCrLf & sSQL)
            End If

            ' The recordset is closed only when open, because a failed Open leaves it closed.
            If rsPoseta.State <> ADODB.ObjectStateEnum.adStateClosed Then rsPoseta.Close()
            rsPoseta = Nothing

            rsERezultat.MoveNext()

            ' A 200 ms pause follows each visit before the next row is processed.
            System.Threading.Thread.Sleep(200)

        Loop
    End Function

End Module
