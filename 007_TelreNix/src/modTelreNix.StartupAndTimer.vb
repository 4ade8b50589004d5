' Sets up the process and runs each timer tick of a database-driven sender. Pocetak must run
' first. It records the culture's number and date formats, archives old logs into a timestamped
' subfolder, loads TELRENIX.INI into module globals, normalizes timeouts, protocol and delays, and
' opens the in-memory g_rsPartial recordset. ObradamvTimera then uses those globals on each tick:
' it rotates the log, opens the connection, reloads print settings from the database, computes the
' cutoff times and hands one candidate set to PosaljiERezultat. The remaining helpers swap decimal
' separators and convert file contents to and from Base64.
Imports System.Math
Imports System.IO
Imports System.Net.Sockets
Imports System.Threading
Imports System.Timers
Imports ADODB
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text

Partial Module modTelreNix
    ''' <summary>
    ''' g_INI holds the whole INI text with "[]" appended, so every section read below has a
    ''' following "[" to end at.
    ''' </summary>
    Public g_INIPath, g_INI As String
    Public SQLServerName, DBName, saPWD As String
    Public g_Protocol As String
    Public g_LogFolder As String
    Public g_LogRbr As Long
    Public g_FormatIspisivanjaLabRezultata As String
    Public g_RefVrednostiStilStampe As String
    Public g_RefVrednostiStilStampeNule As String
    Public g_StilStampeNule As String
    Public g_StilStampeRezultataBHMParametara As String
    Public g_TekstZaNeizmerenParametar As String
    Public g_TekstZaNeverifikovanParametar As String
    ''' <summary>
    ''' Milliseconds. It is 30000 when the setting is missing or zero, and at most 120000.
    ''' </summary>
    Public g_TimerInterval As Long
    ''' <summary>
    ''' Milliseconds. It is 60000 when the setting is missing or zero, and at most 120000.
    ''' </summary>
    Public g_TimerCheckInterval As Long
    Public g_TimerCheckCount As Long
    Public g_VerifikacijaHitanDelay As Long
    Public g_VerifikacijaCriticalDelay As Long
    Public g_StampaHitanDelay As Long
    Public g_StampaCriticalDelay As Long
    Public g_sRezEncoding As String
    Public g_NumberDecimalSeparator As String
    Public g_DateFormat As String
    Public g_TimeFormat As String
    ''' <summary>
    ''' True only while ObradamvTimera is running, so other code can tell that a tick is in
    ''' progress.
    ''' </summary>
    Public bInTimer As Boolean
    Public g_RezultatParametarAnaliza, g_UputParametarAnaliza As String
    ''' <summary>
    ''' A disconnected client-side recordset with two nullable integer fields, built once in Pocetak
    ''' and kept for the life of the process.
    ''' </summary>
    Public g_rsPartial As ADODB.Recordset
    ''' <summary>
    ''' A tick counter that cycles from 0 to 99. ObradamvTimera uses it to rotate the log and to
    ''' choose which candidate set to fetch.
    ''' </summary>
    Private m_bCheck As Long
    Public Sub Pocetak()
        Dim tmpStr As String
        Dim sNow As String
        Dim sSTR, sSync, sBuff As String
        ' A single timestamp names both archive subfolders, so logs moved at the same start share
        ' one folder name.
        sNow = Format(Now, "yyyyMMddHHmmss")
        ' The separator and formats are captured once here, and ZTZ relies on
        ' g_NumberDecimalSeparator afterwards.
        g_NumberDecimalSeparator = Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator.ToString
        g_DateFormat = Thread.CurrentThread.CurrentCulture.DateTimeFormat.ShortDatePattern.ToString
        g_TimeFormat = Thread.CurrentThread.CurrentCulture.DateTimeFormat.LongTimePattern.ToString()
        bInTimer = False
        InitConst()
        ''Inicijalizacija LOG-a
        g_LogRbr = 1
        g_LogFolder = zrRTrim(System.AppDomain.CurrentDomain.BaseDirectory, "\", ";", False) & "\LOGREZ"
        Dim sArhLogFolderName As String = g_LogFolder & "\" & sNow
        If Not System.IO.Directory.Exists(g_LogFolder) Then
            System.IO.Directory.CreateDirectory(g_LogFolder)
        End If
        If Not System.IO.Directory.Exists(sArhLogFolderName) Then
            System.IO.Directory.CreateDirectory(sArhLogFolderName)
        End If
        ' Only top-level *.LOG files are moved. Earlier archive subfolders stay where they are, so
        ' each start adds one new folder.
        For Each sLogFilePath As String In IO.Directory.GetFiles(g_LogFolder, "*.LOG", SearchOption.TopDirectoryOnly)
            My.Computer.FileSystem.MoveFile(sLogFilePath, sArhLogFolderName & "\" & Path.GetFileName(sLogFilePath))
        Next
        g_LogFile = g_LogFolder & "\TELRENIX" & Format(g_LogRbr, "0000") & ".LOG"
        ' Kill fails when the file does not exist, and On Error Resume Next lets the first start
        ' continue anyway.
        On Error Resume Next
        Kill(g_LogFile)
        On Error GoTo 0

        ''Inicijalizacija LOG-a poruka rezultata
        g_LogRezMsgRbr = 1
        g_LogRezMsgFolder = zrRTrim(System.AppDomain.CurrentDomain.BaseDirectory, "\", ";", False) & "\LOGREZMSG"
        sArhLogFolderName = g_LogRezMsgFolder & "\" & sNow
        If Not System.IO.Directory.Exists(g_LogRezMsgFolder) Then
            System.IO.Directory.CreateDirectory(g_LogRezMsgFolder)
        End If
        If Not System.IO.Directory.Exists(sArhLogFolderName) Then
            System.IO.Directory.CreateDirectory(sArhLogFolderName)
        End If
        For Each sLogFilePath As String In IO.Directory.GetFiles(g_LogRezMsgFolder, "*.LOG", SearchOption.TopDirectoryOnly)
            My.Computer.FileSystem.MoveFile(sLogFilePath, sArhLogFolderName & "\" & Path.GetFileName(sLogFilePath))
        Next
        g_LogRezMsgFile = g_LogRezMsgFolder & "\HELREZMSG" & Format(g_LogRezMsgRbr, "0000") & ".LOG"
        On Error Resume Next
        Kill(g_LogRezMsgFile)
        On Error GoTo 0

        ''Citanje INI parametara
        g_INIPath = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TELRENIX.INI")
        ' Each section extracted below gets vbCrLf appended so that its last key line also ends
        ' with the vbCrLf that key lookups stop at.
        g_INI = File.ReadAllText(g_INIPath) & vbCrLf & "[]"
        SQLServer = 1
        sSTR = msSegment(g_INI, "[NEXTLAB]", "[", False, 0) & vbCrLf
        sSync = msSegment(g_INI, "[HELIANT]", "[", False, 0) & vbCrLf
        sBuff = msSegment(g_INI, "[OPTIONS]", "[", False, 0) & vbCrLf

        tmpStr = msSegment(sBuff, "Log=", vbCrLf, False, 1)
        ' An empty or missing Log= value turns logging on. This code only ever sets g_bLog to True
        ' and never to False.
        If UCase(tmpStr) = "TRUE" Or UCase(tmpStr) = "D" Or tmpStr = "" Then
            g_bLog = True
        End If

        g_Protocol = msSegment(sSync, "Protocol=", vbCrLf, False, 0)

        tmpStr = msSegment(sBuff, "ReceiveAnswerTimeOut=", vbCrLf, False, 0)
        ' Val returns 0 for missing or non-numeric text, which selects the default. For example,
        ' "120" becomes 120000 ms, and "5000" is capped at 1800000 ms.
        g_ReceiveAnswerTimeOut = Val(tmpStr)
        If g_ReceiveAnswerTimeOut = 0 Then
            g_ReceiveAnswerTimeOut = 600000
        Else
            g_ReceiveAnswerTimeOut = Val(tmpStr) * 1000
            If g_ReceiveAnswerTimeOut > 30 * 60 * 1000 Then g_ReceiveAnswerTimeOut = 30 * 60 * 1000
        End If

        tmpStr = msSegment(sBuff, "TimerInterval=", vbCrLf, False, 0)
        g_TimerInterval = Val(tmpStr)
        If g_TimerInterval = 0 Then
            g_TimerInterval = 30000
        Else
            g_TimerInterval = Val(tmpStr) * 1000
            If g_TimerInterval > 120000 Then g_TimerInterval = 120000
        End If

        tmpStr = msSegment(sBuff, "TimerCheckInterval=", vbCrLf, False, 0)
        g_TimerCheckInterval = Val(tmpStr)
        If g_TimerCheckInterval = 0 Then
            g_TimerCheckInterval = 60000
        Else
            g_TimerCheckInterval = Val(tmpStr) * 1000
            If g_TimerCheckInterval > 120000 Then g_TimerCheckInterval = 120000
        End If

        ' This gives the number of check intervals that fit in the answer timeout, plus two. With
        ' the defaults, 600000 / 60000 + 2 = 12. With the caps, 1800000 / 120000 + 2 = 17.
        If g_ReceiveAnswerTimeOut > g_TimerCheckInterval Then
            g_TimerCheckCount = (g_ReceiveAnswerTimeOut / g_TimerCheckInterval) + 2
        Else
            g_TimerCheckCount = 2
        End If
        ' The protocol is normalized to "0", "1" or empty. TCP maps to "0", UDP maps to "1", and
        ' any other text also becomes "0".
        If g_Protocol <> "0" And g_Protocol <> "1" And g_Protocol <> "" And g_Protocol <> "TCP" And g_Protocol <> "UDP" Then
            g_Protocol = "0"
        End If
        If g_Protocol = "TCP" Then
            g_Protocol = "0"
        End If
        If g_Protocol = "UDP" Then
            g_Protocol = "1"
        End If
        g_LocalIP = msSegment(sSync, "LocalIP=", vbCrLf, False, 0)
        g_RemoteIP = msSegment(sSync, "RemoteIP=", vbCrLf, False, 0)
        g_RemotePort = msSegment(sSync, "RemotePort=", vbCrLf, False, 0)
        SQLServerName = ""
        SQLServerName = msSegment(sSTR, "SQLServer=", vbCrLf, False, 0)
        DBName = msSegment(sSTR, "DBName=", vbCrLf, False, 0)
        saPWD = msSegment(sSTR, "saPWD=", vbCrLf, False, 0)

        tmpStr = msSegment(sBuff, "VerifikacijaDelay=", vbCrLf, False, 0)
        g_VerifikacijaDelay = Val(tmpStr)
        ' A delay above 60 is divided by 60, so 120 becomes 2. The result is later subtracted as
        ' minutes on each tick.
        If g_VerifikacijaDelay > 60 Then
            g_VerifikacijaDelay = g_VerifikacijaDelay / 60
        End If
        tmpStr = msSegment(sBuff, "VerifikacijaHitanDelay=", vbCrLf, False, 0)
        g_VerifikacijaHitanDelay = Val(tmpStr)
        If g_VerifikacijaHitanDelay > 60 Then
            g_VerifikacijaHitanDelay = g_VerifikacijaHitanDelay / 60
        End If
        tmpStr = msSegment(sBuff, "VerifikacijaCriticalDelay=", vbCrLf, False, 0)
        g_VerifikacijaCriticalDelay = Val(tmpStr)
        If g_VerifikacijaCriticalDelay > 60 Then
            g_VerifikacijaCriticalDelay = g_VerifikacijaCriticalDelay / 60
        End If

        tmpStr = msSegment(sBuff, "StampaDelay=", vbCrLf, False, 0)
        g_StampaDelay = Val(tmpStr)
        If g_StampaDelay > 60 Then
            g_StampaDelay = g_StampaDelay / 60
        End If
        tmpStr = msSegment(sBuff, "StampaHitanDelay=", vbCrLf, False, 0)
        g_StampaHitanDelay = Val(tmpStr)
        If g_StampaHitanDelay > 60 Then
            g_StampaHitanDelay = g_StampaHitanDelay / 60
        End If
        tmpStr = msSegment(sBuff, "StampaCriticalDelay=", vbCrLf, False, 0)
        g_StampaCriticalDelay = Val(tmpStr)
        If g_StampaCriticalDelay > 60 Then
            g_StampaCriticalDelay = g_StampaCriticalDelay / 60
        End If
        ' When neither delay is configured, verification falls back to 15 minutes for normal and
        ' critical and 2 for urgent, and print delays stay zero.
        If g_StampaDelay = 0 And g_VerifikacijaDelay = 0 Then
            g_StampaHitanDelay = 0
            g_StampaCriticalDelay = 0
            g_VerifikacijaDelay = 15
            g_VerifikacijaHitanDelay = 2
            g_VerifikacijaCriticalDelay = 15
        End If
        ' The urgent delay defaults to 2, the critical delay defaults to the normal delay, and
        ' neither may exceed the normal delay. For example, a normal delay of 1 with no urgent
        ' delay gives 2, which is then capped to 1.
        If g_VerifikacijaDelay <> 0 Then
            If g_VerifikacijaHitanDelay = 0 Then g_VerifikacijaHitanDelay = 2
            If g_VerifikacijaCriticalDelay = 0 Then g_VerifikacijaCriticalDelay = g_VerifikacijaDelay
            If g_VerifikacijaHitanDelay > g_VerifikacijaDelay Then
                g_VerifikacijaHitanDelay = g_VerifikacijaDelay
            End If
            If g_VerifikacijaCriticalDelay > g_VerifikacijaDelay Then
                g_VerifikacijaCriticalDelay = g_VerifikacijaDelay
            End If
        End If
        If g_StampaDelay <> 0 Then
            If g_StampaHitanDelay = 0 Then g_StampaHitanDelay = 2
            If g_StampaCriticalDelay = 0 Then g_StampaCriticalDelay = g_StampaDelay
            If g_StampaHitanDelay > g_StampaDelay Then
                g_StampaHitanDelay = g_StampaDelay
            End If
            If g_StampaCriticalDelay > g_StampaDelay Then
                g_StampaCriticalDelay = g_StampaDelay
            End If
        End If

        g_UputParametarAnaliza = msSegment(sBuff, "UputParametarAnaliza=", vbCrLf, False, 0)
        g_RezultatParametarAnaliza = msSegment(sBuff, "RezultatParametarAnaliza=", vbCrLf, False, 0)
        g_sRezEncoding = msSegment(sBuff, "RezEncoding=", vbCrLf, False, 0)
        g_sAdditionalWHERE = msSegment(sBuff, "AdditionalWHERE=", vbCrLf, False, 0)
        tmpStr = msSegment(sBuff, "SendPDF=", vbCrLf, False, 0)
        ' Only "D" or "TRUE", in any case, enables sending PDFs. Anything else, including an empty
        ' value, disables it.
        If UCase(tmpStr) = "D" Or UCase(tmpStr) = "TRUE" Then
            g_bSendPDF = True
        Else
            g_bSendPDF = False
        End If

        WF(g_LogFile, Now & " Počeo...NumberDecimalSeparator= " & g_NumberDecimalSeparator & " DateFormat= " & g_DateFormat & " TimeFormat= " & g_TimeFormat & " SendPDF=" & g_bSendPDF & " AdditionalWHERE=" & g_sAdditionalWHERE)

        ' kreiranje parcijalnog recordset-a
        g_rsPartial = New ADODB.Recordset
        g_rsPartial.Fields.Append("IIDPosete", ADODB.DataTypeEnum.adInteger, , FieldAttributeEnum.adFldIsNullable Or FieldAttributeEnum.adFldMayBeNull)
        g_rsPartial.Fields.Append("BrojPokusaja", ADODB.DataTypeEnum.adInteger, , FieldAttributeEnum.adFldIsNullable Or FieldAttributeEnum.adFldMayBeNull)
        g_rsPartial.CursorLocation = CursorLocationEnum.adUseClient
        g_rsPartial.CursorType = CursorTypeEnum.adOpenStatic
        g_rsPartial.LockType = LockTypeEnum.adLockOptimistic
        ' Open is called without a connection, so rows live only in memory and can be added and
        ' edited through the client-side optimistic cursor.
        g_rsPartial.Open()
    End Sub

    Public Sub ObradamvTimera(ByVal pSender As Object, ByVal pArgs As ElapsedEventArgs, ByRef mvTimer As System.Timers.Timer)
        bInTimer = True
        ' Resetting at 100 makes the Mod 100 test true exactly once per 100 ticks. That starts a
        ' new numbered log file, which wraps back to 1 after 10000.
        m_bCheck = m_bCheck + 1
        If m_bCheck >= 100 Then m_bCheck = 0
        If m_bCheck Mod 100 = 0 Then
            g_LogRbr = g_LogRbr + 1
            If g_LogRbr >= 10001 Then g_LogRbr = 1
            g_LogFile = g_LogFolder & "\TELRENIX" & Format(g_LogRbr, "0000") & ".LOG"
            On Error Resume Next
            Kill(g_LogFile)
            On Error GoTo 0
        End If

        WF(g_LogFile, Now & " ConnTimer Otvaranje konekcije na NexTLAB bazu...")
        ' If the connection fails, the settings, cutoffs and sending below are skipped, and only
        ' the Else branch at the end runs.
        g_bConnOpen = OpenConn()
        'pregled verifikovanosti rezultata
        If g_bConnOpen = True Then
            app_init()
            ' These values are re-read on every tick, so database changes take effect without a
            ' restart. Appending "" keeps each one a string.
            g_FormatIspisivanjaLabRezultata = zrGetFieldValue("Vrednost", "GeneralSekcijaParametara", "Parametar='FormatIspisivanjaLabRezultata'", conn, SQLServer, "").ToString() & ""
            g_RefVrednostiStilStampe = zrGetFieldValue("Vrednost", "GeneralSekcijaParametara", "Parametar='RefVrednostiStilStampe'", conn, SQLServer, "").ToString() & ""
            g_RefVrednostiStilStampeNule = zrGetFieldValue("Vrednost", "GeneralSekcijaParametara", "Parametar='RefVrednostiStilStampeNule'", conn, SQLServer, "").ToString() & ""
            g_StilStampeNule = zrGetFieldValue("Vrednost", "GeneralSekcijaParametara", "Parametar='StilStampeNule'", conn, SQLServer, "").ToString() & ""
            g_StilStampeRezultataBHMParametara = zrGetFieldValue("Vrednost", "GeneralSekcijaParametara", "Parametar='StilStampeRezultataBHMParametara'", conn, SQLServer, "").ToString() & ""
            g_TekstZaNeizmerenParametar = zrGetFieldValue("Vrednost", "GeneralSekcijaParametara", "Parametar='TekstZaNeizmerenParametar'", conn, SQLServer, "").ToString() & ""
            g_TekstZaNeverifikovanParametar = zrGetFieldValue("Vrednost", "GeneralSekcijaParametara", "Parametar='TekstZaNeverifikovanParametar'", conn, SQLServer, "").ToString() & ""
            WF(g_LogFile, "Format numeričkih vrednosti iz GSP: " & g_FormatIspisivanjaLabRezultata)

            Dim rsSlanje As ADODB.Recordset
            ' One captured time is used for all six cutoffs so they stay consistent. For example,
            ' at 10:30 a 15-minute delay gives 10:15. A zero delay leaves its cutoff empty.
            Dim dVreme As DateTime = DateTime.Now
            g_VremeVerifikacijeDo = ""
            g_VremeVerifikacijeHitanDo = ""
            g_VremeVerifikacijeCriticalDo = ""
            g_VremeStampeDo = ""
            g_VremeStampeHitanDo = ""
            g_VremeStampeCriticalDo = ""
            If g_VerifikacijaDelay <> 0 Then
                g_VremeVerifikacijeDo = DateAdd(DateInterval.Minute, -g_VerifikacijaDelay, dVreme).ToString()
            End If
            If g_VerifikacijaHitanDelay <> 0 Then
                g_VremeVerifikacijeHitanDo = DateAdd(DateInterval.Minute, -g_VerifikacijaHitanDelay, dVreme).ToString()
            End If
            If g_VerifikacijaCriticalDelay <> 0 Then
                g_VremeVerifikacijeCriticalDo = DateAdd(DateInterval.Minute, -g_VerifikacijaCriticalDelay, dVreme).ToString()
            End If
            If g_StampaDelay <> 0 Then
                g_VremeStampeDo = DateAdd(DateInterval.Minute, -g_StampaDelay, dVreme).ToString()
            End If
            If g_StampaHitanDelay <> 0 Then
                g_VremeStampeHitanDo = DateAdd(DateInterval.Minute, -g_StampaHitanDelay, dVreme).ToString()
            End If
            If g_StampaCriticalDelay <> 0 Then
                g_VremeStampeCriticalDo = DateAdd(DateInterval.Minute, -g_StampaCriticalDelay, dVreme).ToString()
            End If

            ' Every fifth tick, including count 0, fetches the 'R','D','T' set. Ticks divisible by
            ' 9 but not 5 (9, 18, 27, 36) fetch 'P'. All other ticks try '','I','D','O' first.
            If m_bCheck Mod 5 = 0 Then
                rsSlanje = DajKandidateZaESlanje(0, "'R','D','T'")
            ElseIf m_bCheck Mod 9 = 0 Then
                rsSlanje = DajKandidateZaESlanje(0, "'P'")
            Else
                rsSlanje = DajKandidateZaESlanje(0, "'','I','D','O'")
                ' This falls back to the 'R','D','T' set when the first query returns a closed or
                ' empty recordset, so a quiet tick still does work.
                If rsSlanje.State <> 1 OrElse rsSlanje.RecordCount = 0 Then rsSlanje = DajKandidateZaESlanje(0, "'R','D','T'")
            End If
            If Not rsSlanje Is Nothing Then
                ' State 1 is the ADODB open state. Only an open recordset with rows is sent, and
                ' any open one is closed here.
                If rsSlanje.State = 1 Then
                    If rsSlanje.RecordCount > 0 Then
                        PosaljiERezultat(rsSlanje)
                    End If
                    rsSlanje.Close()
                End If
            End If
            rsSlanje = Nothing
        Else
            ' This is the only branch where the tick itself re-enables the timer and reapplies
            ' g_TimerInterval, which keeps retrying after a connection failure.
            mvTimer.Enabled = True
            mvTimer.Interval = g_TimerInterval
            mvTimer.Start()
        End If
        bInTimer = False
    End Sub

    ''' <summary>
    ''' Converts between "." and "," for the current culture's decimal separator. With ",", the two
    ''' are swapped through Chr(1), so "1,234.5" becomes "1.234,5". With ".", commas are removed, so
    ''' "1,234.5" becomes "1234.5". Other separators leave the text unchanged.
    ''' </summary>
    Public Function ZTZ(ByVal sBroj As String) As String
        If g_NumberDecimalSeparator = "," Then
            sBroj = Replace(sBroj, ".", Chr(1))
            sBroj = Replace(sBroj, ",", ".")
            sBroj = Replace(sBroj, Chr(1), ",")
        ElseIf g_NumberDecimalSeparator = "." Then
            sBroj = Replace(sBroj, ",", "")
        End If
        ZTZ = sBroj
    End Function

    ''' <summary>
    ''' Encodes the text to UTF-8 bytes and decodes it with the same encoding. GetBytes adds no
    ''' byte-order mark, so well-formed text comes back with the same characters.
    ''' </summary>
    Function ConvertToUTF8(ByVal str As String) As String
        Dim encoding As New UTF8Encoding(True)
        Dim bytes() As Byte = encoding.GetBytes(str)
        Return encoding.GetString(bytes)
    End Function

    ''' <summary>
    ''' Reads the whole source as Base64 text, decodes it, and writes the bytes to destFile,
    ''' replacing any existing file. Malformed Base64 throws before the destination is touched.
    ''' </summary>
    Public Sub DecodeFile(ByVal srcFile As String, ByVal destFile As String)
        Dim sr As New StreamReader(srcFile)
        Dim encodeString As String = sr.ReadToEnd
        sr.Close()

        Dim newFileBytes() As Byte = System.Convert.FromBase64String(encodeString)

        If System.IO.File.Exists(destFile) = True Then System.IO.File.Delete(destFile)

        Dim writer As New FileStream(destFile, FileMode.Create)
        writer.Write(newFileBytes, 0, newFileBytes.Length)
        writer.Close()

    End Sub
    ''' <summary>
    ''' Reads the source file into a byte array sized to its length, converts it to Base64, writes
    ''' the string to destfile only when a path is given, and always returns the string. An empty
    ''' file yields an empty string.
    ''' </summary>
    Public Function EncodeFile(ByVal srcFile As String, ByVal destfile As String) As String
        Dim reader As New FileStream(srcFile, FileMode.Open, FileAccess.Read, FileShare.Read)

        Dim byteData(CInt(reader.Length) - 1) As Byte
        reader.Read(byteData, 0, CInt(reader.Length))
        reader.Close()


        Dim encodedString As String
        encodedString = System.Convert.ToBase64String(byteData)
        If destfile <> "" Then
            Dim fs As New StreamWriter(destfile, False)
            fs.Write(encodedString)
            fs.Close()
        End If

        Return encodedString

    End Function
End Module
