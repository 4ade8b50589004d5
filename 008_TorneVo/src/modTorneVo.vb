' Holds the shared state of a laboratory process: SQL Server connection settings, shared
' recordsets, log paths, print and verification timing settings, and the values used to talk to
' IZISRS. OpenConn and CloseConn manage one shared ADODB connection in conn, and they log every
' failure through WF into g_LogFile. zrGetRs and zrGetFieldValue run queries into client-side
' recordsets that are detached from the connection. dbGetKey hands out sequential keys from a key
' table, retries on failure and rebuilds the shared connection when needed. String helpers cut
' segments and separated words, and zrRnd makes zero-padded random numbers with an optional mod 11
' check digit.
Option Strict Off
Option Explicit On

Imports ADODB
Imports System.IO
Imports System.Threading
Imports System.Security
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.ServiceProcess
Imports System.Net.Sockets
Partial Module modTorneVo
    '   '   '   '   '   GLOBALNE KONSTANTE    '   '   '   '   '
    Public Const IZISRSCERT As String = "LOCAL_MACHINE\Other People\auth"
    ''' <summary>
    ''' Fixed production and test endpoints that share one port; IZISRSURL is a separate variable
    ''' that nothing in this module assigns.
    ''' </summary>
    Public Const IZISRSPRODUCTIONURL As String = "https://203.0.113.10:9999"
    Public Const IZISRSTESTURL As String = "https://203.0.113.20:9999"

    '   '   '   '   '   GLOBALNE PROMENLJIVE    '   '   '   '   '
    Public g_INIPath As String
    Public g_INI As String

    '   SQL Server podaci, pocetak    '
    Public conn As ADODB.Connection
    ''' <summary>
    ''' zrGetFieldValue copies this into its iSQLServer argument; in dbGetKey a nonzero iSQLServer
    ''' switches both recordsets from pessimistic to optimistic locking.
    ''' </summary>
    Public SQLServer As Integer
    Public SQLServerName As String
    Public DBName As String
    ''' <summary>
    ''' Password that OpenConn puts into the connection string for the sa login, together with
    ''' DBName and SQLServerName; all three must be set before OpenConn is called.
    ''' </summary>
    Public saPWD As String
    Public g_LocalIP As String
    '   SQL Server podaci, kraj    '

    Public g_bConnOpen As Boolean

    Public g_rsEUput As ADODB.Recordset
    Public g_rsEUputSadrzaj As ADODB.Recordset
    Public g_rsKorisnik As ADODB.Recordset

    Public g_rsHemParVrednostFormat As ADODB.Recordset
    Public g_bImaOpsegeFormataHemPar As Boolean

    ''' <summary>
    ''' Target file for every WF call in this module, including connection, query and key-allocation
    ''' errors.
    ''' </summary>
    Public g_LogFile As String
    Public g_LogFolder As String
    Public g_LogRbr As Long
    Public g_bLog As Boolean
    Public g_JSONLogFolder As String

    Public g_FormatIspisivanjaLabRezultata As String
    Public g_RefVrednostiStilStampe As String
    Public g_RefVrednostiStilStampeNule As String
    Public g_StilStampeNule As String
    Public g_StilStampeRezultataBHMParametara As String
    Public g_TekstZaNeizmerenParametar As String
    Public g_TekstZaNeverifikovanParametar As String
    Public g_StampaNapomeneHemParRefVrednost As String
    Public g_StampaNekontrolisanihNalaza As String
    Public g_OdsecanjeTrailingNulaPriStampiLabRezultata As String
    Public g_ZamenaTackeZarezomPriStampiLabRezultata As String

    Public g_DefLang As String

    Public g_bERazmenaUToku As Boolean

    Public g_LISMsgID As Long

    Public g_TimerInterval As Long
    Public g_TimerCheckInterval As Long
    Public g_TimerCheckCount As Long

    Public g_VerifikacijaDelay As Long
    Public g_VerifikacijaHitanDelay As Long
    Public g_VerifikacijaCriticalDelay As Long

    Public g_StampaDelay As Long
    Public g_StampaHitanDelay As Long
    Public g_StampaCriticalDelay As Long

    Public g_NumberDecimalSeparator As String '    i koristi ih kao separator (sistemsko podesavanje u Control Panel-u)
    Public g_DateFormat As String
    Public g_TimeFormat As String
    Public bInTimer As Boolean

    Public g_VremeVerifikacijeDo As String
    Public g_VremeVerifikacijeHitanDo As String
    Public g_VremeVerifikacijeCriticalDo As String
    Public g_VremeStampeDo As String
    Public g_VremeStampeHitanDo As String
    Public g_VremeStampeCriticalDo As String

    Public g_VremeBajatOd As String

    '   '   '   '   '   DEFINICIJA POSLOVNICA PROTOKOLA   '   '   '   '   '
    Public g_sPoslovniceProtokola As String

    '   '   '   '   '   SQL GLOBALNE PROMENLJIVE, POCETAK   '   '   '   '   '
    Public g_SELECT As String
    Public g_WHERE As String
    Public g_ORDERBY As String
    Public g_SQL As String
    Public g_lRadi As Long

    '   SQL GLOBALNE PROMENLJIVE, KRAJ   '

    '   '   '   '   '   IZVRSAVANJE MOLEKULARNE DIJAGNOSTIKE   '   '   '   '   '

    Public bInit As Boolean

    '   '   '   '   '   PROMENLJIVE ZA KOMUNIKACIJU SA IZISRS   '   '   '   '   '
    Public IZISRSURL As String
    Public g_sIZISRSUserID As String
    Public g_sIZISRSUserName As String
    Public g_sIZISRSSifraUstanove As String

    ''' <summary>
    ''' Decodes with Encoding.Default, so the text depends on the runtime and the system code page;
    ''' nothing in this module calls it.
    ''' </summary>
    Private Function BytesToString(bytes As Byte()) As String
        Return Encoding.Default.GetString(bytes)
    End Function

    Public Function PrevInstance() As Boolean
        ' GetProcessesByName also returns the current process, so with one running copy UBound is
        ' 0 and the result is False; it is True only when two or more processes share this name.
        If UBound(Process.GetProcessesByName(Process.GetCurrentProcess.ProcessName), 1) > 0 Then
            PrevInstance = True
        Else
            PrevInstance = False
        End If
    End Function

    ''' <summary>
    ''' Returns the text between the first BeginSeg and the first EndSeg after it, or "" if From is
    ''' empty or either marker is missing; vbCompare 0 is binary and 1 is text comparison. Example:
    ''' From="a[bc]d", "[" and "]" gives lBS=2+1=3 and lES=5, so Mid(3,2)="bc"; with
    ''' IncludeBeginAndEnd it becomes lBS=2 and lES=6, so "[bc]".
    ''' </summary>
    Public Function msSegment(From As String, BeginSeg As String, EndSeg As String,
                              Optional IncludeBeginAndEnd As Boolean = False,
                              Optional vbCompare As Long = 0) As String
        '   procitaj segment izmedju odredjenih stringova iz snadrzaj stringa
        Dim lBS As Long
        Dim lES As Long

        msSegment = ""

        If Len(From) = 0 Then Exit Function

        ' An empty BeginSeg means the segment starts at the first character, and in the same way
        ' an empty EndSeg below means it runs to the end of From.
        If Len(BeginSeg) Then
            lBS = InStr(1, From, BeginSeg, CType(vbCompare, CompareMethod))
        Else
            lBS = 1
        End If

        If (lBS = 0) Then Exit Function

        ' The start moves past the marker so that the EndSeg search and the result both begin
        ' after it, and an EndSeg equal to BeginSeg cannot match the same text.
        lBS = lBS + Len(BeginSeg)

        If Len(EndSeg) Then
            lES = InStr(lBS, From, EndSeg, CType(vbCompare, CompareMethod))
        Else
            lES = Len(From) + 1
        End If

        If (lES = 0) Then Exit Function

        If IncludeBeginAndEnd Then
            lBS = lBS - Len(BeginSeg)
            lES = lES + Len(EndSeg)
        End If

        msSegment = Mid$(From, lBS, lES - lBS)

    End Function
    ''' <summary>
    ''' Always closes any earlier connection first, then traps, logs and clears each error so that
    ''' the later steps still run. Success is judged by conn.State and not by Err: on failure conn
    ''' becomes Nothing and the function returns its default False, and g_bConnOpen mirrors the
    ''' result.
    ''' </summary>
    Public Function OpenConn() As Boolean
        CloseConn()

        On Error Resume Next

        conn = New ADODB.Connection
        If Err.Number <> 0 Then
            WF(g_LogFile, Now & " " & Err.Number & " - " & Err.Description)
            Err.Clear()
        End If

        ' Both timeouts are 60 seconds: one for each command and one for establishing the
        ' connection.
        conn.CommandTimeout = 60 '   Error, Timeout expired
        conn.ConnectionTimeout = 60 '  Error, Timeout expired
        If Err.Number <> 0 Then
            WF(g_LogFile, Now & " " & Err.Number & " - " & Err.Description)
            Err.Clear()
        End If

        ' Uses the SQLOLEDB provider with SQL authentication as sa; "Use Procedure for Prepare=0"
        ' stops the provider from creating temporary stored procedures for prepared commands.
        conn.Open("Provider=Sqloledb;Initial Catalog=" & DBName & ";Server=" & SQLServerName & ";" &
                  "Use Procedure for Prepare=0;UID=sa;PWD=" & saPWD)

        If Err.Number <> 0 Then
            WF(g_LogFile, Now & " Greška pri uspostavljanju konekcije na laboratorijsku bazu: " & Err.Number & " - " & Err.Description)
        Else
            WF(g_LogFile, Now & " Uspostavljena konekcija na laboratorijsku bazu: SQLServer=" & SQLServerName & " DBName=" & DBName)
        End If

        On Error GoTo 0

        If conn.State = ObjectStateEnum.adStateOpen Then
            OpenConn = True
            g_bConnOpen = True
        Else
            conn = Nothing
            g_bConnOpen = False
        End If

    End Function

    ''' <summary>
    ''' Closes conn only when it exists and is not closed, logs and clears each error instead of
    ''' raising it, and always ends with conn released, so it can be called repeatedly and before
    ''' the first OpenConn.
    ''' </summary>
    Public Sub CloseConn()
        On Error Resume Next

        '   Zatvaranje konekcije, pocetak   '
        If Not conn Is Nothing Then
            If Err.Number <> 0 Then
                WF(g_LogFile, Now & " " & Err.Number & " - " & Err.Description)
                Err.Clear()
            End If
            ' State is 0 (adStateClosed) only when closed, so any other state, such as open or
            ' connecting, leads to Close.
            If conn.State Then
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
        '   Zatvaranje konekcije, kraj   '

        On Error GoTo 0
        conn = Nothing
    End Sub
    ''' <summary>
    ''' Builds "Select &lt;sField&gt; From &lt;sTable&gt;" plus " Where &lt;sUslov&gt;" when sUslov
    ''' is not empty, so sUslov must be given without the Where keyword. Returns the first column of
    ''' the first row, or vAkoNema (default 0) when no row comes back; a database Null is returned
    ''' as it is.
    ''' </summary>
    Public Function zrGetFieldValue(sField As String, sTable As String, Optional sUslov As String = "", Optional ByRef cConn As ADODB.Connection = Nothing,
                                    Optional iSQLServer As Integer = -2, Optional vAkoNema As Object = 0) As Object
        '   Select <field Name> From <table name> where <uslov>
        Dim rsZa As New ADODB.Recordset
        ' The caller's iSQLServer is replaced by the global SQLServer, so the value passed in has
        ' no effect.
        iSQLServer = SQLServer
        rsZa = zrGetRs(cConn, "Select " & sField & " From " & sTable & IIf(sUslov <> "", " Where " & sUslov, ""))
        '   Error Cannot connect to data table, server name / password / login

        If rsZa.RecordCount > 0 Then
            zrGetFieldValue = rsZa.Fields(0).Value
        Else
            zrGetFieldValue = vAkoNema
        End If

        rsZa.Close()
    End Function

    ''' <summary>
    ''' The defaults are a client cursor (3), cache 10, a keyset cursor (1) and optimistic locking
    ''' (3), so RecordCount is known at once. After opening, the recordset is detached from the
    ''' connection unless bConnected is set, so it stays usable after CloseConn.
    ''' </summary>
    Public Function zrGetRs(Connection As Object, sql As String, Optional CurLoc As CursorLocationEnum = 3, Optional Cash As Integer = 10, Optional CurType As CursorTypeEnum = 1, Optional curLockType As LockTypeEnum = 3, Optional bConnected As Boolean = False) As Recordset
        '   GET RECORDSET
        Dim rsZaTmp As New ADODB.Recordset
        rsZaTmp.CursorLocation = CurLoc
        rsZaTmp.CacheSize = Cash
        If TypeOf Connection Is Object Then
            UCase(Connection.ConnectionString)
        Else
            UCase(Connection)
        End If

        Dim bInStr As Boolean
        Dim st As Long
        On Error Resume Next
