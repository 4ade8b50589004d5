' Runs a polling service that pulls electronic referral items from a web endpoint into an SQL
' Server database over ADO, marks referrals that a second endpoint lists as deleted, and keeps
' rolling log folders. Pocetak first reads the INI file into module-level settings and prepares
' the log folders. ObradamvTimera then runs on each timer tick: it opens the shared connection,
' loads lookup recordsets, hands off to NoviUputi and UpisiObrisanUput, and re-arms the timer.
' Every database step goes through the single module-level conn, which OpenConn replaces and
' CloseConn releases, so these routines must run one at a time. The remaining functions are
' general helpers for string slicing and trimming, SQL date literals, recordset copying, key
' generation and checksum validation of 13-digit identity numbers.
Imports ADODB
Imports Newtonsoft.Json.Linq
Imports System.IO
Imports System.Timers

Module modIZISUPU
    ''' <summary>
    ''' physician, webmedicplacanje and card are plain holders of public fields with no code of
    ''' their own in this module.
    ''' </summary>
    Public Class physician
        Public internal_id As String
        Public forename As String
        Public surname As String
        Public lbo As String
        Public jmbg As String
        Public title As String
    End Class
    Public Class webmedicplacanje
        Public part_izn As Double
        Public usluga_izn As Double
        Public iznos_za_platiti As Double
    End Class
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
    ''' g_INI holds the whole INI text with "[]" appended; Pocetak cuts the sections out of it.
    ''' </summary>
    Public g_INIPath, g_INI As String
    ''' <summary>
    ''' The one connection every database routine here shares. OpenConn replaces it and CloseConn
    ''' sets it to Nothing, so calling either one also affects any caller still working with the
    ''' previous object.
    ''' </summary>
    Public conn As Connection          'TRENUTNA KONEKCIJA
    Public SQLServer As Integer
    Public SQLServerName, DBName, saPWD As String
    Public g_WebAddress As String
    Public g_WebAddressObrisanihUputa As String
    Public g_PreuzetiUputiPath As String
    Public g_PreuzetiObrisaniUputiPath As String
    Public g_FTPPreuzetiUputiPath As String
    Public g_FTPUser As String
    Public g_FTPPassword As String
    ''' <summary>
    ''' Read from [OPTIONS] in Pocetak. The two intervals are stored in milliseconds and capped at
    ''' 120000; the count defaults to 1.
    ''' </summary>
    Public g_TimerInterval As Long
    Public g_TimerCheckInterval As Long
    Public g_TimerCheckCount As Long
    Public g_lRadi As Long
    ''' <summary>
    ''' Set by the open-until-success loops in ObradamvTimera and UpisiObrisanUput, and reset to
    ''' False after they close the connection.
    ''' </summary>
    Public g_bConnOpen As Boolean
    Public g_rsEUput As Recordset
    Public g_rsEUputSadrzaj As Recordset
    ''' <summary>
    ''' g_LogRBr numbers the current log file (IZISUPUnnnn.LOG) and is raised once per daily purge,
    ''' which starts a fresh file; g_LogFile is that file's full path.
    ''' </summary>
    Public g_LogRBr As Long, g_LogFile As String, g_LogFolder As String, g_LogFolderPreuzetiUputi As String, g_LogFolderObrisaniUputi As String
    Public g_bLog As Boolean
    ''' <summary>
    ''' Day text (dd.MM.yyyy) of the last daily purge of stale referrals; while it equals today's
    ''' text, ObradamvTimera skips the purge.
    ''' </summary>
    Public g_sDatumZaBrisanje As String
    Public g_BrojMeseciVazenjaNormalnogUputa As Long
    Public g_BrojDanaVazenjaHitnogUputa As Long
    ''' <summary>
    ''' Highest item key already processed from the web endpoint. Zero makes ObradamvTimera reload
    ''' it from the EUputTotalRowsIZISRS row of GeneralSekcijaParametara, and NoviUputi requests
    ''' only keys above it.
    ''' </summary>
    Public g_lTotalRows As Integer
    Public g_lTotalRowsObrisanih As Integer
    ''' <summary>
    ''' True while ObradamvTimera is running.
    ''' </summary>
    Public bInTimer As Boolean
    ''' <summary>
    ''' Comma-separated code lists from [OPTIONS], stored with a leading and a trailing comma so
    ''' that a single code can be matched whole by searching for it between commas; empty when the
    ''' key is absent.
    ''' </summary>
    Public g_AnalizeHitno As String
    Public g_AnalizePrint As String
    ''' <summary>
    ''' Lookup recordsets reloaded on every timer tick before NoviUputi runs.
    ''' </summary>
    Public g_rsAnalize As Recordset
    Public g_rsHemPar As Recordset
    Public g_rsAHP As Recordset

    ''' <summary>
    ''' Counts running processes that share this process's name. An upper bound above zero means at
    ''' least two exist, so another copy is already running.
    ''' </summary>
    Function PrevInstance() As Boolean
        If UBound(Process.GetProcessesByName(Process.GetCurrentProcess.ProcessName)) > 0 Then
            PrevInstance = True
        Else
            PrevInstance = False
        End If
    End Function
    ''' <summary>
    ''' Returns the text between the first BeginSeg and the next EndSeg after it, or an empty string
    ''' when either marker is missing. An empty BeginSeg starts at the first character and an empty
    ''' EndSeg runs to the end. Example: From "x[ab]y" with markers "[" and "]" gives Pozicija 2+1=3
    ''' and Pozicija2 5, result "ab"; with IncludeBeginAndEnd the bounds become 2 and 6 and the
    ''' result is "[ab]". vbCompare 1 makes the search case-insensitive.
    ''' </summary>
    Public Function msSegment(ByVal From As String, ByVal BeginSeg As String, ByVal EndSeg As String, _
          Optional ByVal IncludeBeginAndEnd As Boolean = False, Optional ByVal vbCompare As Long = 0) _
          As String
        Dim Pozicija, Pozicija2 As Long

        msSegment = ""
        If Len(From) = 0 Then Exit Function

        If Len(BeginSeg) Then Pozicija = InStr(1, From, BeginSeg, vbCompare) Else Pozicija = 1
        If Pozicija Then
            Pozicija = Pozicija + Len(BeginSeg)
            If Len(EndSeg) Then
                Pozicija2 = InStr(Pozicija, From, EndSeg, vbCompare)
            Else
                Pozicija2 = Len(From) + 1
            End If
            If Pozicija2 Then
                If IncludeBeginAndEnd Then
                    Pozicija = Pozicija - Len(BeginSeg)
                    Pozicija2 = Pozicija2 + Len(EndSeg)
                End If
                msSegment = Mid(From, Pozicija, Pozicija2 - Pozicija)
            End If
        End If
    End Function
    ''' <summary>
    ''' Discards any current connection, then opens a new SQL Server OLE DB connection built from
    ''' DBName, SQLServerName and saPWD. Errors are not raised but written to the log. The result is
    ''' True only when the connection ends up open; otherwise conn is left as Nothing.
    ''' </summary>
    Public Function OpenConn() As Boolean
        CloseConn()
        On Error Resume Next
        conn = New Connection
        If Err.Number Then WF(g_LogFile, Now & " " & Err.Number & " - " & Err.Description) : Err.Clear()
        ' Commands may run for 30 seconds and a connection attempt for 60 before ADO gives up.
        conn.CommandTimeout = 30
        conn.ConnectionTimeout = 60
        If Err.Number Then WF(g_LogFile, Now & " " & Err.Number & " - " & Err.Description) : Err.Clear()
        conn.Open("Provider=Sqloledb;Initial Catalog=" & DBName & ";Server=" & SQLServerName & ";Use Procedure for Prepare=0;UID=sa;PWD=" & saPWD)
        If Err.Number Then WF(g_LogFile, Now & " Greška pri uspostavljanju konekcije na bazu: " & Err.Number & " - " & Err.Description)
        If conn.State <> ObjectStateEnum.adStateOpen Then
            conn = Nothing
        Else
            OpenConn = True
        End If
        On Error GoTo 0
    End Function
    ''' <summary>
    ''' Closes conn when it is not already closed, logging errors instead of raising them, and
    ''' always leaves conn as Nothing, so connOpen reports False afterwards.
    ''' </summary>
    Public Sub CloseConn()
        On Error Resume Next
        If Not (conn Is Nothing) Then
            If Err.Number Then WF(g_LogFile, Now & " " & Err.Number & " - " & Err.Description) : Err.Clear()
            If conn.State <> ObjectStateEnum.adStateClosed Then
                If Err.Number Then WF(g_LogFile, Now & " " & Err.Number & " - " & Err.Description) : Err.Clear()
                conn.Close()
                If Err.Number Then WF(g_LogFile, Now & " " & Err.Number & " - " & Err.Description) : Err.Clear()
            End If
        End If
        On Error GoTo 0
        conn = Nothing
    End Sub
    ''' <summary>
    ''' True only when conn exists and is in the open state; never tries to reconnect.
    ''' </summary>
    Public Function connOpen() As Boolean
        If Not (conn Is Nothing) Then
            If conn.State = ObjectStateEnum.adStateOpen Then connOpen = True Else connOpen = False
        Else
            connOpen = False
        End If
    End Function
    ''' <summary>
    ''' Returns the first column of the first row of "Select sField From sTable [Where sUslov]", or
    ''' vAkoNema when no row comes back. sUslov is inserted as raw SQL text. The RecordCount test
    ''' works because zrGetRs defaults to a client-side cursor, which knows its row count.
    ''' </summary>
    Function zrGetFieldValue(ByVal sField As String, ByVal sTable As String, _
            Optional ByVal sUslov As String = "", Optional ByRef cConn As Connection = Nothing, _
            Optional ByVal iSQLServer As Integer = -2, _
            Optional ByVal vAkoNema As Object = 0) As Object

        Dim pRs As Recordset
        pRs = New Recordset
        iSQLServer = SQLServer
        pRs = zrGetRs(cConn, "Select " & sField & " From " & sTable & IIf(sUslov <> "", " Where " & sUslov, ""))
        If pRs.RecordCount > 0 Then
            zrGetFieldValue = pRs.Fields(0).Value
        Else
            zrGetFieldValue = vAkoNema
        End If
        pRs.Close()
    End Function
    ''' <summary>
    ''' Opens sql on Connection and returns the recordset. With the default client cursor and
    ''' bConnected False, the recordset is detached from the connection before it is returned, so it
    ''' can still be read after the connection closes. Only when Open fails with error number
    ''' -2147467259 is the query retried, immediately, for at most 101 attempts in all. Any other
    ''' error ends the loop, and the recordset is returned as it stands, possibly unopened.
    ''' </summary>
    Function zrGetRs(ByVal Connection As Object, ByVal sql As String, _
            Optional ByVal CurLoc As CursorLocationEnum = CursorLocationEnum.adUseClient, _
            Optional ByVal Cash As Integer = 10, _
            Optional ByVal CurType As CursorTypeEnum = CursorTypeEnum.adOpenKeyset, _
            Optional ByVal curLockType As LockTypeEnum = LockTypeEnum.adLockOptimistic, _
                    Optional ByVal bConnected As Boolean = False) As Recordset

        Dim pRS As Recordset, lCnt As Long, bError As Boolean, i As Long, j As Long, k As Long

        pRS = New Recordset
        pRS.CursorLocation = CurLoc
        pRS.CacheSize = Cash
        If Not (Connection Is Nothing) Then
            UCase(Connection.ConnectionString)
        Else
            UCase(Connection)
        End If
        On Error Resume Next
        Do
            ' A query is not run when it contains " Where -1 ", " And -1 " or "Wher-1", or has "
            ' -1 " after From with no Where; Open is then never called and the recordset comes
            ' back unopened.
            bError = bError Or InStr(1, sql, " Where -1 ", vbTextCompare) > 0
            bError = bError Or InStr(1, sql, " And -1 ", vbTextCompare) > 0
            bError = bError Or InStr(1, sql, "Wher-1", vbTextCompare) > 0
            i = InStr(1, sql, "From", vbTextCompare)
            j = InStr(i + 1, sql, " -1 ", vbTextCompare)
            k = InStr(i + 1, sql, "Where", vbTextCompare)
            bError = bError Or (i > 0 And j > 0 And k = 0)

            If Not bError Then
                Err.Number = 0
                pRS.Open(sql, Connection, CurType, curLockType)
                ' lCnt counts retries of this one error only; the failure at lCnt 100 gives up.
                If Err.Number = -2147467259 Then
                    Select Case lCnt
                        Case Is < 100
                            lCnt = lCnt + 1
                        Case Else
                            Exit Do
                    End Select
                Else
                    Exit Do
                End If
            Else
                Exit Do
            End If
        Loop
        On Error GoTo 0
        ' Client-side recordsets are disconnected here unless the caller asked to keep the link or
        ' the query was refused.
        If (CurLoc = CursorLocationEnum.adUseClient) And (Not bConnected) And (Not bError) Then pRS.ActiveConnection = Nothing
        zrGetRs = pRS
        pRS = Nothing
    End Function
    ''' <summary>
    ''' Marks as deleted every EUput row whose EksID equals the WebMedicID of an item in jUput.
    ''' Returns the number of matching rows found, including rows that were already marked. It opens
    ''' the shared connection itself and closes it at the end, then resets g_bConnOpen and g_lRadi.
    ''' </summary>
    Public Function UpisiObrisanUput(ByRef jUput As JToken) As Long
        Dim sEksSistemID As String, sNalogID As String, sSQL As String, rsTemp As Recordset, sWebMedicID As String
        Dim sUput As String, sFajl As String, sPutanja As String
        UpisiObrisanUput = 0
        sEksSistemID = ""
        sFajl = ""
        sPutanja = ""
        sUput = ""

        g_bConnOpen = False
        ' Blocks until the shared connection opens, retrying every 200 ms with no limit.
        Do Until g_bConnOpen = True
            g_bConnOpen = OpenConn()
            If g_bConnOpen = False Then System.Threading.Thread.Sleep(200)
        Loop

        sUput = jUput.ToString
        For Each item In jUput.Children
            Dim sItem As String
            Dim sStatus As String
            Dim lLabMedID As Long
            sItem = item.ToString
            ' Values are cut out of each item's JSON text instead of being read as properties, so
            ' a match needs JToken.ToString to write "WebMedicID": "..." with one space after the
            ' colon. An item without this text yields an empty ID, and the EksID<>'' condition
            ' then matches no row.
            sWebMedicID = msSegment(sItem, Chr(34) & "WebMedicID" & Chr(34) & ": " & Chr(34), Chr(34), False)
            sNalogID = msSegment(sItem, Chr(34) & "Lis_ID" & Chr(34) & ": " & Chr(34), Chr(34), False)
            rsTemp = zrGetRs(conn, "SELECT IID,Brisan FROM EUput WHERE EUput.EksID='" & Replace(sWebMedicID, "'", "''") & "' AND EUput.EksID<>'' AND EUput.IID<>0", CursorLocationEnum.adUseClient, , CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockReadOnly)
            Do While rsTemp.EOF = False
                ' Rows that already carry Brisan='D' keep their first VremeDelete but are still
                ' counted below.
                If UCase(zrNz("" & rsTemp.Fields("Brisan").Value, "")) <> "D" Then
                    ' zrSqlDate receives Now converted to text and splits that text on '.', so the
                    ' current culture must format dates as day.month.year for the literal to come
                    ' out right.
                    sSQL = "UPDATE EUput SET Brisan='D',VremeDelete=" & zrSqlDate(Now(), SQLServer) & " WHERE IID=" & rsTemp.Fields("IID").Value
                    conn.Execute(sSQL)
                End If
                UpisiObrisanUput = UpisiObrisanUput + 1
                rsTemp.MoveNext()
            Loop
            rsTemp.Close()
        Next

        ' The full reply is saved as a timestamped .TXT file only when a folder is configured and
        ' logging is on.
        If g_PreuzetiObrisaniUputiPath <> "" Then
            sFajl = Format(Now(), "ddMMyyyyHHmmss") & ".TXT"
            sPutanja = g_PreuzetiObrisaniUputiPath & "\" & sFajl
            If g_bLog = True Then
                JsonExtensions.StringToFile(sPutanja, sUput, False)
            End If
        End If

        CloseConn()

        g_bConnOpen = False
        g_lRadi = 0

    End Function
    ''' <summary>
    ''' Returns the Ord-th (1-based) piece of sourceStr split on Separator, or an empty string when
    ''' there are fewer pieces. Example: zrWord("a;b;c", 2) gives "b", and Ord 4 gives "".
    ''' </summary>
    Public Function zrWord(ByVal sourceStr As String, _
                Optional ByVal Ord As Long = 1, _
                Optional ByVal Separator As String = ";", _
                Optional ByVal optCompare As CompareMethod = CompareMethod.Binary) As String

        Dim Reci() As String

        Reci = Split(sourceStr, Separator, , optCompare)
        If UBound(Reci) < (Ord - 1) Then Return ""
        zrWord = Reci(Ord - 1)
    End Function
    ''' <summary>
    ''' Copies the field definitions of rsSource, without data, into a new unopened client-side
    ''' static recordset, or appends them to rsDest when one is given. sFields is a semicolon list
    ''' compared case-insensitively against the prefixed names and limits which fields are copied;
    ''' when it is empty, all fields are copied. The caller must open the result before adding rows.
    ''' Append errors, such as a duplicate name, are ignored, so that field is quietly left out.
    ''' </summary>
    Function zrCopyRsStructure(ByVal rsSource As Recordset, _
            Optional ByVal sFields As String = "", _
            Optional ByVal rsDest As Recordset = Nothing, _
            Optional ByVal sPrefiks As String = "") As Recordset

        Dim rs As Recordset, Fld As Field, i As Long, sFld As String, Tip As DataTypeEnum, Vel As Long

        If rsDest Is Nothing Then
            rs = New Recordset
            rs.CursorLocation = CursorLocationEnum.adUseClient
            rs.CursorType = CursorTypeEnum.adOpenStatic
            rs.LockType = LockTypeEnum.adLockOptimistic
            On Error Resume Next
            rs.Source = rsSource.Source.ToString
            On Error GoTo 0
        Else
            rs = rsDest
        End If
        For i = 0 To rsSource.Fields.Count - 1
            sFld = sPrefiks & rsSource.Fields(i).Name
            Tip = rsSource.Fields(i).Type
            Vel = rsSource.Fields(i).DefinedSize
            ' The list and the name are both wrapped in semicolons so only whole names match; "ID"
            ' does not match inside "IIDEUputa".
            If sFields = "" Or InStr(";" & UCase(sFields) & ";", ";" & UCase(sFld) & ";") > 0 Then
                ' Some types are replaced: adNumeric becomes an 8-byte adInteger, adVarNumeric an
                ' 8-byte adDouble, and a chapter becomes adVariant. Variable-length strings
                ' defined shorter than 10 are widened to 255.
                Select Case Tip
                    Case DataTypeEnum.adNumeric
                        Tip = DataTypeEnum.adInteger
                        Vel = 8
                    Case DataTypeEnum.adChapter
                        Tip = DataTypeEnum.adVariant
                        Vel = 0
                    Case DataTypeEnum.adVarNumeric
                        Tip = DataTypeEnum.adDouble
                        Vel = 8
                    Case DataTypeEnum.adVarChar, DataTypeEnum.adVarWChar
                        If Vel < 10 Then Vel = 255
                    Case Else
                End Select
                ' Bit value 4 of Attributes is the ADO updatable flag: such fields keep their
                ' source attributes and are made nullable. Fields with bit value 8192 set get only
                ' adFldUpdatable, and all other fields are made updatable and nullable on top of
                ' their own attributes.
                If rsSource.Fields(i).Attributes \ 4 Mod 2 = 1 Then
                    On Error Resume Next
                    rs.Fields.Append(sFld, Tip, Vel, _
                        rsSource.Fields(i).Attributes Or FieldAttributeEnum.adFldMayBeNull Or FieldAttributeEnum.adFldIsNullable)

                    On Error GoTo 0

                ElseIf rsSource.Fields(i).Attributes \ 8192 Mod 2 = 1 Then

                    On Error Resume Next
                    rs.Fields.Append(sFld, Tip, Vel, FieldAttributeEnum.adFldUpdatable)
                    On Error GoTo 0

                Else

                    On Error Resume Next
                    rs.Fields.Append(sFld, Tip, Vel, rsSource.Fields(i).Attributes Or FieldAttributeEnum.adFldUpdatable Or FieldAttributeEnum.adFldMayBeNull Or FieldAttributeEnum.adFldIsNullable)
                    On Error GoTo 0

                End If
            End If
        Next
        zrCopyRsStructure = rs
        ' When rs is the caller's rsDest, the local variable is not cleared; the function result
        ' holds the reference in either case.
        If rsDest Is Nothing Then rs = Nothing
    End Function
    ''' <summary>
    ''' Returns a random whole number from rMin to rMax as text, left-padded with zeros to the digit
    ''' count of rMax. With Moduo=1 a check digit is appended: digits are weighted from len+1 down
    ''' to 2, the sum is taken mod 11, and the digit is 11 minus that remainder. A remainder of 0
    ''' gives 0, and a remainder of 1 gives the last digit of 10, which is also 0. Example: rMax 999
    ''' and a draw of 42 give "042"; 0*4+4*3+2*2=16, 16 mod 11=5, check digit 6, result "0426".
    ''' </summary>
    Function zrRnd(ByVal rMin As Long, ByVal rMax As Long, _
            Optional ByVal Moduo As Integer = 0) As String

        Dim i As Integer, len_rMax As Integer, lRnd As String
        Dim sStr As String, S As Long

        len_rMax = Len(CStr(rMax))
        ' Randomize reseeds from the system timer on every call.
        Randomize()
        lRnd = CLng(Int((rMax - rMin + 1) * Rnd() + rMin))
        sStr = ""
        For i = 1 To len_rMax - Len(lRnd)
            sStr = sStr & "0"
        Next
        lRnd = sStr & lRnd
        If Moduo = 1 Then
            For i = 1 To len_rMax
                S = S + Val(Mid(lRnd, i, 1)) * (len_rMax - i + 2)
            Next
            S = S Mod 11
            If S = 0 Then
                lRnd = lRnd & "0"
            Else
                lRnd = lRnd & Right(11 - S, 1)
            End If
        End If
        zrRnd = lRnd
    End Function
    ''' <summary>
    ''' Hands out the next number for Table from the counter table Path (NexTKeys by default), which
    ''' holds one row per Tabela with its last value in Vrednost. A missing row is created with 0,
    ''' so the first key is 1; a stored 41 returns 42 and stores 42. An empty Table returns -1. Each
    ''' failed step sleeps 1 to 5 ms and starts over at PonovoOtvori. After more than 100 such
    ''' retries the global connection is reopened, cConn is replaced with it, and counting starts
    ''' again.
    ''' </summary>
    Function dbGetKey(ByVal Table As String, ByVal Path As String, ByRef cConn As Connection, ByVal iSQLServer As Integer) As Long
        Dim rsKey As Recordset, rsLock As Recordset, lCnt As Long

        If Table = "" Then
            dbGetKey = -1
            Exit Function
        End If
        If Path = "" Then Path = "NexTKeys"
Ponovo:
        ' lCnt is 1 here only when a retry round has run out; the first pass skips reconnecting.
        If lCnt = 1 Then
            Do Until OpenConn()
                System.Threading.Thread.Sleep(CInt(zrRnd(1, 5)))
            Loop
            cConn = conn
            lCnt = 0
        End If
        rsKey = New Recordset
        With rsKey
            .CursorLocation = CursorLocationEnum.adUseServer
            .CursorType = CursorTypeEnum.adOpenDynamic
            .LockType = LockTypeEnum.adLockPessimistic
            ' Any nonzero iSQLServer switches both recordsets from pessimistic to optimistic
            ' locking.
            If iSQLServer Then .LockType = LockTypeEnum.adLockOptimistic
            .CacheSize = 1
            .ActiveConnection = cConn
        End With
        ' rsLock edits the counter row, while rsKey, a second cursor on the same row, reads the
        ' current value.
        rsLock = New Recordset
        With rsLock
            .CursorLocation = CursorLocationEnum.adUseServer
            .CursorType = CursorTypeEnum.adOpenDynamic
            .LockType = LockTypeEnum.adLockPessimistic
            If iSQLServer Then .LockType = LockTypeEnum.adLockOptimistic
            .CacheSize = 1
            .ActiveConnection = cConn
        End With
        On Error Resume Next
        ' Resetting here gives every connection, including a freshly reopened one, a new allowance
        ' of 100 retries.
        lCnt = 0
PonovoOtvori:
        rsLock.Open("SELECT Tabela,Vrednost FROM " & Path & " WHERE Tabela='" & Replace(Table, "'", "''") & "'")
        If Err.Number Then
            WF(g_LogFile, Err.Description)
            WF(g_LogFile, rsLock.Source)
            System.Threading.Thread.Sleep(CInt(zrRnd(1, 5)))
            rsLock.Close()
            Err.Clear()
            lCnt = lCnt + 1
            If lCnt <= 100 Then GoTo PonovoOtvori
            lCnt = 1
            GoTo Ponovo
        End If
        If rsLock.BOF Or rsLock.EOF Then
            rsLock.AddNew()
            rsLock.Fields("Tabela").Value = Table
            rsLock.Fields("Vrednost").Value = 0
            rsLock.Update()
        End If
        If Err.Number Then
            WF(g_LogFile, Err.Description)
            WF(g_LogFile, "UPDATE")
            rsLock.CancelUpdate()
            rsLock.Close()
            System.Threading.Thread.Sleep(CInt(zrRnd(1, 5)))
            Err.Clear()
            lCnt = lCnt + 1
            If lCnt <= 100 Then GoTo PonovoOtvori
            lCnt = 1
            GoTo Ponovo
        End If
        ' Assigning Vrednost to itself starts an edit of the row before its value is read. Under
        ' pessimistic locking ADO locks the row when the edit starts, and the Update further down
        ' completes that edit.
        rsLock.Fields("Vrednost").Value = rsLock.Fields("Vrednost").Value
        If Err.Number Then
            WF(g_LogFile, Err.Description)
            WF(g_LogFile, "Vrednost=Vrednost")
            rsLock.CancelUpdate()
            rsLock.Close()
            System.Threading.Thread.Sleep(CInt(zrRnd(1, 5)))
            Err.Clear()
            lCnt = lCnt + 1
            If lCnt <= 100 Then GoTo PonovoOtvori
            lCnt = 1
            GoTo Ponovo
        End If
        rsKey.Open("SELECT Tabela,Vrednost FROM " & Path & " WHERE Tabela='" & Replace(Table, "'", "''") & "'")
        If Err.Number Then
            WF(g_LogFile, Err.Description)
            WF(g_LogFile, rsKey.Source)
            rsLock.CancelUpdate()
            rsLock.Close()
            System.Threading.Thread.Sleep(CInt(zrRnd(1, 5)))
            Err.Clear()
            lCnt = lCnt + 1
            If lCnt <= 100 Then GoTo PonovoOtvori
            lCnt = 1
            GoTo Ponovo
        End If
        If rsKey.BOF Or rsKey.EOF Then
            rsKey.AddNew()
            rsKey.Fields("Tabela").Value = Table
            rsKey.Fields("Vrednost").Value = 0
            rsKey.Update()
        End If
        ' The value read through rsKey, plus one, is written back through the row that rsLock is
        ' already editing.
        dbGetKey = rsKey.Fields("Vrednost").Value
        rsKey.Close()
        dbGetKey = dbGetKey + 1
        rsLock.Fields("Vrednost").Value = dbGetKey
        rsLock.Update()
        If Err.Number Then
            WF(g_LogFile, Err.Description)
            WF(g_LogFile, "UPDATE 2")
            rsLock.CancelUpdate()
            rsLock.Close()
            System.Threading.Thread.Sleep(CInt(zrRnd(1, 5)))
            Err.Clear()
            lCnt = lCnt + 1
            If lCnt <= 100 Then GoTo PonovoOtvori
            lCnt = 1
            GoTo Ponovo
        End If
        rsLock.Close()
        On Error GoTo 0
        rsLock = Nothing
        rsKey = Nothing
    End Function
    ''' <summary>
    ''' True when strBroj passes the mod-11 check and its first seven digits form a date that
    ''' JMBG2Date accepts as ten-character dd.MM.yyyy text. iSQLServer is passed through to limit
    ''' the date range.
    ''' </summary>
    Public Function CheckJMBG(ByVal strBroj As String, _
                Optional ByVal iSQLServer As Integer = 0) _
                As Boolean

        Dim JMBG As String

        CheckJMBG = False
        If CheckMod11JMBG(strBroj) = True Then
            JMBG = JMBG2Date(strBroj, iSQLServer)
            If Len(JMBG) = 10 Then CheckJMBG = True
        End If
    End Function
    ''' <summary>
    ''' Checks a 13-digit number against its last digit. Digits 1 to 6 and digits 7 to 12 are each
    ''' weighted 7 down to 2, and the check digit is 11 minus the sum mod 11. A result of 11
    ''' requires a final 0, and a result of 10 is always rejected. Example: a sum of 113 gives 113
    ''' mod 11=3, so the 13th digit must be 8. Anything that is not exactly 13 digits is rejected.
    ''' </summary>
    Public Function CheckMod11JMBG(ByVal strBroj As String) _
                As Boolean

        Dim i As Integer, S As Integer

        CheckMod11JMBG = False
        ' The Like pattern demands digits only, which IsNumeric alone would not, since it also
        ' accepts signs and exponent forms.
        If Len(strBroj) = 13 And IsNumeric(strBroj) And _
                        InStr(1, strBroj, ".") = 0 And strBroj Like "#############" Then
            ' When the eighth and ninth digits are 66, the checksum is not computed and the number
            ' is accepted.
            If Mid(strBroj, 8, 2) = "66" Then
                CheckMod11JMBG = True
                Exit Function
            End If
            For i = 1 To 12
                If i < 7 Then
                    ' Mid returns one character, which VB converts to a number for the
                    ' multiplication.
                    S = S + Mid(strBroj, i, 1) * (8 - i)
                Else
                    S = S + Mid(strBroj, i, 1) * (14 - i)
                End If
            Next
            S = 11 - (S Mod 11)
            If S = 11 Then
                If Mid(strBroj, 13, 1) = 0 Then
                    CheckMod11JMBG = True
                Else
                    CheckMod11JMBG = False
                End If
            Else
                If S <> Mid(strBroj, 13, 1) Or S = 10 Then CheckMod11JMBG = False _
                                Else CheckMod11JMBG = True
            End If
        Else
            CheckMod11JMBG = False
        End If
    End Function
    ''' <summary>
    ''' Returns the first character of sMZ when digits 10 to 12 form a number below 500, and the
    ''' second character otherwise; with the default these are M and Ž. Example: "499" gives the
    ''' first and "500" the second. Input that is not 13 numeric characters gives an empty string,
    ''' and an sMZ that is not exactly two characters is replaced by the default.
    ''' </summary>
    Public Function JMBG2Pol(ByVal JMBG As String, Optional ByVal sMZ As String = "MŽ") _
                As String

        Dim TR As Integer
        Dim sTmp As String

        JMBG2Pol = ""

        If Len(JMBG) = 13 And IsNumeric(JMBG) And _
                InStr(1, JMBG, ".") = 0 Then
            If Len(sMZ) <> 2 Then sMZ = "MŽ"
            sTmp = Mid(JMBG, 10, 3)
            If IsNumeric(sTmp) Then
                TR = (CInt(sTmp) < 500)
                If TR Then
                    JMBG2Pol = Left(sMZ, 1)
                Else
                    JMBG2Pol = Right(sMZ, 1)
                End If
            End If
        End If
    End Function
    ''' <summary>
    ''' Turns the first seven digits, DDMMYYY, into dd.MM.yyyy text, or returns an empty string when
    ''' the result is not a valid date. The millennium comes from the fifth digit: 0 puts a 2 before
    ''' digits five to seven, so "005" becomes 2005; any other digit puts a 1 before them, so "985"
    ''' becomes 1985. With iSQLServer 1 or -1 the date must also fall within the bounds below, the
    ''' range of SQL Server smalldatetime.
    ''' </summary>
    Public Function JMBG2Date(ByVal JMBG As String, _
                Optional ByVal iSQLServer As Integer = 0) _
                    As String

        Dim sTmp As String
        JMBG2Date = ""
        If (Len(JMBG) = 13 Or Len(JMBG) = 7) And IsNumeric(JMBG) And InStr(1, JMBG, ".") = 0 Then
            sTmp = Mid(JMBG, 5, 1)
            If sTmp = "0" Then sTmp = "2" Else sTmp = "1"
            sTmp = Left(JMBG, 2) & "." & Mid(JMBG, 3, 2) & "." & sTmp & Mid(JMBG, 5, 3)
            ' IsDate parses with the current culture, so the day.month.year text must match that
            ' culture's date format.
            If IsDate(sTmp) Then
                If Math.Abs(iSQLServer) = 1 Then
                    If CDate(sTmp) >= CDate("01.01.1900") And CDate(sTmp) <= CDate("06.06.2079") Then
                        JMBG2Date = sTmp
                    End If
                Else
                    JMBG2Date = sTmp
                End If
            End If
        End If
    End Function
    ''' <summary>
    ''' Builds an SQL date literal from date text in day.month.year order, and returns the word Null
    ''' for empty or "NULL" input. Day, month and year come from splitting on '.', and the time
    ''' comes from DatePart. Modes 1, -1 and 2 give 'yyyy-MM-dd', mode 4 gives 'yyyy-MM-dd
    ''' hh:mm:ss.000000', mode 3 gives 'MM/dd/yyyy', and any other value gives the Access form
    ''' #MM/dd/yyyy#. The time is added only when it is not 00:00:00, except in mode 4, where it is
    ''' always present.
    ''' </summary>
    Function zrSqlDate(ByVal dDate As String, _
                Optional ByVal bSqlServer As Integer = 0) As String

        Dim vremeStr As String, datestr As String

        If String.IsNullOrEmpty(dDate) Then Return "Null"
        If UCase(dDate) = "NULL" Or dDate = "" Then
            zrSqlDate = "Null"
        Else
            vremeStr = Right("00" & CStr(DatePart("h", dDate)), 2) & ":" & Right("00" & CStr(DatePart("n", dDate)), 2) & ":" & Right("00" & CStr(DatePart("s", dDate)), 2)
            ' Day and month are padded to two digits and the year to four, so a leading "7.3."
            ' becomes 03/07 before the year; the year piece is cut at the first space to drop the
            ' time.
            datestr = Right("00" & zrWord(dDate, 2, "."), 2) & "/" & Right("00" & zrWord(dDate, 1, "."), 2) & "/" & Right("0000" & zrWord(zrWord(dDate, 3, "."), 1, " "), 4)
            If bSqlServer = 4 Or bSqlServer = 1 Or bSqlServer = -1 _
                Or bSqlServer = 2 Then
                datestr = Right(datestr, 4) & "-" & Mid(datestr, 1, 2) & "-" & Mid(datestr, 4, 2)
            End If
            If vremeStr <> "00:00:00" Or bSqlServer = 4 Then datestr = datestr & " " & vremeStr
            If bSqlServer = 1 Or bSqlServer = -1 Then
                zrSqlDate = "'" & datestr & "'"
            ElseIf bSqlServer = 4 Then
                zrSqlDate = "'" & datestr & ".000000'"
            ElseIf bSqlServer = 3 Then
                zrSqlDate = "'" & datestr & "'"
            ElseIf bSqlServer = 2 Then
                zrSqlDate = "'" & datestr & "'"
            Else
                zrSqlDate = "#" & datestr & "#"
            End If
        End If
    End Function
    ''' <summary>
    ''' Fills blanks in the current row of rs, but only on fields whose attributes carry bit value 4
    ''' (updatable) or 8 (unknown updatable). Numbers that are empty or evaluate to 0 become 0,
    ''' dates that are empty or 00:00:00 become Null, and empty strings become "". Errors on single
    ''' fields are ignored, and the result is always 0.
    ''' </summary>
    Function zrSetDefaultValues(ByVal rs As Recordset, Optional ByVal NonEditFields As String = "") As Long
        Dim i As Integer
        Dim S As String

        S = UCase(";" & NonEditFields & ";")
        On Error Resume Next
        For i = 0 To rs.Fields.Count - 1
            With rs.Fields(i)
                If .Attributes \ 4 Mod 2 = 1 Or .Attributes \ 8 Mod 2 = 1 Then
                    Select Case .Type
                        Case DataTypeEnum.adTinyInt, DataTypeEnum.adSmallInt, DataTypeEnum.adInteger, DataTypeEnum.adBigInt, _
                            DataTypeEnum.adSingle, DataTypeEnum.adDecimal, DataTypeEnum.adNumeric, DataTypeEnum.adDouble, _
                            DataTypeEnum.adCurrency, DataTypeEnum.adVarNumeric

                            If String.IsNullOrEmpty(.Value) Then
                                .Value = 0
                            ElseIf Val(.Value) = 0 Then
                                .Value = 0
                            End If
                        Case DataTypeEnum.adDate, DataTypeEnum.adFileTime, DataTypeEnum.adDBDate, DataTypeEnum.adDBTime, DataTypeEnum.adDBTimeStamp
                            If .Value = "00:00:00" Or String.IsNullOrEmpty(.Value) Then .Value = DBNull.Value
                        Case DataTypeEnum.adBSTR, DataTypeEnum.adChar, DataTypeEnum.adWChar, DataTypeEnum.adVarChar, _
                            DataTypeEnum.adLongVarChar, DataTypeEnum.adVarWChar, DataTypeEnum.adLongVarWChar
                            If String.IsNullOrEmpty(.Value) Then .Value = ""
                        Case Else
                    End Select
                End If
            End With
        Next
        On Error GoTo 0
        zrSetDefaultValues = 0
    End Function
    ''' <summary>
    ''' Returns zrNzIfNull when zrNzExpr is Nothing or empty, otherwise zrNzExpr unchanged.
    ''' </summary>
    Public Function zrNz(ByVal zrNzExpr As String, _
                Optional ByVal zrNzIfNull As String = "") As String

        If zrNzExpr Is Nothing Then
            zrNz = zrNzIfNull
        ElseIf String.IsNullOrEmpty(zrNzExpr) Then
            zrNz = zrNzIfNull
        Else
            zrNz = zrNzExpr
        End If
    End Function
    ''' <summary>
    ''' Removes the tokens of trimStr from both ends, the right side first; zrRTrim describes how
    ''' tokens are matched.
    ''' </summary>
    Public Function zrTrim(ByVal sourceStr As String, _
                Optional ByVal trimStr As String = " ", _
                Optional ByVal trimSeparator As String = ";", _
                Optional ByVal bCaseSensitive As Boolean = False) _
                    As String

        zrTrim = zrLTrim(zrRTrim(sourceStr, trimStr, trimSeparator, bCaseSensitive), _
                    trimStr, trimSeparator, bCaseSensitive)
    End Function
    ''' <summary>
    ''' Strips from the end of sourceStr any token in trimStr, split on trimSeparator, repeating
    ''' until no token matches, so tokens may be removed in any order and any number of times. Case
    ''' is ignored unless bCaseSensitive is set. Example: tokens "ab;c" on "xcabab" remove "ab"
    ''' twice to leave "xc", then "c" to leave "x". Empty tokens are skipped by the length check,
    ''' and empty input is returned unchanged.
    ''' </summary>
    Public Function zrRTrim(ByVal sourceStr As String, _
                Optional ByVal trimStr As String = " ", _
                Optional ByVal trimSeparator As String = ";", _
                Optional bCaseSensitive As Boolean = False) _
                    As String

        Dim Reci() As String, i As Integer, lTrimLen As Integer, lCnt As Integer

        zrRTrim = sourceStr

        If trimStr = "" Or sourceStr = "" Then Exit Function
        Reci = Split(trimStr, trimSeparator)
        lCnt = 1
        ' lCnt records whether this pass removed anything. Passes repeat until one removes
        ' nothing, because removing a later token in the list can expose an earlier one.
        Do While lCnt = 1
            lCnt = 0
            For i = 0 To UBound(Reci)
                lTrimLen = Len(Reci(i))
                If bCaseSensitive Then
                    Do While Right(zrRTrim, lTrimLen) = Reci(i) And lTrimLen > 0
                        zrRTrim = Left(zrRTrim, Len(zrRTrim) - lTrimLen)
                        lCnt = 1
                    Loop
                Else
                    Do While UCase(Right(zrRTrim, lTrimLen)) = UCase(Reci(i)) And lTrimLen > 0
                        zrRTrim = Left(zrRTrim, Len(zrRTrim) - lTrimLen)
                        lCnt = 1
                    Loop
                End If
            Next
        Loop
    End Function
    ''' <summary>
    ''' Mirror of zrRTrim for the start of the text: tokens are cut off with Mid until no token in
    ''' trimStr matches the beginning.
    ''' </summary>
    Public Function zrLTrim(ByVal sourceStr As String, _
                Optional ByVal trimStr As String = " ", _
                Optional ByVal trimSeparator As String = ";", _
                Optional bCaseSensitive As Boolean = False) _
                    As String

        Dim Reci() As String, i As Integer, lTrimLen As Integer, lCnt As Integer

        zrLTrim = sourceStr

        If trimStr = "" Or sourceStr = "" Then Exit Function

        Reci = Split(trimStr, trimSeparator)
        lCnt = 1
        Do While lCnt = 1
            lCnt = 0
            For i = 0 To UBound(Reci)
                lTrimLen = Len(Reci(i))
                If bCaseSensitive Then
                    Do While Left(zrLTrim, lTrimLen) = Reci(i) And lTrimLen > 0
                        zrLTrim = Mid(zrLTrim, lTrimLen + 1)
                        lCnt = 1
                    Loop
                Else
                    Do While UCase(Left(zrLTrim, lTrimLen)) = UCase(Reci(i)) And lTrimLen > 0
                        zrLTrim = Mid(zrLTrim, lTrimLen + 1)
                        lCnt = 1
                    Loop
                End If
            Next
        Loop
    End Function
    ''' <summary>
    ''' Luhn check: walking from the rightmost digit, every second digit is doubled and the digits
    ''' of any two-digit product are added, and the total must be a multiple of 10. Example: "18"
    ''' adds 8, then doubles 1 to 2, for a total of 10, so it passes. Blank text, or any character
    ''' other than 0 to 9, fails.
    ''' </summary>
    Public Function jLuhnTest(ByVal sText As String) As Boolean

        Dim lSum As Long, tmpLong As Long, lndx As Long, lpsn As Long

        lSum = 0
        If Trim(sText) = "" Then
            jLuhnTest = False
            Exit Function
        End If

        For lndx = Len(sText) To 1 Step -1
            lpsn = lpsn + 1
            If Asc(Mid(sText, lndx, 1)) > 47 And Asc(Mid(sText, lndx, 1)) < 58 Then
                tmpLong = Mid(sText, lndx, 1)

                If (lpsn Mod 2) = 0 Then

                    tmpLong = tmpLong * 2
                    ' A doubled digit is at most 18, so summing its digits gives the same as
                    ' subtracting 9; for example, 14 becomes 1+4=5.
                    If tmpLong > 9 Then
                        Dim tmpLong2 As Long
                        tmpLong2 = 0
                        For i As Integer = 1 To Len(CStr(tmpLong))
                            tmpLong2 = tmpLong2 + CLng(Mid(CStr(tmpLong), i, 1))
                        Next i
                        tmpLong = tmpLong2
                    End If

                    lSum = lSum + tmpLong

                Else

                    tmpLong = Mid(sText, lndx, 1)
                    lSum = lSum + tmpLong

                End If
            Else
                jLuhnTest = False
                Exit Function
            End If
        Next lndx
        If (lSum Mod 10) = 0 Then jLuhnTest = True Else jLuhnTest = False
    End Function
    ''' <summary>
    ''' Appends sText as a new line by reading the whole file, adding the old content in front and
    ''' rewriting the file, so each call takes time in proportion to the file size. Nothing is
    ''' written when logging is off, and the line is dropped if the existing file cannot be read. A
    ''' new file starts with a blank line, because the separator is added before the first entry as
    ''' well.
    ''' </summary>
    Public Sub WF(ByVal sFilePath As String, ByVal sText As String)

        Dim sr As System.IO.StreamWriter
        Dim fr As System.IO.StreamReader
        Dim tmpTxt As String

        If g_bLog = True Then
            If System.IO.File.Exists(sFilePath) Then
                fr = New System.IO.StreamReader(sFilePath)
                On Error Resume Next
                tmpTxt = fr.ReadToEnd
                If Err.Number <> 0 Then
                    fr.Close()
                    Exit Sub
                End If
                On Error GoTo 0
                fr.Close()
                fr = Nothing
            Else
                tmpTxt = ""
            End If

            sText = tmpTxt & vbCrLf & sText

            sr = New System.IO.StreamWriter(sFilePath)
            On Error Resume Next
            sr.Write(sText)
            On Error GoTo 0
            sr.Close()
            sr = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Timestamp as digits only: yyyyMMddHHmmss followed by the unpadded millisecond count, so 7 ms
    ''' adds one digit and 250 ms adds three, and the length varies.
    ''' </summary>
    Function GetSysTime() As String
        Dim dNow As Date = Date.Now
        GetSysTime = Replace(Replace(Replace(Replace(Format(dNow, "yyyy-MM-dd HH:mm:ss") & "." & dNow.Millisecond, "-", ""), ":", ""), ".", ""), " ", "")
    End Function
    ''' <summary>
    ''' Reads or writes a named value inside sDesc, where each pair is stored as
    ''' &lt;::name:=:value::&gt;. Without sSet it returns the value, or an empty string. With sSet,
    ''' an empty sValue removes the pair, a missing pair is appended, and an existing one is
    ''' replaced. Example: zrDesc("&lt;::A:=:1::&gt;", "A", "2", True) gives "&lt;::A:=:2::&gt;".
    ''' </summary>
    Public Function zrDesc(ByVal sDesc As String, ByVal sName As String, Optional ByVal sValue As String = "", Optional ByVal sSet As Boolean = False) As String

        Dim sOldValue As String, sNewValue As String

        sOldValue = zrSegment(sDesc, "<::" & sName & ":=:", "::>")
        If sSet = True Then
            If sValue = "" Then sNewValue = "" Else sNewValue = "<::" & sName & ":=:" & sValue & "::>"
            If sOldValue = "" Then
                zrDesc = sDesc & sNewValue
            Else
                zrDesc = Replace(sDesc, "<::" & sName & ":=:" & sOldValue & "::>", sNewValue)
            End If
        Else
            zrDesc = sOldValue
        End If

    End Function
    ''' <summary>
    ''' Returns the text between the segOrder-th occurrence of segBegin and the following segEnd, or
    ''' an empty string when either is missing. segInclude keeps the markers. Text comparison
    ''' searches uppercased copies but takes the result from the original text. segOrder -1 means
    ''' the first occurrence from segPos; segPos is then moved past that segment, so repeated calls
    ''' walk through every segment in turn.
    ''' </summary>
    Public Function zrSegment(ByVal segFrom As String, ByVal segBegin As String, ByVal segEnd As String, _
                    Optional ByVal segOrder As Integer = 1, _
                    Optional ByVal segInclude As Integer = 0, _
                    Optional ByRef segPos As Long = 1, _
                    Optional ByVal segRek As Boolean = False, _
                    Optional ByVal optCompare As CompareMethod = CompareMethod.Binary) _
                        As String
        Dim p As Long, p2 As Long
        Dim l As Long, l_b As Long, l_e As Long
        Dim c As Long, o As Long, OgSegmentOrder As Long
        Dim cPos As Long, SegmentFromOriginal As String
        SegmentFromOriginal = segFrom
        l = Len(segFrom)
        l_b = Len(segBegin)
        l_e = Len(segEnd)
        zrSegment = ""
        If segOrder = -1 Then
            OgSegmentOrder = 1
        Else
            OgSegmentOrder = segOrder
        End If
        cPos = segPos
        If optCompare = vbTextCompare Then
            segFrom = UCase(segFrom)
            segBegin = UCase(segBegin)
            segEnd = UCase(segEnd)
        End If
        ' Each round starts searching after the previous segment's end marker, so occurrences
        ' never overlap.
        Do While c < OgSegmentOrder
            p = InStr(CInt(cPos), segFrom, segBegin)
            If p = 0 Then Exit Function
            p = p + l_b
            p2 = InStr(CInt(p), segFrom, segEnd)
            If p2 = 0 Then Exit Function
            c = c + 1
            cPos = p2 + l_e
        Loop
        ' Nesting scan starting just after the opening marker: each begin marker raises the depth
        ' and each end marker lowers it, and p2 stops at the end marker that brings the depth to
        ' zero. Example: in "(a(b)c)" with markers ( and ), the plain search returns "a(b", while
        ' segRek returns "a(b)c". Unbalanced text returns an empty string.
        If segRek = True Then
            cPos = 1
            p2 = 0
            o = p
            Do While cPos > 0 And o <= l
                If Mid(segFrom, o, l_b) = segBegin Then
                    cPos = cPos + 1
                    p2 = o
                    o = o + l_b
                ElseIf Mid(segFrom, o, l_e) = segEnd Then
                    cPos = cPos - 1
                    p2 = o
                    o = o + l_e
                Else
                    o = o + 1
                End If
            Loop
            If cPos > 0 Then Exit Function
        End If
        If segInclude = False Then
            zrSegment = Mid(IIf(optCompare = vbTextCompare, SegmentFromOriginal, segFrom), p, p2 - p)
        Else
            zrSegment = Mid(IIf(optCompare = vbTextCompare, SegmentFromOriginal, segFrom), p - l_b, p2 - p + l_b + l_e)
        End If
        ' segPos is written back only in the -1 mode.
        If segOrder = -1 Then segPos = p2 + Len(segEnd)


    End Function
    ''' <summary>
    ''' Startup routine; it must run before the first timer tick, because it sets the log file, the
    ''' INI-driven globals and the connection settings that the other routines read. Each of the
    ''' three log folders under the program folder gets a new subfolder named with the current
    ''' timestamp. The top-level .LOG or .TXT files already in that folder are moved into it.
    ''' </summary>
    Sub Pocetak()
        Dim sDirname As String, sNewDirname As String, i As Integer
        Dim lDir As Long, lDirLOGUPU As Long, lDirPreuzetiUputi As Long, lDirObrisaniUputi As Long
        Dim sNow As String, sPutanja As String

        sNow = Format(Now, "yyyyMMddHHmmss")
        g_LogRBr = 1
        g_LogFolder = zrRTrim(System.AppDomain.CurrentDomain.BaseDirectory, "\") & "\" & "LOGUPU"
        sPutanja = g_LogFolder & "\" & sNow
        If Not System.IO.Directory.Exists(g_LogFolder) Then
            System.IO.Directory.CreateDirectory(g_LogFolder)
        End If
        If Not System.IO.Directory.Exists(sPutanja) Then
            System.IO.Directory.CreateDirectory(sPutanja)
        End If
        Dim fileEntries As String() = Directory.GetFiles(g_LogFolder, "*.LOG", System.IO.SearchOption.TopDirectoryOnly)
        For Each fileName As String In fileEntries
            My.Computer.FileSystem.MoveFile(fileName, sPutanja & "\" & Path.GetFileName(fileName))
        Next

        g_LogFolderPreuzetiUputi = zrRTrim(System.AppDomain.CurrentDomain.BaseDirectory, "\") & "\" & "LOGPreuzetiUputi"
        sPutanja = g_LogFolderPreuzetiUputi & "\" & sNow
        If Not System.IO.Directory.Exists(g_LogFolderPreuzetiUputi) Then
            System.IO.Directory.CreateDirectory(g_LogFolderPreuzetiUputi)
        End If
        If Not System.IO.Directory.Exists(sPutanja) Then
            System.IO.Directory.CreateDirectory(sPutanja)
        End If
        Dim fileEntriesTXT As String() = Directory.GetFiles(g_LogFolderPreuzetiUputi, "*.TXT", System.IO.SearchOption.TopDirectoryOnly)
        For Each fileName As String In fileEntriesTXT
            My.Computer.FileSystem.MoveFile(fileName, sPutanja & "\" & Path.GetFileName(fileName))
        Next

        g_LogFolderObrisaniUputi = zrRTrim(System.AppDomain.CurrentDomain.BaseDirectory, "\") & "\" & "LOGObrisaniUputi"
        sPutanja = g_LogFolderObrisaniUputi & "\" & sNow
        If Not System.IO.Directory.Exists(g_LogFolderObrisaniUputi) Then
            System.IO.Directory.CreateDirectory(g_LogFolderObrisaniUputi)
        End If
        If Not System.IO.Directory.Exists(sPutanja) Then
            System.IO.Directory.CreateDirectory(sPutanja)
        End If
        Dim fileEntriesObrisaniUputiTXT As String() = Directory.GetFiles(g_LogFolderObrisaniUputi, "*.TXT", System.IO.SearchOption.TopDirectoryOnly)
        For Each fileName As String In fileEntriesObrisaniUputiTXT
            My.Computer.FileSystem.MoveFile(fileName, sPutanja & "\" & Path.GetFileName(fileName))
        Next

        ' Each run starts with log number 0001, and any earlier file with that name is deleted.
        g_LogFile = g_LogFolder & "\IZISUPU" & Format(g_LogRBr, "0000") & ".LOG"
        On Error Resume Next
        Kill(g_LogFile)
        On Error GoTo 0

        g_INIPath = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "IZISUPU.INI")
        g_INI = File.ReadAllText(g_INIPath)
        ' The trailing "[]" gives the last section a closing "[" so msSegment can cut it out like
        ' the others.
        g_INI = g_INI & vbCrLf & "[]"

        SQLServer = 1

        Dim IZISsegment, OPTIONSsegment As String
        Dim sKey As String
        Dim sVal As String
        Dim GALVEREN As String
        Dim Options As String


        IZISsegment = msSegment(g_INI, "[GALVEREN]", "[")
        ' A line break is added so the last key of a section also ends in CR LF, which every key
        ' lookup uses as its end marker.
        IZISsegment = IZISsegment & vbCrLf

        g_WebAddress = msSegment(IZISsegment, "WebAddress=", Chr(13) & Chr(10))
        g_WebAddressObrisanihUputa = msSegment(IZISsegment, "WebAddressObrisanihUputa=", Chr(13) & Chr(10))
        g_PreuzetiUputiPath = msSegment(IZISsegment, "PreuzetiUputiPath=", Chr(13) & Chr(10))
        g_PreuzetiUputiPath = zrRTrim(g_PreuzetiUputiPath, "\")
        g_PreuzetiObrisaniUputiPath = msSegment(IZISsegment, "PreuzetiObrisaniUputiPath=", Chr(13) & Chr(10))
        g_PreuzetiObrisaniUputiPath = zrRTrim(g_PreuzetiObrisaniUputiPath, "\")
        g_FTPPreuzetiUputiPath = msSegment(IZISsegment, "FTPPreuzetiUputiPath=", Chr(13) & Chr(10))
        g_FTPUser = msSegment(IZISsegment, "FTPUser=", Chr(13) & Chr(10))
        g_FTPPassword = msSegment(IZISsegment, "FTPPassword=", Chr(13) & Chr(10))

        GALVEREN = msSegment(g_INI, "[LISEUputDB]", "[")
        GALVEREN = GALVEREN & vbCrLf

        OPTIONSsegment = msSegment(g_INI, "[OPTIONS]", "[")
        OPTIONSsegment = OPTIONSsegment & vbCrLf

        ' The fifth argument, 1, makes the search for this key alone case-insensitive. Logging is
        ' on when the value is True or D, or when it is missing.
        Options = msSegment(OPTIONSsegment, "Log=", Chr(13) & Chr(10),, 1)
        If UCase(Options) = UCase("True") Or UCase(Options) = "D" Or Options = "" Then g_bLog = True
        ' Values are in seconds: 45 gives 45000 ms, 300 is capped at 120000, and a missing or zero
        ' value gives 60000.
        Options = msSegment(OPTIONSsegment, "TimerInterval=", Chr(13) & Chr(10))
        g_TimerInterval = Val(Options)
        If g_TimerInterval = 0 Then
            g_TimerInterval = 60000
        Else
            g_TimerInterval = Val(Options) * 1000
            If g_TimerInterval > 120000 Then g_TimerInterval = 120000
        End If
        Options = msSegment(OPTIONSsegment, "TimerCheckInterval=", Chr(13) & Chr(10))
        g_TimerCheckInterval = Val(Options)
        If g_TimerCheckInterval = 0 Then
            g_TimerCheckInterval = 60000
        Else
            g_TimerCheckInterval = Val(Options) * 1000
            If g_TimerCheckInterval > 120000 Then g_TimerCheckInterval = 120000
        End If
        ' A missing or zero count becomes 1.
        Options = msSegment(OPTIONSsegment, "TimerCheckCount=", Chr(13) & Chr(10))
        g_TimerCheckCount = Val(Options)
        If g_TimerCheckCount = 0 Then g_TimerCheckCount = 1

        SQLServerName = ""
        SQLServerName = msSegment(GALVEREN, "SQLServer=", Chr(13) & Chr(10))
        DBName = msSegment(GALVEREN, "DBName=", Chr(13) & Chr(10))
        saPWD = msSegment(GALVEREN, "saPWD=", Chr(13) & Chr(10))

        ' A missing key gives zero, which turns off the matching daily purge in ObradamvTimera.
        g_BrojMeseciVazenjaNormalnogUputa = Val(msSegment(OPTIONSsegment, "BrojMeseciVazenjaNormalnogUputa=", Chr(13) & Chr(10)))
        g_BrojDanaVazenjaHitnogUputa = Val(msSegment(OPTIONSsegment, "BrojDanaVazenjaHitnogUputa=", Chr(13) & Chr(10)))

        g_AnalizeHitno = msSegment(OPTIONSsegment, "AnalizeHitno=", Chr(13) & Chr(10))
        If g_AnalizeHitno <> "" Then
            g_AnalizeHitno = "," & g_AnalizeHitno & ","
        End If
        g_AnalizePrint = msSegment(OPTIONSsegment, "AnalizePrint=", Chr(13) & Chr(10))
        If g_AnalizePrint <> "" Then
            g_AnalizePrint = "," & g_AnalizePrint & ","
        End If


        g_lTotalRows = 0
        g_lTotalRowsObrisanih = 0

        WF(g_LogFile, Now & " Počo...")
        WF(g_LogFile, "Uputi: " & g_WebAddress)
        WF(g_LogFile, "Obrisani uputi: " & g_WebAddressObrisanihUputa)

    End Sub
    ''' <summary>
    ''' Timer handler. The timer is stopped for the whole run so ticks cannot overlap. The handler
    ''' opens the shared connection, retrying every second, loads the saved last key, runs the daily
    ''' purge and refreshes the lookup recordsets. It then closes the connection before NoviUputi
    ''' and the deleted-item download, which open their own. At the end old files are removed and
    ''' the timer restarts with a fixed 30-second interval, whatever TimerInterval was configured.
    ''' </summary>
    Public Sub ObradamvTimera(ByVal pSender As Object, ByVal pArgs As ElapsedEventArgs, ByRef mvTimer As System.Timers.Timer)
        Dim sqlCmd As String, sSQL As String, sTimeSq As String, rsTemp1 As Recordset
        bInTimer = True
        mvTimer.Enabled = False
        mvTimer.Stop()

        g_bConnOpen = False
        Do Until g_bConnOpen = True
            g_bConnOpen = OpenConn()
            If g_bConnOpen = False Then System.Threading.Thread.Sleep(1000)
        Loop

        ' The last processed key survives restarts in GeneralSekcijaParametara. When it reads as 0
        ' the row is inserted, and any failure of the insert leads to an update to '0' instead.
        If g_lTotalRows = 0 Then
            g_lTotalRows = Val(zrNz(CStr(zrGetFieldValue("Vrednost", "GeneralSekcijaParametara", "Parametar='EUputTotalRowsIZISRS'", conn, SQLServer, 0)), 0))
            If g_lTotalRows = 0 Then
                sSQL = "INSERT INTO GeneralSekcijaParametara(Parametar,Vrednost,Opis) VALUES('EUputTotalRowsIZISRS','0','Broj generisanih elektronskih uputa GALVEREN sistema')"
                On Error Resume Next
                conn.Execute(sSQL)
                If Not Err.Number = 0 Then
                    sSQL = "UPDATE GeneralSekcijaParametara SET Vrednost='0' WHERE Parametar='EUputTotalRowsIZISRS'"
                    conn.Execute(sSQL)
                End If
            End If
        End If
        ' The master and detail recordsets are opened with a condition no row meets, giving empty
        ' client-side recordsets with the tables' columns, and are then detached from the
        ' connection.
        g_rsEUput = New Recordset          'OTVARANJE MASTER RECORDSETA
        g_rsEUput.CursorLocation = CursorLocationEnum.adUseClient
        g_rsEUput.LockType = LockTypeEnum.adLockOptimistic
        g_rsEUput.CursorType = CursorTypeEnum.adOpenStatic
        g_rsEUput.Open("SELECT * FROM EUput WHERE 1<>1", conn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockOptimistic)
        g_rsEUput.ActiveConnection = Nothing
        g_rsEUputSadrzaj = New Recordset       'OTVARANJE DETAIL RECORDSETA
        g_rsEUputSadrzaj.CursorLocation = CursorLocationEnum.adUseClient
        g_rsEUputSadrzaj.LockType = LockTypeEnum.adLockOptimistic
        g_rsEUputSadrzaj.CursorType = CursorTypeEnum.adOpenStatic
        ' The extra Preskoci column, 'N' by default, exists only in the in-memory detail rows.
        g_rsEUputSadrzaj.Open("SELECT EUputSadrzaj.*,'N' AS Preskoci FROM EUputSadrzaj WHERE 1<>1", conn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockOptimistic)
        g_rsEUputSadrzaj.ActiveConnection = Nothing
        If g_sDatumZaBrisanje <> Format(Date.Now, "dd.MM.yyyy") Then  'NA SVAKIH 24 h BRISEMO OBRISANE UPUTE
            Dim sData As String
            sData = ""
            ' Unprocessed referrals (empty Status, StatusImporta and StatusEksporta, EMetod
            ' IZISRS) dated before the cutoff are deleted, detail rows first so no detail is left
            ' without its master. Example: with 3 months configured, the cutoff is today minus 5
            ' days minus 3 months. SQLServer 1 gets a quoted yyyy-MM-dd literal, and other values
            ' get an Access-style #MM/dd/yyyy# one.
            If g_BrojMeseciVazenjaNormalnogUputa Then
                If SQLServer = 1 Then
                    sData = "'" & Format(DateAdd("m", -1 * g_BrojMeseciVazenjaNormalnogUputa, DateAdd("d", -5, Date.Now)), "yyyy-MM-dd") & "'"
                Else
                    sData = "#" & Replace(Format(DateAdd("m", -1 * g_BrojMeseciVazenjaNormalnogUputa, DateAdd("d", -5, Date.Now)), "MM.dd.yyyy"), ".", "/") & "#"
                End If
                On Error Resume Next
                sqlCmd = "DELETE FROM EUputSadrzaj WHERE IIDEUputa IN (SELECT EUPUT.IID FROM EUPUT WHERE Datum<" & sData & " AND Status='' AND StatusImporta='' AND StatusEksporta='' AND EMetod='IZISRS')"
                conn.Execute(sqlCmd)
                sTimeSq = Format(Now(), "yyyyMMddHHmmss")
                WF(g_LogFile, sTimeSq & " Err.Number = " & Err.Number & " " & sqlCmd)
                Err.Clear()

                sqlCmd = "DELETE FROM EUput WHERE IID IN (SELECT EUPUT.IID FROM EUPUT WHERE Datum<" & sData & " AND Status='' AND StatusImporta='' AND StatusEksporta='' AND EMetod='IZISRS')"
                conn.Execute(sqlCmd)
                sTimeSq = Format(Now(), "yyyyMMddHHmmss")
                WF(g_LogFile, sTimeSq & " Err.Number = " & Err.Number & " " & sqlCmd)
                On Error GoTo 0
                sTimeSq = Format(Now(), "yyyyMMddHHmmss")
                WF(g_LogFile, sTimeSq & " Obrisani GALVEREN nerealizovani uputi do " & sData)
            End If

            ' The same purge for Prioritet '4' rows, with a cutoff of today minus 2 days minus the
            ' configured number of days; errors are only logged.
            If g_BrojDanaVazenjaHitnogUputa Then
                If SQLServer = 1 Then
                    sData = "'" & Format(DateAdd("d", -1 * g_BrojDanaVazenjaHitnogUputa, DateAdd("d", -2, Date.Now)), "yyyy-MM-dd") & "'"
                Else
                    sData = "#" & Replace(Format(DateAdd("d", -1 * g_BrojDanaVazenjaHitnogUputa, DateAdd("d", -2, Date.Now)), "MM.dd.yyyy"), ".", "/") & "#"
                End If
                On Error Resume Next
                sqlCmd = "DELETE FROM EUputSadrzaj WHERE IIDEUputa IN (SELECT EUPUT.IID FROM EUPUT WHERE Datum<" & sData & " AND Status='' AND StatusImporta='' AND StatusEksporta='' AND Prioritet='4' AND EMetod='IZISRS')"
                conn.Execute(sqlCmd)
                sTimeSq = Format(Now(), "yyyyMMddHHmmss")
                WF(g_LogFile, sTimeSq & " Err.Number = " & Err.Number & " " & sqlCmd)
                Err.Clear()

                sqlCmd = "DELETE FROM EUput WHERE IID IN (SELECT EUPUT.IID FROM EUPUT WHERE Datum<" & sData & " AND Status='' AND StatusImporta='' AND StatusEksporta='' AND Prioritet='4' AND EMetod='IZISRS')"
                conn.Execute(sqlCmd)
                sTimeSq = Format(Now(), "yyyyMMddHHmmss")
                WF(g_LogFile, sTimeSq & " Err.Number = " & Err.Number & " " & sqlCmd)
                On Error GoTo 0
                sTimeSq = Format(Now(), "yyyyMMddHHmmss")
                WF(g_LogFile, sTimeSq & " Obrisani GALVEREN nerealizovani hitni uputi do " & sData)
            End If

            ' Recording today's date limits the purge to once per day, and each purge also moves
            ' logging to a new numbered file.
            g_sDatumZaBrisanje = Format(Date.Now, "dd.MM.yyyy")
            g_LogRBr = g_LogRBr + 1
            g_LogFile = g_LogFolder & "\IZISUPU" & Format(g_LogRBr, "0000") & ".LOG"
            On Error Resume Next
            Kill(g_LogFile)
            On Error GoTo 0
        End If

        g_rsAnalize = JsonExtensions.DajrsAnalizaHemPar(conn)
        g_rsHemPar = JsonExtensions.DajrsHemParAnaliza(conn)

        sqlCmd = "SELECT HemPar.HemPar, HemPar.Naziv, HemPar.EksSifra AS EksSifraHemPar, AnalizaHemPar.Analiza, Analiza.Naziv,Analiza.EksSifra AS EksSifraAnalize,AnalizaHemPar.RBr AS RBrHemPar,(SELECT COUNT(*) AS BrojParametara FROM AnalizaHemPar WHERE AnalizaHemPar.Analiza=[Analiza].[Analiza] AND AnalizaHemPar.HemPar<>'' AND AnalizaHemPar.Status<>'N') AS BrojParametara FROM (HemPar INNER JOIN AnalizaHemPar ON HemPar.HemPar=AnalizaHemPar.HemPar) INNER JOIN Analiza ON AnalizaHemPar.Analiza=Analiza.Analiza WHERE HemPar.HemPar<>'' AND Analiza.Analiza<>'' AND HemPar.Status='A' AND Analiza.Status='A' AND AnalizaHemPar.Status<>'N'"
        ' Maps each active parameter to its active analysis, with the number of active parameters
        ' per analysis. It is loaded read-only with a 1000-row cache and detached from the
        ' connection.
        g_rsAHP = zrGetRs(conn, sqlCmd, CursorLocationEnum.adUseClient, 1000, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockReadOnly)

        ' The connection is closed here because NoviUputi opens and closes the shared connection
        ' itself for each saved key.
        CloseConn()
        g_bConnOpen = False

        NoviUputi()

        ' Deleted referrals: the items of the reply go to UpisiObrisanUput.
        Dim jObrisani As JToken = Nothing
        On Error Resume Next
        jObrisani = JObject.Parse(New System.Net.WebClient().DownloadString(g_WebAddressObrisanihUputa))("items")
        If Err.Number Then WF(g_LogFile, Format(Now, "yyyyMMddHHmmss") & " Obrisani uputi Err.Number=" & Err.Number & " - " & Err.Description)
        On Error GoTo 0
        If Not jObrisani Is Nothing Then UpisiObrisanUput(jObrisani)

        CloseConn()
        g_bConnOpen = False

        ' The three log folders are passed to JsonExtensions.ObrisiBajateFajlove with a date one
        ' day back for the main log and two days back for the other two.
        JsonExtensions.ObrisiBajateFajlove(g_LogFolder, Format(DateAdd(DateInterval.Day, -1, Date.Now), ""))
        JsonExtensions.ObrisiBajateFajlove(g_LogFolderPreuzetiUputi, Format(DateAdd(DateInterval.Day, -2, Date.Now), ""))
        JsonExtensions.ObrisiBajateFajlove(g_LogFolderObrisaniUputi, Format(DateAdd(DateInterval.Day, -2, Date.Now), ""))
        bInTimer = False

        mvTimer.Interval = 30000
        mvTimer.Enabled = True
        mvTimer.Start()

    End Sub

    ''' <summary>
    ''' Transliterates Serbian Cyrillic to Latin. Each single letter is replaced by the character at
    ''' the same position in the Latin string; then Љ, Њ and Џ become two-letter pairs, taken two
    ''' characters at a time. Example: Њ is the third of those six letters, so it takes characters 5
    ''' and 6, "NJ"; capitals always give all-caps pairs.
    ''' </summary>
    Function ToLat(ByVal sText As String) As String
        Dim l As Long, sNewText As String
        sNewText = sText
        For l = 1 To Len("АаБбВвГгДдЂђЕеЖжЗзИиЈјКкЛлМмНнОоПпРрСсТтЋћУуФфХхЦцЧчШш")
            sNewText = Replace(sNewText, Mid("АаБбВвГгДдЂђЕеЖжЗзИиЈјКкЛлМмНнОоПпРрСсТтЋћУуФфХхЦцЧчШш", l, 1), Mid("AaBbVvGgDdĐđEeŽžZzIiJjKkLlMmNnOoPpRrSsTtĆćUuFfHhCcČčŠš", l, 1))
        Next
        For l = 1 To Len("ЉљЊњЏџ")
            sNewText = Replace(sNewText, Mid("ЉљЊњЏџ", l, 1), Mid("LJljNJnjDŽdž", (l - 1) * 2 + 1, 2))
        Next
        ToLat = sNewText
    End Function
    ''' <summary>
    ''' Strips every double and single quote from sText.
    ''' </summary>
    Function OT(ByVal sText As String) As String
        OT = Replace(Replace(sText, Chr(34), ""), Chr(39), "")
    End Function
    ''' <summary>
    ''' Downloads new items from the web endpoint, stores each item's referrals, and returns how
    ''' many were written. A first request for everything after g_lTotalRows is scanned for item
    ''' keys to find the highest one. Every key from g_lTotalRows+1 up to that maximum is then
    ''' fetched on its own. After each stored referral, the key is saved to GeneralSekcijaParametara
    ''' and g_lTotalRows, so a restart resumes after it.
    ''' </summary>
    Public Function NoviUputi() As Long
        Dim guid As String, bErrorOccured As Boolean, sErrDesc As String, sSQL As String, i As Long, iUpisano As Long
        Dim sAdr As String, m As String, jo As JToken
        Dim wRequest As System.Net.HttpWebRequest = Nothing
        Dim wResponse As System.Net.HttpWebResponse = Nothing
        Dim reader As StreamReader = Nothing
        Dim contents As String = Nothing
        Dim json As New JObject
        Dim vname As JToken
        Dim sFileName As String, sTime As String
        sAdr = g_WebAddress

        ' The configured address must contain ?p_from=0&p_to= for the range to be set, and p_to is
        ' left empty here. Example: with g_lTotalRows 10, the request asks for keys from 11
        ' onward.
        sAdr = Replace(g_WebAddress, "?p_from=0&p_to=", "?p_from=" & Val(g_lTotalRows) + 1 & "&p_to=")

        On Error Resume Next
        wRequest = System.Net.WebRequest.Create(sAdr)

        If Err.Number Then
            sTime = Format(Now, "yyyyMMddHHmmss")
            WF(g_LogFile, sTime & " DirectCast WebRequest" & sAdr & "  Err.Number=" & Err.Number & " - " & Err.Description)
            Err.Clear()
        End If
        wResponse = wRequest.GetResponse()
        If Err.Number Then
            sTime = Format(Now, "yyyyMMddHHmmss")
            WF(g_LogFile, sTime & " DirectCast GetResponse  Err.Number=" & Err.Number & " - " & Err.Description)
            Err.Clear()
        End If
        reader = New StreamReader(wResponse.GetResponseStream)
        If Err.Number Then
            sTime = Format(Now, "yyyyMMddHHmmss")
            WF(g_LogFile, sTime & " reader= GetResponseStream  Err.Number=" & Err.Number & " - " & Err.Description)
            Err.Clear()
        End If
        contents = reader.ReadToEnd()
        If Err.Number Then
            sTime = Format(Now, "yyyyMMddHHmmss")
            WF(g_LogFile, sTime & " ReadToEnd   Err.Number=" & Err.Number & " - " & Err.Description)
            Err.Clear()
        End If
        If contents <> "" Then
            sTime = Format(Now, "yyyyMMddHHmmss")
            If g_bLog = True Then
                JsonExtensions.StringToFile(g_LogFolderPreuzetiUputi & "\" & sTime & ".TXT", contents, False)
            End If
        End If
        ' lMaxKeyUPT is stored as text but always compared through Val.
        Dim lMaxKeyUPT As String = 0, i2, j2 As Long
        ' The highest key is found in the raw text: the reply is split on "key":, and each piece
        ' up to the next } counts only when it is a positive number. A key not followed directly
        ' by } is therefore ignored. Example: pieces 11}, 12} and 14} give a maximum of 14.
        Dim sElement() As String = Split(contents, Chr(34) & "key" & Chr(34) & ":")
        For j2 = LBound(sElement) To UBound(sElement)
            sElement(j2) = msSegment(sElement(j2), "", "}", False)
            If sElement(j2) <> "" Then
                If IsNumeric(sElement(j2)) Then
                    If Val(sElement(j2)) > 0 Then
                        If Val(sElement(j2)) > Val(lMaxKeyUPT) Then lMaxKeyUPT = Val(sElement(j2))
                    End If
                End If
            End If
        Next

        wResponse.Close()
        reader.Close()
        wRequest = Nothing
        wResponse = Nothing
        reader = Nothing

        Dim lLabMedID As Long, tken As JToken, bErrInOD As Boolean
        Dim sUputMasina As String, sSQLParametara As String, sJsonO As String, iMasinaID As Long, sEksSifre As String
        Dim tokens As List(Of JToken), sTokPar As String
        iUpisano = 0
        ' Keys are fetched one at a time from the next unprocessed key up to the maximum. Example:
        ' g_lTotalRows 10 and a maximum of 14 request 11, 12, 13 and 14.
        For i = Val(g_lTotalRows) + 1 To Val(lMaxKeyUPT)
            bErrInOD = False
            contents = ""
            sAdr = g_WebAddress
            sAdr = Replace(g_WebAddress, "?p_from=0&p_to=", "?p_from=" & i & "&p_to=" & i)
            On Error Resume Next
            wRequest = System.Net.WebRequest.Create(sAdr)
            If Err.Number Then
                bErrInOD = True
                m = Err.Description
                sTime = Format(Now, "yyyyMMddHHmmssffff")
                JsonExtensions.StringToFile(g_LogFolderPreuzetiUputi & "\" & sTime & "_ERROR.TXT", vbCrLf & "ERROR DIRECTCAST(WebRequestCreate): " & m, True)
                ' When a request fails, the maximum drops to the key before it and the loop is
                ' left, so later keys wait for the next tick.
                lMaxKeyUPT = i - 1
                Err.Clear()
                GoTo IzlaziKoduko
            Else
                Err.Clear()
            End If
            wResponse = wRequest.GetResponse()
            If Err.Number Then
                bErrInOD = True
                m = Err.Description
                sTime = Format(Now, "yyyyMMddHHmmssffff")
                JsonExtensions.StringToFile(g_LogFolderPreuzetiUputi & "\" & sTime & "_ERROR.TXT", vbCrLf & "ERROR DIRECTCAST(Request.GetResponse): " & m, True)
                lMaxKeyUPT = i - 1
                Err.Clear()
                GoTo IzlaziKoduko
            Else
                Err.Clear()
            End If
            reader = New StreamReader(wResponse.GetResponseStream)
            If Err.Number Then
                bErrInOD = True
                m = Err.Description
                sTime = Format(Now, "yyyyMMddHHmmssffff")
                JsonExtensions.StringToFile(g_LogFolderPreuzetiUputi & "\" & sTime & "_ERROR.TXT", vbCrLf & "ERROR: " & m, True)
                lMaxKeyUPT = i - 1
                Err.Clear()
                GoTo IzlaziKoduko
            End If
            contents = ""
            contents = reader.ReadToEnd()
            wResponse.Close()
            If contents <> "" Then
                sTime = Format(Now, "yyyyMMddHHmmssffff")
                If g_bLog = True Then
                    JsonExtensions.StringToFile(g_LogFolderPreuzetiUputi & "\" & sTime & "_" & i & "_.TXT", contents, False)
                End If
                On Error Resume Next
                m = ""
                json = JObject.Parse(contents)
                If Err.Number Then
                    bErrInOD = True
                    m = Err.Description
                    sTime = Format(Now, "yyyyMMddHHmmssffff")
                    JsonExtensions.StringToFile(g_LogFolderPreuzetiUputi & "\" & sTime & "_ERROR.TXT", vbCrLf & "ERROR PRI PARSIRANJU RESPONSA: " & m, True)
                    Err.Clear()
                End If
                On Error GoTo 0
                If Not bErrInOD Then
                    ' A token whose JsonExtensions.UpisiUput result is 0 does not advance the
                    ' saved key; each token with a nonzero result stores i.
                    tokens = JsonExtensions.FindTokens(json, "LabUputnice")
                    If tokens.Count > 0 Then
                        For Each tken In tokens
                            lLabMedID = 0
                            lLabMedID = JsonExtensions.UpisiUput(tken)
                            If lLabMedID = 0 Then
                                bErrInOD = True                          'NIJE NIKA USPESNO UPISANA U RS
                            Else
                                iUpisano = iUpisano + 1
                                ' The key is saved at once on a short separate connection, so
                                ' items already stored are not fetched again after a restart.
                                sSQL = "UPDATE GeneralSekcijaParametara SET Vrednost='" & i & "' WHERE Parametar='EUputTotalRowsIZISRS'"
                                If OpenConn() Then
                                    conn.Execute(sSQL)
                                    CloseConn()
                                End If
                                g_lTotalRows = CInt(i)
                            End If
                        Next
                    End If
                End If
            End If
        Next
        NoviUputi = iUpisano
IzlaziKoduko:

        ' When nothing was written, g_lTotalRows jumps to the highest key seen, so keys without
        ' referrals are not requested again on the next tick; this value is kept only in memory.
        If iUpisano = 0 Then g_lTotalRows = Val(lMaxKeyUPT)
    End Function
End Module
