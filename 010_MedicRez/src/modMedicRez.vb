' Shared module state and helper routines around one global ADO connection to the laboratory SQL
' Server database, whose settings, log paths and print options are held as public fields. OpenConn
' and CloseConn manage the global conn together with g_bConnOpen. zrGetRs opens recordsets on any
' connection it is given; zrGetFieldValue builds a one-column query on top of it, and
' zrCopyRsStructure clones a recordset's field layout. dbGetKey hands out sequential keys from a
' counter table, retrying after short random sleeps; after repeated failures it reopens the global
' connection through OpenConn and returns it through its ByRef parameter. msSegment and zrWord cut
' text by delimiters, and zrRnd builds zero-padded random numbers with an optional mod 11 check
' digit.
Imports ADODB

Partial Module modMedicRez

    Public g_INIPath As String
    Public g_INI As String
    ''' <summary>
    ''' Shared connection: OpenConn replaces it and sets it to Nothing when opening fails, CloseConn
    ''' closes it and always sets it to Nothing, and dbGetKey may reopen it during retries.
    ''' </summary>
    Public conn As ADODB.Connection
    Public SQLServer As Integer
    Public SQLServerName As String
    ''' <summary>
    ''' DBName, SQLServerName and saPWD are read by OpenConn only when it builds its connection
    ''' string, so they must be set before the first call.
    ''' </summary>
    Public DBName As String
    Public saPWD As String
    Public g_RezultatiPath As String
    Public g_LocalIP As String

    ''' <summary>
    ''' Set True only after a successful OpenConn and False after a failed one.
    ''' </summary>
    Public g_bConnOpen As Boolean
    Public g_rsEUput As ADODB.Recordset
    Public g_rsEUputSadrzaj As ADODB.Recordset
    Public g_rsKorisnik As ADODB.Recordset
    Public g_rsHemParVrednostFormat As ADODB.Recordset
    Public g_bImaOpsegeFormataHemPar As Boolean

    Public g_LogFile As String
    Public g_LogFolder As String
    Public g_LogRbr As Long
    Public g_bLog As Boolean
    Public g_XMLLogFolder As String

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
    Public g_NumberDecimalSeparator As String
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
    Public g_sPoslovniceProtokola As String

    Public g_SELECT As String
    Public g_WHERE As String
    Public g_ORDERBY As String
    Public g_SQL As String

    Public g_lRadi As Long

    Public bInit As Boolean

    ''' <summary>
    ''' Decodes with Encoding.Default, so the resulting text depends on the platform's default
    ''' encoding rather than on a fixed code page.
    ''' </summary>
    Private Function BytesToString(ByVal bytes As Byte()) As String

        Dim uniconode As String

        uniconode = System.Text.Encoding.Default.GetString(bytes)
        BytesToString = uniconode

    End Function

    Function PrevInstance() As Boolean

        ' The list of processes with this name includes the current one, so an upper bound above 0
        ' means at least two processes are running.
        If UBound(Process.GetProcessesByName(Process.GetCurrentProcess().ProcessName)) > 0 Then
            PrevInstance = True
        Else
            PrevInstance = False
        End If

    End Function

    ' sve verzije koriste funkciju instr umesto Like, jer Like moze da uspori performance na velikim zapisima
    ' Instr je mnogo brza od Like
    Public Function msSegment(ByVal From As String, ByVal BeginSeg As String, ByVal EndSeg As String, _
                                Optional ByVal IncludeBeginAndEnd As Boolean = False, _
                               Optional ByVal vbCompare As Long = vbBinaryCompare) As String

        ' Returns the text between the first BeginSeg and the next EndSeg after it. With From
        ' "a[bc]d", "[" and "]": w = 2 + 1 = 3, v = 5, result Mid(From, 3, 2) = "bc"; with
        ' IncludeBeginAndEnd, w = 2 and v = 6, giving "[bc]".
        Dim rez As String

        rez = ""
        ' An empty source string, a BeginSeg that is not found, or an EndSeg missing after it all
        ' leave the result as "".
        If Len(From) Then
            Dim w As Long
            Dim v As Long
            If Len(BeginSeg) Then
                w = InStr(1, From, BeginSeg, vbCompare)
            Else
                ' An empty BeginSeg starts the segment at the first character.
                w = 1
            End If

            If w Then
                w = w + Len(BeginSeg)

                If Len(EndSeg) Then
                    ' The search for EndSeg starts just after BeginSeg, so an EndSeg that occurs
                    ' only before BeginSeg is not matched.
                    v = InStr(w, From, EndSeg, vbCompare)
                Else
                    ' An empty EndSeg takes everything up to the end of From.
                    v = Len(From) + 1
                End If

                If v Then
                    If IncludeBeginAndEnd Then
                        w = w - Len(BeginSeg)
                        v = v + Len(EndSeg)
                    End If
                    rez = Mid$(From, w, v - w)
                End If
            End If
        End If
        msSegment = rez

    End Function

    Public Function OpenConn() As Boolean

        ' Any existing connection is closed and released first, so each call starts from a new
        ' Connection object.
        CloseConn()

        ' Errors are trapped instead of raised; each step reports to WF and clears Err, and the
        ' final connection state decides the result.
        On Error Resume Next
        conn = New ConnectionClass
        If Err.Number <> 0 Then
            WF(g_LogFile, CStr(Now) & " " & CStr(Err.Number) & " - " & Err.Description)
            Err.Clear()
        End If
        conn.CommandTimeout = 60
        conn.ConnectionTimeout = 60
        If Err.Number <> 0 Then
            WF(g_LogFile, CStr(Now) & " " & CStr(Err.Number) & " - " & Err.Description)
            Err.Clear()
        End If
        conn.Open("Provider=Sqloledb;Initial Catalog=" & DBName & ";Server=" & SQLServerName & ";Use Procedure for Prepare=0;UID=sa;PWD=" & saPWD)
        If Err.Number <> 0 Then
            WF(g_LogFile, CStr(Now) & " Greška pri uspostavljanju konekcije na laboratorijsku bazu: " & CStr(Err.Number) & " - " & Err.Description)
        Else
            WF(g_LogFile, CStr(Now) & " Uspostavljena konekcija na laboratorijsku bazu: SQLServer=" & SQLServerName & " DBName=" & DBName)
        End If
        On Error GoTo 0
        ' Success is judged only by the state being open; on failure the function keeps its
        ' default False and the global is released.
        If conn.State = ObjectStateEnum.adStateOpen Then
            OpenConn = True
            g_bConnOpen = True
        Else
            conn = Nothing
            g_bConnOpen = False
        End If

    End Function

    Public Sub CloseConn()

        Dim lConnHandle As Long

        ' Errors while checking the state or closing are passed to WF and cleared, so the
        ' connection is released below in every case.
        On Error Resume Next
        If Not conn Is Nothing Then
            If Err.Number <> 0 Then
                WF(g_LogFile, CStr(Now) & " " & CStr(Err.Number) & " - " & Err.Description)
                Err.Clear()
            End If
            If Not conn.State = ObjectStateEnum.adStateClosed Then
                If Err.Number <> 0 Then
                    WF(g_LogFile, CStr(Now) & " " & CStr(Err.Number) & " - " & Err.Description)
                    Err.Clear()
                End If
                conn.Close()
                If Err.Number <> 0 Then
                    WF(g_LogFile, CStr(Now) & " " & CStr(Err.Number) & " - " & Err.Description)
                    Err.Clear()
                End If
            End If
        End If
        On Error GoTo 0
        conn = Nothing

    End Sub

    'Samo za MSACCESS kad je (1) i MSSQL kad je (2) iliti (-2)
    Public Function zrGetFieldValue(ByVal sField As String, ByVal sTable As String, _
                                     Optional ByVal sUslov As String = "", _
                                     Optional ByRef cConn As ADODB.Connection = Nothing, _
                                     Optional ByVal iSQLServer As Integer = -2, _
                                     Optional ByVal vAkoNema As Object = 0) As Object

        ' Builds "Select sField From sTable [Where sUslov]" and returns the first column of the
        ' first row, or vAkoNema (0 by default) when no row comes back.
        Dim rs As New ADODB.Recordset
        iSQLServer = SQLServer
        rs = zrGetRs(cConn, "Select " & sField & " From " & sTable & _
                       IIf(sUslov <> "", " Where " & sUslov, ""))
        ' RecordCount is usable here because zrGetRs defaults to a client-side cursor.
        If rs.RecordCount > 0 Then
            zrGetFieldValue = rs.Fields(0).Value
        Else
            zrGetFieldValue = vAkoNema
        End If

        rs.Close()

    End Function

    Public Function zrGetRs(ByVal Connection As Object, ByVal sql As String, _
                             Optional ByVal CurLoc As ADODB.CursorLocationEnum = ADODB.CursorLocationEnum.adUseClient, _
                             Optional ByVal Cash As Integer = 10, _
                             Optional ByVal CurType As ADODB.CursorTypeEnum = ADODB.CursorTypeEnum.adOpenKeyset, _
                             Optional ByVal curLockType As ADODB.LockTypeEnum = ADODB.LockTypeEnum.adLockOptimistic, _
                             Optional ByVal bConnected As Boolean = False) As ADODB.Recordset 'Ova konekcija neka po defaultu bude varijabla CN u RS koji mu se prosledjuje


        ' Ova funkcija sprecava runtime greske, prosledjuju se 2 parametra
        Dim i As Long, Broj As Long
        Dim pos As Long, iStart As Long, iEnd As Long
        Dim Temp As Boolean

        ' Opens sql on Connection and, for client-side cursors, detaches the result unless
        ' bConnected is True; a query rejected by the guard below is returned unopened.
        Dim rs As Recordset
        rs = New Recordset

        rs.CursorLocation = CurLoc
        rs.CacheSize = Cash

        '20070320 Proveri gore da li ovo malo ubrzava ili ne sa zadaje konekcija ili se prosledjuje connectionsstring ili validna konekcija ili string
        If (TypeOf Connection Is Object) Then
            UCase(Connection.ConnectionString)
        Else
            UCase(Connection)
        End If

        On Error Resume Next

        While True
            ' The query is skipped when it contains a " -1 " condition: " Where -1 ", " And -1 ",
            ' "Wher-1", or " -1 " somewhere after "From" with no "Where" after "From".
            Temp = Temp Or (InStr(1, sql, " Where -1 ", vbTextCompare) > 0)
            Temp = Temp Or (InStr(1, sql, " And -1 ", vbTextCompare) > 0)
            Temp = Temp Or (InStr(1, sql, "Wher-1", vbTextCompare) > 0)

            ' ---------------------------------------------------
            ' 20070322 Ovo je novododato malo zbog provere brzine
            iStart = InStr(1, sql, "From", vbTextCompare)
            iEnd = InStr(iStart + 1, sql, " -1 ", vbTextCompare)
            pos = InStr(iStart + 1, sql, "Where", vbTextCompare)
            ' Example: "Select * From T Where -1 " already matches the first test; "Select * From
            ' T -1 " has iStart > 0, iEnd > 0 and pos = 0, so it matches here.
            Temp = Temp Or (iStart > 0 And iEnd > 0 And pos = 0)
            ' ---------------------------------------------------

            If Not Temp Then
                Err.Number = 0
                ' Opening is attempted with the caller's cursor type and lock type; a failure is
                ' passed to WF together with the SQL text.
                rs.Open(sql, Connection, CurType, curLockType)
                If Err.Number <> 0 Then
                    ' Primer kolizioni UPDATE replikacije zbog provera starostii
                    WF(g_LogFile, CStr(Now) & " " & Err.Description & vbCrLf & sql)
                End If

                ' 20070113 -2147217900 Obrisano polje, koje ne postoji
                If Err.Number = -2147467259 Then
                    If Broj < 100 Then
                        Broj = Broj + 1
                        ' Primer kolizioni INSERT replikacije zbog unique indeksa
                        WF(g_LogFile, CStr(Now) & " " & Err.Description & vbCrLf & sql)
                    Else
                        Exit While
                    End If
                Else
                    Exit While
                End If
            Else
                GoTo Kraj
            End If
        End While
        On Error GoTo 0

        ' 20070108
        If CurLoc = ADODB.CursorLocationEnum.adUseClient And Not bConnected Then
            rs.ActiveConnection = Nothing
        End If

' The skipped-query path jumps here and returns the unopened Recordset object.
Kraj:
        zrGetRs = rs
        rs = Nothing

    End Function

    Public Function zrWord(ByVal sourceStr As String, _
                    Optional ByVal Ord As Long = 1, _
                    Optional ByVal Separator As String = ";", _
                    Optional ByVal optCompare As CompareMethod = CompareMethod.Binary) As String

        ' Ord is 1-based: zrWord("a;b;c", 2) gives "b", and an Ord past the last part gives "". An
        ' empty source splits into no parts, so any Ord from 1 up gives "".
        Dim S() As String

        S = Split(sourceStr, Separator, , optCompare)
        If UBound(S) < Ord - 1 Then
            zrWord = ""
        Else
            zrWord = S(Ord - 1)
        End If

    End Function

    'Kopira strukturu recordset-a u novi ili u postojeci
    Public Function zrCopyRsStructure(ByVal rsSource As ADODB.Recordset, _
                                        Optional ByVal sFields As String = "", _
                                        Optional ByVal rsDest As ADODB.Recordset = Nothing, _
                                        Optional ByVal sPrefiks As String = _
                                        "") As ADODB.Recordset
        Dim i As Integer
        Dim lSiz As Long
        Dim lTyp As ADODB.DataTypeEnum, lAttr As Long
        Dim sField As String
        Dim RsTemp As ADODB.Recordset

        ' Without rsDest, a new client-side static recordset is built; the fields are appended to
        ' it, so it has to be opened by the caller before rows can be added.
        If (rsDest Is Nothing) Then
            RsTemp = New ADODB.Recordset
            ' Kreira se nov record set bez dodatne provere
            RsTemp.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            RsTemp.CursorType = ADODB.CursorTypeEnum.adOpenStatic
            RsTemp.LockType = ADODB.LockTypeEnum.adLockOptimistic

            On Error Resume Next
            ' Copying Source is best effort; an error here is cleared and ignored.
            RsTemp.Source = rsSource.Source.ToString
            Err.Clear()
            On Error GoTo 0
        Else
            RsTemp = rsDest
        End If

        For i = 0 To rsSource.Fields.Count - 1
            ' The filter below is matched against the prefixed name, so sFields must list names
            ' with sPrefiks already applied; the match ignores case.
            sField = sPrefiks & rsSource.Fields(i).Name
            lTyp = rsSource.Fields(i).Type
            lSiz = rsSource.Fields(i).DefinedSize

            ' sFields is a semicolon-separated list; wrapping both sides in ";" prevents partial
            ' matches, so "Id" does not match "IdPac". An empty list copies every field.
            If sFields = "" Or InStr(";" & UCase(sFields) & ";", ";" & UCase(sField) & ";") > 0 Then

                ' Some source types are replaced before appending: adNumeric becomes adInteger
                ' size 8, adChapter becomes a size-0 adVariant, adVarNumeric becomes adDouble size
                ' 8, and text fields declared shorter than 10 are widened to 255.
                Select Case lTyp
                    Case ADODB.DataTypeEnum.adNumeric
                        lTyp = ADODB.DataTypeEnum.adInteger
                        lSiz = 8
                    Case ADODB.DataTypeEnum.adChapter
                        lTyp = ADODB.DataTypeEnum.adVariant
                        lSiz = 0
                    Case ADODB.DataTypeEnum.adVarNumeric
                        lTyp = ADODB.DataTypeEnum.adDouble
                        lSiz = 8
                    Case ADODB.DataTypeEnum.adVarChar, ADODB.DataTypeEnum.adVarWChar
                        If lSiz < 10 Then
                            lSiz = 255 'LongText
                        End If
                End Select

                ' Attributes are tested bit by bit with integer division: "\ 4 Mod 2" reads the
                ' value-4 bit and "\ 8192 Mod 2" the value-8192 bit. With the 4 bit set, the
                ' source attributes are kept plus the nullable flags; with only the 8192 bit set,
                ' just adFldUpdatable is used; otherwise the source attributes plus updatable and
                ' nullable flags are used.
                If rsSource.Fields(i).Attributes \ 4 Mod 2 = 1 Then
                    ' A failing Append, such as a name that already exists in rsDest, is skipped
                    ' without raising.
                    On Error Resume Next
                    RsTemp.Fields.Append(sField, lTyp, lSiz, rsSource.Fields(i).Attributes Or ADODB.FieldAttributeEnum.adFldMayBeNull Or ADODB.FieldAttributeEnum.adFldIsNullable, Reflection.Missing.Value)
                    On Error GoTo 0
                ElseIf rsSource.Fields(i).Attributes \ 8192 Mod 2 = 1 Then
                    On Error Resume Next
                    RsTemp.Fields.Append(sField, lTyp, lSiz, ADODB.FieldAttributeEnum.adFldUpdatable, Reflection.Missing.Value)
                    On Error GoTo 0
                Else
                    On Error Resume Next
                    RsTemp.Fields.Append(sField, lTyp, lSiz, rsSource.Fields(i).Attributes Or ADODB.FieldAttributeEnum.adFldUpdatable Or ADODB.FieldAttributeEnum.adFldMayBeNull Or ADODB.FieldAttributeEnum.adFldIsNullable, Reflection.Missing.Value)
                    On Error GoTo 0
                End If
            End If
        Next i
        zrCopyRsStructure = RsTemp

        ' The Nothing assignment only releases the local reference; the caller still receives the
        ' recordset through the function result.
        If (rsDest Is Nothing) Then
            RsTemp = Nothing
        End If

    End Function

    'Rezultat je string sa brojem [rMin, rMax] od tacno length brojeva
    ' Ako postoji opcioni parametar i ako je jednak 1, dodaje plus jedan poslednji modul 11,
    ' komplementaran do 11 ako je ostatak 11, stavlja 0
    Public Function zrRnd(ByVal rMin As Long, ByVal rMax As Long, Optional ByVal Moduo As Integer = 0) As String
        'u zavisnosti od brojeva cifra koje su date param.
        Dim q As Integer, w As Integer, tmp1 As String, tmp2 As String
        Dim rCiferPoc As Integer 'Broj cifara
        Dim rCiferMax As Integer
        Dim iM11 As Long

        ' The result is padded to as many digits as rMax has. For rMin = 1 and rMax = 999, a draw
        ' of 42 becomes "042".
        rCiferMax = Len(CStr(rMax)) 'Broj cifara

        Randomize()

        ' Int of Rnd scaled by (rMax - rMin + 1) gives a whole number from rMin through rMax.
        tmp1 = CStr(CLng(Int((rMax - rMin + 1) * Rnd() + rMin))) 'Random

        'Popunjava nulama broj random broja dok ne postigne broj izracunatih cifara
        tmp2 = ""
        For q = 1 To rCiferMax - Len(tmp1)
            tmp2 = tmp2 & "0"
        Next

        zrRnd = tmp2 & tmp1

        If Moduo = 1 Then
            ' Check digit: the digits are weighted from rCiferMax + 1 down to 2. For "042": 0*4 +
            ' 4*3 + 2*2 = 16, 16 Mod 11 = 5, and 11 - 5 = 6 gives "0426".
            For q = 1 To rCiferMax
                iM11 = iM11 + Val(Mid(zrRnd, q, 1)) * (rCiferMax - q + 2)
            Next
            iM11 = iM11 Mod 11
            If iM11 = 0 Then
                zrRnd = zrRnd & "0"
            Else
                ' When the remainder is 1, 11 - 1 = 10 and Right keeps only "0".
                zrRnd = zrRnd & Right(11 - iM11, 1)
            End If
        End If

    End Function

    Public Function dbGetKey(ByVal Table As String, _
                              ByVal Path As String, _
                              ByRef cConn As ADODB.Connection, _
                              ByVal iSQLServer As Integer) As Long

        Dim rs As ADODB.Recordset, rs1 As ADODB.Recordset, rs2 As ADODB.Recordset
        Dim Count As Long, iErr As Long

        ' An empty table name returns -1 without touching the database.
        If Table = "" Then
            dbGetKey = -1
            Exit Function
        End If

        If Path = "" Then
            ' The counter table defaults to NexTKeys; it needs a Tabela column for the name and a
            ' Vrednost column for the last key given out.
            Path = "NexTKeys"
        End If

again:
        ' iErr = 1 on entry is reached only after more than 100 failed attempts. In that case the
        ' global connection is reopened until it succeeds, and the new connection replaces the
        ' caller's cConn through ByRef.
        If iErr = 1 Then
            While Not OpenConn()
                ' zrRnd(1, 5) returns a string of one digit, converted here to a pause of 1 to 5
                ' milliseconds.
                Call System.Threading.Thread.Sleep(zrRnd(1, 5))
            End While
            cConn = conn
            iErr = 0
        End If

        rs = New Recordset
        With rs
            .CursorLocation = ADODB.CursorLocationEnum.adUseServer
            .CursorType = ADODB.CursorTypeEnum.adOpenDynamic
            .LockType = ADODB.LockTypeEnum.adLockPessimistic
            ' A pessimistic lock is used only when iSQLServer is 0; any other value switches both
            ' recordsets to optimistic locking.
            If iSQLServer <> 0 Then
                .LockType = ADODB.LockTypeEnum.adLockOptimistic
            End If
            .CacheSize = 1
            .ActiveConnection = cConn
        End With
        rs1 = New Recordset
        With rs1
            .CursorLocation = ADODB.CursorLocationEnum.adUseServer
            .CursorType = ADODB.CursorTypeEnum.adOpenDynamic
            .LockType = ADODB.LockTypeEnum.adLockPessimistic
            If iSQLServer <> 0 Then
                .LockType = ADODB.LockTypeEnum.adLockOptimistic
            End If
            .CacheSize = 1
            .ActiveConnection = cConn
        End With
        On Error Resume Next

        iErr = 0
        ' Each failed step passes its text to WF, cancels, closes, sleeps 1 to 5 ms and retries.
        ' The 101st failure goes back to reopening the connection.
        While True

            rs.Open("SELECT Tabela,Vrednost FROM " & Path & " WHERE Tabela='" & Replace(Table, "'", "''") & "'")
            If Err.Number Then
                WF(g_LogFile, Err.Description)
                WF(g_LogFile, rs.Source)
                System.Threading.Thread.Sleep(zrRnd(1, 5))
                rs.Close()
                Err.Clear()
                iErr = iErr + 1
                If iErr <= 100 Then
                    Continue While
                Else
                    iErr = 1
                    GoTo again
                End If
            End If

            ' A table with no counter row gets one starting at 0, so the first key returned for a
            ' new table is 1.
            If rs.BOF Or rs.EOF Then
                rs.AddNew()
                rs.Fields("Tabela").Value = CStr(Table)
                rs.Fields("Vrednost").Value = 0
                rs.Update()
            End If

            If Err.Number Then
                WF(g_LogFile, Err.Description)
                WF(g_LogFile, "UPDATE")
                rs.CancelUpdate()
                rs.Close()
                System.Threading.Thread.Sleep(zrRnd(1, 5))
                Err.Clear()
                iErr = iErr + 1
                If iErr <= 100 Then
                    Continue While
                Else
                    iErr = 1
                    GoTo again
                End If
            End If

            ' Assigning Vrednost to itself puts the row into edit mode before the value is read,
            ' so the Update below fails on a conflicting change instead of silently overwriting
            ' it.
            rs.Fields("Vrednost").Value = rs.Fields("Vrednost").Value
            If Err.Number Then
                WF(g_LogFile, Err.Description)
                WF(g_LogFile, "Vrednost=Vrednost")
                rs.CancelUpdate()
                rs.Close()
                System.Threading.Thread.Sleep(zrRnd(1, 5))
                Err.Clear()
                iErr = iErr + 1
                If iErr <= 100 Then
                    Continue While
                Else
                    iErr = 1
                    GoTo again
                End If
            End If

            ' The current value is read through a second recordset on the same row; the result is
            ' that value plus 1, written back through the first recordset.
            rs1.Open("SELECT Tabela,Vrednost FROM " & Path & " WHERE Tabela='" & Replace(Table, "'", "''") & "'")
            If rs1.BOF Or rs1.EOF Then
                rs1.AddNew()
                rs1.Fields("Tabela").Value = CStr(Table)
                rs1.Fields("Vrednost").Value = 0
                rs1.Update()
            End If

            dbGetKey = rs1.Fields("Vrednost").Value

            rs1.Close()

            dbGetKey = dbGetKey + 1

            rs.Fields("Vrednost").Value = dbGetKey
            rs.Update()
            ' A failed Update goes through the same retry path, so a key is returned only after it
            ' has been stored.
            If Err.Number Then
                WF(g_LogFile, Err.Description)
                WF(g_LogFile, "UPDATE 2")
                rs.CancelUpdate()
                rs.Close()
                System.Threading.Thread.Sleep(zrRnd(1, 5))
                Err.Clear()
                iErr = iErr + 1
                If iErr <= 100 Then
                    Continue While
                Else
                    iErr = 1
                    GoTo again
                End If
            Else
                Exit While
            End If

        End While

        iErr = 0

        rs.Close()
        On Error GoTo 0
        rs = Nothing
        rs1 = Nothing

    End Function

    Function CheckJMBG(ByVal strBroj As String, Optional ByVal iSQLServer As Integer = 0) As Boolean

        Dim bRez As Boolean

        bRez = False
        ' True only when CheckMod11JMBG accepts the number and JMBG2Date returns a string exactly
        ' 10 characters long; otherwise the result stays False.
        If CheckMod11JMBG(strBroj) Then
            If Len(JMBG2Date(strBroj, iSQLServer)) = 10 Then
                bRez = True
            End If
        End If
        CheckJMBG = bRez

    End Function

End Module