nRepeat:
        ' Queries that carry a -1 placeholder condition are not run at all, and the caller gets an
        ' unopened recordset. Example: "Select a From T Where -1 " or "Select a From T -1 " (no
        ' Where) sets bInStr.
        bInStr = bInStr Or (InStr(1, sql, " Where -1 ", vbTextCompare) > 0)
        bInStr = bInStr Or (InStr(1, sql, " And -1 ", vbTextCompare) > 0)
        bInStr = bInStr Or (InStr(1, sql, "Wher-1", vbTextCompare) > 0)
        Dim lFrom As Long
        Dim lWCW As Long
        Dim lW As Long
        lFrom = InStr(1, sql, "From", vbTextCompare)
        lWCW = InStr(lFrom + 1, sql, " -1 ", vbTextCompare)
        lW = InStr(lFrom + 1, sql, "Where", vbTextCompare)
        ' And binds tighter than Or, so this adds the case of " -1 " after From when no Where
        ' follows From.
        bInStr = bInStr Or (lFrom > 0) And (lWCW > 0) And (lW = 0)
        If Not bInStr Then
            ' Resets Err so that the checks below see only the error from this Open, including on
            ' retries.
            Err.Number = 0
            rsZaTmp.Open(sql, Connection, CurType, curLockType)
            If Err.Number <> 0 Then
                WF(g_LogFile, Now & " " & Err.Description & vbCrLf & sql)
            End If
            ' Only this error number is retried, at most 100 times after the first try; each
            ' failed try is logged twice.
            If Err.Number = -2147467259 Then
                If st < 100 Then
                    st = st + 1
                    WF(g_LogFile, Now & " " & Err.Description & vbCrLf & sql)
                    GoTo nRepeat
                End If
            End If
            On Error GoTo 0
            ' Detaching is done only for client-side cursors, because a server-side recordset
            ' cannot work without its connection.
            If CurLoc = 3 And Not bConnected Then rsZaTmp.ActiveConnection = Nothing
        End If
        '   GET RECORDSET - KRAJ
        zrGetRs = rsZaTmp
        rsZaTmp = Nothing
    End Function

    ''' <summary>
    ''' Ord is 1-based: zrWord("a;b;c", 2) returns "b", and zrWord("a;b;c", 4) returns "" because
    ''' UBound is 2 and 2 &lt; 3.
    ''' </summary>
    Public Function zrWord(sourceStr As String, Optional Ord As Long = 1, Optional Separator As String = ";", Optional optCompare As CompareMethod = CompareMethod.Binary) As String
        Dim sA() As String
        sA = Split(sourceStr, Separator, , optCompare)
        If UBound(sA) < Ord - 1 Then
            zrWord = ""
        Else
            zrWord = sA(Ord - 1)
        End If
    End Function

    ''' <summary>
    ''' Builds field definitions only, with no rows, from rsSource, optionally into an existing
    ''' rsDest and with sPrefiks added to each name. A new target gets a client-side static
    ''' optimistic setup, so after Open it can hold rows without a database.
    ''' </summary>
    Public Function zrCopyRsStructure(ByVal rsSource As ADODB.Recordset, Optional sFields As String = "", Optional rsDest As ADODB.Recordset = Nothing, Optional sPrefiks As String = "") As ADODB.Recordset
        Dim i As Integer
        Dim sfName As String
        Dim sfType As ADODB.DataTypeEnum
        Dim slType As Long
        Dim rsTmp As ADODB.Recordset
        If rsDest Is Nothing Then
            rsTmp = New ADODB.Recordset
            rsTmp.CursorLocation = CursorLocationEnum.adUseClient
            rsTmp.CursorType = CursorTypeEnum.adOpenStatic
            rsTmp.LockType = LockTypeEnum.adLockOptimistic
            On Error Resume Next
            rsTmp.Source = rsSource.Source.ToString()
            If Err.Number Then
            End If
            On Error GoTo 0
        Else
            rsTmp = rsDest
        End If

        For i = 0 To rsSource.Fields.Count - 1

            sfName = sPrefiks & rsSource.Fields(i).Name
            sfType = rsSource.Fields(i).Type
            slType = rsSource.Fields(i).DefinedSize

            ' The filter is checked against the prefixed name and ignores case. Example: sFields
            ' "ID;Naziv" matches field "naziv" because ";ID;NAZIV;" contains ";NAZIV;".
            If (sFields = "") Or (InStr(";" & UCase(sFields) & ";", ";" & UCase(sfName) & ";") > 0) Then

                ' The ADO types numeric (131), chapter (136) and varnumeric (139) are mapped to
                ' types that a detached recordset can hold. Varchar and nvarchar (200, 202)
                ' narrower than 10 are widened to 255.
                Select Case sfType
                    Case 131 ' adNumeric
                        sfType = DataTypeEnum.adInteger
                        slType = 8
                    Case 136
                        sfType = DataTypeEnum.adVariant
                        slType = 0
                    Case 139
                        sfType = DataTypeEnum.adDouble
                        slType = 8
                    Case 200, 202
                        If slType < 10 Then
                            slType = 255
                        End If
                End Select

                ' Tests bit 4 (adFldUpdatable) and then bit 8192 (adFldIsChapter). Chapter fields
                ' keep only the updatable flag, and other fields keep their own attributes and are
                ' also made updatable and nullable.
                If (rsSource.Fields(i).Attributes \ 4) Mod 2 = 1 Then
                    On Error Resume Next
                    ' Append errors are ignored, so a name that already exists in rsDest, or a
                    ' type that cannot be appended, is skipped without notice.
                    rsTmp.Fields.Append(sfName, sfType, slType, rsSource.Fields(i).Attributes Or FieldAttributeEnum.adFldMayBeNull Or FieldAttributeEnum.adFldIsNullable, Reflection.Missing.Value)
                    On Error GoTo 0
                ElseIf (rsSource.Fields(i).Attributes \ 8192) Mod 2 = 1 Then
                    On Error Resume Next
                    rsTmp.Fields.Append(sfName, sfType, slType, FieldAttributeEnum.adFldUpdatable, Reflection.Missing.Value)
                    On Error GoTo 0
                Else
                    On Error Resume Next
                    rsTmp.Fields.Append(sfName, sfType, slType, rsSource.Fields(i).Attributes Or FieldAttributeEnum.adFldUpdatable Or FieldAttributeEnum.adFldMayBeNull Or FieldAttributeEnum.adFldIsNullable, Reflection.Missing.Value)
                    On Error GoTo 0
                End If

            End If
        Next i
        zrCopyRsStructure = rsTmp
        ' When rsDest is given, the same object is returned, so the caller's recordset itself gets
        ' the new fields.
        If rsDest Is Nothing Then rsTmp = Nothing
    End Function
    ''' <summary>
    ''' Returns a random integer in [rMin, rMax] as a string, zero-padded to the digit count of
    ''' rMax. With Moduo=1, a mod 11 check digit is appended using weights cc+1 down to 2. Example:
    ''' rMax=999 and a draw of 42 give "042"; then 0*4+4*3+2*2=16, 16 mod 11=5 and 11-5=6, so the
    ''' result is "0426".
    ''' </summary>
    Public Function zrRnd(rMin As Long, rMax As Long, Optional Moduo As Integer = 0) As String
        Dim sr As String
        Dim cc As Integer
        Dim n As Long
        Dim i As Integer
        cc = Len(CStr(rMax))
        Randomize()
        sr = CStr(CLng(Int((rMax - rMin + 1) * Rnd() + rMin)))   ' Output the random numbers.
        Dim s As String
        s = ""
        For i = 1 To cc - Len(sr)
            s = s & "0"
        Next i
        sr = s & sr
        If Moduo = 1 Then
            For i = 1 To cc
                n = n + Val(Mid(sr, i, 1)) * (cc - i + 2)
            Next i
            n = n Mod 11
            If n = 0 Then
                sr = sr & "0"
            Else
                ' A remainder of 1 gives 10, and Right keeps only its last digit, "0".
                sr = sr & Right(11 - n, 1)
            End If
        End If
        zrRnd = sr
    End Function
    ''' <summary>
    ''' Hands out the next number for Table from the key table Path (default "NexTKeys", with
    ''' columns Tabela and Vrednost) and returns -1 for an empty Table. Example: a stored 41 returns
    ''' 42, and the row then holds 42. Any step that fails logs, cancels, closes, sleeps 1–5 ms and
    ''' retries from step 1; after more than 100 failures the shared connection is rebuilt and
    ''' handed back through the ByRef cConn.
    ''' </summary>
    Public Function dbGetKey(ByVal Table As String, Path As String, ByRef cConn As ADODB.Connection, iSQLServer As Integer) As Long
        If Table = "" Then
            dbGetKey = -1
            Exit Function
        End If

        If Path = "" Then
            Path = "NexTKeys"
        End If

        Dim icntRepeatOpenConn As Long

        Dim rsNextKey As ADODB.Recordset
        Dim rsNextKeyUpdate As ADODB.Recordset

        Dim icnt As Long

