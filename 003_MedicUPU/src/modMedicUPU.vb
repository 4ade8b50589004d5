' Polls a web service on a timer for new and deleted referrals and mirrors them into the EUput and
' EUputSadrzaj tables over one ADODB connection, alongside string, date and checksum helpers.
' Pocetak must run first: it archives old logs and loads the INI sections into the module globals
' that every other routine reads. Each ObradamvTimera tick opens the shared conn, loads the stored
' totals and empty template recordsets, purges stale unprocessed referrals once a day, then calls
' NoviUputi, which hands each fetched referral to UpisiUput, and NoviObrisaniUputi, which hands
' the deleted list to UpisiObrisanUput. The totals g_lTotalRows and g_lTotalRowsObrisanih, also
' kept in GeneralSekcijaParametara, decide how many rows the next fetch asks for. All routines
' share conn, which OpenConn replaces and CloseConn clears, so callers reopen it in retry loops
' before use.
Imports System.IO
Imports System.Net
Imports MedicUPU.JsonExtensions
Imports Newtonsoft.Json.Linq
Imports System.Timers

Module modMedicUPU

    ''' <summary>
    ''' Full path of the INI file beside the executable, set by Pocetak.
    ''' </summary>
    Public g_INIPath As String
    ''' <summary>
    ''' Whole INI text with "[]" appended by Pocetak, so the last section also ends at a "[" that
    ''' msSegment can stop on.
    ''' </summary>
    Public g_INI As String

    ''' <summary>
    ''' Single shared connection: OpenConn replaces it and CloseConn sets it to Nothing, so code
    ''' that keeps a reference across those calls must fetch it again.
    ''' </summary>
    Public conn As ADODB.Connection
    ''' <summary>
    ''' Pocetak sets SQLServer to 1, which selects quoted yyyy-MM-dd literals in zrSqlDate and in
    ''' the purge filters; the server and database names come from the [LISEUputDB] section.
    ''' </summary>
    Public SQLServer As Integer, SQLServerName As String, DBName As String
    Public saPWD As String
    ''' <summary>
    ''' Web endpoints, credentials and save folders read from the first INI section; the two local
    ''' folder paths have trailing backslashes stripped by zrRTrim.
    ''' </summary>
    Public g_WebAddress As String, g_WebUserName As String, g_WebPassword As String, g_WebAddressObrisanihUputa As String, g_PreuzetiUputiPath As String, g_PreuzetiObrisaniUputiPath As String, g_FTPPreuzetiUputiPath As String,
        g_FTPUser As String, g_FTPPassword As String
    ''' <summary>
    ''' Milliseconds between ticks: INI seconds times 1000, 60000 when missing or zero, capped at
    ''' 120000.
    ''' </summary>
    Public g_TimerInterval As Long
    ''' <summary>
    ''' INI seconds times 1000 capped at 120000, or twice g_TimerInterval when missing or zero.
    ''' </summary>
    Public g_TimerCheckInterval As Long
    Public g_TimerCheckCount As Long
    ''' <summary>
    ''' Reset to 0 by UpisiUput, UpisiObrisanUput and by a successful parse of the count response in
    ''' NoviUputi.
    ''' </summary>
    Public g_lRadi As Long
    ''' <summary>
    ''' Last known open state of conn; the reconnect loops spin on it until OpenConn returns True.
    ''' </summary>
    Public g_bConnOpen As Boolean
    ''' <summary>
    ''' Empty, disconnected recordset over EUput rebuilt each tick; UpisiUput copies its structure,
    ''' never its data.
    ''' </summary>
    Public g_rsEUput As ADODB.Recordset
    ''' <summary>
    ''' Same for EUputSadrzaj, plus the computed Preskoci column used to mark ordered tests that are
    ''' covered by another one.
    ''' </summary>
    Public g_rsEUputSadrzaj As ADODB.Recordset
    ''' <summary>
    ''' Covering rules loaded each tick by DajObuhvataAnalize; UpisiUput filters it on Analiza and
    ''' reads ObuhvataAnalizu.
    ''' </summary>
    Public g_rsObuhvataAnalize As ADODB.Recordset

    ''' <summary>
    ''' g_LogRBr numbers the current log file: it starts at 1 and rises by one at each daily
    ''' rollover.
    ''' </summary>
    Public g_LogRBr As Long, g_LogFile As String, g_LogFolder As String, g_LogFolderPreuzetiUputi As String, g_LogFolderObrisaniUputi As String, g_bLog As Boolean
    ''' <summary>
    ''' g_sDatumZaBrisanje holds the dd.MM.yyyy day of the last purge so the purge runs at most once
    ''' per calendar day; a validity period of zero disables its purge.
    ''' </summary>
    Public g_sDatumZaBrisanje As String, g_BrojMeseciVazenjaNormalnogUputa As Long, g_BrojDanaVazenjaHitnogUputa As Long
    ''' <summary>
    ''' Row totals last acknowledged from each web list; zero means not loaded yet, which makes the
    ''' next tick read them from GeneralSekcijaParametara.
    ''' </summary>
    Public g_lTotalRows As Integer, g_lTotalRowsObrisanih As Integer

    ''' <summary>
    ''' True while a tick is running, so an overlapping Elapsed event only logs and returns.
    ''' </summary>
    Public bInTimer As Boolean

    ''' <summary>
    ''' Comma lists that Pocetak wraps in leading and trailing commas, so a search for ",code,"
    ''' matches only whole entries.
    ''' </summary>
    Public g_AnalizeHitno As String, g_AnalizePrint As String
    ''' <summary>
    ''' Partner value given to referrals whose external_id is below 1000000.
    ''' </summary>
    Public g_sPartnerLicno As String

    ''' <summary>
    ''' Counts processes with this process's name; a UBound above 0 means two or more are running,
    ''' so another instance exists besides this one.
    ''' </summary>
    Public Function PrevInstance() As Boolean
        If UBound(Process.GetProcessesByName(Process.GetCurrentProcess().ProcessName)) > 0 Then
            PrevInstance = True
        Else
            PrevInstance = False
        End If

    End Function

    ''' <summary>
    ''' Returns the text between the first BeginSeg and the next EndSeg after it, or "" when From is
    ''' empty or a marker is missing. An empty BeginSeg starts at the first character and an empty
    ''' EndSeg runs to the end. Example: From "[A]k=1[B]" with "[A]" and "[" gives vlBegin 4, vlEnd
    ''' 7 and "k=1"; with IncludeBeginAndEnd it gives "[A]k=1[". Passing 1 as vbCompare makes the
    ''' search ignore case.
    ''' </summary>
    Public Function msSegment(ByVal [From] As String _
                      , ByVal BeginSeg As String _
                      , ByVal EndSeg As String _
                      , Optional ByVal IncludeBeginAndEnd As Boolean = False _
                      , Optional ByVal vbCompare As Long = vbBinaryCompare) As String
        Dim vlBegin As Long _
        , vlEnd As Long

        msSegment = ""
        If Len([From]) = 0 Then Exit Function

        If Len(BeginSeg) <> 0 Then
            vlBegin = InStr(1, [From], BeginSeg, vbCompare)
        Else
            vlBegin = 1
        End If
        If vlBegin = 0 Then Exit Function

        ' Moving past the begin marker makes the end marker search start after it, never inside
        ' it.
        vlBegin = vlBegin + Len(BeginSeg)
        If Len(EndSeg) <> 0 Then
            vlEnd = InStr(vlBegin, [From], EndSeg, vbCompare)
        Else
            ' Len + 1 makes Mid take everything up to the end.
            vlEnd = Len([From]) + 1
        End If
        If vlEnd = 0 Then Exit Function

        If IncludeBeginAndEnd Then
            vlBegin = vlBegin - Len(BeginSeg)
            vlEnd = vlEnd + Len(EndSeg)
        End If
        msSegment = Mid([From], vlBegin, vlEnd - vlBegin)
    End Function

    ''' <summary>
    ''' Closes any previous connection, creates a new one and opens it through the SQLOLEDB provider
    ''' with DBName, SQLServerName and saPWD from the INI; returns True only when the state is open.
    ''' Errors are logged and swallowed, so a failed open leaves conn as Nothing and returns False,
    ''' and callers retry in a loop with a sleep.
    ''' </summary>
    Public Function OpenConn() As Boolean
        CloseConn()
        On Error Resume Next
        conn = New ADODB.Connection
        If Err.Number <> 0 Then
            WF(g_LogFile, Now & " " & Err.Number & " - " & Err.Description)
            Err.Clear()
        End If

        ' ConnectionTimeout only affects an Open made after it is set, so both timeouts go before
        ' the Open call.
        conn.CommandTimeout = 30
        conn.ConnectionTimeout = 60

        If Err.Number <> 0 Then
            WF(g_LogFile, Now & " " & Err.Number & " - " & Err.Description)
            Err.Clear()
        End If

        conn.Open("Provider=Sqloledb;Initial Catalog=" & DBName & ";Server=" & SQLServerName & ";Use Procedure for Prepare=0;UID=sa;PWD=" & saPWD)

        If Err.Number <> 0 Then
            WF(g_LogFile, Now & " Greška pri uspostavljanju konekcije na bazu: " & Err.Number & " - " & Err.Description)
        Else
            WF(g_LogFile, Now & " Uspostavljena konekcija na bazu: SQLServer=" & SQLServerName & " DBName=" & DBName)

        End If

        ' A failed or half-open object is dropped so connOpen and CloseConn see Nothing.
        If conn.State <> ADODB.ObjectStateEnum.adStateOpen Then
            conn = Nothing
        Else
            OpenConn = True
        End If

        On Error GoTo 0
    End Function
    ''' <summary>
    ''' Closes conn unless it is already closed, logging and swallowing any error, and in every case
    ''' clears the reference so the next OpenConn starts fresh.
    ''' </summary>
    Public Sub CloseConn()
        On Error Resume Next
        If Not conn Is Nothing Then
            If Err.Number <> 0 Then
                WF(g_LogFile, Now & " " & Err.Number & " - " & Err.Description)
                Err.Clear()
            End If
            If conn.State <> ADODB.ObjectStateEnum.adStateClosed Then
                If Err.Number <> 0 Then
                    WF(g_LogFile, Now & " " & Err.Number & " - " & Err.Description)
                    Err.Clear()
                End If
                conn.Close()
                If Err.Number <> 0 Then
                    WF(g_LogFile, Now & " " & Err.Number & " - " & Err.Description)
                    Err.Clear()
                End If
            End If
        End If
        On Error GoTo 0
        conn = Nothing
    End Sub

    ''' <summary>
    ''' True only when conn exists and reports adStateOpen; UpisiUput checks it before deciding
    ''' whether to reconnect.
    ''' </summary>
    Public Function connOpen() As Boolean
        If Not conn Is Nothing Then
            If conn.State = ADODB.ObjectStateEnum.adStateOpen Then
                connOpen = True
            Else
                connOpen = False
            End If
        Else
            connOpen = False
        End If
    End Function
    ''' <summary>
    ''' Runs "Select field From table [Where condition]" through zrGetRs and returns the first
    ''' column of the first row, or vAkoNema when no row comes back. The condition is inserted as
    ''' given, so the caller quotes its own literals.
    ''' </summary>
    Public Function zrGetFieldValue(ByVal sField As String, ByVal sTable As String, Optional ByVal sUslov As String = "", Optional ByRef cConn As ADODB.Connection = Nothing, Optional ByVal iSQLServer As Integer = -2, Optional ByVal vAkoNema As Object = 0) As Object
        Dim rs As New ADODB.Recordset

        iSQLServer = SQLServer

        rs = zrGetRs(cConn, "Select " & sField & " From " & sTable & IIf(sUslov <> "", " Where " & sUslov, ""))
        ' RecordCount is available because zrGetRs defaults to a client-side keyset cursor.
        If rs.RecordCount > 0 Then
            zrGetFieldValue = rs.Fields(0).Value
        Else
            zrGetFieldValue = vAkoNema
        End If

        rs.Close()
    End Function
    ''' <summary>
    ''' Opens sql on Connection with the given cursor settings and returns the recordset. A
    ''' statement that uses -1 as a filter (" Where -1 ", " And -1 ", "Wher-1", or " -1 " after From
    ''' with no Where) is not run and comes back unopened. An open failing with &amp;H80004005 is
    ''' retried up to 100 more times; any other error ends the loop with the error swallowed. A
    ''' client-side cursor is then detached unless bConnected is True.
    ''' </summary>
    Public Function zrGetRs(ByVal Connection As Object, ByVal sql As String, Optional ByVal CurLoc As ADODB.CursorLocationEnum = ADODB.CursorLocationEnum.adUseClient, Optional ByVal Cash As Integer = 10, Optional ByVal CurType As ADODB.CursorTypeEnum = ADODB.CursorTypeEnum.adOpenKeyset, Optional ByVal curLockType As ADODB.LockTypeEnum = ADODB.LockTypeEnum.adLockOptimistic, Optional ByVal bConnected As Boolean = False) As ADODB.Recordset
        Dim rs As New ADODB.Recordset
        Dim sPreci As String
        Dim bGreska As Boolean
        Dim lPomFrom As Long, lPomWhr1 As Long, lPomWhere As Long
        Dim lPokusaj As Long

        rs.CursorLocation = CurLoc
        rs.CacheSize = Cash

        If TypeOf Connection Is Object Then
            sPreci = UCase(Connection.ConnectionString)
        Else
            sPreci = UCase(Connection)
        End If


        On Error Resume Next
        Do
            bGreska = bGreska Or InStr(1, sql, " Where -1 ", vbTextCompare) > 0
            bGreska = bGreska Or InStr(1, sql, " And -1 ", vbTextCompare) > 0
            bGreska = bGreska Or InStr(1, sql, "Wher-1", vbTextCompare) > 0
            lPomFrom = InStr(1, sql, "From", vbTextCompare)
            lPomWhr1 = InStr(lPomFrom + 1, sql, " -1 ", vbTextCompare)
            lPomWhere = InStr(lPomFrom + 1, sql, "Where", vbTextCompare)
            ' Example: "Select a From t And x= -1 " has From and " -1 " but no Where, so it is
            ' refused.
            bGreska = bGreska Or (lPomFrom > 0 And lPomWhr1 > 0 And lPomWhere = 0)

            If Not bGreska Then
                ' Reset so an error from a previous attempt is not read as a new one.
                Err.Number = 0
                rs.Open(sql, Connection, CurType, curLockType)
                ' Only this code is retried; after 100 retries the loop gives up and the recordset
                ' stays closed.
                If Err.Number = &H80004005 Then
                    If lPokusaj < 100 Then
                        lPokusaj = lPokusaj + 1
                    Else
                        Exit Do
                    End If
                Else
                    Exit Do
                End If
            Else
                GoTo Izlaz
            End If
        Loop


        On Error GoTo 0

        ' A detached recordset can still be read and edited after the connection closes;
        ' bConnected True keeps it attached so UpdateBatch can write changes back, as
        ' NoviObrisaniUputi does.
        If CurLoc = ADODB.CursorLocationEnum.adUseClient And Not bConnected Then
            rs.ActiveConnection = Nothing
        End If

' Refused statements jump here and skip the detach.
Izlaz:

        zrGetRs = rs
        rs = Nothing
    End Function

    ''' <summary>
    ''' Doubles every single quote so the text fits inside a '...' SQL literal, e.g. it's becomes
    ''' it''s; the "" prefix turns Nothing into an empty string.
    ''' </summary>
    Public Function zrSqlStr(ByVal vValue As Object) As String
        Return CStr("" & vValue).Replace("'", "''")
    End Function

    ''' <summary>
    ''' Turns one referral JSON object into an EUput header row and EUputSadrzaj test rows and
    ''' inserts them, returning 1 when no step logged an error and 0 otherwise. Values are first
    ''' collected in disconnected copies of the g_rsEUput and g_rsEUputSadrzaj templates, so the
    ''' tick must have built those first. Earlier rows with the same EksID are deleted when their
    ''' Status is empty, and the insert is skipped when one has Status I. Afterwards the JSON is
    ''' saved and the physician, department, diagnosis and Vid registers are updated.
    ''' </summary>
    Public Function UpisiUput(ByRef jUput As JObject) As Long
        Dim sProp As String
        Dim sPom As String
        Dim rsRez As ADODB.Recordset
        Dim rsSadrzaji As ADODB.Recordset
        Dim rsPom As ADODB.Recordset
        Dim rsRez1 As ADODB.Recordset
        Dim sSQL As String
        Dim iPom As Long
        Dim sPom0 As String
        Dim sPom1 As String
        Dim bGreska As Boolean
        Dim i As Long

        Dim lRecordovaU As Long
        Dim lUpisano As Long = 0
        Dim bSve As Boolean
        Dim bPom As Boolean

        Dim jPatient As JObject
        Dim jCards As List(Of JToken)
        Dim jTok As JToken
        Dim jPhysician As JObject
        Dim jWebMedicPlacanje As JObject
        Dim jTests As JArray
        Dim jCard As List(Of JToken)

        Dim sJson As String
        Dim sBrojUputa As String
        Dim lAge As Long
        Dim jCardsArray As JArray
        Dim jCard1 As JObject

        bPom = False
        sPom = ""
        sSQL = ""
        sBrojUputa = ""
        lRecordovaU = 0
        bSve = True
        ' Reuses an open connection; otherwise retries every 200 ms until OpenConn succeeds, with
        ' no upper limit.
        g_bConnOpen = connOpen()
        Do While Not g_bConnOpen
            g_bConnOpen = OpenConn()
            If Not g_bConnOpen Then
                Threading.Thread.Sleep(200)
            End If
        Loop

        ' The three physician fields appended here exist only in this in-memory copy and must be
        ' appended before Open; the INSERT below does not list them, they feed
        ' AzurirajSifarnikLekara.
        rsRez = zrCopyRsStructure(g_rsEUput)
        rsRez.Fields.Append("PrezimeLekara", ADODB.DataTypeEnum.adVarChar, 50, ADODB.FieldAttributeEnum.adFldMayBeNull Or ADODB.FieldAttributeEnum.adFldIsNullable)
        rsRez.Fields.Append("ImeLekara", ADODB.DataTypeEnum.adVarChar, 30, ADODB.FieldAttributeEnum.adFldMayBeNull Or ADODB.FieldAttributeEnum.adFldIsNullable)
        rsRez.Fields.Append("TitulaLekara", ADODB.DataTypeEnum.adVarChar, 64, ADODB.FieldAttributeEnum.adFldMayBeNull Or ADODB.FieldAttributeEnum.adFldIsNullable)
        rsRez.Open()

        rsSadrzaji = zrCopyRsStructure(g_rsEUputSadrzaj)
        rsSadrzaji.Open()

        ' zrSetDefaultValues fills the new row with zeros and empty strings, so unset text fields
        ' join the INSERT text as empty strings.
        rsRez.AddNew()
        zrSetDefaultValues(rsRez)

        ' A fresh key from the NexTKeys counter for EUput; ELabBroj stores its negation, so key 42
        ' gives ELabBroj -42.
        lRecordovaU = dbGetKey("EUput", "", conn, SQLServer)

        rsRez.Fields("IID").Value = lRecordovaU
        rsRez.Fields("ELabBroj").Value = -1 * lRecordovaU

        sJson = jUput.ToString()

        ' The full JSON text travels with the row and is the same text saved to PreuzetiUputiPath
        ' later.
        rsRez.Fields("Sadrzaj").Value = sJson
        rsRez.Update()

        bPom = False

        sProp = CStr(DirectCast(jUput, JToken).SelectToken("_id"))

        ' external_id becomes both EksID, the value used to find earlier copies of this referral,
        ' and Broj.
        sProp = CStr(DirectCast(jUput, JToken).SelectToken("external_id"))
        rsRez.Fields("EksID").Value = sProp

        ' The text is compared as a number with 1000000; smaller ids take the partner from
        ' PartnerLicno, the rest leave Partner empty.
        If sProp < 1000000 Then
            sPom = g_sPartnerLicno
        Else
            sPom = ""
        End If
        rsRez.Fields("Partner").Value = sPom

        rsRez.Fields("Broj").Value = sProp

        ' Key 42 and external_id 123 give 42_123_ followed by the 14-digit ddMMyyyyHHmmss stamp
        ' and .TXT; the name is used only when PreuzetiUputiPath is set.
        sBrojUputa = lRecordovaU & "_" & sProp & "_" & Format(Now(), "ddMMyyyyHHmmss") & ".TXT"

        'DA bi dohvatios Radni broj kartona

        jPatient = jUput.SelectToken("patient")

        jCardsArray = jPatient("cards")

        If Not jCardsArray Is Nothing Then
            If jCardsArray.Count > 0 Then
                For Each jCard1 In jCardsArray
                    OT(CStr(DirectCast(jCard1, JToken).SelectToken("lbo")))
                    OT(CStr(DirectCast(jCard1, JToken).SelectToken("card_no")))
                Next
            End If
        End If

        'Lijecnici

        jPhysician = jUput("physician")
        jWebMedicPlacanje = jUput("webmedic-placanje")
        jTests = jUput("ordered_tests")

        sPom = CStr(jUput.SelectToken("order_date"))
        ' Characters 4-5 become the day and 1-2 the month, so "AB/CD/EFGH" becomes "CD.AB.EFGH" in
        ' the dd.MM.yyyy form the rest of the code parses; text that is not a date falls back to
        ' today.
        sPom = Mid(sPom, 4, 2) & "." & Mid(sPom, 1, 2) & "." & Mid(sPom, 7, 4)
        If Not IsDate(sPom) Then sPom = Format(Date.Today, "dd.MM.yyyy")
        If IsDate(sPom) Then rsRez.Fields("Datum").Value = CDate(sPom)

        ' OT strips both quote characters before the value reaches the SQL text.
        sPom = OT(CStr(jUput.SelectToken("visit_number")))
        rsRez.Fields("EksIDPosete").Value = sPom

        'Pacijent

        jPatient = jUput.SelectToken("patient")
        jCards = jUput.FindTokens("cards")

        jPhysician = jUput.SelectToken("physician")

        jTests = jUput("ordered_tests")

        sPom = CStr(jPatient.SelectToken("jmbg"))

        ' Cut to the column size so the value fits the JMBG column.
        rsRez.Fields("JMBG").Value = Left(sPom, rsRez.Fields("JMBG").DefinedSize)

        rsRez.Fields("EksIDPacijenta").Value = OT(CStr(jPatient.SelectToken("internal_id")))

        rsRez.Fields("Prezime").Value = OT(CStr(jPatient.SelectToken("lastname")))

        rsRez.Fields("Ime").Value = OT(CStr(jPatient.SelectToken("firstname")))

        rsRez.Fields("ImeRoditelja").Value = OT(CStr(jPatient.SelectToken("parent_name")))

        ' The value is taken as yyyy-MM-dd and rebuilt as dd.MM.yyyy from the last two, the sixth
        ' and seventh, and the first four characters.
        sPom = CStr(jPatient.SelectToken("date_of_birth"))
        If sPom <> "" Then sPom = Right(sPom, 2) & "." & Mid(sPom, 6, 2) & "." & Left(sPom, 4)

        ' Fallback order is a date from a valid JMBG, else the floor date 01.01.1900; earlier
        ' dates are raised to the floor, so DatumRodjenja always gets a date.
        If Not IsDate(sPom) Then
            If CheckJMBG("" & rsRez.Fields("JMBG").Value, SQLServer) Then
                sPom = JMBG2Date("" & rsRez.Fields("JMBG").Value, SQLServer)
            Else
                sPom = "01.01.1900"
            End If
        ElseIf CDate(sPom) < CDate("01.01.1900") Then
            sPom = "01.01.1900"
        End If
        If Not IsDate(sPom) Then sPom = "01.01.1900"

        rsRez.Fields("DatumRodjenja").Value = CDate(sPom)

        ' M stays; Ž, Z and F become Ž; anything else is derived from JMBG digits 10-12 when the
        ' JMBG is valid, otherwise Pol is left empty.
        sPom = UCase(CStr(jPatient.SelectToken("sex")))
        If Not sPom = "M" Then
            If sPom = "Ž" OrElse sPom = "Z" OrElse sPom = "F" Then 'F - female Z - zenski
                sPom = "Ž"
            Else
                If CheckJMBG("" & rsRez.Fields("JMBG").Value, SQLServer) Then
                    ' SQLServer lands in the sMZ parameter; its text "1" is not two characters
                    ' long, so JMBG2Pol uses its default M/Ž pair.
                    sPom = JMBG2Pol("" & rsRez.Fields("JMBG").Value, SQLServer)
                Else
                    sPom = ""
                End If
            End If
        End If
        rsRez.Fields("Pol").Value = sPom

        rsRez.Fields("Adresa").Value = OT(CStr(jPatient.SelectToken("address")))

        rsRez.Fields("EMail").Value = ""

        rsRez.Fields("Telefon").Value = OT(CStr(jPatient.SelectToken("phone_number")))

        ' Every cards token is scanned and each card_no or lbo found overwrites the previous one,
        ' so the last one in document order is kept; values are cut to the column size before the
        ' quotes are removed.
        For i = 0 To jCards.Count - 1

            jCard = jCards(i).FindTokens("card_no")

            For iPom = 0 To jCard.Count - 1
                jTok = DirectCast(jCard(iPom), JToken)
                rsRez.Fields("BZK").Value = OT(Left(jTok.ToString(), rsRez.Fields("BZK").DefinedSize))
            Next
            jCard = jCards(i).FindTokens("lbo")

            For iPom = 0 To jCard.Count - 1
                jTok = DirectCast(jCard(iPom), JToken)
                rsRez.Fields("LBO").Value = OT(Left(jTok.ToString(), rsRez.Fields("LBO").DefinedSize))
            Next

        Next

        rsRez.Fields("EksIDLekara").Value = OT(CStr(jPhysician.SelectToken("internal_id")))
        rsRez.Fields("JMBGLekara").Value = OT(CStr(jPhysician.SelectToken("jmbg")))
        ' PrezimeImeLekara joins forename and surname with a space, while PrezimeLekara takes
        ' forename and ImeLekara takes surname.
        rsRez.Fields("PrezimeImeLekara").Value = OT(CStr(jPhysician.SelectToken("forename"))) & " " & OT(CStr(jPhysician.SelectToken("surname")))
        rsRez.Fields("PrezimeLekara").Value = OT(CStr(jPhysician.SelectToken("forename")))
        rsRez.Fields("ImeLekara").Value = OT(CStr(jPhysician.SelectToken("surname")))
        rsRez.Fields("LBOLekara").Value = OT(CStr(jPhysician.SelectToken("lbo")))

        rsRez.Fields("TitulaLekara").Value = OT(CStr(jPhysician.SelectToken("title")))

        '//Odjeljenje

        sPom = OT(CStr(jUput.SelectToken("location")))
        ' A location ending in "_" plus at most 10 characters is split at the last "_": "Ward_12"
        ' gives EksIDOdeljenja "12" and name "Ward". Without such a suffix the whole text is the
        ' name.
        i = InStrRev(sPom, "_", , vbBinaryCompare)
        If i > 0 And (Len(sPom) - i) <= 10 Then
            rsRez.Fields("EksIDOdeljenja").Value = Mid(sPom, i + 1)
            sPom = Left(sPom, i - 1)
        End If

        sPom = Left(sPom, rsRez.Fields("NazivOdeljenja").DefinedSize)

        rsRez.Fields("NazivOdeljenja").Value = sPom

        'Dijagnoza

        sPom = "000" & OT(CStr(jUput.SelectToken("oop")))
        sPom = Right(sPom, 3)
        rsRez.Fields("Vid").Value = sPom

        rsRez.Fields("Dijagnoza").Value = OT(CStr(jUput.SelectToken("diagnosis")))

        rsRez.Fields("Napomena").Value = OT(CStr(jUput.SelectToken("note")))

        sPom = OT(CStr(jUput.SelectToken("priority")))

        ' Priority S in either case marks the referral urgent with Prioritet 4; an AnalizeHitno
        ' test can set the same value after the insert.
        If UCase(sPom) = "S" Then
            rsRez.Fields("Prioritet").Value = "4"
            rsRez.Update()
        End If

        ' Age in whole years at the order date; children under 7 get NacinSlanjaRez P, as do
        ' referrals that contain an AnalizePrint test.
        lAge = DajBrojPunihGodinaStarosti(rsRez.Fields("DatumRodjenja").Value, rsRez.Fields("Datum").Value)

        If lAge >= 0 And lAge < 7 Then
            rsRez.Fields("NacinSlanjaRez").Value = "P"
        End If

        rsRez.Update()

        'Analize

        If jTests.Count > 0 Then
            ' Each code is zero-padded and cut to its last four characters, so "12" becomes
            ' "0012"; empty codes are skipped.
            For Each jTok In jTests
                sPom = jTok.Value(Of String)()
                If sPom <> "" Then
                    sPom = Right("0000" & sPom, 4)
                    rsSadrzaji.AddNew()
                    zrSetDefaultValues(rsSadrzaji)

                    rsSadrzaji.Fields("IIDEUputa").Value = rsRez.Fields("IID").Value
                    rsSadrzaji.Fields("Analiza").Value = sPom
                    rsSadrzaji.Fields("Preskoci").Value = "N"
                    '//IID
                    On Error Resume Next

                    ' Each test row takes its own NexTKeys key; an error or a zero key gives the
                    ' row IID -1 and marks the referral as failed, so NoviUputi does not advance
                    ' its total.
                    rsSadrzaji.Fields("IID").Value = dbGetKey("EUputSadrzaj", "", conn, SQLServer)

                    iPom = Err.Number
                    sPom1 = Err.Description
                    If iPom Or zrNz(rsSadrzaji.Fields("IID").Value, 0) = 0 Then
                        rsSadrzaji.Fields("IID").Value = -1
                        bGreska = True
                        WF(g_LogFile, "Greška: " & iPom & " - " & sPom1)
                    End If

                    On Error GoTo 0
                    rsSadrzaji.Update()

                End If
            Next
        End If

        'Ispitivanje da li u grupi ima medicinski nepotrebnih doktorskih analiza,
        'ako ima onda se preskače cela grupa
        rsSadrzaji.Filter = ""
        ' Snapshot of the ordered tests used as the outer loop, so rsSadrzaji can be re-filtered
        ' inside it without losing the outer position.
        rsPom = zrCopyRsStructure(rsSadrzaji)
        rsPom.Open()

        ' Setting Filter moves to the first row, so this copies every ordered test.
        Do While Not rsSadrzaji.EOF
            rsPom.AddNew()
            rsPom.Fields("IID").Value = rsSadrzaji.Fields("IID")
            rsPom.Fields("IIDEUputa").Value = rsSadrzaji.Fields("IIDEUputa")
            rsPom.Fields("Analiza").Value = rsSadrzaji.Fields("Analiza")
            rsPom.Fields("Preskoci").Value = rsSadrzaji.Fields("Preskoci")
            rsPom.Update()
            rsSadrzaji.MoveNext()
        Loop

        rsPom.Filter = ""
        rsSadrzaji.Filter = ""
        Do While Not rsPom.EOF
            ' The code is matched both as stored and as a number without leading zeros, e.g.
            ' "0012" and "12", so rules written either way apply.
            sSQL = "Analiza='" & rsPom.Fields("Analiza").Value & "' OR Analiza='" & Val(rsPom.Fields("Analiza").Value) & "'"
            On Error Resume Next
            g_rsObuhvataAnalize.Filter = sSQL
            iPom = Err.Number
            sPom1 = Err.Description

            If iPom Then
                bGreska = True
                WF(g_LogFile, "Greška: " & iPom & " - " & sPom1)
            End If
            On Error GoTo 0

            ' Each matching rule names a covered test in ObuhvataAnalizu; every ordered test equal
            ' to it is marked Preskoci D and left out of the insert. Example: ordering 0100 and
            ' 0101 where 0100 covers 0101 inserts only 0100.
            Do While Not g_rsObuhvataAnalize.EOF

                sSQL = "Analiza='" & g_rsObuhvataAnalize.Fields("ObuhvataAnalizu").Value & "' OR Analiza='" & Val(g_rsObuhvataAnalize.Fields("ObuhvataAnalizu").Value) & "'"

                rsSadrzaji.Filter = sSQL
                Do While Not rsSadrzaji.EOF
                    rsSadrzaji.Fields("Preskoci").Value = "D"
                    rsSadrzaji.Update()
                    rsSadrzaji.MoveNext()
                Loop
                g_rsObuhvataAnalize.MoveNext()
            Loop

            rsPom.MoveNext()

        Loop

        If rsRez.RecordCount > 0 Then

            rsRez.Update()

            bPom = False

            rsRez1 = zrGetRs(conn, "SELECT IID,Status FROM EUput WHERE EUput.EksID='" & zrSqlStr(rsRez.Fields("EksID").Value) & "'", ADODB.CursorLocationEnum.adUseClient, 10, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockReadOnly)

            Do While Not rsRez1.EOF
                If zrNz(rsRez1.Fields("Status").Value, "") = "" Then
                    ' Test rows go first, keyed by the parent IID, then the header.
                    sSQL = "DELETE FROM EUputSadrzaj WHERE IIDEUputa=" & rsRez1.Fields("IID").Value
                    conn.Execute(sSQL)
                    sSQL = "DELETE FROM EUput WHERE IID=" & rsRez1.Fields("IID").Value
                    conn.Execute(sSQL)
                ElseIf zrNz(rsRez1.Fields("Status").Value, "") = "I" Then
                    bPom = True
                End If

                rsRez1.MoveNext()
            Loop

            rsRez1.Close()

            If Not bPom Then

                On Error Resume Next

                ' Columns and values must stay in the same order; the three physician fields
                ' appended in memory are not part of this list.
                sSQL = "INSERT INTO EUPUT(IID,ELabBroj,EksID,Broj,Datum,Sadrzaj,Status,VremeAddNew,VremeLISImporta,KorisnikLISImporta,ComputerLISImporta,JMBG," &
                "BebaBroj,EksIDPacijenta,EksIDPosete,BZK,LBO,Prezime,Ime,ImeRoditelja,DatumRodjenja,Pol,EMail,Telefon,Mesto,Adresa,NosilacOsiguranja,Vid," &
                "OsnovKP,FilijalaID,IspostavaID,VrstaLecenja,Drzava,NazivDrzave,PrezimeImeLekara,JMBGLekara,LBOLekara,EksIDLekara,Partner,EksIDOdeljenja,NazivOdeljenja," &
                "Napomena,Dijagnoza,OpisDijagnoze,Prioritet,EMetod,Brisan,VremeDelete,SNexT,NacinSlanjaRez) "

                sSQL = sSQL & " VALUES("

                With rsRez
                    ' Text values pass through zrSqlStr and dates through zrSqlDate with
                    ' SQLServer; VremeAddNew is the current time, VremeLISImporta and VremeDelete
                    ' start NULL, and EMetod gets a fixed text.
                    sSQL = sSQL & .Fields("IID").Value & "," & .Fields("ELabBroj").Value & ",'" & zrSqlStr(.Fields("EksID").Value) & "','" & zrSqlStr(.Fields("Broj").Value) & "'," &
                    zrSqlDate(.Fields("Datum").Value, SQLServer) & ",'" & zrSqlStr(.Fields("Sadrzaj").Value) & "','" & zrSqlStr(.Fields("Status").Value) & "'," &
                    zrSqlDate(Now, SQLServer) & ",NULL,'','','" & zrSqlStr(.Fields("JMBG").Value) & "'," &
                    "'" & zrSqlStr(.Fields("BebaBroj").Value) & "','" & zrSqlStr(.Fields("EksIDPacijenta").Value) & "','" & zrSqlStr(.Fields("EksIDPosete").Value) & "','" & zrSqlStr(.Fields("BZK").Value) & "','" & zrSqlStr(.Fields("LBO").Value) & "'," &
                    "'" & zrSqlStr(.Fields("Prezime").Value) & "','" & zrSqlStr(.Fields("Ime").Value) & "','" & zrSqlStr(.Fields("ImeRoditelja").Value) & "'," &
                    zrSqlDate(.Fields("DatumRodjenja").Value, SQLServer) & ",'" & zrSqlStr(.Fields("Pol").Value) & "',"

                    sSQL = sSQL & ("'" & zrSqlStr(.Fields("EMail").Value) & "','" & zrSqlStr(.Fields("Telefon").Value) & "','" & zrSqlStr(.Fields("Mesto").Value) & "','" & zrSqlStr(.Fields("Adresa").Value) & "','" & zrSqlStr(.Fields("NosilacOsiguranja").Value) & "',")
                    sSQL = sSQL & ("'" & zrSqlStr(.Fields("Vid").Value) & "','" & zrSqlStr(.Fields("OsnovKP").Value) & "','" & zrSqlStr(.Fields("FilijalaID").Value) & "','" & zrSqlStr(.Fields("IspostavaID").Value) & "','" & zrSqlStr(.Fields("VrstaLecenja").Value) & "'," & "'" & zrSqlStr(.Fields("Drzava").Value) & "','" & zrSqlStr(.Fields("NazivDrzave").Value) & "','" & zrSqlStr(.Fields("PrezimeImeLekara").Value) & "','" & zrSqlStr(.Fields("JMBGLekara").Value) & "','" & zrSqlStr(.Fields("LBOLekara").Value) & "','" & zrSqlStr(.Fields("EksIDLekara").Value) & "','" & zrSqlStr(.Fields("Partner").Value) & "','" & zrSqlStr(.Fields("EksIDOdeljenja").Value) & "','" & zrSqlStr(.Fields("NazivOdeljenja").Value) & "'," & "'" & zrSqlStr(.Fields("Napomena").Value) & "','" & zrSqlStr(.Fields("Dijagnoza").Value) & "','" & zrSqlStr(.Fields("OpisDijagnoze").Value) & "','" & zrSqlStr(.Fields("Prioritet").Value) & "','" & "DRMEDIC" & "','" & zrSqlStr(.Fields("Brisan").Value) & "'," & "NULL,'" & zrSqlStr(.Fields("SNexT").Value) & "','" & zrSqlStr(.Fields("NacinSlanjaRez").Value) & "'")
                End With
                sSQL = sSQL & ")"

                ' Errors are captured and logged rather than raised, and the test rows below are
                ' still attempted.
                conn.Execute(sSQL)

                iPom = Err.Number
                sPom1 = Err.Description
                If iPom Then
                    bGreska = True
                End If

                On Error GoTo 0

                If iPom Then
                    bGreska = True
                    WF(g_LogFile, "Greška: " & iPom & " - " & sPom1)
                    WF(g_LogFile, sSQL)
                End If

                With rsSadrzaji
                    ' Only tests not covered by another ordered test are inserted.
                    .Filter = "IIDEUputa=" & rsRez.Fields("IID").Value & " AND Preskoci='N'"

                    Do While Not .EOF

                        bSve = True

                        If bSve Then

                            sSQL = "INSERT INTO EUputSadrzaj(IID,IIDEUputa,RBrAnalize,Analiza,RFZOSifra,EksSifraAnalize,RBrHemPar,HemPar,EksSifraHemPar,EksID) "

                            sSQL = sSQL & "VALUES ("
                            sSQL = sSQL & .Fields("IID").Value & "," & .Fields("IIDEUputa").Value & ",'" & zrSqlStr(.Fields("RBrAnalize").Value) & "','" & zrSqlStr(.Fields("Analiza").Value) & "','" & zrSqlStr(.Fields("RFZOSifra").Value) & "','" & zrSqlStr(.Fields("EksSifraAnalize").Value) & "','" & zrSqlStr(.Fields("RBrHemPar").Value) & "','" & zrSqlStr(.Fields("HemPar").Value) & "','" & zrSqlStr(.Fields("EksSifraHemPar").Value) & "','" & zrSqlStr(.Fields("EksID").Value) & "'"
                            sSQL = sSQL & ")"

                            On Error Resume Next

                            conn.Execute(sSQL)
                            iPom = Err.Number
                            sPom1 = Err.Description
                            On Error GoTo 0

                            If iPom Then
                                bGreska = True
                                WF(g_LogFile, "Greška: " & iPom & " - " & sPom1)
                                WF(g_LogFile, sSQL)
                            End If

                            If .Fields("Analiza").Value <> "" Then
                                ' An AnalizeHitno test raises the stored referral to Prioritet 4
                                ' and an AnalizePrint test sets NacinSlanjaRez P; both lists were
                                ' comma-wrapped in Pocetak, so only whole codes match.
                                If InStr(1, g_AnalizeHitno, "," & .Fields("Analiza").Value & ",", CompareMethod.Text) > 0 Then
                                    sSQL = "UPDATE EUput SET Prioritet='4' WHERE IID=" & rsRez.Fields("IID").Value
                                    On Error Resume Next
                                    conn.Execute(sSQL)
                                    iPom = Err.Number
                                    sPom1 = Err.Description
                                    On Error GoTo 0
                                    If iPom Then
                                        bGreska = True
                                        WF(g_LogFile, "Greška: " & iPom & " - " & sPom1)
                                        WF(g_LogFile, sSQL)
                                    End If
                                End If
                                If InStr(1, g_AnalizePrint, "," & .Fields("Analiza").Value & ",", CompareMethod.Text) > 0 Then
                                    sSQL = "UPDATE EUput SET NacinSlanjaRez='P' WHERE IID=" & rsRez.Fields("IID").Value
                                    On Error Resume Next
                                    conn.Execute(sSQL)
                                    iPom = Err.Number
                                    sPom1 = Err.Description
                                    On Error GoTo 0
                                    If iPom Then
                                        bGreska = True
                                        WF(g_LogFile, "Greška: " & iPom & " - " & sPom1)
                                        WF(g_LogFile, sSQL)
                                    End If
                                End If
                            End If
                        End If

                        .MoveNext()
                    Loop
                End With

            End If

            GetSysTime()

            If Not bGreska Then

                lUpisano = 1

            End If
            ' The raw JSON is written under the key_externalid_timestamp name only when
            ' PreuzetiUputiPath is configured.
            If g_PreuzetiUputiPath <> "" Then

                sPom0 = g_PreuzetiUputiPath & "\" & sBrojUputa

                StringToFile(sPom0, sJson, False)

            End If

            ' Register updates run with errors swallowed and logged per register; they never
            ' change the return value.
            On Error Resume Next

            AzurirajSifarnikLekara(conn, zrNz(rsRez.Fields("JMBGLekara").Value, ""), zrNz(rsRez.Fields("LBOLekara").Value, ""), zrNz(rsRez.Fields("PrezimeLekara").Value, ""), zrNz(rsRez.Fields("ImeLekara").Value, ""), zrNz(rsRez.Fields("PrezimeImeLekara").Value, ""), zrNz(rsRez.Fields("EksIDLekara").Value, ""), zrNz(rsRez.Fields("TitulaLekara").Value, ""))

            If Err.Number Then
                WF(g_LogFile, "Lekari: " & Err.Description)
            End If
            Err.Clear()

            AzurirajSifarnikOdeljenja(conn, zrNz(rsRez.Fields("EksIDOdeljenja").Value, ""), zrNz(rsRez.Fields("NazivOdeljenja").Value, ""))

            If Err.Number Then
                WF(g_LogFile, "Odeljenja: " & Err.Description)
            End If

            AzurirajSifarnikDijagnoza(conn, zrNz(rsRez.Fields("Dijagnoza").Value, ""))

            If Err.Number Then
                WF(g_LogFile, "Dijagnoze: " & Err.Description)
            End If

            AzurirajSifarnikVidova(conn, zrNz(rsRez.Fields("Vid").Value, ""))

            If Err.Number Then
                WF(g_LogFile, "Vidovi: " & Err.Description)
            End If

            On Error GoTo 0
        Else
            lUpisano = 0

        End If

        g_lRadi = 0
        Return lUpisano

    End Function
    ''' <summary>
    ''' Marks as deleted every EUput row whose EksID equals the WebMedicID of an entry in jUput and
    ''' returns how many matching rows were found, including rows already marked. Brisan becomes D
    ''' and VremeDelete the current time only on rows not yet marked D. It opens its own connection,
    ''' saves the raw array to PreuzetiObrisaniUputiPath when set, and closes the connection before
    ''' returning, so callers must reopen it.
    ''' </summary>
    Public Function UpisiObrisanUput(ByRef jUput As JToken) As Long

        Dim sSQL As String,
            sPom As String,
            rs0 As ADODB.Recordset,
            sLis_ID As String,
            sID As String,
            sFileName As String,
            sPomJson As String
        Dim jpat As JToken
        Dim lRecordovaU As Long = 0
        Dim cTimeStamp As Date

        sFileName = ""
        sPomJson = ""

        ' Forces a fresh connection even when one is open, since OpenConn closes the old one
        ' first.
        g_bConnOpen = False
        Do While Not g_bConnOpen
            g_bConnOpen = OpenConn()
            If Not g_bConnOpen Then
                Threading.Thread.Sleep(200)
            End If
        Loop


        cTimeStamp = Now()

        sPomJson = jUput.ToString()

        For Each jpat In jUput.Children()

            sPom = jpat.ToString()

            ' The id is cut from the entry's indented JSON text, which Json.NET writes as "name":
            ' "value"; a missing or non-string field yields "" and matches nothing, because the
            ' query excludes empty EksID.
            sID = msSegment(sPom, """WebMedicID""" & ": """, """", False)
            sLis_ID = msSegment(sPom, """Lis_ID""" & ": """, """", False)

            ' Rows with a zero IID or an empty EksID are never matched.
            rs0 = zrGetRs(conn, "SELECT IID,Brisan FROM EUput WHERE EUput.EksID='" & zrSqlStr(sID) & "' AND EUput.EksID<>'' AND EUput.IID<>0", ADODB.CursorLocationEnum.adUseClient, 10, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockReadOnly)
            Do While Not rs0.EOF

                If UCase(zrNz("" & rs0.Fields("Brisan").Value, "")) <> "D" Then
                    sSQL = "UPDATE EUput SET Brisan='D',VremeDelete=" & zrSqlDate(Now(), SQLServer) & " WHERE IID=" & rs0.Fields("IID").Value
                    conn.Execute(sSQL)
                End If

                ' Counted whether or not this call changed the row.
                lRecordovaU = lRecordovaU + 1
                rs0.MoveNext()
            Loop

            rs0.Close()

        Next
        If g_PreuzetiObrisaniUputiPath <> "" Then
            sFileName = Format(Now, "ddMMyyyyHHmmss") & ".TXT"
            StringToFile(g_PreuzetiObrisaniUputiPath & "\" & sFileName, sPomJson, False)
        End If

        CloseConn()
        g_bConnOpen = False
        g_lRadi = 0
        Return lRecordovaU

    End Function

    ''' <summary>
    ''' Splits on Separator and returns the Ord-th piece counting from 1, or "" when there are fewer
    ''' pieces; zrWord("a.b.c", 2, ".") is "b".
    ''' </summary>
    Public Function zrWord(ByVal sourceStr As String, Optional ByVal Ord As Long = 1, Optional ByVal Separator As String = ";", Optional ByVal optCompare As CompareMethod = CompareMethod.Binary) As String
        Dim vlRez() As String

        vlRez = Split(sourceStr, Separator, , optCompare)

        If UBound(vlRez) < Ord - 1 Then
            zrWord = ""
        Else
            zrWord = vlRez(Ord - 1)
        End If

    End Function

    ''' <summary>
    ''' Returns an unopened client-side static recordset, or rsDest when given, with field
    ''' definitions copied from rsSource but no data; the caller appends any extra fields and then
    ''' calls Open. sFields, a semicolon list matched without regard to case against the prefixed
    ''' names, limits which fields are copied, and sPrefiks is put in front of every name.
    ''' </summary>
    Public Function zrCopyRsStructure(ByVal rsSource As ADODB.Recordset, Optional ByVal sFields As String = "", Optional ByVal rsDest As ADODB.Recordset = Nothing, Optional ByVal sPrefiks As String = "") As ADODB.Recordset
        Dim rs As ADODB.Recordset

        Dim i As Integer
        Dim ipdz As Long
        Dim pType As ADODB.DataTypeEnum
        Dim sPrefFName As String

        If rsDest Is Nothing Then
            rs = New ADODB.Recordset
            rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            rs.CursorType = ADODB.CursorTypeEnum.adOpenStatic
            rs.LockType = ADODB.LockTypeEnum.adLockOptimistic

            ' Copying Source can fail for some recordsets; that error is ignored.
            On Error Resume Next
            rs.Source = rsSource.Source.ToString()
            ipdz = Err.Number
            On Error GoTo 0

        Else
            rs = rsDest
        End If


        For i = 0 To rsSource.Fields.Count - 1
            sPrefFName = sPrefiks & rsSource.Fields(i).Name
            pType = rsSource.Fields(i).Type
            ipdz = rsSource.Fields(i).DefinedSize
            ' Example: sFields "IID;Analiza" becomes ";IID;ANALIZA;" and matches a field only when
            ' ";ANALIZA;" appears whole.
            If sFields = "" Or InStr(";" & UCase(sFields) & ";", ";" & UCase(sPrefFName) & ";", vbBinaryCompare) > 0 Then
                ' Remaps adNumeric to an 8-byte adInteger, adChapter to adVariant and adVarNumeric
                ' to adDouble, and widens varchar sizes below 10 to 255.
                Select Case pType
                    Case ADODB.DataTypeEnum.adNumeric
                        pType = ADODB.DataTypeEnum.adInteger
                        ipdz = 8
                    Case ADODB.DataTypeEnum.adChapter
                        pType = ADODB.DataTypeEnum.adVariant
                        ipdz = 0
                    Case ADODB.DataTypeEnum.adVarNumeric
                        pType = ADODB.DataTypeEnum.adDouble
                        ipdz = 8
                    Case ADODB.DataTypeEnum.adVarChar, ADODB.DataTypeEnum.adVarWChar
                        If ipdz < 10 Then ipdz = 255
                End Select
                ' Attribute bit 4 is the updatable flag: such fields keep their attributes plus
                ' the nullable flags; fields with bit 8192 get only adFldUpdatable; the rest get
                ' their attributes plus updatable and nullable.
                If rsSource.Fields(i).Attributes \ 4 Mod 2 = 1 Then
                    On Error Resume Next
                    ' A failing Append, such as a name already present in rsDest, is skipped
                    ' silently.
                    rs.Fields.Append(sPrefFName, pType, ipdz, rsSource.Fields(i).Attributes Or ADODB.FieldAttributeEnum.adFldMayBeNull Or ADODB.FieldAttributeEnum.adFldIsNullable)
                    On Error GoTo 0
                ElseIf rsSource.Fields(i).Attributes \ 8192 Mod 2 = 1 Then
                    On Error Resume Next
                    rs.Fields.Append(sPrefFName, pType, ipdz, ADODB.FieldAttributeEnum.adFldUpdatable)
                    On Error GoTo 0
                Else
                    On Error Resume Next
                    rs.Fields.Append(sPrefFName, pType, ipdz, rsSource.Fields(i).Attributes Or ADODB.FieldAttributeEnum.adFldIsNullable Or ADODB.FieldAttributeEnum.adFldUpdatable Or ADODB.FieldAttributeEnum.adFldMayBeNull)

                    On Error GoTo 0
                End If
            End If
        Next

        zrCopyRsStructure = rs
        If rsDest Is Nothing Then rs = Nothing
    End Function

    Public Function zrRnd(ByVal rMin As Long, ByVal rMax As Long, Optional ByVal Moduo As Integer = 0) As String
        '//Vraca slucajnu vrednost u rasponu od rMin do rMax vodeci racuna da broj ima isti broj cifara
        '//Ako je Moduo=1 dodaje tezinsku sumu MODUO-11 za potrebe lozinke
        Dim i As Integer, iLen As Integer
        Dim lSum As Long, sRez As String
        Dim sNule As String = ""

        iLen = Len(CStr(rMax))

        ' Example: rMin 1 and rMax 5 give one digit from 1 to 5, which dbGetKey uses as a sleep in
        ' milliseconds; with rMax 999 a draw of 7 is padded to "007".
        Randomize()

        sRez = CStr(CLng(Int((rMax - rMin + 1) * Rnd() + rMin)))
        For i = 1 To iLen - Len(sRez)
            sNule = sNule & "0"
        Next
        sRez = sNule & sRez

        If Moduo = 1 Then
            For i = 1 To iLen
                ' Weights run from iLen + 1 down to 2: for "007" they are 4, 3 and 2, the sum is
                ' 14, 14 Mod 11 is 3, and the check digit 11 - 3 = 8 gives "0078".
                lSum = lSum + Val(Mid(sRez, i, 1)) * (iLen - i + 2)
            Next

            lSum = lSum Mod 11

            If lSum = 0 Then
                sRez = sRez & "0"
            Else
                ' A remainder of 1 gives 10, and Right keeps only its last digit, 0.
                sRez = sRez & Right(11 - lSum, 1)
            End If
        End If
        zrRnd = sRez
    End Function

    ''' <summary>
    ''' Returns the next key for Table from the counter table Path (NexTKeys by default), creating
    ''' the counter row at 0 when missing so the first key is 1; an empty table name returns -1. rs0
    ''' holds the row in edit while rs reads the value, and the incremented value is written through
    ''' rs0, so a stored 41 returns 42 and stores 42. Every error restarts at UradiOpet after a 1-5
    ''' ms sleep; after 100 restarts it reconnects through OpenConn and replaces the caller's cConn
    ''' with the new conn.
    ''' </summary>
    Public Function dbGetKey(ByVal Table As String, ByVal Path As String, ByRef cConn As ADODB.Connection, ByVal iSQLServer As Integer) As Long
        Dim rs0 As ADODB.Recordset
        Dim rs As ADODB.Recordset
        Dim lIID As Long
        Dim iRC As Integer

        If Table = "" Then
            dbGetKey = -1
            Exit Function
        End If
        If Path = "" Then Path = "NexTKeys"

        Do
            ' iRC is 1 here only after a jump from Pokusaj following 100 failed restarts; the
            ' reconnect also replaces the global conn.
            If iRC = 1 Then
                Do While Not OpenConn()
                    System.Threading.Thread.Sleep(zrRnd(1, 5))
                Loop
                cConn = conn
                iRC = 0
            End If

            rs0 = New ADODB.Recordset
            With rs0
                .CursorLocation = ADODB.CursorLocationEnum.adUseServer
                .CursorType = ADODB.CursorTypeEnum.adOpenDynamic
                .LockType = ADODB.LockTypeEnum.adLockPessimistic
                ' Pessimistic locking applies only when iSQLServer is 0; other modes lock
                ' optimistically, where a conflicting write surfaces as an error at Update and is
                ' retried.
                If iSQLServer <> 0 Then .LockType = ADODB.LockTypeEnum.adLockOptimistic

                .CacheSize = 1
                .ActiveConnection = cConn
            End With

            rs = New ADODB.Recordset
            rs.CursorLocation = ADODB.CursorLocationEnum.adUseServer
            rs.CursorType = ADODB.CursorTypeEnum.adOpenDynamic
            rs.LockType = ADODB.LockTypeEnum.adLockPessimistic
            If iSQLServer <> 0 Then rs.LockType = ADODB.LockTypeEnum.adLockOptimistic
            rs.CacheSize = 1
            rs.ActiveConnection = cConn

            On Error Resume Next
            iRC = 0
UradiOpet:

            ' Table and Path are placed into the SQL text as given.
            rs0.Open("SELECT Tabela,Vrednost FROM " & Path & " WHERE Tabela='" & Table & "'")

            If Err.Number Then
                WF(g_LogFile, Err.Description)
                WF(g_LogFile, rs0.Source)
                Threading.Thread.Sleep(zrRnd(1, 5))
                rs0.Close()
                Err.Clear()

                iRC = iRC + 1
                If iRC <= 100 Then
                    GoTo UradiOpet
                Else
                    iRC = 1
                    GoTo Pokusaj
                End If
            End If

            'UPDATE
            If rs0.BOF Or rs0.EOF Then
                rs0.AddNew()
                rs0.Fields("Tabela").Value = Table
                rs0.Fields("Vrednost").Value = 0
                rs0.Update()
            End If

            If Err.Number Then
                WF(g_LogFile, Err.Description)
                WF(g_LogFile, "UPDATE")
                rs0.CancelUpdate()
                rs0.Close()
                Threading.Thread.Sleep(zrRnd(1, 5))
                Err.Clear()

                iRC = iRC + 1
                If iRC <= 100 Then
                    GoTo UradiOpet
                Else
                    iRC = 1
                    GoTo Pokusaj
                End If
            End If

            ' Assigning the value to itself puts rs0 into edit mode before rs reads the value, so
            ' the later Update writes over the value just read.
            rs0.Fields("Vrednost").Value = rs0.Fields("Vrednost").Value

            If Err.Number Then

                WF(g_LogFile, Err.Description)
                WF(g_LogFile, "Vrednost=Vrednost")
                rs0.CancelUpdate()
                rs0.Close()

                Threading.Thread.Sleep(zrRnd(1, 5))
                Err.Clear()
                iRC = iRC + 1
                If iRC <= 100 Then
                    GoTo UradiOpet
                Else
                    iRC = 1
                    GoTo Pokusaj
                End If
            End If

            'CITANJE1

            rs.Open("SELECT Tabela,Vrednost FROM " & Path & " WHERE Tabela='" & Table & "'")

            If Err.Number Then
                WF(g_LogFile, Err.Description)
                WF(g_LogFile, rs.Source)
                rs0.CancelUpdate()
                rs0.Close()
                Threading.Thread.Sleep(zrRnd(1, 5))
                Err.Clear()

                iRC = iRC + 1
                If iRC <= 100 Then
                    GoTo UradiOpet
                Else
                    iRC = 1
                    GoTo Pokusaj
                End If
            End If

            If rs.BOF Or rs.EOF Then
                rs.AddNew()
                rs.Fields("Tabela").Value = Table
                rs.Fields("Vrednost").Value = 0
                rs.Update()
            End If


            lIID = rs.Fields("Vrednost").Value

            rs.Close()

            lIID = lIID + 1

            ' Written through rs0, whose row has been in edit since the self-assignment.
            rs0.Fields("Vrednost").Value = lIID
            rs0.Update()

            If Err.Number Then
                WF(g_LogFile, Err.Description)
                WF(g_LogFile, "UPDATE 2")
                rs0.CancelUpdate()
                rs0.Close()

                Threading.Thread.Sleep(zrRnd(1, 5))
                Err.Clear()
                iRC = iRC + 1
                If iRC <= 100 Then
                    GoTo UradiOpet
                Else
                    iRC = 1
                End If
            Else
                ' Only a successful final Update leaves the loop.
                Exit Do
            End If

' After 100 failures the loop repeats with iRC 1, which triggers the reconnect at its top.
Pokusaj:

        Loop

        rs0.Close()
        On Error GoTo 0

        dbGetKey = lIID
        rs0 = Nothing
        rs = Nothing

    End Function

    ''' <summary>
    ''' A JMBG passes when CheckMod11JMBG accepts it and JMBG2Date returns a ten-character date, so
    ''' with iSQLServer 1 or -1 a birth date outside the window JMBG2Date checks is rejected.
    ''' </summary>
    Public Function CheckJMBG(ByVal strBroj As String, Optional ByVal iSQLServer As Integer = 0) As Boolean

        Dim sPom As String
        CheckJMBG = False

        If CheckMod11JMBG(strBroj) Then

            sPom = JMBG2Date(strBroj, iSQLServer)
            If Len(sPom) = 10 Then CheckJMBG = True

        End If

    End Function
    ''' <summary>
    ''' Requires exactly 13 digits after trimming, and digits 8-9 equal to 66 are accepted without a
    ''' checksum. Otherwise digits 1-6 and 7-12 are each weighted 7 down to 2 and the check is 11
    ''' minus the sum Mod 11: a sum of 102 leaves 3, so digit 13 must be 8. A check of 11 requires
    ''' 0, and a check of 10 never passes.
    ''' </summary>
    Public Function CheckMod11JMBG(ByVal strBroj As String) As Boolean
        Dim iRez As Integer
        Dim iCnt As Integer

        strBroj = Trim(strBroj)

        CheckMod11JMBG = False
        If Len(strBroj) = 13 And IsNumeric(strBroj) And InStr(1, strBroj, ".") = 0 And strBroj Like "#############" Then
            'JMBG ima 13 karaktera i ceo broj
            If Mid(strBroj, 8, 2) = "66" Then
                CheckMod11JMBG = True
            Else
                For iCnt = 1 To 12
                    'tezinska suma MODUO-11
                    If iCnt < 7 Then
                        iRez = iRez + Mid(strBroj, iCnt, 1) * (8 - iCnt)
                    Else
                        iRez = iRez + Mid(strBroj, iCnt, 1) * (14 - iCnt)
                    End If
                Next

                iRez = 11 - iRez Mod 11

                If iRez = 11 Then
                    If CInt(Mid(strBroj, 13, 1)) = 0 Then
                        CheckMod11JMBG = True
                    Else
                        CheckMod11JMBG = False
                    End If
                ElseIf iRez <> CInt(Mid(strBroj, 13, 1)) Or iRez = 10 Then
                    CheckMod11JMBG = False
                Else
                    CheckMod11JMBG = True
                End If
            End If
        Else
            CheckMod11JMBG = False
        End If

    End Function

    ''' <summary>
    ''' Digits 10-12 below 500 give the first letter of sMZ and the rest the second, so 499 gives M
    ''' and 500 gives Ž with the default pair. Anything but a 13-character plain number returns "",
    ''' and an sMZ not exactly two characters long is replaced by MŽ.
    ''' </summary>
    Public Function JMBG2Pol(ByVal JMBG As String, Optional ByVal sMZ As String = "MŽ") As String
        Dim sPom As String
        JMBG2Pol = ""
        'ako je JMBG Validan (13 cifri i numeric)
        If Len(JMBG) = 13 And IsNumeric(JMBG) And InStr(1, JMBG, ".") = 0 Then
            If Len(sMZ) <> 2 Then sMZ = "MŽ"
            'Uzmi pol sa JMBG
            sPom = Mid(JMBG, 10, 3)

            'proveri da znak JMBG nije +
            If IsNumeric(sPom) Then
                If CInt(sPom) < 500 Then JMBG2Pol = Left(sMZ, 1) Else JMBG2Pol = Right(sMZ, 1)
            End If
        End If
    End Function

    ''' <summary>
    ''' Builds dd.MM.yyyy from digits 1-2 as day, 3-4 as month and 5-7 as the last three year
    ''' digits, prefixed by 2 when digit 5 is 0 and by 1 otherwise, so 0xx becomes 20xx and 9xx
    ''' becomes 19xx. A seven-digit input works too. Returns "" when the text is not a date or, with
    ''' iSQLServer 1 or -1, when it falls outside the checked window.
    ''' </summary>
    Public Function JMBG2Date(ByVal JMBG As String, Optional ByVal iSQLServer As Integer = 0) As String

        'Vraca DateStringVariant 
        Dim sPom As String
        JMBG2Date = ""
        'ako je JMBG Validan (13 cifri i numeric)
        If (Len(JMBG) = 13 Or Len(JMBG) = 7) And IsNumeric(JMBG) And InStr(1, JMBG, ".") = 0 Then
            'Uzmi datum sa JMBG
            sPom = Mid(JMBG, 5, 1)
            If sPom = "0" Then
                sPom = "2"
            Else
                sPom = "1"
            End If
            sPom = Left(JMBG, 2) & "." & Mid(JMBG, 3, 2) & "." & sPom & Mid(JMBG, 5, 3)
            'proveri da string nije datum
            If IsDate(sPom) Then
                If Math.Abs(iSQLServer) = 1 Then

                    If CDate(sPom) >= CDate("01.01.1900") And CDate(sPom) <= CDate("06.06.2079") Then
                        JMBG2Date = sPom
                    End If
                Else

                    JMBG2Date = sPom
                End If

            End If
        End If
    End Function

    ''' <summary>
    ''' Turns dd.MM.yyyy [HH:mm:ss] text into a date literal: modes 1, -1 and 2 give 'yyyy-MM-dd',
    ''' mode 4 gives 'yyyy-MM-dd HH:mm:ss.000000' with the time always present, mode 3 gives
    ''' 'MM/dd/yyyy' and any other mode gives #MM/dd/yyyy#. A time other than midnight is appended
    ''' in every mode. Example in mode 1: DD.MM.YYYY hh:mm:ss becomes 'YYYY-MM-DD hh:mm:ss'.
    ''' </summary>
    Public Function zrSqlDate(ByVal dDate As String, Optional ByVal bSqlServer As Integer = 0) As String
        '//ko mu prosledji Null vraca Null!
        '*BSQLSERVER: 0 ACCESS 1 SQL server
        Dim sTime As String
        Dim sDate As String
        If String.IsNullOrEmpty(dDate) Then
            zrSqlDate = "Null"
        ElseIf UCase(dDate) = "NULL" Or dDate = "" Then
            zrSqlDate = "Null"
        Else
            'access #12/26/2001 12:12:12#
            'sqlserv '20011226 12:12:12.000'
            sTime = Right("00" & CStr(DatePart("h", dDate)), 2) & ":" & Right("00" & CStr(DatePart("n", dDate)), 2) & ":" & Right("00" & CStr(DatePart("s", dDate)), 2)
            ' The date is rebuilt from the dot-separated pieces with day and month swapped into
            ' MM/dd/yyyy, and the year piece loses anything after a space, so dots must separate
            ' the date parts.
            sDate = Right("00" & zrWord(dDate, 2, "."), 2) & "/" & Right("00" & zrWord(dDate, 1, "."), 2) & "/" & Right("0000" & zrWord(zrWord(dDate, 3, "."), 1, " "), 4)
            If bSqlServer = 4 Or bSqlServer = 1 Or bSqlServer = -1 Or bSqlServer = 2 Then
                sDate = Right(sDate, 4) & "-" & Mid(sDate, 1, 2) & "-" & Mid(sDate, 4, 2)
            End If

            If sTime <> "00:00:00" Or bSqlServer = 4 Then
                sDate = sDate & " " & sTime
            End If

            If bSqlServer = 1 Or bSqlServer = -1 Then '//SQL klasican
                zrSqlDate = "'" & sDate & "'"
            ElseIf bSqlServer = 4 Then
                zrSqlDate = "'" & sDate & ".000000'"

            ElseIf bSqlServer = 3 Then
                zrSqlDate = "'" & sDate & "'"

            ElseIf bSqlServer = 2 Then
                zrSqlDate = "'" & sDate & "'"
            Else
                zrSqlDate = "#" & sDate & "#"
            End If
        End If
    End Function

    ''' <summary>
    ''' For every field flagged updatable (bit 4) or unknown-updatable (bit 8), empty values are
    ''' filled: numbers become 0, empty or 00:00:00 dates get vbNull and empty strings become "".
    ''' Errors are swallowed per field, so a field that cannot be set keeps its value. UpisiUput
    ''' calls it right after AddNew.
    ''' </summary>
    Public Function zrSetDefaultValues(ByVal rs As ADODB.Recordset, Optional ByVal NonEditFields As String = "") As Long
        Dim i As Integer, iFC As Integer
        Dim fld As ADODB.Field
        Dim VlastFields As String

        'VLASTITA POLJA KOJA SE NE PUNE
        VlastFields = UCase(";" & NonEditFields & ";")
        iFC = rs.Fields.Count - 1
        On Error Resume Next
        'PUNI SVA POLJA
        For i = 0 To iFC
            fld = rs.Fields(i)
            'ako je Updatable ili Unknown updatable
            If fld.Attributes \ 4 Mod 2 = 1 Or fld.Attributes \ 8 Mod 2 = 1 Then
                Select Case fld.Type
                    Case ADODB.DataTypeEnum.adSmallInt, ADODB.DataTypeEnum.adInteger, ADODB.DataTypeEnum.adSingle, ADODB.DataTypeEnum.adDouble, ADODB.DataTypeEnum.adCurrency, ADODB.DataTypeEnum.adDecimal, ADODB.DataTypeEnum.adTinyInt, ADODB.DataTypeEnum.adBigInt, ADODB.DataTypeEnum.adNumeric, ADODB.DataTypeEnum.adVarNumeric
                        ' Text that Val reads as 0 is also normalised to 0.
                        If String.IsNullOrEmpty(fld.Value) Then
                            fld.Value = 0
                        ElseIf Val(fld.Value) = 0 Then
                            fld.Value = 0
                        End If

                    Case ADODB.DataTypeEnum.adDate, ADODB.DataTypeEnum.adFileTime, ADODB.DataTypeEnum.adDBDate, ADODB.DataTypeEnum.adDBTime, ADODB.DataTypeEnum.adDBTimeStamp
                        If fld.Value = "00:00:00" Or String.IsNullOrEmpty(fld.Value) Then
                            fld.Value = vbNull
                        End If

                    Case ADODB.DataTypeEnum.adBSTR, ADODB.DataTypeEnum.adChar, ADODB.DataTypeEnum.adWChar, ADODB.DataTypeEnum.adVarChar, ADODB.DataTypeEnum.adLongVarChar, ADODB.DataTypeEnum.adVarWChar, ADODB.DataTypeEnum.adLongVarWChar
                        If String.IsNullOrEmpty(fld.Value) Then
                            fld.Value = ""
                        End If

                End Select
            End If
            fld = Nothing
        Next

        On Error GoTo 0
    End Function
    ''' <summary>
    ''' Returns zrNzIfNull when the value is Nothing or "", otherwise the value unchanged; both
    ''' parameters are strings, so a numeric default such as 0 arrives as "0".
    ''' </summary>
    Public Function zrNz(ByVal zrNzExpr As String, Optional ByVal zrNzIfNull As String = "") As String
        If zrNzExpr Is Nothing Then
            zrNz = zrNzIfNull
        ElseIf String.IsNullOrEmpty(zrNzExpr) Then
            zrNz = zrNzIfNull
        Else
            zrNz = zrNzExpr
        End If
    End Function
    ''' <summary>
    ''' Applies zrRTrim and then zrLTrim with the same token list.
    ''' </summary>
    Function zrTrim(ByVal sourceStr As String, Optional ByVal trimStr As String = " ", Optional ByVal trimSeparator As String = ";", Optional ByVal bCaseSensitive As Boolean = False) As String
        zrTrim = zrLTrim(zrRTrim(sourceStr, trimStr, trimSeparator, bCaseSensitive), trimStr, trimSeparator, bCaseSensitive)
    End Function

    ''' <summary>
    ''' Removes any of the trimStr tokens, split on trimSeparator, from the end of sourceStr,
    ''' repeating until none matches; case is ignored unless bCaseSensitive. Example: "ab xx" with
    ''' tokens " ;x" loses both x characters, then the space, giving "ab". Pocetak uses it to drop
    ''' trailing backslashes before appending a folder name.
    ''' </summary>
    Function zrRTrim(ByVal sourceStr As String, Optional ByVal trimStr As String = " ", Optional ByVal trimSeparator As String = ";", Optional ByVal bCaseSensitive As Boolean = False) As String
        Dim i As Integer
        Dim vlTrimRes As String
        Dim l As Integer
        Dim lLen As Integer
        Dim vlTrim() As String

        zrRTrim = sourceStr
        vlTrimRes = sourceStr
        If trimStr = "" Or sourceStr = "" Then Exit Function

        vlTrim = Split(trimStr, trimSeparator)

        l = 1
        Do While l = 1
            l = 0
            For i = 0 To UBound(vlTrim)
                lLen = Len(vlTrim(i))

                If bCaseSensitive Then

                    ' lLen > 0 keeps an empty token, left by a doubled or trailing separator, from
                    ' matching forever.
                    Do While Right(vlTrimRes, lLen) = vlTrim(i) And lLen > 0
                        vlTrimRes = Left(vlTrimRes, Len(vlTrimRes) - lLen)
                        l = 1
                    Loop
                Else
                    'Case honoring
                    Do While UCase(Right(vlTrimRes, lLen)) = UCase(vlTrim(i)) And lLen > 0
                        vlTrimRes = Left(vlTrimRes, Len(vlTrimRes) - lLen)
                        l = 1
                    Loop
                End If
            Next i
        Loop

        zrRTrim = vlTrimRes
    End Function

    ''' <summary>
    ''' Mirror of zrRTrim for the start of the string: "xxab" with token "x" gives "ab".
    ''' </summary>
    Function zrLTrim(ByVal sourceStr As String, Optional ByVal trimStr As String = " ", Optional ByVal trimSeparator As String = ";", Optional ByVal bCaseSensitive As Boolean = False) As String
        Dim i As Integer
        Dim vlTrimRes As String
        Dim l As Integer
        Dim lLen As Integer
        Dim vlTrim() As String

        zrLTrim = sourceStr
        vlTrimRes = sourceStr
        If trimStr = "" Or sourceStr = "" Then Exit Function

        vlTrim = Split(trimStr, trimSeparator)

        l = 1
        Do While l = 1
            l = 0
            For i = 0 To UBound(vlTrim)
                lLen = Len(vlTrim(i))

                If bCaseSensitive Then

                    Do While Left(vlTrimRes, lLen) = vlTrim(i) And lLen > 0
                        vlTrimRes = Mid(vlTrimRes, lLen + 1)
                        l = 1
                    Loop
                Else
                    'Case honoring
                    Do While UCase(Left(vlTrimRes, lLen)) = UCase(vlTrim(i)) And lLen > 0
                        vlTrimRes = Mid(vlTrimRes, lLen + 1)
                        l = 1
                    Loop
                End If
            Next i
        Loop

        zrLTrim = vlTrimRes
    End Function

    Public Function jLuhnTest(ByVal sText As String) As Boolean


        'test ITN or UI number validity:
        '1. Starting with the check digit double the value of every other digit. If doubling of number
        'results in a two digit number, then add up the digits to get a single digit number.
        '2. Add up numbers
        '3. If the total ends in a zero (modulo 10) then the number is valid, otherwise it is not.

        Dim l_Pos As Long
        Dim l_Tot As Long
        Dim l_Sum As Long
        Dim i As Integer
        Dim lGoLen As Long

        ' Example: "18" sums 8 and 1 doubled to 2, total 10, valid; "19" totals 11, invalid. Any
        ' non-digit character, including a space, returns False, as does blank text.
        jLuhnTest = False

        l_Tot = 0

        If Not Trim(sText) = "" Then

            l_Sum = Len(sText)

            lGoLen = 0
            For l_Pos = l_Sum To 1 Step -1

                lGoLen = lGoLen + 1

                Dim total As Long

                Dim sNum As String

                sNum = Mid(sText, l_Pos, 1)

                'test that each character is a number
                If Not (Asc(sNum) > Asc("/") And Asc(sNum) < Asc(":")) Then
                    jLuhnTest = False
                    Exit Function
                End If


                'every second digit from the right
                If (lGoLen Mod 2) = 0 Then

                    'double it and if result two digit reduce to single digit
                    total = CLng(sNum) * 2
                    ' The digits of a doubled value are added: 7 doubled is 14, counted as 1 + 4 =
                    ' 5.
                    If total > 9 Then
                        'just add the two numbers up for a single digit result
                        Dim total2 As Long

                        total2 = 0

                        For i = 1 To Len(CStr(total))
                            total2 = total2 + CLng(Mid(CStr(total), i, 1))
                        Next i

                        total = total2

                    End If
                    l_Tot = l_Tot + total

                Else
                    total = CLng(sNum)

                    l_Tot = l_Tot + total

                End If

            Next l_Pos

        Else
            jLuhnTest = False
            Exit Function
        End If


        'if ends in zero then we're valid
        If (l_Tot Mod 10) = 0 Then
            jLuhnTest = True
        Else
            jLuhnTest = False
        End If

    End Function
    ''' <summary>
    ''' When g_bLog is set, reads the whole file, adds CRLF, the current time and the text, and
    ''' rewrites the file, so every call rereads the full file. A failed read drops the message and
    ''' a failed write is ignored.
    ''' </summary>
    Public Sub WF(ByVal sFilePath As String, ByVal sText As String)
        If g_bLog Then
            Dim sw As IO.StreamWriter
            Dim sr As IO.StreamReader
            Dim sPom As String

            If IO.File.Exists(sFilePath) Then
                sr = New IO.StreamReader(sFilePath)
                On Error Resume Next
                sPom = sr.ReadToEnd()
                If Err.Number <> 0 Then
                    sr.Close()
                    Exit Sub
                End If
                On Error GoTo 0
                sr.Close()
                sr = Nothing
            Else
                sPom = ""
            End If

            sText = sPom & vbCrLf & Now() & " " & sText

            sw = New IO.StreamWriter(sFilePath)
            On Error Resume Next
            sw.Write(sText)
            On Error GoTo 0
            sw.Close()

            sw = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Returns yyyyMMddHHmmss followed by the milliseconds without padding, so 5 ms adds one digit
    ''' and 255 ms adds three; the chained Replace calls remove the separators.
    ''' </summary>
    Public Function GetSysTime() As String
        '//Primer: 2008-10-02 15:36:25.255
        Dim dNow As Date = DateTime.Now
        GetSysTime = Replace(Replace(Replace(Replace(CStr(Format(dNow, "yyyy-MM-dd HH:mm:ss")) & "." & CStr(dNow.Millisecond), "-", ""), ":", ""), ".", ""), " ", "")
    End Function

    ''' <summary>
    ''' Plain holder whose field names match keys of a patient card object in the referral JSON,
    ''' such as card_no and lbo.
    ''' </summary>
    Public Class card

        Public card_no As String
        Public lbo As String
        Public insurance_base As String
        Public branch As String
        Public subbranch As String
        Public valid_thru As String
        Public convention_type As String
        Public country_code As String
        Public convention_no As String
        Public convention_note As String
        Public Kategorija_sif As String
        Public Reg_broj As String
        Public Sif_djel As String
        Public Zanimanje As String

    End Class

    ''' <summary>
    ''' Plain holder for three amounts stored as Double.
    ''' </summary>
    Public Class webmedicplacanje

        Public part_izn As Double
        Public usluga_izn As Double
        Public iznos_za_platiti As Double

    End Class

    ''' <summary>
    ''' Plain holder whose fields match the physician keys UpisiUput reads: internal_id, forename,
    ''' surname, lbo, jmbg and title.
    ''' </summary>
    Public Class physician

        Public internal_id As String
        Public forename As String
        Public surname As String
        Public lbo As String
        Public jmbg As String
        Public title As String

    End Class

    ''' <summary>
    ''' Reads or writes a named value stored in text as &lt;::name:=:value::&gt;. Without sSet it
    ''' returns the value or "". With sSet it replaces the existing pair, appends one when none
    ''' exists, and removes the pair when sValue is empty. Example: setting a to 1 on "" gives
    ''' "&lt;::a:=:1::&gt;"; setting a to 2 then gives "&lt;::a:=:2::&gt;".
    ''' </summary>
    Public Function zrDesc(ByVal sDesc As String, ByVal sName As String, Optional ByVal sValue As String = "", Optional ByVal sSet As Boolean = False) As String
        Dim sValue0 As String
        sValue0 = zrSegment(sDesc, "<::" & sName & ":=:", "::>")

        If sSet Then
            Dim sSeg As String

            If sValue = "" Then
                sSeg = ""
            Else
                sSeg = "<::" & sName & ":=:" & sValue & "::>"
            End If


            If sValue0 = "" Then
                zrDesc = sDesc & sSeg
            Else
                zrDesc = Replace(sDesc, "<::" & sName & ":=:" & sValue0 & "::>", sSeg)
            End If

        Else
            zrDesc = sValue0
        End If
    End Function


    ''' <summary>
    ''' Returns the text between the segOrder-th segBegin, searched from segPos, and the segEnd
    ''' after it, or "" when not found; a non-zero segInclude keeps the markers. With segOrder -1 it
    ''' takes the next segment and moves segPos past its end, for walking all segments. Text
    ''' comparison searches upper-cased copies but cuts the result from the original. Example:
    ''' "&lt;::a:=:1::&gt;&lt;::b:=:2::&gt;" with "&lt;::b:=:" and "::&gt;" gives "2".
    ''' </summary>
    Public Function zrSegment(ByVal segFrom As String, ByVal segBegin As String, ByVal segEnd As String _
                            , Optional ByVal segOrder As Integer = 1 _
                            , Optional ByVal segInclude As Integer = 0 _
                            , Optional ByRef segPos As Long = 1 _
                            , Optional ByVal segRek As Boolean = False _
                            , Optional ByVal optCompare As CompareMethod = CompareMethod.Binary) As String
        '*SEGORDER: koji po redu se trazi segment, -1 razmatra sve segmente
        Dim p1 As Long
        Dim p2 As Long
        Dim loi As Long
        Dim L0 As Long
        Dim L1 As Long
        Dim L2 As Long
        Dim lPos As Long
        Dim lOr As Long
        Dim sFromI As String

        L0 = Len(segFrom)
        L1 = Len(segBegin)
        L2 = Len(segEnd)

        zrSegment = ""
        If segOrder = -1 Then lOr = 1 Else lOr = segOrder
        lPos = segPos
        sFromI = segFrom
        If optCompare = CompareMethod.Text Then
            segFrom = UCase(segFrom)
            segBegin = UCase(segBegin)
            segEnd = UCase(segEnd)
        End If

        ' Each pass finds a begin marker, then its end marker, and resumes after that end, so
        ' segOrder 2 skips the first complete segment.
        While loi < lOr
            p1 = InStr(CInt(lPos), segFrom, segBegin)
            If p1 = 0 Then GoTo ProveriExit
            p1 = p1 + L1
            p2 = InStr(CInt(p1), segFrom, segEnd)

            If p2 = 0 Then GoTo ProveriExit
            loi = loi + 1
            lPos = p2 + L2
        End While

        ' Nested pairs are balanced: for "(a(b)c)" with "(" and ")" the scan starts after the
        ' first "(", counts the inner pair and stops at the last ")", giving "a(b)c".
        If segRek Then
            Dim lLevaZagrada As Long
            Dim lPosL As Long

            lPosL = p1

            lLevaZagrada = 1
            p2 = 0
            Do While lLevaZagrada > 0 And lPosL <= L0
                If Mid(segFrom, lPosL, L1) = segBegin Then
                    lLevaZagrada = lLevaZagrada + 1
                    p2 = lPosL
                    lPosL = lPosL + L1
                ElseIf Mid(segFrom, lPosL, L2) = segEnd Then
                    lLevaZagrada = lLevaZagrada - 1
                    p2 = lPosL
                    lPosL = lPosL + L2
                Else
                    lPosL = lPosL + 1
                End If
            Loop

            If lLevaZagrada > 0 Then GoTo ProveriExit
        End If

        If segInclude = 0 Then
            zrSegment = Mid(IIf(optCompare = CompareMethod.Text, sFromI, segFrom), p1, p2 - p1)
        Else
            zrSegment = Mid(IIf(optCompare = CompareMethod.Text, sFromI, segFrom), p1 - L1, p2 - p1 + L1 + L2)
        End If

        ' The next search starts just after this segment's end marker.
        If segOrder = -1 Then segPos = p2 + Len(segEnd)
ProveriExit:
    End Function

    ''' <summary>
    ''' Start-up routine to run before the first tick: sets aside old logs and saved JSON, starts a
    ''' fresh log file, and loads every setting from the INI into the module globals. The INI is
    ''' read with File.ReadAllText, so a missing file raises an error here.
    ''' </summary>
    Public Sub Pocetak()

        Dim sPom0 As String
        Dim sPom1 As String
        Dim sPom As String
        Dim sDir As String

        sPom = Format(Now(), "yyyyMMddHHmmss")

        g_LogRBr = 1
        ' Each of the three log folders sits under the executable folder; files of its type left
        ' at its top level are moved into a subfolder named by the start time yyyyMMddHHmmss.
        g_LogFolder = zrRTrim(System.AppDomain.CurrentDomain.BaseDirectory, "\") & "\LOGUPU"

        sDir = g_LogFolder & "\" & sPom

        If Not Directory.Exists(g_LogFolder) Then
            Directory.CreateDirectory(g_LogFolder)
        End If

        If Not Directory.Exists(sDir) Then
            Directory.CreateDirectory(sDir)
        End If

        For Each sPom0 In System.IO.Directory.GetFiles(g_LogFolder, "*.LOG", IO.SearchOption.TopDirectoryOnly)
            My.Computer.FileSystem.MoveFile(sPom0,
            sDir & "\" & System.IO.Path.GetFileName(sPom0))
        Next

        g_LogFolderPreuzetiUputi = zrRTrim(System.AppDomain.CurrentDomain.BaseDirectory, "\") & "\LOGPreuzetiUputi"

        sDir = g_LogFolderPreuzetiUputi & "\" & sPom

        If Not Directory.Exists(g_LogFolderPreuzetiUputi) Then
            Directory.CreateDirectory(g_LogFolderPreuzetiUputi)
        End If

        If Not Directory.Exists(sDir) Then
            Directory.CreateDirectory(sDir)
        End If

        For Each sPom0 In System.IO.Directory.GetFiles(g_LogFolderPreuzetiUputi, "*.TXT", IO.SearchOption.TopDirectoryOnly)
            My.Computer.FileSystem.MoveFile(sPom0,
            sDir & "\" & System.IO.Path.GetFileName(sPom0))
        Next

        g_LogFolderObrisaniUputi = zrRTrim(System.AppDomain.CurrentDomain.BaseDirectory, "\") & "\LOGObrisaniUputi"

        sDir = g_LogFolderObrisaniUputi & "\" & sPom

        If Not Directory.Exists(g_LogFolderObrisaniUputi) Then
            Directory.CreateDirectory(g_LogFolderObrisaniUputi)
        End If

        If Not Directory.Exists(sDir) Then
            Directory.CreateDirectory(sDir)
        End If

        For Each sPom0 In System.IO.Directory.GetFiles(g_LogFolderObrisaniUputi, "*.TXT", IO.SearchOption.TopDirectoryOnly)
            My.Computer.FileSystem.MoveFile(sPom0,
            sDir & "\" & System.IO.Path.GetFileName(sPom0))
        Next


        ' The log always starts at number 0001, deleting any old file of that name; the daily
        ' purge moves on to 0002, 0003 and so on.
        g_LogFile = g_LogFolder & "\MedicUPU" & Format(g_LogRBr, "0000") & ".LOG"
        On Error Resume Next
        Kill(g_LogFile)
        On Error GoTo 0


        g_INIPath = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MedicUPU.INI")

        sPom0 = File.ReadAllText(g_INIPath)
        ' The appended "[]" gives the last section a closing "[" so msSegment can cut it like the
        ' others.
        g_INI = sPom0 & vbNewLine & "[]"

        SQLServer = 1

        ' Each section is cut from its header to the next "[", and a newline is added so the last
        ' key in it still ends at vbNewLine.
        sPom = msSegment(g_INI, "[DrMedic]", "[") & vbNewLine
        g_WebAddress = msSegment(sPom, "WebAddress=", vbNewLine)
        g_WebUserName = msSegment(sPom, "WebUserName=", vbNewLine)
        g_WebPassword = msSegment(sPom, "WebPassword=", vbNewLine)
        g_WebAddressObrisanihUputa = msSegment(sPom, "WebAddressObrisanihUputa=", vbNewLine)
        g_PreuzetiUputiPath = msSegment(sPom, "PreuzetiUputiPath=", vbNewLine)
        g_PreuzetiUputiPath = zrRTrim(g_PreuzetiUputiPath, "\")
        g_PreuzetiObrisaniUputiPath = msSegment(sPom, "PreuzetiObrisaniUputiPath=", vbNewLine)
        g_PreuzetiObrisaniUputiPath = zrRTrim(g_PreuzetiObrisaniUputiPath, "\")

        g_FTPPreuzetiUputiPath = msSegment(sPom, "FTPPreuzetiUputiPath=", vbNewLine)
        g_FTPUser = msSegment(sPom, "FTPUser=", vbNewLine)
        g_FTPPassword = msSegment(sPom, "FTPPassword=", vbNewLine)


        sPom = msSegment(g_INI, "[LISEUputDB]", "[") & vbNewLine
        sPom0 = msSegment(g_INI, "[OPTIONS]", "[") & vbNewLine
        ' vbCompare 1 lets the Log= key match in any case.
        sPom1 = msSegment(sPom0, "Log=", vbNewLine, , 1)

        ' Logging turns on for True, D or an empty or missing value; any other value does not turn
        ' it on here.
        If UCase(sPom1) = UCase("True") Or UCase(sPom1) = "D" Or sPom1 = "" Then g_bLog = True
        sPom1 = msSegment(sPom0, "TimerInterval=", vbNewLine)
        ' Seconds to milliseconds: 30 becomes 30000, 0 or missing means 60000, and more than 120
        ' seconds is capped at 120000.
        g_TimerInterval = Val(sPom1)
        If g_TimerInterval = 0 Then
            g_TimerInterval = 60000
        Else
            g_TimerInterval = Val(sPom1) * 1000
            If g_TimerInterval > 120000 Then g_TimerInterval = 120000
        End If
        sPom1 = msSegment(sPom0, "TimerCheckInterval=", vbNewLine)
        g_TimerCheckInterval = Val(sPom1)
        If g_TimerCheckInterval = 0 Then
            ' The default is twice the tick interval and is not capped.
            g_TimerCheckInterval = 2 * g_TimerInterval
        Else
            g_TimerCheckInterval = Val(sPom1) * 1000
            If g_TimerCheckInterval > 120000 Then g_TimerCheckInterval = 120000
        End If
        sPom1 = msSegment(sPom0, "TimerCheckCount=", vbNewLine)
        g_TimerCheckCount = Val(sPom1)
        If g_TimerCheckCount = 0 Then
            g_TimerCheckCount = 3
        End If

        sPom1 = msSegment(sPom0, "PartnerLicno=", vbNewLine)
        g_sPartnerLicno = sPom1

        SQLServerName = ""
        SQLServerName = msSegment(sPom, "SQLServer=", vbNewLine)

        DBName = msSegment(sPom, "DBName=", vbNewLine)
        saPWD = msSegment(sPom, "saPWD=", vbNewLine)

        g_BrojMeseciVazenjaNormalnogUputa = Val(msSegment(sPom0, "BrojMeseciVazenjaNormalnogUputa=", vbNewLine))
        g_BrojDanaVazenjaHitnogUputa = Val(msSegment(sPom0, "BrojDanaVazenjaHitnogUputa=", vbNewLine))

        g_AnalizeHitno = msSegment(sPom0, "AnalizeHitno=", vbNewLine)
        ' AnalizeHitno=0101,0203 becomes ",0101,0203,", in which ",0203," is found and ",020," is
        ' not.
        If g_AnalizeHitno <> "" Then g_AnalizeHitno = "," & g_AnalizeHitno & ","

        g_AnalizePrint = msSegment(sPom0, "AnalizePrint=", vbNewLine)
        If g_AnalizePrint <> "" Then g_AnalizePrint = "," & g_AnalizePrint & ","


        ' Zero makes the first tick load both totals from the database.
        g_lTotalRows = 0
        g_lTotalRowsObrisanih = 0
        WF(g_LogFile, "Počo...")
        WF(g_LogFile, "Uputi: " & g_WebAddress)
        WF(g_LogFile, "Obrisani uputi: " & g_WebAddressObrisanihUputa)

    End Sub

    ''' <summary>
    ''' Timer Elapsed handler that runs one polling cycle with the timer stopped and then re-arms it
    ''' with g_TimerInterval; bInTimer makes an overlapping call only log and return. A cycle waits
    ''' for a connection, loads the stored totals when they are zero, builds the empty templates
    ''' UpisiUput copies, purges stale unprocessed referrals once per day, loads the covering rules,
    ''' and then fetches new and deleted referrals.
    ''' </summary>
    Public Sub ObradamvTimera(ByVal pSender As Object, ByVal pArgs As ElapsedEventArgs, ByRef mvTimer As System.Timers.Timer)

        Dim sSQL As String,
            lTimeMais As Long
        Dim sPom1 As String

        WF(g_LogFile, "Ušao u ObradumvTimera bInTimer=" & bInTimer)

        If Not bInTimer Then

            WF(g_LogFile, "U ObradimvTimera ušao u bInTimer=False")

            bInTimer = True
            ' Stopping first keeps Elapsed from firing again while a long fetch runs.
            mvTimer.Enabled = False
            mvTimer.Stop()
            WF(g_LogFile, "Stopiran timer u ObradimvTimera ")

            g_bConnOpen = False
            ' Retries every second with no limit, so the cycle waits here while the database is
            ' unreachable.
            Do While Not g_bConnOpen
                g_bConnOpen = OpenConn
                If Not g_bConnOpen Then
                    Threading.Thread.Sleep(1000)
                End If
            Loop

            If g_lTotalRows = 0 Then
                ' Loaded only while the in-memory total is 0; a stored 0 or a missing row makes
                ' the code create the row, falling back to an UPDATE when the INSERT fails, e.g.
                ' because the row already exists.
                g_lTotalRows = Val(zrNz(zrGetFieldValue("Vrednost", "GeneralSekcijaParametara", "Parametar='EUputTotalRows'", conn, SQLServer, 0), 0))

                If g_lTotalRows = 0 Then
                    sSQL = "INSERT INTO GeneralSekcijaParametara(Parametar,Vrednost,Opis) VALUES('EUputTotalRows','0','Broj generisanih elektronskih uputa DrMedic sistema')"
                    On Error Resume Next
                    conn.Execute(sSQL)
                    If Err.Number Then
                        sSQL = "UPDATE GeneralSekcijaParametara SET Vrednost='0' WHERE Parametar='EUputTotalRows'"
                        conn.Execute(sSQL)
                    End If
                End If
            End If

            If g_lTotalRowsObrisanih = 0 Then
                g_lTotalRowsObrisanih = Val(zrNz(zrGetFieldValue("Vrednost", "GeneralSekcijaParametara", "Parametar='EUputTotalRowsObrisanih'", conn, SQLServer, 0), 0))
                If g_lTotalRowsObrisanih = 0 Then
                    sSQL = "INSERT INTO GeneralSekcijaParametara(Parametar,Vrednost,Opis) VALUES('EUputTotalRowsObrisanih','0','Broj obrisanih elektronskih uputa DrMedic sistema')"
                    On Error Resume Next
                    conn.Execute(sSQL)
                    If Err.Number Then
                        sSQL = "UPDATE GeneralSekcijaParametara SET Vrednost='0' WHERE Parametar='EUputTotalRowsObrisanih'"
                        conn.Execute(sSQL)
                    End If
                End If
            End If


            g_rsEUput = New ADODB.Recordset
            g_rsEUput.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            g_rsEUput.LockType = ADODB.LockTypeEnum.adLockOptimistic
            g_rsEUput.CursorType = ADODB.CursorTypeEnum.adOpenStatic
            ' WHERE 1<>1 returns only the column structure with no rows, and the recordset is then
            ' detached so it outlives CloseConn.
            g_rsEUput.Open("SELECT * FROM EUput WHERE 1<>1", conn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)
            g_rsEUput.ActiveConnection = Nothing

            g_rsEUputSadrzaj = New ADODB.Recordset
            g_rsEUputSadrzaj.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            g_rsEUputSadrzaj.LockType = ADODB.LockTypeEnum.adLockOptimistic
            g_rsEUputSadrzaj.CursorType = ADODB.CursorTypeEnum.adOpenStatic
            ' The constant 'N' AS Preskoci adds a text column that EUputSadrzaj does not store;
            ' UpisiUput uses it to mark covered tests.
            g_rsEUputSadrzaj.Open("SELECT EUputSadrzaj.*,'N' AS Preskoci FROM EUputSadrzaj WHERE 1<>1", conn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)
            g_rsEUputSadrzaj.ActiveConnection = Nothing

            ' Runs on the first tick of each calendar day, compared as dd.MM.yyyy text.
            If g_sDatumZaBrisanje <> Format(Now(), "dd.MM.yyyy") Then

                sPom1 = ""
                If g_BrojMeseciVazenjaNormalnogUputa Then
                    If SQLServer = 1 Then
                        ' The cut-off for normal referrals is the configured months before a point
                        ' five days ago; only rows whose Status, StatusImporta and StatusEksporta
                        ' are all empty go, test rows first.
                        sPom1 = "'" & Format(DateAdd("m", -1 * g_BrojMeseciVazenjaNormalnogUputa, DateAdd("d", -5, Now())), "yyyy-MM-dd") & "'"
                    Else
                        sPom1 = "#" & Replace(Format(DateAdd("m", -1 * g_BrojMeseciVazenjaNormalnogUputa, DateAdd("d", -5, Now())), "MM.dd.yyyy"), ".", "/") & "#"
                    End If
                    On Error Resume Next
                    sSQL = "DELETE FROM EUputSadrzaj WHERE IIDEUputa IN (SELECT EUPUT.IID FROM EUPUT WHERE Datum<" & sPom1 & " AND Status='' AND StatusImporta='' AND StatusEksporta='')"
                    conn.Execute(sSQL)
                    WF(g_LogFile, "Err.Number = " & Err.Number & " " & sSQL)
                    Err.Clear()
                    sSQL = "DELETE FROM EUput WHERE IID IN (SELECT EUPUT.IID FROM EUPUT WHERE Datum<" & sPom1 & " AND Status='' AND StatusImporta='' AND StatusEksporta='')"
                    conn.Execute(sSQL)
                    WF(g_LogFile, "Err.Number = " & Err.Number & " " & sSQL)
                    On Error GoTo 0
                    WF(g_LogFile, "Obrisani nerealizovani uputi do " & sPom1)
                End If
                If g_BrojDanaVazenjaHitnogUputa Then
                    If SQLServer = 1 Then
                        ' Urgent referrals (Prioritet 4) use the configured days before a point
                        ' two days ago.
                        sPom1 = "'" & Format(DateAdd("d", -1 * g_BrojDanaVazenjaHitnogUputa, DateAdd("d", -2, Now())), "yyyy-MM-dd") & "'"
                    Else
                        sPom1 = "#" & Replace(Format(DateAdd("d", -1 * g_BrojDanaVazenjaHitnogUputa, DateAdd("d", -2, Now())), "MM.dd.yyyy"), ".", "/") & "#"
                    End If
                    On Error Resume Next
                    sSQL = "DELETE FROM EUputSadrzaj WHERE IIDEUputa IN (SELECT EUPUT.IID FROM EUPUT WHERE Datum<" & sPom1 & " AND Status='' AND StatusImporta='' AND StatusEksporta='' AND Prioritet='4')"
                    conn.Execute(sSQL)
                    WF(g_LogFile, "Err.Number = " & Err.Number & " " & sSQL)
                    Err.Clear()
                    sSQL = "DELETE FROM EUput WHERE IID IN (SELECT EUPUT.IID FROM EUPUT WHERE Datum<" & sPom1 & " AND Status='' AND StatusImporta='' AND StatusEksporta='' AND Prioritet='4')"
                    conn.Execute(sSQL)
                    WF(g_LogFile, "Err.Number = " & Err.Number & " " & sSQL)
                    On Error GoTo 0
                    WF(g_LogFile, "Obrisani nerealizovani hitni uputi do " & sPom1)
                End If

                ' Marks today as done and switches logging to the next numbered file, deleting any
                ' old file with that number.
                g_sDatumZaBrisanje = Format(Now(), "dd.MM.yyyy")

                g_LogRBr = g_LogRBr + 1
                g_LogFile = g_LogFolder & "\MedicUPU" & Format(g_LogRBr, "0000") & ".LOG"

                On Error Resume Next
                Kill(g_LogFile)
                On Error GoTo 0

            End If

            g_rsObuhvataAnalize = DajObuhvataAnalize(conn)

            ' The connection is closed before fetching; the fetch routines open their own when
            ' they need one.
            CloseConn()
            g_bConnOpen = False


            WF(g_LogFile, "Pred ulazak u NoviUputi " & g_TimerInterval)
            lTimeMais = NoviUputi()

            WF(g_LogFile, "Po zavrsetku NoviUputi = " & lTimeMais)
            NoviObrisaniUputi()

            CloseConn()
            g_bConnOpen = False

            bInTimer = False

            ' Re-armed only after both fetches finish, so the next tick comes g_TimerInterval
            ' after this cycle ends.
            mvTimer.Interval = g_TimerInterval
            mvTimer.Enabled = True
            mvTimer.Start()

            WF(g_LogFile, "Startovan timer u ObradimvTimera sa intervalom " & g_TimerInterval)

        Else
            WF(g_LogFile, "U ObradimvTimera ne ide u bInTimer=False" & g_TimerInterval)
        End If


    End Sub

    ''' <summary>
    ''' Replaces each Cyrillic letter in the first string with the Latin letter at the same position
    ''' in the second, then replaces the six letters of the short string with two-letter Latin
    ''' forms: the i-th takes characters (i-1)*2+1 and the next, so the third, Њ, becomes NJ.
    ''' </summary>
    Public Function ToLat(ByVal sText As String) As String
        Dim i As Long,
            iLen As Long

        ToLat = sText

        iLen = Len("АаБбВвГгДдЂђЕеЖжЗзИиЈјКкЛлМмНнОоПпРрСсТтЋћУуФфХхЦцЧчШш")
        For i = 1 To iLen
            ToLat = Replace(ToLat, Mid("АаБбВвГгДдЂђЕеЖжЗзИиЈјКкЛлМмНнОоПпРрСсТтЋћУуФфХхЦцЧчШш", i, 1), Mid("AaBbVvGgDdĐđEeŽžZzIiJjKkLlMmNnOoPpRrSsTtĆćUuFfHhCcČčŠš", i, 1))
        Next

        iLen = Len("ЉљЊњЏџ")
        For i = 1 To iLen
            ToLat = Replace(ToLat, Mid("ЉљЊњЏџ", i, 1), Mid("LJljNJnjDŽdž", (i - 1) * 2 + 1, 2))
        Next
    End Function

    ''' <summary>
    ''' Removes every double and single quote rather than escaping it, so it's becomes its.
    ''' </summary>
    Public Function OT(ByVal sText As String) As String

        'Ponistava navodnike zbog JSON

        Return Replace(Replace(sText, """", ""), "'", "")

    End Function

    ''' <summary>
    ''' Fetches new referrals in two requests with HTTP Basic authentication: the first reads
    ''' total_rows from g_WebAddress, and when it exceeds g_lTotalRows the second asks only for the
    ''' difference by rewriting &amp;limit=0 in the address. Each object in each row's value array
    ''' goes to UpisiUput and the returned counts are summed. The stored total and g_lTotalRows
    ''' advance only when every referral wrote without error, so a failed batch is fetched again on
    ''' the next tick. Errors in the request steps are logged and execution continues.
    ''' </summary>
    Public Function NoviUputi() As Long
        Dim request As HttpWebRequest

        Dim reader As StreamReader
        Dim response As HttpWebResponse = Nothing
        Dim JSONObject As JObject = New JObject()
        Dim sPom As String
        Dim webAddr As String


        Dim sTotalRows As String = "0"
        Dim sSQL As String

        Dim bGreska As Boolean = False
        Dim lRadi As Long
        Dim lTotalPom As Long = 0
        Dim sFileName As String
        Dim bodyBytes() As Byte

        Dim userName As String
        Dim password As String
        Dim combined As String

        On Error Resume Next

        userName = g_WebUserName
        password = g_WebPassword
        ' The Authorization header is "Basic " plus the base64 of user:password encoded as UTF-8.
        combined = userName & ":" & password
        bodyBytes = System.Text.Encoding.UTF8.GetBytes(combined)

        webAddr = g_WebAddress

        Err.Clear()
        request = WebRequest.Create(webAddr)
        If Err.Number Then
            WF(g_LogFile, "Posle WebRequest.Create " & Err.Description)
        End If

        request.Headers.Add("Authorization", "Basic " + Convert.ToBase64String(bodyBytes))

        Err.Clear()
        If Err.Number Then
            WF(g_LogFile, "Posle request.Headers.Add " & Err.Description)
        End If


        Err.Clear()

        response = request.GetResponse()

        If Err.Number Then
            WF(g_LogFile, "Posle request.GetResponse " & Err.Description)
        End If

        Err.Clear()

        reader = New StreamReader(response.GetResponseStream())

        If Err.Number Then
            WF(g_LogFile, "Posle response.GetResponseStream " & Err.Description)
        End If

        Err.Clear()
        sPom = reader.ReadToEnd()

        If Err.Number Then
            WF(g_LogFile, "Posle reader.ReadToEnd " & Err.Description)
        End If
        response.Close()

        Err.Clear()
        JSONObject = JObject.Parse(sPom)

        If Err.Number Then
            WF(g_LogFile, "Posle JObject.Parse " & Err.Description)
        Else
            ' g_lRadi is cleared only after the count response parses.
            g_lRadi = 0
        End If
        On Error GoTo 0

        sTotalRows = CStr(JSONObject.SelectToken("total_rows"))

        sTotalRows = Val(sTotalRows)

        WF(g_LogFile, CStr(Now()) & " TotalRows=" & sTotalRows)

        If Val(sTotalRows) > g_lTotalRows Then
            ' Example: total_rows 120 with 100 already counted turns &limit=0 into &limit=20; an
            ' address without &limit=0 is used unchanged.
            webAddr = Replace(g_WebAddress, "&limit=0", "&limit=" & (Val(sTotalRows) - g_lTotalRows))

            Err.Clear()
            request = WebRequest.Create(webAddr)
            If Err.Number Then
                WF(g_LogFile, "Posle WebRequest.Create " & Err.Description)
            End If

            request.Headers.Add("Authorization", "Basic " + Convert.ToBase64String(bodyBytes))

            Err.Clear()
            If Err.Number Then
                WF(g_LogFile, "Posle request.Headers.Add " & Err.Description)
            End If


            Err.Clear()

            response = request.GetResponse()

            If Err.Number Then
                WF(g_LogFile, "Posle request.GetResponse " & Err.Description)
            End If

            Err.Clear()

            reader = New StreamReader(response.GetResponseStream())

            If Err.Number Then
                WF(g_LogFile, "Posle response.GetResponseStream " & Err.Description)
            End If

            Err.Clear()
            sPom = reader.ReadToEnd()

            If Err.Number Then
                WF(g_LogFile, "Posle reader.ReadToEnd " & Err.Description)
            End If
            response.Close()

            If sPom <> "" Then

                sFileName = Format(Now(), "yyyyMMddHHmmssffff")

                ' The raw response is kept in g_LogFolderPreuzetiUputi under a yyyyMMddHHmmssffff
                ' name before it is parsed.
                StringToFile(g_LogFolderPreuzetiUputi & "\" & sFileName & ".TXT", sPom, False)

            End If


        Else
            ' Nothing new: returns 0 without opening a connection.
            Return lTotalPom

        End If

        Dim jo As JObject = JObject.Parse(sPom)

        Dim rows As JArray = jo("rows")

        g_bConnOpen = False
        Do While Not g_bConnOpen
            g_bConnOpen = OpenConn()
            If Not g_bConnOpen Then
                Threading.Thread.Sleep(200)
            End If
        Loop

        Dim value As JArray

        ' Each entry of rows carries a value array of referral objects; rows without one are
        ' skipped.
        For Each jRow As JObject In rows
            value = jRow("value")

            If Not value Is Nothing Then

                If value.Count > 0 Then

                    For Each jToken1 As JObject In value
                        lRadi = UpisiUput(jToken1)
                        ' A 0 from UpisiUput marks the batch as failed, but the remaining
                        ' referrals are still processed.
                        If lRadi = 0 Then
                            bGreska = True
                        Else
                            lTotalPom = lTotalPom + lRadi
                        End If
                    Next


                End If
            End If

        Next

        If Not bGreska Then

            g_bConnOpen = False
            Do While Not g_bConnOpen
                g_bConnOpen = OpenConn()
                If Not g_bConnOpen Then
                    Threading.Thread.Sleep(200)
                End If
            Loop
            ' The total is stored so a restart resumes from it instead of fetching everything
            ' again.
            sSQL = "UPDATE GeneralSekcijaParametara SET Vrednost='" & sTotalRows & "' WHERE Parametar='EUputTotalRows'"
            conn.Execute(sSQL)
            g_lTotalRows = Val(sTotalRows)

            CloseConn()
            g_bConnOpen = False

        End If

        Return lTotalPom

    End Function

    ''' <summary>
    ''' Fetches deleted referrals from WebAddressObrisanihUputa the way NoviUputi fetches new ones:
    ''' total_rows first, then the rows beyond g_lTotalRowsObrisanih, handed to UpisiObrisanUput.
    ''' </summary>
    Public Function NoviObrisaniUputi() As Long
        Dim wc As New WebClient(), sPom As String, sTotalRows As String = "0", jRows As JToken, rs As ADODB.Recordset
        wc.Headers.Add("Authorization", "Basic " + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(g_WebUserName & ":" & g_WebPassword)))

        On Error Resume Next
        ' Same first step as NoviUputi; a failure logs and leaves sTotalRows at "0", which returns
        ' 0 below.
        sTotalRows = Val(CStr(JObject.Parse(wc.DownloadString(g_WebAddressObrisanihUputa)).SelectToken("total_rows")))
        If Err.Number Then WF(g_LogFile, "Obrisani uputi: " & Err.Description)
        WF(g_LogFile, CStr(Now()) & " TotalRowsObrisanih=" & sTotalRows)
        If Val(sTotalRows) <= g_lTotalRowsObrisanih Then Return 0

        Err.Clear()
        ' Asks only for rows beyond the stored total; the raw text is saved before parsing, and an
        ' error in either step ends the call with 0.
        sPom = wc.DownloadString(Replace(g_WebAddressObrisanihUputa, "&limit=0", "&limit=" & (Val(sTotalRows) - g_lTotalRowsObrisanih)))
        If Err.Number = 0 Then
            StringToFile(g_LogFolderObrisaniUputi & "\" & Format(Now(), "yyyyMMddHHmmssffff") & ".TXT", sPom, False)
            jRows = JObject.Parse(sPom)("rows")
        End If
        If Err.Number Then
            WF(g_LogFile, "Obrisani uputi: " & Err.Description)
            Return 0
        End If
        On Error GoTo 0
        ' UpisiObrisanUput opens and closes its own connection, so the total update below
        ' reconnects.
        NoviObrisaniUputi = UpisiObrisanUput(jRows)

        Do While Not OpenConn()
            Threading.Thread.Sleep(200)
        Loop
        ' bConnected True keeps the client cursor attached so UpdateBatch can write the new total
        ' back; the total advances whatever count UpisiObrisanUput returned.
        rs = zrGetRs(conn, "SELECT Parametar,Vrednost FROM GeneralSekcijaParametara WHERE Parametar='EUputTotalRowsObrisanih'", , 1, , , True)
        rs.Fields("Vrednost").Value = sTotalRows
        rs.UpdateBatch()
        rs.Close()
        g_lTotalRowsObrisanih = Val(sTotalRows)
        CloseConn()
    End Function

End Module
