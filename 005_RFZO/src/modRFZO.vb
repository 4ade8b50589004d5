Imports System.Threading
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.IO

''' <summary>
''' The public fields below are shared process-wide and keep their values between timer ticks.
''' Pocetak fills the configuration fields, OpenOsiConn fills the connection and throttling fields,
''' and ObradamvTimeraHTTP reads them all on each tick.
''' </summary>
Module modRFZO
    ''' <summary>
    ''' Shared ADO connection. OpenOsiConn recreates it and sets it to Nothing whenever opening
    ''' fails or no database is configured.
    ''' </summary>
    Public g_Conn As ADODB.Connection
    ''' <summary>
    ''' Set only when the INI file has a /SQLServer= key. It chooses the SQLOLEDB connection string
    ''' and quoted 'yyyy-MM-dd' date literals; otherwise Jet is used, with #MM/dd/yyyy# literals.
    ''' </summary>
    Public bSQLServer As Boolean
    ''' <summary>
    ''' Minimum gap in milliseconds between two web calls, read from GeneralSekcijaParametara. A
    ''' value of 0 turns off the wait in the timer handler.
    ''' </summary>
    Public dTimeOut As Double
    ''' <summary>
    ''' Read from the database in milliseconds and clamped to 200..1000 by OpenOsiConn, which also
    ''' logs it.
    ''' </summary>
    Public dSleepInterval As Double
    ''' <summary>
    ''' Full path of the current log file. Each WF call rewrites this file, and it moves to the next
    ''' numbered file every 100 ticks.
    ''' </summary>
    Public g_LogFile As String
    ''' <summary>
    ''' Sequence number in the log file name. It is kept within 1..9998 and formatted as four
    ''' digits.
    ''' </summary>
    Public g_LogRbr As Long
    Public g_UserID As String
    Public g_Password As String
    Public g_ApiKey As String
    ''' <summary>
    ''' COM ProgID handed to CreateObject for every web call. Pocetak supplies a default when the
    ''' INI key is absent.
    ''' </summary>
    Public g_HTTPObject As String
    ''' <summary>
    ''' Scheme, host and port that GETRFZOInfo prefixes to every service path.
    ''' </summary>
    Public g_RFZOServer As String
    Public mySQLServer As String
    Public myDB As String
    ''' <summary>
    ''' Database password. It is masked with asterisks wherever a connection string is logged.
    ''' </summary>
    Public mysaPWD As String
    ''' <summary>
    ''' True only after a successful open. Any failed database command in the timer handler clears
    ''' it, which makes the rest of that tick skip database work until the next reconnect.
    ''' </summary>
    Public bOSIConnOpen As Boolean
    ''' <summary>
    ''' Reentrancy flag. While one tick is still processing, overlapping ticks return early.
    ''' </summary>
    Public bInTimer As Boolean
    ''' <summary>
    ''' Decimal separator of the current culture, captured at startup. ZTZ uses it to decide whether
    ''' to swap separators.
    ''' </summary>
    Public g_NumberDecimalSeparator As String
    Public g_DateFormat As String
    Public g_TimeFormat As String
    Public g_TimerCheckInterval As Long
    Public g_lRadi As Long
    Public g_TimerCheckCount As Long
    ''' <summary>
    ''' In-memory lookup of code pairs built by Pocetak. The timer handler filters it by IDOsnova to
    ''' map a service code to a local Osnov value.
    ''' </summary>
    Public g_rsIDOsnovaOsnov As ADODB.Recordset
    ''' <summary>
    ''' Validates a 13-digit JMBG by its mod-11 check digit. Digits 1–6 and digits 7–12 are each
    ''' weighted 7 down to 2, and the 13th digit must equal 11 minus (sum mod 11). A result of 11
    ''' means the check digit must be 0, and a result of 10 is always rejected. Example: for
    ''' 1234567890125 the weighted sum is 77+149=226, 226 mod 11 is 6, and 11−6 is 5, which matches
    ''' the last digit.
    ''' </summary>
    Public Function CheckMod11JMBG(strBroj As String) As Boolean
        ' IsNumeric alone would accept signs, spaces or a decimal point. The Like pattern of 13
        ' '#' characters requires exactly thirteen plain digits.
        If Len(strBroj) = 13 And IsNumeric(strBroj) And InStr(1, strBroj, ".") = 0 And strBroj Like "#############" Then
            Dim lOstatak As Integer, lIdx As Integer
            lOstatak = 0
            ' 8−lIdx gives weights 7,6,5,4,3,2 for positions 1..6. At most the sum reaches
            ' 9×27×2=486, so Integer cannot overflow.
            For lIdx = 1 To 6
                lOstatak = lOstatak + CDbl(Mid(strBroj, lIdx, 1)) * (8 - lIdx)
            Next lIdx
            ' 14−lIdx gives the same weights 7..2 for positions 7..12, so the weight pattern
            ' repeats across the two halves.
            For lIdx = 7 To 12
                lOstatak = lOstatak + CDbl(Mid(strBroj, lIdx, 1)) * (14 - lIdx)
            Next lIdx
            lOstatak = 11 - (lOstatak Mod 11)
            ' A remainder of 0 yields 11, which a single digit cannot represent, so 0 is the
            ' required check digit in that case.
            If lOstatak = 11 Then
                If CInt(Mid(strBroj, 13, 1)) = 0 Then
                    CheckMod11JMBG = True
                Else
                    CheckMod11JMBG = False
                End If
            ElseIf lOstatak <> CInt(Mid(strBroj, 13, 1)) Or lOstatak = 10 Then
                CheckMod11JMBG = False
            Else
                CheckMod11JMBG = True
            End If
        Else
            CheckMod11JMBG = False
        End If
    End Function
    ''' <summary>
    ''' Turns the first seven JMBG digits into a "dd.mm.yyyy" birth-date string. It returns an empty
    ''' string when the input is too short or not numeric, or when DateIsValid rejects the result.
    ''' SQLServer is passed through so the narrower database date range can also be enforced.
    ''' </summary>
    Public Function JMBGDate2String(JMBG As String, Optional SQLServer As Integer = 0) As String
        Dim ds As String
        ds = ""
        If Len(JMBG) > 6 And IsNumeric(JMBG) And InStr(1, JMBG, ".") = 0 Then
            Dim sPol As String
            ' Digits 5–7 hold the last three digits of the year. A leading 0 is read as the 2000s
            ' and anything else as the 1000s-based century, so "005" becomes 2005 and "987"
            ' becomes 1987.
            sPol = Mid(JMBG, 5, 1)
            If sPol = "0" Then
                sPol = "2"
            Else
                sPol = "1"
            End If
            ' Day comes from digits 1–2 and month from digits 3–4, followed by the four-digit
            ' year. This is the fixed layout that DateIsValid parses by position.
            ds = Left(JMBG, 2) & "." & Mid(JMBG, 3, 2) & "." & sPol & Mid(JMBG, 5, 3)
            If DateIsValid(ds, SQLServer) Then
                JMBGDate2String = ds
            Else
                JMBGDate2String = ""
            End If
        Else
            JMBGDate2String = ""
        End If
    End Function
    ''' <summary>
    ''' A JMBG passes only when both the mod-11 check and the embedded birth date are valid. Callers
    ''' may pass a Boolean for SQLServer; it converts to −1 for True, and DateIsValid accepts −1 for
    ''' that reason.
    ''' </summary>
    Public Function CheckJMBG(strBroj As String, Optional SQLServer As Integer = 0) As Boolean
        CheckJMBG = False
        If CheckMod11JMBG(strBroj) Then
            ' Len returns 0 for the empty string produced on an invalid date, and VB treats 0 as
            ' False in this test.
            If Len(JMBGDate2String(strBroj, SQLServer)) Then
                CheckJMBG = True
            End If
        End If
    End Function
    ''' <summary>
    ''' Checks a "dd.mm.yyyy" string by fixed positions: day at 1–2, month at 4–5, year at 7–10.
    ''' When SQLServer is 1 or −1, it also requires the date to lie within the fixed bounds checked
    ''' below. The parameter is ByVal, so the Trim does not change the caller's string.
    ''' </summary>
    Public Function DateIsValid(SrpskiDatum As String, Optional SQLServer As Integer = 0) As Boolean
        Dim bDeluj As Boolean
        DateIsValid = False
        SrpskiDatum = Trim(SrpskiDatum)
        ' Strings of 7 characters or fewer return False without parsing.
        If Len(SrpskiDatum) > 7 Then
            Dim lDan As Integer, lMesec As Integer, lGODINA As Integer
            lDan = CInt(Mid(SrpskiDatum, 1, 2))
            lMesec = CInt(Mid(SrpskiDatum, 4, 2))
            lGODINA = CInt(Mid(SrpskiDatum, 7, 4))
            ' A day of 0, or a month outside 1..12, leaves bDeluj False because no Case matches.
            ' The result is then False.
            If lDan > 0 Then
                Select Case lMesec
                    Case 1
                        If lDan <= 31 Then
                            bDeluj = True
                        Else
                            Exit Select
                        End If
                    Case 2
                        ' February allows 29 days when the year is divisible by 4 and 28 days
                        ' otherwise.
                        If lGODINA Mod 4 <> 0 Then
                            If lDan <= 28 Then
                                bDeluj = True
                            Else
                                Exit Select
                            End If
                        Else
                            If lDan <= 29 Then
                                bDeluj = True
                            Else
                                Exit Select
                            End If
                        End If
                    Case 3
                        If lDan <= 31 Then
                            bDeluj = True
                        Else
                            Exit Select
                        End If
                    Case 4
                        If lDan <= 30 Then
                            bDeluj = True
                        Else
                            Exit Select
                        End If
                    Case 5
                        If lDan <= 31 Then
                            bDeluj = True
                        Else
                            Exit Select
                        End If
                    Case 6
                        If lDan <= 30 Then
                            bDeluj = True
                        Else
                            Exit Select
                        End If
                    Case 7, 8
                        If lDan <= 31 Then
                            bDeluj = True
                        Else
                            Exit Select
                        End If
                    Case 9
                        If lDan <= 30 Then
                            bDeluj = True
                        Else
                            Exit Select
                        End If
                    Case 10
                        If lDan <= 31 Then
                            bDeluj = True
                        Else
                            Exit Select
                        End If
                    Case 11
                        If lDan <= 30 Then
                            bDeluj = True
                        Else
                            Exit Select
                        End If
                    Case 12
                        If lDan <= 31 Then
                            bDeluj = True
                        Else
                            Exit Select
                        End If
                End Select
            End If
            ' Only the database mode adds the range test. Both 1 and −1 count as on, so an Integer
            ' flag and a Boolean True work the same way.
            If bDeluj And (SQLServer = 1 Or SQLServer = -1) Then
                ' The bounds match the range of SQL Server's smalldatetime type. The literals are
                ' parsed with the current culture's date rules.
                If SrpskiDatum >= CDate("01.01.1900") And SrpskiDatum <= CDate("06.06.2079") Then
                    DateIsValid = True
                End If
            Else
                DateIsValid = bDeluj
            End If
        End If
    End Function
    ''' <summary>
    ''' Returns one character of sMZ chosen by JMBG digits 10–12. Values below 500 give the first
    ''' character and 500..999 give the second. For example, "123" gives "M" with the default "MŽ".
    ''' Anything other than 13 numeric characters gives "".
    ''' </summary>
    Public Function JMBG2Pol(JMBG As String, Optional sMZ As String = "MŽ") As String
        JMBG2Pol = ""
        If Len(JMBG) = 13 And IsNumeric(JMBG) And InStr(1, JMBG, ".") = 0 Then
            Dim sKomadic As String
            ' Any substitute pair must be exactly two characters, because the first and last
            ' characters are used as the two answers.
            If Len(sMZ) <> 2 Then sMZ = "MŽ"
            sKomadic = Mid(JMBG, 10, 3)
            If IsNumeric(sKomadic) Then
                If CInt(sKomadic) < 500 Then
                    JMBG2Pol = Left(sMZ, 1)
                Else
                    JMBG2Pol = Right(sMZ, 1)
                End If
            End If
        End If
    End Function
    ''' <summary>
    ''' Strips quote characters from a service value, and can optionally blank it when it equals a
    ''' marker word. Callers pass "null" so that JSON nulls become empty strings, which the later
    ''' "If x = """ guards treat as not yet filled.
    ''' </summary>
    Public Function OcistiString(sText As String, Optional sAnulirajAkoJe As String = "") As String
        Dim sNew As String
        ' The escaped \" pair is removed before the lone quotes, so no stray backslash is left
        ' behind. Removing apostrophes keeps a value from closing the single-quoted SQL literals
        ' it is later concatenated into.
        sNew = Replace(Replace(Replace(sText, "\""", ""), "'", ""), """", "")
        If sAnulirajAkoJe <> "" Then
            ' The comparison ignores case and surrounding spaces, so " NULL " is blanked too. The
            ' returned text itself is not trimmed.
            If UCase(Trim(sNew)) = UCase(sAnulirajAkoJe) Then
                sNew = ""
            End If
        End If
        OcistiString = sNew
    End Function
    ''' <summary>
    ''' Appends a log entry by reading the whole file, joining the new text after a CRLF, and
    ''' rewriting the file. Every call therefore costs time in proportion to the current log size,
    ''' which the 100-tick rotation in the timer handler keeps bounded.
    ''' </summary>
    Public Sub WF(sFilePath As String, sText As String)
        Dim sStreamReader As StreamReader
        Dim sOriginal As String
        If File.Exists(sFilePath) Then
            sStreamReader = New StreamReader(sFilePath)
            ' If the read fails, the sub returns without writing, so that entry is dropped rather
            ' than replacing the file with only the new text.
            On Error Resume Next
            sOriginal = sStreamReader.ReadToEnd()
            If Err.Number <> 0 Then
                sStreamReader.Close()
                Exit Sub
            End If
            On Error GoTo 0
            sStreamReader.Close()
            sStreamReader = Nothing
        Else
            sOriginal = ""
        End If
        ' Every entry starts on a new line. A file that did not exist before begins with an empty
        ' line.
        sText = sOriginal & vbCrLf & sText
        Dim sStreamWriter As StreamWriter
        ' A StreamWriter built from a path alone truncates the file. The combined old-plus-new
        ' text is what makes this an append.
        sStreamWriter = New StreamWriter(sFilePath)
        On Error Resume Next
        sStreamWriter.Write(sText)
        On Error GoTo 0
        sStreamWriter.Close()
        sStreamWriter = Nothing
    End Sub
    ''' <summary>
    ''' Swaps '.' and ',' when the culture uses a comma decimal separator, so a number formatted by
    ''' CStr becomes a dot-decimal SQL literal. Example: "0,347" becomes "0.347", and "1.234,5"
    ''' becomes "1,234.5".
    ''' </summary>
    Public Function ZTZ(sBroj As String) As String
        If g_NumberDecimalSeparator = "," Then
            ' Chr(1) holds the dots temporarily, so the second Replace does not turn them back
            ' into commas.
            sBroj = Replace(sBroj, ".", Chr(1))
            sBroj = Replace(sBroj, ",", ".")
            sBroj = Replace(sBroj, Chr(1), ",")
        End If
        ZTZ = sBroj
    End Function
    ''' <summary>
    ''' Drops any existing connection, opens a new one from the INI settings, and then loads the two
    ''' timing parameters. bOSIConnOpen is True on exit only when the open succeeded, and the timer
    ''' handler checks it before each database step.
    ''' </summary>
    Public Sub OpenOsiConn()
        bOSIConnOpen = False
        On Error Resume Next
        If Not g_Conn Is Nothing Then
            ' ADO State is 0 when closed, so any nonzero state counts as open and is closed first.
            If g_Conn.State Then g_Conn.Close()
        End If
        g_Conn = Nothing
        Err.Clear()
        g_Conn = New ADODB.Connection
        ' The connect attempt may wait 120 seconds. A CommandTimeout of 0 means ADO never times
        ' out a command, so a slow DELETE or UPDATE blocks the tick until it finishes.
        g_Conn.ConnectionTimeout = 120
        g_Conn.CommandTimeout = 0
        ' The counter is raised to 12 while opening and set back to 3 at the end of this sub.
        g_TimerCheckCount = 12
        If Err.Number Then
            WF(g_LogFile, vbCrLf & "Greška pri instanciranju ADODB konekcije: " & Err.Description)
        Else
            WF(g_LogFile, vbCrLf & "Instanciro ADODB konekciju...")
        End If
        WF(g_LogFile, vbCrLf & "Otvaranje konekcije na OSI bazu... " & Format(Now, "dd.MM.yyyy HH:mm:ss"))
        On Error GoTo 0
        Dim rsControlSekcija As ADODB.Recordset, sConn As String
        ' With no /DB key configured, nothing is opened and bOSIConnOpen stays False, so every
        ' tick skips database work.
        If myDB <> "" Then
            If bSQLServer Then
                ' SQL Server is reached through SQLOLEDB with the sa login. Jet is used for a file
                ' database, with a password part only when one is configured.
                sConn = "Provider=Sqloledb;Initial Catalog=" & myDB & ";Server=" & mySQLServer & ";Use Procedure for Prepare=0;UID=sa;PWD=" & mysaPWD
            Else
                If mysaPWD <> "" Then
                    sConn = "Provider=Microsoft.JET.OLEDB.4.0;Data Source=" & myDB & ";Jet OLEDB:Database Password=" & mysaPWD
                Else
                    sConn = "Provider=Microsoft.JET.OLEDB.4.0;Data Source=" & myDB
                End If
            End If
            On Error Resume Next
            Err.Clear()
            Call g_Conn.Open(sConn)
            Dim lErrNumber As Long, sErrDescription As String
            ' The error is copied before On Error GoTo 0, which would otherwise reset Err.
            lErrNumber = Err.Number
            sErrDescription = Err.Description
            On Error GoTo 0
            If lErrNumber Then
                WF(g_LogFile, "Ne može se uspostaviti konekcija na bazu: " & myDB)
                ' The password is replaced with asterisks before the connection string is written
                ' to the log.
                WF(g_LogFile, "Konekcioni string je: " & Replace(sConn, mysaPWD, "*****"))
                WF(g_LogFile, "Opis greške:  " & sErrDescription)
                g_Conn = Nothing
            Else
                WF(g_LogFile, "Uspešno uspostavljena konekcija na bazu: " & myDB)
                bOSIConnOpen = True
            End If
        Else
            g_Conn = Nothing
        End If
        ' Both parameters are read only after a successful open. Rows whose Vrednost is empty or
        ' NULL are excluded in SQL, and a missing row yields 0.
        If bOSIConnOpen Then
            rsControlSekcija = New ADODB.Recordset
            rsControlSekcija.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            rsControlSekcija.Open("SELECT Vrednost FROM GeneralSekcijaParametara WHERE Parametar='MinTimeOutIzmedjuDvaPoziva' AND Vrednost<>'' AND Vrednost IS NOT NULL", g_Conn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockReadOnly)
            If Not (rsControlSekcija.BOF Or rsControlSekcija.EOF) Then
                ' Val reads a leading number and returns 0 for text that does not start with one,
                ' so a malformed value turns the throttle off.
                dTimeOut = Val(rsControlSekcija.Fields("Vrednost").Value)
            Else
                dTimeOut = 0
            End If
            rsControlSekcija.Close()
            rsControlSekcija = New ADODB.Recordset
            rsControlSekcija.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            rsControlSekcija.Open("SELECT Vrednost FROM GeneralSekcijaParametara WHERE Parametar='SleepInterval' AND Vrednost<>'' AND Vrednost IS NOT NULL", g_Conn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockReadOnly)
            If Not (rsControlSekcija.BOF Or rsControlSekcija.EOF) Then
                dSleepInterval = Val(rsControlSekcija.Fields("Vrednost").Value)
            Else
                dSleepInterval = 0
            End If
            rsControlSekcija.Close()
            ' Clamping keeps the value within 200..1000 ms. For example, 0 from a missing row
            ' becomes 200, and 5000 becomes 1000.
            If dSleepInterval < 200 Then
                dSleepInterval = 200
            ElseIf dSleepInterval > 1000 Then
                dSleepInterval = 1000
            End If
            WF(g_LogFile, "UserName: " & g_UserID)
            WF(g_LogFile, "Password: *****")
            WF(g_LogFile, "Time out između dva poziva: " & dTimeOut & " milisekundi ")
            WF(g_LogFile, "Interval provere postojanja novih zahteva: " & dSleepInterval & " milisekundi ")
            WF(g_LogFile, "Startovan timer sa intervalom (SleepInterval) = " & dSleepInterval & " " & Format(Now, "dd.MM.yyyy HH:mm:ss") & vbCrLf)
        End If
        rsControlSekcija = Nothing
        g_TimerCheckCount = 3
    End Sub
    ''' <summary>
    ''' Handles one timer tick. It rotates the log, reconnects periodically, purges old requests,
    ''' and then answers at most one pending Zahtev row by calling the web service and writing the
    ''' results to both Zahtev and a linked WebZahtev row. A BZK lookup whose card has expired or
    ''' been cancelled is retried once as an LBO-only lookup in a new row.
    ''' </summary>
    Public Sub ObradamvTimeraHTTP(pSender As Object, pArgs As Timers.ElapsedEventArgs, ByRef mvTimer As Timers.Timer)
        ' Static locals keep their values between ticks and start at 0. ix_LBO counts ticks for
        ' log rotation, ix_BZK paces the purge, and ix_MINUTE paces reconnects.
        Static ix_LBO As Long, ix_BZK As Long, ix_MINUTE As Long
        ix_LBO = ix_LBO + 1
        If ix_LBO >= 9999 Then
            ix_LBO = 0
        End If
        ' Every 100th tick moves logging to the next numbered file. For example, tick 100 with
        ' g_LogRbr 7 switches to RFZO0008.LOG.
        If (ix_LBO Mod 100) = 0 Then
            g_LogRbr = g_LogRbr + 1
            If g_LogRbr >= 9999 Then
                g_LogRbr = 1
            End If
            g_LogFile = AppDomain.CurrentDomain.BaseDirectory & "\RFZOLog\" & "RFZO" & Format(g_LogRbr, "0000") & ".LOG"
            On Error Resume Next
            ' Deleting any older file with the reused name makes the new log start empty. A
            ' missing file is ignored.
            Kill(g_LogFile)
            On Error GoTo 0
        End If
        ' Rotation above runs even when an earlier tick is still busy. Everything below runs only
        ' when no other tick is processing.
        If bInTimer Then Exit Sub
        bInTimer = True
        On Error Resume Next
        ' ix_MINUTE is 0 only on the first tick, so the connection opens then. It reopens after
        ' about 99 more ticks, once the counter has climbed back to 100.
        If (ix_MINUTE >= 100) Or (ix_MINUTE = 0) Then
            OpenOsiConn()
            ix_MINUTE = 1
        End If
        Dim rsZahtev As ADODB.Recordset
        Dim sSQL As String = ""
        On Error Resume Next
        Dim lErrNumber As Long = 0
        ix_MINUTE = ix_MINUTE + 1
        Dim lStatus As Long, lRecordCount As Long
        If bOSIConnOpen Then
            g_lRadi = 0
            Dim vremeZahteva As String
            ' The cutoff is 32 days before now. SQL Server gets a quoted ISO literal, and Jet gets
            ' a #...# literal.
            If bSQLServer Then
                vremeZahteva = "'" & Format(DateAdd(DateInterval.Day, -32, Now), "yyyy-MM-dd HH:mm:ss") & "'"
            Else
                ' Format is given dots and they are replaced afterwards because "/" in a format
                ' string stands for the culture's date separator. This way Jet always receives
                ' literal slashes in month/day/year order.
                vremeZahteva = "#" & Replace(Format(DateAdd(DateInterval.Day, -32, Now), "MM.dd.yyyy HH:mm:ss"), ".", "/") & "#"
            End If
            Dim sSQLWeb As String
            ' ix_BZK is kept within 0..99 by the reset below, so this condition holds on every
            ' tick and the purge runs every time.
            If ix_BZK Mod 100 = ix_BZK Then
                sSQL = "DELETE FROM Zahtev WHERE VremeZahteva<" & vremeZahteva
                g_Conn.Execute(sSQL, lRecordCount)
                If Err.Number Then
                    WF(g_LogFile, Err.Description & vbCrLf & sSQL)
                    ' A failed purge marks the connection as down, which skips the WebZahtev purge
                    ' and all further work in this tick.
                    bOSIConnOpen = False
                    Err.Clear()
                End If
                sSQL = ""
                sSQLWeb = "DELETE FROM WebZahtev WHERE VremeZahteva<" & vremeZahteva
                If bOSIConnOpen Then
                    g_Conn.Execute(sSQLWeb, lRecordCount)
                    If Err.Number Then
                        WF(g_LogFile, Err.Description & vbCrLf & sSQLWeb)
                        bOSIConnOpen = False
                        Err.Clear()
                    End If
                End If
                sSQLWeb = ""
            End If
            ix_BZK = ix_BZK + 1
            If ix_BZK >= 100 Then
                ix_BZK = 0
            End If
            ' A client-side cursor lets the recordset be detached from the connection below and
            ' still be read.
            rsZahtev = New ADODB.Recordset
            rsZahtev.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            Err.Clear()
            ' Only the single oldest pending row with a non-empty sGUID is taken, so each tick
            ' answers at most one request.
            rsZahtev.Open("SELECT TOP 1 Zahtev.* FROM Zahtev WHERE sGUID<>'' AND StatusZahteva=0 ORDER BY VremeZahteva ASC", g_Conn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockReadOnly)
            If Err.Number Then
                WF(g_LogFile, Err.Description & vbCrLf)
                bOSIConnOpen = False
                Err.Clear()
            End If
            rsZahtev.ActiveConnection = Nothing
            Dim sBZK As String, sLBO As String, sGUID As String, sGUIDZahteva As String, TipZahteva As String, lStatusWeb As Long
            Dim sTerminacija As String, lTime As Double, ixTime As Double, TimerCurent As Double, ilTimeMS As Double, TimerKraj As Double
            Dim sOdziv As String, sWhere As String
            Dim bZahteviDobijenProstorNaBackupu As Boolean, bch As Boolean
            Dim xml As String, sJMBG As String, sDatumRodjenja As String, sErrDescription As String
            Dim objXmlHttp As Object, lWSDL As Long
            Dim sSrodstvo As String, sBZKNosioca As String, sImeNosioca As String, sPrezimeNosioca As String
            Dim sJMBGNosioca As String, sLBONosioca As String, sOpstina As String, sUlica As String, sNosilac As String
            Dim sOsnovKP As String, sDatumDo As String, sGodina As String, sMesec As String, sDan As String, sDatum As String
            Dim sOverenaDo As String, sDatumPonistavanja As String, sUP As String
            Dim dDatumPonistavanja As Date, dOverenaDo As Date, dDatumDo As Date
            Dim sPIBObveznika As String, sMBObveznika As String, sPIBJMBG As String, sPrezime As String, sIme As String, sSrednjeIme As String
            Dim sFilijala As String, sIspostava As String, sOO As String, sPOO As String, sOOCR As String
            Dim sDrzavaOznaka As String, sDrzavaNaziv As String, sObveznikNaziv As String, sObveznikSediste As String, sTrajno As String
            ' A failed query above cleared the flag, so the request loop is skipped and the row is
            ' picked up on a later tick.
            If bOSIConnOpen Then
                ixTime = 0
                Do While Not rsZahtev.EOF
                    ' Apostrophes in the key are doubled so it can be embedded in the WHERE
                    ' literals built later.
                    sGUID = Replace("" & rsZahtev.Fields("sGUID").Value, "'", "''")
                    sBZK = ""
                    sLBO = ""
                    TipZahteva = ""
                    lStatusWeb = 0
                    lStatus = 0
                    ' An empty value, eleven zeros or eleven ones counts as missing. Both
                    ' identifiers present gives BZKLBO. Otherwise the single valid one decides the
                    ' type, and none leaves TipZahteva empty.
                    If "" & rsZahtev.Fields("LBO").Value <> "" And "" & rsZahtev.Fields("LBO").Value <> "00000000000" And "" & rsZahtev.Fields("LBO").Value <> "11111111111" And
                        "" & rsZahtev.Fields("BZK").Value <> "" And "" & rsZahtev.Fields("BZK").Value <> "00000000000" And "" & rsZahtev.Fields("BZK").Value <> "11111111111" Then
                        sLBO = "" & rsZahtev.Fields("LBO").Value
                        sBZK = "" & rsZahtev.Fields("BZK").Value
                        TipZahteva = "BZKLBO"
                    Else
                        If "" & rsZahtev.Fields("LBO").Value <> "" And "" & rsZahtev.Fields("LBO").Value <> "00000000000" And "" & rsZahtev.Fields("LBO").Value <> "11111111111" Then
                            TipZahteva = "LBO"
                            sLBO = "" & rsZahtev.Fields("LBO").Value
                        End If
                        If "" & rsZahtev.Fields("BZK").Value <> "" And "" & rsZahtev.Fields("BZK").Value <> "00000000000" And "" & rsZahtev.Fields("BZK").Value <> "11111111111" Then
                            TipZahteva = "BZK"
                            sBZK = "" & rsZahtev.Fields("BZK").Value
                        End If
                    End If
                    WF(g_LogFile, "Detektovan zahtev po novom BZK=" & sBZK & " LBO=" & sLBO & vbCrLf)
                    If bSQLServer Then
                        vremeZahteva = "'" & Format(Now, "yyyy-MM-dd HH:mm:ss") & "'"
                    Else
                        vremeZahteva = "#" & Replace(Format(Now, "MM.dd.yyyy HH:mm:ss"), ".", "/") & "#"
                    End If
                    ' bZahteviDobijenProstorNaBackupu is False on the first pass and True on the
                    ' LBO-only retry. That difference is how the two passes are told apart below.
                    bZahteviDobijenProstorNaBackupu = False
                    bch = True
                    ' An empty TipZahteva skips the web calls, and the Else branch marks the row
                    ' as invalid with status 3.
                    If TipZahteva <> "" Then
                        WF(g_LogFile, TipZahteva & ":" & sLBO & sBZK)
                        Err.Clear()
                        ' A fresh GUID identifies the WebZahtev row for this pass. Its
                        ' sGUIDZahteva column holds the Zahtev key, which links the two rows.
                        sGUIDZahteva = Guid.NewGuid.ToString()
                        ' Runs once, or twice when a BZK result is stale. The retry sets
                        ' TipZahteva to "LBO", and the restart check below only applies to BZK
                        ' types, so a third pass cannot start.
                        Do While (bch)
                            ' Each pass starts from empty fields. The "fill if still empty" guards
                            ' below can therefore combine the two service calls of one pass
                            ' without carrying data over from a previous pass.
                            sJMBG = ""
                            sOsnovKP = ""
                            sDatumRodjenja = "NULL"
                            sNosilac = ""
                            sSrodstvo = ""
                            sBZKNosioca = ""
                            sImeNosioca = ""
                            sPrezimeNosioca = ""
                            sLBONosioca = ""
                            sJMBGNosioca = ""
                            sOpstina = ""
                            sUlica = ""
                            sDatumDo = ""
                            sTerminacija = ""
                            lTime = 0
                            sOdziv = CStr(lTime)
                            sOverenaDo = "NULL"
                            ' The far-future date is a default. It keeps the expiry comparisons
                            ' below from firing when the service returns no date.
                            dOverenaDo = CDate("2079-06-06")
                            sDatumPonistavanja = "NULL"
                            dDatumPonistavanja = CDate("2079-06-06")
                            sUP = ""
                            sPIBJMBG = ""
                            sPIBObveznika = ""
                            sMBObveznika = ""
                            sPrezime = ""
                            sIme = ""
                            sSrednjeIme = ""
                            sFilijala = ""
                            sIspostava = ""
                            sOO = ""
                            sPOO = ""
                            sOOCR = ""
                            sDrzavaOznaka = ""
                            sDrzavaNaziv = ""
                            sObveznikNaziv = ""
                            sObveznikSediste = ""
                            sTrajno = ""
                            ' ixTime is reset to 0 at the start of each tick and set before each
                            ' web call. Because of that, this wait only applies on the LBO-only
                            ' retry, spacing it at least dTimeOut after the last call.
                            If (dTimeOut <> 0) And (ixTime <> 0) Then
                                TimerCurent = DateAndTime.Timer
                                ' Remaining wait = dTimeOut minus time elapsed, in ms. For
                                ' example, dTimeOut 1000 with 0.3 s elapsed sleeps 700 ms. The
                                ' clamp keeps every wait within 200..5000 ms, so the sleep below
                                ' always runs.
                                ilTimeMS = ((dTimeOut * 0.001) - (TimerCurent - ixTime)) * 1000
                                If ilTimeMS > 5000 Then
                                    ilTimeMS = 5000
                                ElseIf ilTimeMS < 200 Then
                                    ilTimeMS = 200
                                End If
                                If ilTimeMS > 0 Then
                                    Thread.Sleep(CInt(ilTimeMS))
                                End If
                                TimerCurent = DateAndTime.Timer
                            End If
                            If bSQLServer Then
                                vremeZahteva = "'" & Format(Now, "yyyy-MM-dd HH:mm:ss") & "'"
                            Else
                                vremeZahteva = "#" & Replace(Format(Now, "MM.dd.yyyy HH:mm:ss"), ".", "/") & "#"
                            End If
                            ' The WebZahtev row is inserted with status 0 before the calls and
                            ' updated with the results afterwards.
                            sSQLWeb = "INSERT INTO WebZahtev(sGUID,sGUIDZahteva,Poreklo,StatusZahteva,BZK,LBO,VremeZahteva,Osiguravac)"
                            sSQLWeb = sSQLWeb & " VALUES("
                            sSQLWeb = sSQLWeb & "'" & sGUIDZahteva & "'"
                            sSQLWeb = sSQLWeb & ",'" & sGUID & "'" 'sGUIDZahteva
                            sSQLWeb = sSQLWeb & ",'HTTP'" 'Poreklo
                            sSQLWeb = sSQLWeb & ",0" 'StatusZahteva
                            sSQLWeb = sSQLWeb & ",'" & Replace(sBZK, "'", "''") & "'"
                            sSQLWeb = sSQLWeb & ",'" & Replace(sLBO, "'", "''") & "'"
                            sSQLWeb = sSQLWeb & "," & vremeZahteva
                            sSQLWeb = sSQLWeb & ",'RFZO'"
                            sSQLWeb = sSQLWeb & ")"
                            Err.Clear()
                            g_Conn.Execute(sSQLWeb, lRecordCount)
                            ' A failed insert marks the connection as down. The web calls still
                            ' run, but the writes that check the flag are skipped and the loop
                            ' exits after this pass.
                            If Err.Number Then
                                WF(g_LogFile, Err.Description & vbCrLf & sSQLWeb)
                                lRecordCount = 0
                                bOSIConnOpen = False
                            End If
                            ' Pass 1 queries the "RFZO" endpoint and pass 2 the "RFZOOBV"
                            ' endpoint. Identifiers and status are overwritten by each call, while
                            ' most descriptive fields keep the first non-empty value found.
                            For lWSDL = 1 To 2
                                ' Timer gives seconds since midnight with a fractional part. The
                                ' difference measured after the call is stored as InternetOdziv in
                                ' seconds.
                                ixTime = DateAndTime.Timer
                                Err.Clear()
                                lErrNumber = 0
                                sErrDescription = ""
                                xml = ""
                                On Error Resume Next
                                ' A new HTTP object is created for every call. If creation fails,
                                ' the error is only logged, and the call below then fails and sets
                                ' lErrNumber.
                                objXmlHttp = CreateObject(g_HTTPObject)
                                If Err.Number Then
                                    WF(g_LogFile, "Greška pri instaciranju RFZOService.RzzoServiceClient" & vbCrLf & Err.Description & vbCrLf)
                                End If
                                Err.Clear()
                                On Error Resume Next
                                ' BZK and LBO travel as one "BZK;LBO" string, which GETRFZOInfo
                                ' splits with zrWord. Either part may be empty.
                                xml = GETRFZOInfo(objXmlHttp, TipZahteva, IIf(lWSDL = 1, "RFZO", "RFZOOBV"), sBZK & ";" & sLBO, lErrNumber, sErrDescription)
                                WF(g_LogFile, "Poziv " & lWSDL & ": " & xml)
                                ' Quotes in the error text become spaces so they cannot break the
                                ' quoted Greska literal.
                                sErrDescription = Replace(Replace(sErrDescription, """", " "), "'", " ")
                                TimerKraj = DateAndTime.Timer
                                lTime = TimerKraj - ixTime
                                sOdziv = CStr(lTime)
                                ' ZTZ converts a comma decimal to a dot so the value is a valid
                                ' numeric SQL literal.
                                sOdziv = ZTZ(sOdziv)
                                Err.Clear()
                                ' A transport error gives status 2 and a Greska text of
                                ' "number-description", cut to 255 characters. The identifiers
                                ' keep their request values.
                                If lErrNumber Then
                                    lStatus = 2
                                    sTerminacija = Left(lErrNumber & "-" & sErrDescription, 255)
                                    sTerminacija = OcistiString(sTerminacija)
                                    sSQL = ""
                                    sSQL = "UPDATE Zahtev SET Osiguravac='RFZO',Poreklo='HTTP',Greska='" & sTerminacija & "'"
                                    sSQLWeb = "UPDATE WebZahtev SET Osiguravac='RFZO',Poreklo='HTTP',StatusZahteva=" & lStatus & ",Greska='" & sTerminacija & "'"
                                Else
                                    ' Only the identifier that was not part of the request is
                                    ' filled from the response. A BZKLBO request takes both, so it
                                    ' is normalised to the service's values.
                                    If TipZahteva = "BZKLBO" Then
                                        sBZK = Left(OcistiString(GetJSONVal(xml, "brojZk"), "null"), 12)
                                        sLBO = Left(OcistiString(GetJSONVal(xml, "lbo"), "null"), 11)
                                    ElseIf TipZahteva = "BZK" Then
                                        sLBO = Left(OcistiString(GetJSONVal(xml, "lbo"), "null"), 11)
                                    Else
                                        sBZK = Left(OcistiString(GetJSONVal(xml, "brojZk"), "null"), 12)
                                    End If
                                    ' JMBG is taken from the first call that returns one. A later
                                    ' call cannot replace it within the same pass.
                                    If sJMBG = "" Then
                                        sJMBG = Left(OcistiString(GetJSONVal(xml, "jmbg"), "null"), 13)
                                    End If
                                    ' If either identifier is still missing after the response,
                                    ' the status is 3 ("not found"). Otherwise it is 1.
                                    If sBZK = "" Or sLBO = "" Then
                                        sTerminacija = "Ne postoji željeni " & TipZahteva
                                        lStatus = 3
                                    Else
                                        sTerminacija = ""
                                        lStatus = 1
                                    End If
                                    ' sSQL is rebuilt from scratch on each call, so the Zahtev
                                    ' update reflects only the last call's Greska and identifiers.
                                    ' StatusZahteva is deliberately left out here and written
                                    ' after the loop.
                                    sSQL = "UPDATE Zahtev SET Osiguravac='RFZO',Poreklo='HTTP',Greska='" & sTerminacija & "'"
                                    sSQL = sSQL & ", BZK ='" & Replace(sBZK, "'", "''") & "',LBO='" & Replace(sLBO, "'", "''") & "'"
                                    sSQLWeb = "UPDATE WebZahtev SET Osiguravac='RFZO',Poreklo='HTTP',StatusZahteva=" & lStatus & ",Greska='" & sTerminacija & "'"
                                End If
                                ' Only first-pass statuses are kept in lStatusWeb. After an
                                ' LBO-only retry, that value is still written to the original row.
                                If bZahteviDobijenProstorNaBackupu = False Then
                                    lStatusWeb = lStatus
                                End If
                                ' A JMBG is stored even when it fails validation. Only the birth
                                ' date depends on CheckJMBG.
                                sSQL = sSQL & ",JMBG='" & sJMBG & "'"
                                If CheckJMBG(sJMBG) Then
                                    ' bSQLServer is passed as a Boolean (−1 when True), and
                                    ' DateIsValid treats −1 as requesting the database range
                                    ' check.
                                    sDatumRodjenja = JMBGDate2String(sJMBG, bSQLServer)
                                    If IsDate(sDatumRodjenja) Then
                                        If bSQLServer Then
                                            sDatumRodjenja = "'" & Format(CDate(sDatumRodjenja), "yyyy-MM-dd") & "'"
                                        Else
                                            sDatumRodjenja = "#" & Replace(Format(CDate(sDatumRodjenja), "MM.dd.yyyy"), ".", "/") & "#"
                                        End If
                                    Else
                                        sDatumRodjenja = "NULL"
                                    End If
                                End If
                                ' Chosen by length: 9 characters is stored as PIB, 13 as a
                                ' registration number, and any other length fills only
                                ' PIBJMBGObveznika.
                                If sPIBJMBG = "" Then sPIBJMBG = Left(Trim(OcistiString(GetJSONVal(xml, "obveznikPibJmbg"), "null")), 50)
                                If sPIBJMBG <> "" Then
                                    sPIBObveznika = ""
                                    sMBObveznika = ""
                                    If Len(sPIBJMBG) = 9 Then
                                        sPIBObveznika = sPIBJMBG
                                    ElseIf Len(sPIBJMBG) = 13 Then
                                        sMBObveznika = sPIBJMBG
                                    End If
                                End If
                                ' Each field is fetched only while still empty, so the first call
                                ' that returns a value wins and the second call only fills gaps.
                                If sPrezime = "" Then sPrezime = Trim(OcistiString(GetJSONVal(xml, "prezime"), "null")) 'Prezime osiguranika
                                If sIme = "" Then sIme = Trim(OcistiString(GetJSONVal(xml, "ime"), "null")) 'Ime osiguranika
                                If sSrednjeIme = "" Then sSrednjeIme = Trim(OcistiString(GetJSONVal(xml, "srednjeIme"), "null")) 'Srednje ime osiguranika
                                If sPrezimeNosioca = "" Then sPrezimeNosioca = Trim(OcistiString(GetJSONVal(xml, "prezimeNosioca"), "null")) 'Prezime nosioca
                                If sImeNosioca = "" Then sImeNosioca = Trim(OcistiString(GetJSONVal(xml, "imeNosioca"), "null")) 'Ime nosioca
                                If sBZKNosioca = "" Then sBZKNosioca = Trim(Left(OcistiString(GetJSONVal(xml, "brojZkNnosilac"), "null"), 32)) 'BZK nosioca
                                If sLBONosioca = "" Then sLBONosioca = Trim(Left(OcistiString(GetJSONVal(xml, "lboNosilac"), "null"), 32)) 'LBO nosioca
                                If sJMBGNosioca = "" Then sJMBGNosioca = Trim(Left(OcistiString(GetJSONVal(xml, "jmbgNosioca"), "null"), 13)) 'JMBG nosioca
                                If sSrodstvo = "" Then sSrodstvo = Trim(Left(OcistiString(GetJSONVal(xml, "srodstvo"), "null"), 255)) 'Srodstvo
                                If sUP = "" Then sUP = Trim(Left(OcistiString(GetJSONVal(xml, "up"), "null"), 255))
                                If sOO = "" Then sOO = Trim(Left(Trim(OcistiString(GetJSONVal(xml, "oo"), "null")), 2))
                                If sPOO = "" Then sPOO = Trim(Left(Trim(OcistiString(GetJSONVal(xml, "poo"), "null")), 2))
                                If sOOCR = "" Then sOOCR = Trim(Trim(OcistiString(GetJSONVal(xml, "ooCR"), "null")))
                                If sOOCR <> "" Then
                                    ' The in-memory code table is filtered to the returned code.
                                    ' When no row matches, sOsnovKP stays empty and the fallback
                                    ' below is used.
                                    g_rsIDOsnovaOsnov.Filter = "IDOsnova='" & sOOCR & "'"
                                    If Not (g_rsIDOsnovaOsnov.BOF Or g_rsIDOsnovaOsnov.EOF) Then
                                        sOsnovKP = "" & g_rsIDOsnovaOsnov.Fields("Osnov").Value
                                    End If
                                End If
                                ' The fallback pads OO and POO to two digits each and joins them.
                                ' For example, OO "1" and POO "20" give "0120".
                                If sOsnovKP = "" Then sOsnovKP = Right("00" & Trim(OcistiString(sOO, "null")), 2) & Right("00" & Trim(OcistiString(sPOO, "null")), 2)
                                If sOpstina = "" Then sOpstina = Trim(Left(OcistiString(GetJSONVal(xml, "opstina"), "null"), 255)) 'Opština
                                If sUlica = "" Then sUlica = Trim(Left(OcistiString(GetJSONVal(xml, "ulica"), "null"), 255)) 'Ulica
                                ' Only a 10-character "yyyy-mm-dd" value containing a dash is
                                ' accepted. It is reordered into the database's date literal, and
                                ' also kept as a Date for the expiry check.
                                sDatum = Trim(OcistiString(GetJSONVal(xml, "overenaDo"), "null"))
                                If InStr(1, sDatum, "-") > 0 And Len(sDatum) = 10 Then
                                    sGodina = Left(sDatum, 4)
                                    sMesec = Mid(sDatum, 6, 2)
                                    sDan = Mid(sDatum, 9, 2)
                                    If IsDate(sDan & "." & sMesec & "." & sGodina) Then
                                        If bSQLServer Then
                                            sDatumDo = "'" & sGodina & "-" & sMesec & "-" & sDan & "'"
                                        Else
                                            sDatumDo = "#" & sMesec & "/" & sDan & "/" & sGodina & "#"
                                        End If
                                        sOverenaDo = sDatumDo
                                        ' If parsing fails, dOverenaDo keeps its far-future
                                        ' default and sOverenaDo stays "NULL".
                                        dOverenaDo = CDate(sGodina & "-" & sMesec & "-" & sDan)
                                    End If
                                End If
                                If sFilijala = "" Then sFilijala = Trim(Left(OcistiString(GetJSONVal(xml, "filijala"), "null"), 255)) 'Naziv filijale
                                If sIspostava = "" Then sIspostava = Trim(Left(OcistiString(GetJSONVal(xml, "ispostava"), "null"), 255)) 'Naziv ispostave
                                If sDrzavaOznaka = "" Then sDrzavaOznaka = Trim(Left(OcistiString(GetJSONVal(xml, "drzavaoznaka"), "null"), 3)) 'Šifra države
                                If sDrzavaNaziv = "" Then sDrzavaNaziv = Trim(Left(OcistiString(GetJSONVal(xml, "drzavanaziv"), "null"), 255)) 'Naziv države
                                If sObveznikNaziv = "" Then sObveznikNaziv = Trim(Left(OcistiString(GetJSONVal(xml, "obveznikNaziv"), "null"), 255)) 'Naziv obveznika
                                If sObveznikSediste = "" Then sObveznikSediste = Trim(Left(OcistiString(GetJSONVal(xml, "obveznikSediste"), "null"), 255)) 'Sedište obveznika
                                ' Trajno is cut to one character and is not blanked on "null". A
                                ' JSON null therefore becomes the letter "n".
                                If sTrajno = "" Then sTrajno = Trim(Left(Trim(OcistiString(GetJSONVal(xml, "trajno"), "")), 1)) 'Trajno
                                ' Parsed the same way as overenaDo. Both parses write to sDatumDo,
                                ' so after the loop it holds the last date that parsed
                                ' successfully.
                                sDatum = Trim(OcistiString(GetJSONVal(xml, "datumPonistavanja"), "null"))
                                If InStr(1, sDatum, "-") > 0 And Len(sDatum) = 10 Then
                                    sGodina = Left(sDatum, 4)
                                    sMesec = Mid(sDatum, 6, 2)
                                    sDan = Mid(sDatum, 9, 2)
                                    If IsDate(sDan & "." & sMesec & "." & sGodina) Then
                                        If bSQLServer Then
                                            sDatumDo = "'" & sGodina & "-" & sMesec & "-" & sDan & "'"
                                        Else
                                            sDatumDo = "#" & sMesec & "/" & sDan & "/" & sGodina & "#"
                                        End If
                                        sDatumPonistavanja = sDatumDo
                                        dDatumPonistavanja = CDate(sGodina & "-" & sMesec & "-" & sDan)
                                    End If
                                End If
                            Next lWSDL
                            On Error Resume Next
                            objXmlHttp = Nothing
                            ' Field values were passed through OcistiString or taken from digits,
                            ' so no apostrophe remains to end these quoted literals early.
                            sSQL = sSQL & ",Prezime='" & sPrezime & "'"
                            sSQL = sSQL & ",Ime='" & sIme & "'"
                            sSQL = sSQL & ",ImeRoditelja='" & sSrednjeIme & "'"
                            sSQL = sSQL & ",DatumRodjenja=" & sDatumRodjenja
                            sSQL = sSQL & ",PrezimeNosioca='" & sPrezimeNosioca & "'"
                            sSQL = sSQL & ",ImeNosioca='" & sImeNosioca & "'"
                            sSQL = sSQL & ",BZKNosioca='" & sBZKNosioca & "'"
                            sSQL = sSQL & ",LBONosioca='" & sLBONosioca & "'"
                            sSQL = sSQL & ",JMBGNosioca='" & sJMBGNosioca & "'"
                            sSQL = sSQL & ",Srodstvo='" & sSrodstvo & "'"
                            sSQL = sSQL & ",NazivOpstine='" & sOpstina & "'"
                            sSQL = sSQL & ",Ulica='" & sUlica & "'"
                            sSQL = sSQL & ",NazivFilijale='" & sFilijala & "'"
                            sSQL = sSQL & ",NazivIspostave='" & sIspostava & "'"
                            sSQL = sSQL & ",OO='" & sOO & "'"
                            sSQL = sSQL & ",POO='" & sPOO & "'"
                            sSQL = sSQL & ",OsnovKP='" & sOsnovKP & "'"
                            sSQL = sSQL & ",OsnovKPCode='" & sOOCR & "'"
                            sSQL = sSQL & ",DrzavaCode='" & sDrzavaOznaka & "'"
                            sSQL = sSQL & ",NazivDrzave='" & sDrzavaNaziv & "'"
                            sSQL = sSQL & ",NazivObveznika='" & sObveznikNaziv & "'"
                            sSQL = sSQL & ",SedisteObveznika='" & sObveznikSediste & "'"
                            sSQL = sSQL & ",PIBJMBGObveznika='" & sPIBJMBG & "'"
                            sSQL = sSQL & ",PIBObveznika='" & sPIBObveznika & "'"
                            sSQL = sSQL & ",MaticniBrojObveznika='" & sMBObveznika & "'"

                            ' The later of DatumPonistavanja or OverenaDo replaces DatumDo only
                            ' when it lies beyond the far-future default. Otherwise sDatumDo keeps
                            ' whatever date the parsing above last stored.
                            dDatumDo = CDate("2079-06-06")
                            If dDatumDo < dDatumPonistavanja Then
                                dDatumDo = dDatumPonistavanja
                                sDatumDo = sDatumPonistavanja
                            ElseIf dDatumDo < dOverenaDo Then
                                dDatumDo = dOverenaDo
                                sDatumDo = sOverenaDo
                            End If
                            ' Both branches give the same result: an empty DatumDo always becomes
                            ' the far-future default, whatever Trajno holds.
                            If sDatumDo = "" And sTrajno <> "0" And sTrajno <> "" Then
                                If bSQLServer Then
                                    sDatumDo = "'2079-06-06'"
                                Else
                                    sDatumDo = "#06/06/2079#"
                                End If
                            ElseIf sDatumDo = "" Then
                                If bSQLServer Then
                                    sDatumDo = "'2079-06-06'"
                                Else
                                    sDatumDo = "#06/06/2079#"
                                End If
                            End If
                            sSQL = sSQL & ",DatumDo=" & sDatumDo

                            sNosilac = ""
                            sSQL = sSQL & ",Nosilac='" & sNosilac & "'"
                            sSQL = sSQL & ",Trajno='" & sTrajno & "'"
                            sSQL = sSQL & ",OverenaDo=" & sOverenaDo
                            sSQL = sSQL & ",DatumPonistavanja=" & sDatumPonistavanja
                            sSQL = sSQL & ",UP='" & sUP & "'"

                            ' The WebZahtev update writes back only the identifier that the
                            ' service supplied. LBO is written for BZK-based requests and BZK for
                            ' LBO requests.
                            If TipZahteva = "BZK" Or TipZahteva = "BZKLBO" Then
                                sSQLWeb = sSQLWeb & ",LBO='" & Replace(sLBO, "'", "''") & "'"
                            Else
                                sSQLWeb = sSQLWeb & ",BZK='" & Replace(sBZK, "'", "''") & "'"
                            End If
                            sSQLWeb = sSQLWeb & ",JMBG='" & sJMBG & "'"
                            sSQLWeb = sSQLWeb & ",Prezime='" & sPrezime & "'"
                            sSQLWeb = sSQLWeb & ",Ime='" & sIme & "'"
                            sSQLWeb = sSQLWeb & ",ImeRoditelja='" & sSrednjeIme & "'"
                            sSQLWeb = sSQLWeb & ",DatumRodjenja=" & sDatumRodjenja
                            sSQLWeb = sSQLWeb & ",PrezimeNosioca='" & sPrezimeNosioca & "'"
                            sSQLWeb = sSQLWeb & ",ImeNosioca='" & sImeNosioca & "'"
                            sSQLWeb = sSQLWeb & ",BZKNosioca='" & sBZKNosioca & "'"
                            sSQLWeb = sSQLWeb & ",LBONosioca='" & sLBONosioca & "'"
                            sSQLWeb = sSQLWeb & ",JMBGNosioca='" & sJMBGNosioca & "'"
                            sSQLWeb = sSQLWeb & ",Srodstvo='" & sSrodstvo & "'"
                            sSQLWeb = sSQLWeb & ",NazivOpstine='" & sOpstina & "'"
                            sSQLWeb = sSQLWeb & ",Ulica='" & sUlica & "'"
                            sSQLWeb = sSQLWeb & ",NazivFilijale='" & sFilijala & "'"
                            sSQLWeb = sSQLWeb & ",NazivIspostave='" & sIspostava & "'"
                            sSQLWeb = sSQLWeb & ",OO='" & sOO & "'"
                            sSQLWeb = sSQLWeb & ",POO='" & sPOO & "'"
                            sSQLWeb = sSQLWeb & ",OsnovKP='" & sOsnovKP & "'"
                            sSQLWeb = sSQLWeb & ",OsnovKPCode='" & sOOCR & "'"
                            sSQLWeb = sSQLWeb & ",DrzavaCode='" & sDrzavaOznaka & "'"
                            sSQLWeb = sSQLWeb & ",NazivDrzave='" & sDrzavaNaziv & "'"
                            sSQLWeb = sSQLWeb & ",NazivObveznika='" & sObveznikNaziv & "'"
                            sSQLWeb = sSQLWeb & ",SedisteObveznika='" & sObveznikSediste & "'"
                            sSQLWeb = sSQLWeb & ",PIBJMBGObveznika='" & sPIBJMBG & "'"
                            sSQLWeb = sSQLWeb & ",PIBObveznika='" & sPIBObveznika & "'"
                            sSQLWeb = sSQLWeb & ",MaticniBrojObveznika='" & sMBObveznika & "'"
                            sSQLWeb = sSQLWeb & ",DatumDo=" & sDatumDo
                            sSQLWeb = sSQLWeb & ",Nosilac='" & sNosilac & "'"
                            sSQLWeb = sSQLWeb & ",Trajno='" & sTrajno & "'"
                            sSQLWeb = sSQLWeb & ",OverenaDo=" & sOverenaDo
                            sSQLWeb = sSQLWeb & ",DatumPonistavanja=" & sDatumPonistavanja
                            sSQLWeb = sSQLWeb & ",UP='" & sUP & "'"
                            If bSQLServer Then
                                vremeZahteva = "'" & Format(Now, "yyyy-MM-dd HH:mm:ss") & "'"
                            Else
                                vremeZahteva = "#" & Replace(Format(Now, "MM.dd.yyyy HH:mm:ss"), ".", "/") & "#"
                            End If
                            ' Both tables receive the same response time and round-trip duration.
                            sSQL = sSQL & ",VremeOdgovora=" & vremeZahteva & ",InternetOdziv=" & sOdziv
                            sSQLWeb = sSQLWeb & ",VremeOdgovora=" & vremeZahteva & ",InternetOdziv=" & sOdziv

                            sWhere = " WHERE sGUID='" & sGUID & "'"
                            sSQL = sSQL & sWhere
                            sSQLWeb = sSQLWeb & " WHERE sGUID='" & sGUIDZahteva & "'"
                            lRecordCount = 0
                            ' WebZahtev is written first. A failure there marks the connection as
                            ' down and skips the Zahtev update. A failure on Zahtev is only
                            ' logged.
                            If bOSIConnOpen Then
                                Err.Clear()
                                g_Conn.Execute(sSQLWeb, lRecordCount)
                                If Err.Number Then
                                    WF(g_LogFile, Err.Description & vbCrLf & sSQLWeb)
                                    lRecordCount = 0
                                    bOSIConnOpen = False
                                Else
                                    WF(g_LogFile, "Odgovoren Web zahtev: " & sSQLWeb)
                                End If
                            End If
                            If bOSIConnOpen Then
                                lRecordCount = 0
                                Err.Clear()
                                g_Conn.Execute(sSQL, lRecordCount)
                                If Err.Number Then
                                    WF(g_LogFile, Err.Description & vbCrLf & sSQL)
                                Else
                                    WF(g_LogFile, "Odgovoren zahtev: " & sSQL)
                                End If
                            End If
                            ' After a database failure the rest is skipped. Because the final
                            ' status updates below also need the flag, the Zahtev row keeps status
                            ' 0 and is retried on a later tick.
                            If bOSIConnOpen = False Then Exit Do
                            bch = False
                            ' The expiry check runs only after a BZK-based lookup. An OverenaDo or
                            ' DatumPonistavanja earlier than now marks the result as stale, while
                            ' missing dates keep their far-future default and never trigger the
                            ' retry.
                            If TipZahteva = "BZK" Or TipZahteva = "BZKLBO" Then
                                If sOverenaDo <> "NULL" Or sDatumPonistavanja <> "NULL" Then
                                    If dDatumPonistavanja < Date.Now Then
                                        bZahteviDobijenProstorNaBackupu = True
                                    End If
                                    If dOverenaDo < Date.Now Then
                                        bZahteviDobijenProstorNaBackupu = True
                                    End If
                                End If
                                ' The retry needs a usable LBO. An empty or placeholder LBO
                                ' cancels it.
                                If sLBO = "" Or sLBO = "00000000000" Or sLBO = "11111111111" Then
                                    bZahteviDobijenProstorNaBackupu = False
                                End If
                                ' The retry gets a new Zahtev row whose key is the original key
                                ' with a "-" prefix, with no BZK and status 0. The loop then runs
                                ' once more as an LBO lookup against that row.
                                If bZahteviDobijenProstorNaBackupu Then
                                    sBZK = ""
                                    TipZahteva = "LBO"
                                    sGUIDZahteva = "-" & sGUIDZahteva
                                    sGUID = "-" & sGUID
                                    sSQL = "INSERT INTO Zahtev(sGUID,StatusZahteva,BZK,LBO,VremeZahteva,Osiguravac,Poreklo)"
                                    sSQL = sSQL & " VALUES("
                                    sSQL = sSQL & "'" & sGUID & "'"
                                    sSQL = sSQL & ",0"
                                    sSQL = sSQL & ",'" & sBZK & "'"
                                    sSQL = sSQL & ",'" & Replace(sLBO, "'", "''") & "'"
                                    sSQL = sSQL & "," & vremeZahteva
                                    sSQL = sSQL & ",'RFZO'"
                                    sSQL = sSQL & ",'HTTP'"
                                    sSQL = sSQL & ")"
                                    Err.Clear()
                                    g_Conn.Execute(sSQL, lRecordCount)
                                    If Err.Number Then
                                        WF(g_LogFile, Err.Description & vbCrLf & sSQL)
                                        lRecordCount = 0
                                        bOSIConnOpen = False
                                    End If
                                    bch = True
                                End If
                            End If
                        Loop
                        ' The final status goes to the current sGUID. After a retry, that is the
                        ' "-"-prefixed row.
                        sSQL = "UPDATE Zahtev SET Osiguravac='RFZO',Poreklo='HTTP',StatusZahteva=" & lStatus & " WHERE sGUID='" & sGUID & "'"
                        If bOSIConnOpen Then
                            lRecordCount = 0
                            Err.Clear()
                            g_Conn.Execute(sSQL, lRecordCount)
                            If Err.Number Then
                                WF(g_LogFile, Err.Description & vbCrLf & sSQL)
                            End If
                        End If
                        ' Mid(sGUID, 2) removes the "-" prefix, so the original row receives its
                        ' first-pass status.
                        If bZahteviDobijenProstorNaBackupu Then
                            sSQL = "UPDATE Zahtev SET Osiguravac='RFZO',Poreklo='HTTP',StatusZahteva=" & lStatusWeb & " WHERE sGUID='" & Mid(sGUID, 2) & "'"
                            If bOSIConnOpen Then
                                lRecordCount = 0
                                Err.Clear()
                                g_Conn.Execute(sSQL, lRecordCount)
                                If Err.Number Then
                                    WF(g_LogFile, Err.Description & vbCrLf & sSQL)
                                End If
                            End If
                        End If
                    Else
                        ' Rows without any usable identifier are closed with status 3 and a zero
                        ' round-trip time, without calling the service.
                        lStatus = 3
                        lTime = 0
                        sOdziv = CStr(lTime)
                        sTerminacija = "Nije validan zahtevani BZK/LBO"
                        sSQL = "UPDATE Zahtev SET Osiguravac='RFZO',Poreklo='HTTP',StatusZahteva=" & lStatus & ",Greska='" & sTerminacija & "'"
                        sSQL = sSQL & ",VremeOdgovora=" & vremeZahteva & ",InternetOdziv=" & sOdziv
                        sWhere = " WHERE sGUID='" & sGUID & "'"
                        sSQL = sSQL & sWhere
                        If bOSIConnOpen Then
                            lRecordCount = 0
                            Err.Clear()
                            g_Conn.Execute(sSQL, lRecordCount)
                            If Err.Number Then
                                WF(g_LogFile, Err.Description & vbCrLf & sSQL)
                            End If
                        End If
                    End If
                    ' The query returns at most one row, so this loop body runs at most once per
                    ' tick.
                    rsZahtev.MoveNext()
                Loop
                rsZahtev.Close()
                rsZahtev = Nothing
            End If
        End If
        On Error GoTo 0
        ' Clearing the flag lets the next tick process again. With On Error Resume Next active,
        ' errors above fall through to this line rather than leaving the flag set.
        bInTimer = False
    End Sub

    ''' <summary>
    ''' Startup setup. It captures culture formats, starts a numbered log file, fills the in-memory
    ''' code table, and reads settings from RFZO.INI next to the executable. It must run before the
    ''' timer handler, which relies on g_LogFile, g_rsIDOsnovaOsnov and the connection settings.
    ''' </summary>
    Public Sub Pocetak()
        Dim strInfoString As String
        ' Pairs separated by semicolons, each written as "code,value". The loop below loads them
        ' into g_rsIDOsnovaOsnov.
        strInfoString = "101,1010;102,1011;104,1014;105,1710;106,1711;108,1017;109,1015;110,1013;112,1020;113,1610;114,1611;115,1111;116,1110;117,1018;120,2110;124,1912;125,1612;126,1016;201,1311;202,1311;203,1312;2014,1311;205,1311;206,1310;"
        strInfoString = strInfoString & "207,1010;208,1311;209,1311;210,1312;211,1312;212,1311;213,1311;214,1311;215,1312;216,1313;217,1312;218,1311;219,1314;220,1314;221,1612;222,1612;224,1111;302,1410;303,1410;304,1410;306,1410;307,1410;308,1411;309,1410;401,1210;402,1213;411,1810;412,1811;413,1812;414,1813;415,1814;416,1815;417,1816;418,1817;419,1818;420,1819;421,1820;422,1821;423,1822;431,1910;432,1911;434,1913;441,1510;442,1511;444,1512;445,1513;446,1514;447,1515;448,1516;"
        strInfoString = strInfoString & "449,1517;450,1518;451,1519;461,1713;462,1714;501,1210;502,1111;404,2020;1712,1712;2010,2010,2011;2012,2012;2013,2013;425,1815;426,1823;230,1311;225,1612;2014,2014;2015,2015;2016,2016;2017,2017;130,1010;131,1520;132,1010;232,1612;233,1311;231,1311;9010,9010;103,1012;107,1019;111,1016;118,1010;223,1612;301,1410;305,1410;424,1823;443,1511;1211,1211;1824,1824;1825,1825;9110,9110"
        ' These culture values are read once. ZTZ depends on the decimal separator stored here.
        g_NumberDecimalSeparator = System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator.ToString()
        g_DateFormat = System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.ShortDatePattern.ToString()
        g_TimeFormat = System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.LongTimePattern.ToString()

        g_LogRbr = g_LogRbr + 1
        If g_LogRbr >= 9999 Then
            g_LogRbr = 1
        End If
        On Error Resume Next
        ' The log folder is created when missing. Errors are ignored, in which case later WF calls
        ' may fail to write.
        If Not Directory.Exists(AppDomain.CurrentDomain.BaseDirectory & "\RFZOLog") Then
            Directory.CreateDirectory(AppDomain.CurrentDomain.BaseDirectory & "\RFZOLog")
        End If
        On Error GoTo 0
        g_LogFile = AppDomain.CurrentDomain.BaseDirectory & "\RFZOLog\" & "RFZO" & Format(g_LogRbr, "0000") & ".LOG"
        On Error Resume Next
        Kill(g_LogFile)
        On Error GoTo 0
        WF(g_LogFile, "Počo")
        ' A disconnected recordset built from appended fields serves as a lookup table without a
        ' database. Both fields are varchar(4), so longer values would not fit.
        g_rsIDOsnovaOsnov = New ADODB.Recordset
        g_rsIDOsnovaOsnov.Fields.Append("IDOsnova", ADODB.DataTypeEnum.adVarChar, 4, ADODB.FieldAttributeEnum.adFldIsNullable Or ADODB.FieldAttributeEnum.adFldMayBeNull)
        g_rsIDOsnovaOsnov.Fields.Append("Osnov", ADODB.DataTypeEnum.adVarChar, 4, ADODB.FieldAttributeEnum.adFldIsNullable Or ADODB.FieldAttributeEnum.adFldMayBeNull)
        g_rsIDOsnovaOsnov.CursorLocation = ADODB.CursorLocationEnum.adUseClient
        g_rsIDOsnovaOsnov.LockType = ADODB.LockTypeEnum.adLockOptimistic
        g_rsIDOsnovaOsnov.CursorType = ADODB.CursorTypeEnum.adOpenStatic
        g_rsIDOsnovaOsnov.Open()

        Dim vInfoString() As String, i As Long
        ' The trailing semicolon produces an empty last element, which the Len check skips.
        vInfoString = Split(strInfoString, ";", -1, vbBinaryCompare)
        For i = LBound(vInfoString) To UBound(vInfoString)
            If Len(vInfoString(i)) Then
                g_rsIDOsnovaOsnov.AddNew()
                ' zrWord takes only the first and second comma-separated fields, so any extra
                ' field in an entry is ignored.
                g_rsIDOsnovaOsnov.Fields("IDOsnova").Value = zrWord(vInfoString(i), 1, ",", vbBinaryCompare)
                g_rsIDOsnovaOsnov.Fields("Osnov").Value = zrWord(vInfoString(i), 2, ",", vbBinaryCompare)
                g_rsIDOsnovaOsnov.Update()
            End If
        Next i
        Dim strFILE As String
        ' ReadAllText is not under On Error here, so a missing RFZO.INI throws out of Pocetak.
        strFILE = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "RFZO.INI")
        Dim strConfiguration As String, i1 As Long, i2 As Long
        strConfiguration = System.IO.File.ReadAllText(strFILE)
        ' Padding with spaces lets the first key be found with its leading space and gives the
        ' last value a terminating space.
        If strConfiguration <> "" Then
            strConfiguration = " " & strConfiguration & " "
        End If
        mySQLServer = ""
        ' Each setting is written as " /Key=value " and ends at the next space, so values cannot
        ' contain spaces. Example: " /SQLServer=SRV1 " starts at i1, and the value runs from i1+12
        ' up to the following space, giving "SRV1".
        i1 = InStr(1, strConfiguration, " /SQLServer=", vbBinaryCompare)
        If i1 > 0 Then
            i2 = InStr(i1 + 1, strConfiguration, " ", vbBinaryCompare)
            If i2 > 0 Then
                mySQLServer = (Mid(strConfiguration, CInt(i1 + Len(" /SQLServer=")), CInt(i2 - i1 - Len(" /SQLServer="))))
                ' A /SQLServer key alone selects SQL Server mode, even when the rest of the
                ' connection settings point at a file.
                bSQLServer = True
            End If
        End If
        myDB = ""
        i1 = InStr(1, strConfiguration, " /DB=", vbBinaryCompare)
        If i1 > 0 Then
            i2 = InStr(i1 + 1, strConfiguration, " ", vbBinaryCompare)
            If i2 > 0 Then
                myDB = (Mid(strConfiguration, CInt(i1 + Len(" /DB=")), CInt(i2 - i1 - Len(" /DB="))))
                ' In SQL Server mode the database name is cut at the first dot, so "OSI.MDB"
                ' becomes "OSI".
                If bSQLServer Then
                    i1 = InStr(1, myDB, ".", vbBinaryCompare)
                    If i1 > 0 Then
                        myDB = Left(myDB, CInt(i1 - 1))
                    End If
                End If
            End If
        End If
        mysaPWD = ""
        i1 = InStr(1, strConfiguration, " /saPWD=", vbBinaryCompare)
        If i1 > 0 Then
            i2 = InStr(i1 + 1, strConfiguration, " ", vbBinaryCompare)
            If i2 > 0 Then
                mysaPWD = (Mid(strConfiguration, CInt(i1 + Len(" /saPWD=")), CInt(i2 - i1 - Len(" /saPWD="))))
            End If
        End If
        g_UserID = ""
        i1 = InStr(1, strConfiguration, " /UserID=", vbBinaryCompare)
        If i1 > 0 Then
            i2 = InStr(i1 + 1, strConfiguration, " ", vbBinaryCompare)
            If i2 > 0 Then
                g_UserID = (Mid(strConfiguration, CInt(i1 + Len(" /UserID=")), CInt(i2 - i1 - Len(" /UserID="))))
                g_UserID = Trim(g_UserID)
            End If
        End If
        g_Password = ""
        i1 = InStr(1, strConfiguration, " /Password=", vbBinaryCompare)
        If i1 > 0 Then
            i2 = InStr(i1 + 1, strConfiguration, " ", vbBinaryCompare)
            If i2 > 0 Then
                g_Password = (Mid(strConfiguration, CInt(i1 + Len(" /Password=")), CInt(i2 - i1 - Len(" /Password="))))
                g_Password = Trim(g_Password)
            End If
        End If
        g_ApiKey = ""
        i1 = InStr(1, strConfiguration, " /ApiKey=", vbBinaryCompare)
        If i1 > 0 Then
            i2 = InStr(i1 + 1, strConfiguration, " ", vbBinaryCompare)
            If i2 > 0 Then
                g_ApiKey = (Mid(strConfiguration, CInt(i1 + Len(" /ApiKey=")), CInt(i2 - i1 - Len(" /ApiKey="))))
                g_ApiKey = Trim(g_ApiKey)
            End If
        End If
        ' Only whether an API key exists is logged. The key itself is masked.
        If g_ApiKey <> "" Then
            WF(g_LogFile, "Po novom, ApiKey=*****")
        Else
            WF(g_LogFile, "Po starom")
        End If
        g_HTTPObject = ""
        i1 = InStr(1, strConfiguration, " /HTTPObject=", vbBinaryCompare)
        If i1 > 0 Then
            i2 = InStr(i1 + 1, strConfiguration, " ", vbBinaryCompare)
            If i2 > 0 Then
                g_HTTPObject = (Mid(strConfiguration, CInt(i1 + Len(" /HTTPObject=")), CInt(i2 - i1 - Len(" /HTTPObject="))))
                g_HTTPObject = Trim(g_HTTPObject)
            End If
        End If
        ' Without a /HTTPObject key, the default COM ProgID shown below is used.
        If g_HTTPObject = "" Then
            g_HTTPObject = "Msxml2.ServerXMLHTTP.6.0"
        End If
        g_RFZOServer = ""
        i1 = InStr(1, strConfiguration, " /RFZOServer=", vbBinaryCompare)
        If i1 > 0 Then
            i2 = InStr(i1 + 1, strConfiguration, " ", vbBinaryCompare)
            If i2 > 0 Then
                g_RFZOServer = (Mid(strConfiguration, CInt(i1 + Len(" /RFZOServer=")), CInt(i2 - i1 - Len(" /RFZOServer="))))
            End If
        End If
        If g_RFZOServer = "" Then
            g_RFZOServer = "https://webapp.rfzo.rs:443"
        End If
        ' Fixed values are set here; the INI file does not override them.
        g_TimerCheckInterval = 10000
        g_TimerCheckCount = 3
    End Sub
    ''' <summary>
    ''' Sends one request to the service and returns the raw response text. sTip selects the service
    ''' base path and endpoint, and sInfo selects the request kind. Errors from Send are returned
    ''' through lErrNumber and sErrDescription instead of being raised.
    ''' </summary>
    Public Function GETRFZOInfo(ByRef objXmlHttp As Object, sInfo As String, sTip As String, sArgumenti As String, ByRef lErrNumber As Long, ByRef sErrDescription As String) As String
        Dim Url As String, BaseUrl As String
        Url = ""
        BaseUrl = ""
        GETRFZOInfo = ""
        Select Case sTip
            Case "RFZO", "RFZOOBV"
                BaseUrl = g_RFZOServer & "/RFZOService/api"
            Case "RIL"
                BaseUrl = g_RFZOServer & "/RilService/api"
        End Select
        ' Only RFZO and RFZOOBV send a request. "RIL" sets a base URL but returns an empty string
        ' without calling anything.
        Select Case sTip
            Case "RFZO", "RFZOOBV"
                Dim svklaVrednost As String
                svklaVrednost = ""
                Select Case sInfo
                    ' Ping is a GET with an empty body and the same API-key header.
                    Case "Ping"
                        Url = BaseUrl & "/Ping"
                        objXmlHttp.Open("GET", Url, False)
                        objXmlHttp.setRequestHeader("Api-Key", g_ApiKey)
                        objXmlHttp.setRequestHeader("Content-Type", "application/json")
                        svklaVrednost = ""
                    Case "BZK", "LBO", "BZKLBO"
                        Dim sBZK As String, sLBO As String
                        sBZK = zrWord(sArgumenti, 1, ";", vbBinaryCompare)
                        sLBO = zrWord(sArgumenti, 2, ";", vbBinaryCompare)
                        Select Case sInfo
                            ' A BZKLBO request is reduced to whichever identifier is non-empty, so
                            ' the body never carries an empty key.
                            Case "BZKLBO"
                                If sBZK <> "" And sLBO <> "" Then
                                    sInfo = "BZKLBO"
                                ElseIf sBZK <> "" Then
                                    sInfo = "BZK"
                                ElseIf sLBO <> "" Then
                                    sInfo = "LBO"
                                End If
                        End Select
                        ' RFZO uses the GetInsuranceDataF endpoint and RFZOOBV uses
                        ' GetInsuranceDataFObv. Both are synchronous POSTs, because the third Open
                        ' argument is False.
                        Select Case sTip
                            Case "RFZO"
                                Url = BaseUrl & "/GetInsuranceDataF"
                            Case "RFZOOBV"
                                Url = BaseUrl & "/GetInsuranceDataFObv"
                        End Select
                        objXmlHttp.Open("POST", Url, False)
                        objXmlHttp.setRequestHeader("Api-Key", g_ApiKey)
                        objXmlHttp.setRequestHeader("Content-Type", "application/json")
                        svklaVrednost = ""
                        ' Bodies are built by hand. For example, LBO 12345678901 gives
                        ' {"lbo":"12345678901"}, and BZKLBO sends both keys, separated by a CRLF.
                        Select Case sInfo
                            Case "BZK" : svklaVrednost = "{" & Chr(34) & "zk" & Chr(34) & ":" & Chr(34) & sBZK & Chr(34) & "}"
                            Case "LBO" : svklaVrednost = "{" & Chr(34) & "lbo" & Chr(34) & ":" & Chr(34) & sLBO & Chr(34) & "}"
                            Case "BZKLBO" : svklaVrednost = "{" & Chr(34) & "lbo" & Chr(34) & ":" & Chr(34) & sLBO & Chr(34) & "," & vbCrLf &
                                                            Chr(34) & "zk" & Chr(34) & ":" & Chr(34) & sBZK & Chr(34) & "}"
                        End Select
                End Select
                ' Errors from Send and from reading responseText are both captured. On failure the
                ' return value is usually empty and lErrNumber is nonzero.
                On Error Resume Next
                objXmlHttp.Send(svklaVrednost)
                GETRFZOInfo = objXmlHttp.responseText
                lErrNumber = Err.Number
                sErrDescription = Err.Description
                On Error GoTo 0
        End Select
    End Function
    ''' <summary>
    ''' Matches the RemoteCertificateValidationCallback signature. A certificate is accepted only
    ''' when validation reported no policy errors.
    ''' </summary>
    Public Function ValidateRemoteCertificate(ByVal sender As Object, ByVal certificate As X509Certificate, ByVal chain As X509Chain, ByVal sslPolicyErrors As SslPolicyErrors) As Boolean
        Return sslPolicyErrors = SslPolicyErrors.None
    End Function
    ''' <summary>
    ''' GetProcessesByName includes the current process, so an upper bound above 0 means at least
    ''' one other process with the same name is running.
    ''' </summary>
    Public Function PrevInstance() As Boolean
        If UBound(Process.GetProcessesByName(Process.GetCurrentProcess.ProcessName)) > 0 Then
            PrevInstance = True
        Else
            PrevInstance = False
        End If
    End Function
    ''' <summary>
    ''' Returns the text between the first BeginSeg and the next EndSeg after it. An empty BeginSeg
    ''' means the start of the string and an empty EndSeg means the end. If either cannot be found,
    ''' the result is "". Example: ("a:b,c", ":", ",") gives "b", or ":b," when IncludeBeginAndEnd
    ''' is set.
    ''' </summary>
    Public Function msSegment(From As String, BeginSeg As String, EndSeg As String, Optional IncludeBeginAndEnd As Boolean = False, Optional vbCompare As Long = vbBinaryCompare) As String
        msSegment = ""
        If Len(From) Then
            Dim lPos1 As Long, lPos2 As Long
            If Len(BeginSeg) Then
                lPos1 = InStr(1, From, BeginSeg, vbCompare)
            Else
                lPos1 = 1
            End If
            If lPos1 Then
                ' The search for EndSeg starts after BeginSeg, so a delimiter that appears inside
                ' BeginSeg cannot end the segment.
                lPos1 = lPos1 + Len(BeginSeg)
                If Len(EndSeg) Then
                    lPos2 = InStr(lPos1, From, EndSeg, vbCompare)
                Else
                    lPos2 = Len(From) + 1
                End If
                If lPos2 Then
                    If IncludeBeginAndEnd Then
                        lPos1 = lPos1 - Len(BeginSeg)
                        lPos2 = lPos2 + Len(EndSeg)
                    End If
                    msSegment = Mid(From, lPos1, lPos2 - lPos1)
                End If
            End If
        End If
    End Function
    ''' <summary>
    ''' Returns the Ord-th field (1-based) after splitting on Separator, or "" when there are fewer
    ''' fields. Example: zrWord("101,1010", 2, ",") gives "1010".
    ''' </summary>
    Public Function zrWord(sourceStr As String, Optional Ord As Long = 1, Optional Separator As String = ";", Optional optCompare As CompareMethod = CompareMethod.Binary) As String
        Dim ldWordList() As String
        ldWordList = Split(sourceStr, Separator, , optCompare)
        If UBound(ldWordList) < Ord - 1 Then
            zrWord = ""
        Else
            zrWord = ldWordList(Ord - 1)
        End If
    End Function
    ''' <summary>
    ''' Pulls one value from flat JSON text with string searches rather than a parser. The first
    ''' occurrence of "name" in quotes is used. Quoted values come back without their quotes, and
    ''' unquoted ones such as null come back as written, which is why callers pass the result
    ''' through OcistiString with "null".
    ''' </summary>
    Public Function GetJSONVal(sJSON As String, sName As String) As String
        ' Escaped quotes are removed first so they cannot be mistaken for the end of a string
        ' value.
        sJSON = Replace(sJSON, "\""", "")
        Dim sVal As String
        ' Searching with the surrounding quotes keeps "lbo" from matching "lboNosilac" and "ime"
        ' from matching "prezime".
        sVal = msSegment(sJSON, """" & sName & """", "", True)
        ' Everything after the first colon is kept, so the value plus all text that follows it.
        sVal = msSegment(sVal, ":", "")
        ' Repeated "LF + }" endings are stripped from the tail. ";" is the token separator, so
        ' vbLf & "}" acts as a single token.
        sVal = zrRTrim(sVal, vbLf & "}", ";", False)
        ' Handles an unquoted value followed by a comma. Example: "null,\"x\":1}" gives "null".
        If InStr(1, sVal, ",") > 0 And (InStr(1, sVal, """") = 0 Or InStr(1, sVal, """") > InStr(1, sVal, ",")) Then
            sVal = Trim(msSegment(sVal, "", ","))
            If Left(sVal, 1) = """" And Right(sVal, 1) = """" Then
                sVal = Left(sVal, Len(sVal) - 1)
                sVal = Mid(sVal, 2)
            End If
        ElseIf InStr(InStr(1, sVal, """") + 1, sVal, """,") > 0 Then
            sVal = Trim(msSegment(sVal, """", """"))
            If Left(sVal, 1) = """" And Right(sVal, 1) = """" Then
                sVal = Left(sVal, Len(sVal) - 1)
                sVal = Mid(sVal, 2)
            End If
        ElseIf InStr(InStr(1, sVal, """") + 1, sVal, """]") > 0 Then
            sVal = Trim(msSegment(sVal, """", """"))
            If Left(sVal, 1) = """" And Right(sVal, 1) = """" Then
                sVal = Left(sVal, Len(sVal) - 1)
                sVal = Mid(sVal, 2)
            End If
        ElseIf InStr(InStr(1, sVal, """") + 1, sVal, """}") > 0 Then
            sVal = Trim(msSegment(sVal, """", """"))
            If Left(sVal, 1) = """" And Right(sVal, 1) = """" Then
                sVal = Left(sVal, Len(sVal) - 1)
                sVal = Mid(sVal, 2)
            End If
        ElseIf InStr(1, sVal, "]") > 0 And (InStr(1, sVal, """") = 0 Or InStr(1, sVal, """") > InStr(1, sVal, "]")) Then
            sVal = Trim(msSegment(sVal, "", "]"))
            If Left(sVal, 1) = """" And Right(sVal, 1) = """" Then
                sVal = Left(sVal, Len(sVal) - 1)
                sVal = Mid(sVal, 2)
            End If
        ElseIf InStr(1, sVal, "}") > 0 And (InStr(1, sVal, """") = 0 Or InStr(1, sVal, """") > InStr(1, sVal, "}")) Then
            sVal = Trim(msSegment(sVal, "", "}"))
            If Left(sVal, 1) = """" And Right(sVal, 1) = """" Then
                sVal = Left(sVal, Len(sVal) - 1)
                sVal = Mid(sVal, 2)
            End If
        ElseIf Left(sVal, 1) = """" And Right(sVal, 1) = """" Then
            sVal = Left(sVal, Len(sVal) - 1)
            sVal = Mid(sVal, 2)
        End If
        GetJSONVal = sVal
    End Function

    ''' <summary>
    ''' Trims the right end first and then the left, using the same token list and case rule for
    ''' both.
    ''' </summary>
    Public Function zrTrim(ByVal sourceStr As String, Optional ByVal trimStr As String = " ", Optional ByVal trimSeparator As String = ";", Optional ByVal bCaseSensitive As Boolean = False) As String
        zrTrim = zrLTrim(zrRTrim(sourceStr, trimStr, trimSeparator, bCaseSensitive), trimStr, trimSeparator, bCaseSensitive)
    End Function
    ''' <summary>
    ''' Removes trailing tokens until none matches. trimStr lists the tokens, separated by
    ''' trimSeparator, and the match ignores case unless bCaseSensitive is set. Example: ("10xyXY",
    ''' "xy") gives "10".
    ''' </summary>
    Public Function zrRTrim(ByVal sourceStr As String, Optional ByVal trimStr As String = " ", Optional ByVal trimSeparator As String = ";", Optional ByVal bCaseSensitive As Boolean = False) As String
        Dim i As Integer, lRadi As Integer, ldTrim() As String, lLenTrim As Integer
        zrRTrim = sourceStr
        ' An empty source or an empty token list returns the source unchanged.
        If trimStr = "" Or sourceStr = "" Then Exit Function
        ldTrim = Split(trimStr, trimSeparator, , vbBinaryCompare)
        lRadi = 1
        ' The outer loop repeats until a full sweep removes nothing, so tokens that alternate (for
        ' example "ab;c" against "xabcab") are all removed.
        Do While lRadi = 1
            lRadi = 0
            For i = 0 To UBound(ldTrim)
                lLenTrim = Len(ldTrim(i))
                If bCaseSensitive Then
                    ' The lLenTrim > 0 test matters because an empty token, such as one produced
                    ' by a doubled separator, always matches Right(s, 0) and would otherwise loop
                    ' forever.
                    Do While (Right(zrRTrim, lLenTrim) = ldTrim(i)) And lLenTrim > 0
                        zrRTrim = Left(zrRTrim, Len(zrRTrim) - lLenTrim)
                        lRadi = 1
                    Loop
                Else
                    Do While UCase(Right(zrRTrim, lLenTrim)) = UCase(ldTrim(i)) And lLenTrim > 0
                        zrRTrim = Left(zrRTrim, Len(zrRTrim) - lLenTrim)
                        lRadi = 1
                    Loop
                End If
            Next i
        Loop
    End Function
    ''' <summary>
    ''' Mirror of zrRTrim for the start of the string. Matching tokens are cut with Mid until none
    ''' matches, and the same empty-token guard applies.
    ''' </summary>
    Public Function zrLTrim(ByVal sourceStr As String, Optional ByVal trimStr As String = " ", Optional ByVal trimSeparator As String = ";", Optional ByVal bCaseSensitive As Boolean = False) As String
        Dim i As Integer, lRadi As Integer, ldTrim() As String, lLenTrim As Integer
        zrLTrim = sourceStr
        If trimStr = "" Or sourceStr = "" Then Exit Function
        ldTrim = Split(trimStr, trimSeparator, , vbBinaryCompare)
        lRadi = 1
        Do While lRadi = 1
            lRadi = 0
            For i = 0 To UBound(ldTrim)
                lLenTrim = Len(ldTrim(i))
                If bCaseSensitive Then
                    Do While Left(zrLTrim, lLenTrim) = ldTrim(i) And lLenTrim > 0
                        zrLTrim = Mid(zrLTrim, lLenTrim + 1)
                        lRadi = 1
                    Loop
                Else
                    Do While UCase(Left(zrLTrim, lLenTrim)) = UCase(ldTrim(i)) And lLenTrim > 0
                        zrLTrim = Mid(zrLTrim, lLenTrim + 1)
                        lRadi = 1
                    Loop
                End If
            Next i
        Loop
    End Function
End Module