nRepeatAll:
        If icntRepeatOpenConn = 1 Then
            ' There is no limit here: it keeps calling OpenConn, with short random pauses, until a
            ' connection opens, and then the failure counter starts over.
            While Not OpenConn()
                Thread.Sleep(zrRnd(1, 5))
            End While
            cConn = conn
            icntRepeatOpenConn = 0
            icnt = 0
        End If

        rsNextKeyUpdate = New ADODB.Recordset

        With rsNextKeyUpdate
            ' Server-side dynamic cursors with a cache of 1 work on the live row rather than a
            ' local copy.
            .CursorLocation = CursorLocationEnum.adUseServer
            .CursorType = CursorTypeEnum.adOpenDynamic
            .LockType = LockTypeEnum.adLockPessimistic
            If iSQLServer Then .LockType = LockTypeEnum.adLockOptimistic
            .CacheSize = 1
            .ActiveConnection = cConn
        End With

        rsNextKey = New ADODB.Recordset

        With rsNextKey
            .CursorLocation = CursorLocationEnum.adUseServer
            .CursorType = CursorTypeEnum.adOpenDynamic
            .LockType = LockTypeEnum.adLockPessimistic
            If iSQLServer Then .LockType = LockTypeEnum.adLockOptimistic
            .CacheSize = 1
            .ActiveConnection = cConn
        End With

        On Error Resume Next
nRepeat:
        '   1. OTVORI vrednost za kljuc

        icntRepeatOpenConn = 0

        ' Apostrophes in Table are doubled so that the name stays a valid SQL literal; Path goes
        ' into the query as it is.
        rsNextKey.Open("SELECT Tabela,Vrednost FROM " & Path & " WHERE Tabela='" & Replace(Table, "'", "''") & "'")
        If Err.Number Then
            WF(g_LogFile, Err.Description)
            WF(g_LogFile, rsNextKey.Source)
            Thread.Sleep(zrRnd(1, 5))
            rsNextKey.Close()
            Err.Clear()
            icnt = icnt + 1
            ' After 100 failed attempts, the connection is rebuilt and
            ' everything restarts.
            If icnt <= 100 Then
                GoTo nRepeat
            Else
                icntRepeatOpenConn = 1
                GoTo nRepeatAll
            End If
        End If

        '   2. UPDATE vrednost za kljuc

        If rsNextKey.BOF Or rsNextKey.EOF Then
            rsNextKey.AddNew()
            rsNextKey.Fields("Tabela").Value = Table
            rsNextKey.Fields("Vrednost").Value = 0
            rsNextKey.Update()
        End If

        If Err.Number Then
            WF(g_LogFile, Err.Description)
            WF(g_LogFile, "UPDATE")
            rsNextKey.CancelUpdate()
            rsNextKey.Close()
            Thread.Sleep(zrRnd(1, 5))
            Err.Clear()
            icnt = icnt + 1
            If icnt <= 100 Then
                GoTo nRepeat
            Else
                icntRepeatOpenConn = 1
                GoTo nRepeatAll
            End If
        End If

        ' Assigning the value to itself puts the row into edit mode; under pessimistic locking
        ' this locks the row until the Update in step 4.
        rsNextKey.Fields("Vrednost").Value = rsNextKey.Fields("Vrednost").Value

        If Err.Number Then
            WF(g_LogFile, Err.Description)
            WF(g_LogFile, "Vrednost=Vrednost")
            rsNextKey.CancelUpdate()
            rsNextKey.Close()
            Thread.Sleep(zrRnd(1, 5))
            Err.Clear()
            icnt = icnt + 1
            If icnt <= 100 Then
                GoTo nRepeat
            Else
                icntRepeatOpenConn = 1
                GoTo nRepeatAll
            End If
        End If

        '   3. IZDVOJI vrednost za kljuc

        rsNextKeyUpdate.Open("SELECT Tabela,Vrednost FROM " & Path & " WHERE Tabela='" & Replace(Table, "'", "''") & "'")
        If Err.Number Then
            WF(g_LogFile, Err.Description)
            WF(g_LogFile, rsNextKeyUpdate.Source)
            rsNextKey.CancelUpdate()
            rsNextKey.Close()
            Thread.Sleep(zrRnd(1, 5))
            Err.Clear()
            icnt = icnt + 1
            If icnt <= 100 Then
                GoTo nRepeat
            Else
                icntRepeatOpenConn = 1
                GoTo nRepeatAll
            End If
        End If
        ' The row should already exist from step 2; if it is still not found, it is inserted again
        ' with 0.
        If rsNextKeyUpdate.BOF Or rsNextKeyUpdate.EOF Then
            rsNextKeyUpdate.AddNew()
            rsNextKeyUpdate.Fields("Tabela").Value = Table
            rsNextKeyUpdate.Fields("Vrednost").Value = 0
            rsNextKeyUpdate.Update()
        End If

        ' The current value is read through the second recordset, while rsNextKey keeps the
        ' pending edit that step 4 completes.
        dbGetKey = rsNextKeyUpdate.Fields("Vrednost").Value

        rsNextKeyUpdate.Close()

        '   4. UPDATE vrednost za kljuc 2


        dbGetKey = dbGetKey + 1

        ' Writing value+1 through rsNextKey and calling Update completes the edit that began in
        ' step 2.
        rsNextKey.Fields("Vrednost").Value = dbGetKey
        rsNextKey.Update()

        ' A failure here restarts at step 1, so the value is read again and no number is handed
        ' out from a failed write.
        If Err.Number Then
            WF(g_LogFile, Err.Description)
            WF(g_LogFile, "UPDATE 2")
            rsNextKey.CancelUpdate()
            rsNextKey.Close()
            Thread.Sleep(zrRnd(1, 5))
            Err.Clear()
            icnt = icnt + 1
            If icnt <= 100 Then
                GoTo nRepeat
            Else
                icntRepeatOpenConn = 1
                GoTo nRepeatAll
            End If
        End If

        rsNextKey.Close()

        On Error GoTo 0

        rsNextKey = Nothing
        rsNextKeyUpdate = Nothing

    End Function

    ''' <summary>
    ''' Returns True only when CheckMod11JMBG passes and JMBG2Date then returns a string of exactly
    ''' 10 characters; the second check runs only after the first one passes.
    ''' </summary>
    Public Function CheckJMBG(strBroj As String, Optional iSQLServer As Integer = 0) As Boolean
        CheckJMBG = False
        If CheckMod11JMBG(strBroj) Then
            If Len(JMBG2Date(strBroj, iSQLServer)) = 10 Then CheckJMBG = True
        End If
    End Function

End Module
