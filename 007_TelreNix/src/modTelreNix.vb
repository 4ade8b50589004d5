' Sends a text message over TCP and sorts the framed reply into a status, alongside helpers for
' copying ADO recordset field layouts, random digit strings with an optional mod-11 check digit,
' per-table key counters kept in a database table, JMBG checking and decoding, and SQL date
' literals. Callers must set the module's public fields before SendMsg runs, because it reads the
' remote address, port, timeout, frame markers and log paths from them. dbGetKey uses zrRnd for
' its short retry pauses and may replace the caller's connection through its ByRef argument.
' CheckJMBG combines CheckMod11JMBG with JMBG2Date.
Option Explicit On
Imports System.Net.Sockets
Imports System.Net
Imports System.Text
Imports System.Threading

Partial Module modTelreNix

#Region "Variables"

    Public ACK As String
    ''' <summary>
    ''' Line-break marker: it follows EB to close a reply frame, and it splits the framed reply into
    ''' segments in SendMsg.
    ''' </summary>
    Public cR As String

    ''' <summary>
    ''' Field separator inside reply segments; a segment counts as an acknowledgement only if it
    ''' starts with "MSH" followed by this separator.
    ''' </summary>
    Public SPIPE As String

    ''' <summary>
    ''' SendMsg takes the first occurrence of SB in the accumulated reply as the start of a frame.
    ''' </summary>
    Public SB As String
    ''' <summary>
    ''' A frame ends at the first EB that is immediately followed by cR, at or after SB.
    ''' </summary>
    Public EB As String

    ''' <summary>
    ''' When not empty, SendMsg uses the address equal to this text from the addresses DNS returns
    ''' for g_RemoteIP; when empty or unmatched, it uses the first returned address.
    ''' </summary>
    Public g_LocalIP As String
    Public g_RemoteIP As String
    ''' <summary>
    ''' Converted with CInt when the endpoint is built, so it must hold a whole number within the
    ''' valid port range.
    ''' </summary>
    Public g_RemotePort As String
    Public g_LogFile As String  'ime na logot
    ''' <summary>
    ''' Folder for the per-message logs; SendMsg writes each outgoing message to g_LogRezMsgFile and
    ''' then moves that variable to the next numbered name in this folder.
    ''' </summary>
    Public g_LogRezMsgFolder As String
    Public g_LogRezMsgFile As String
    ''' <summary>
    ''' SendMsg keeps it between 1 and 10000; 10000 formats as five digits, while smaller numbers
    ''' are padded to four.
    ''' </summary>
    Public g_LogRezMsgRbr As Long               'Broj (vo g_LogRezMsgFolder)
    ''' <summary>
    ''' Used in milliseconds as the socket's ReceiveTimeout, and divided by 1000 to bound the whole
    ''' receive loop in seconds.
    ''' </summary>
    Public g_ReceiveAnswerTimeOut As Long       'Vreme za koe ke se ceka odgovor

#End Region

    ''' <summary>
    ''' Returns "CONFIRMED", "PARTIAL" or "REFUSED"; failed connects and incomplete replies give
    ''' "REFUSED" instead of raising, but Dns.GetHostEntry runs before any error trap, so a name
    ''' that cannot be resolved raises to the caller.
    ''' </summary>
    Public Function SendMsg(ByVal sMsg As String) As String
        Dim lErr As Long, sErr As String, sMsg1 As String
        Dim sComStatus As String, sAnswer As String, iST As Integer, iST1 As Integer, s As String

        Dim b_IP_address As IPAddress
        Dim ipHostInfo As IPHostEntry = Dns.GetHostEntry(g_RemoteIP)
        Dim remoteEndPoint As IPEndPoint
        Dim sender As Socket

        ' Declared with upper bound 32000, so each Receive can fill up to 32001 bytes; longer
        ' replies arrive over several passes of the loop.
        Dim Bytes(32000) As Byte


        sMsg1 = sMsg

        sComStatus = ""

        b_IP_address = ipHostInfo.AddressList(0)

        If g_LocalIP <> "" Then
            For i As Integer = 0 To ipHostInfo.AddressList.Count() - 1
                If ipHostInfo.AddressList(i).ToString() = g_LocalIP Then
                    b_IP_address = ipHostInfo.AddressList(i)
                    Exit For
                End If
            Next i
        End If 'If g_LocalIP <> "" Then

        remoteEndPoint = New IPEndPoint(b_IP_address, CInt(g_RemotePort))

        ' The socket takes the family of the chosen address, IPv4 or IPv6.
        sender = New Socket(b_IP_address.AddressFamily, SocketType.Stream, ProtocolType.Tcp)
        WF(g_LogFile, Now & " ipHostInfo.HostName=" & ipHostInfo.HostName & " RemoteIP=" & g_RemoteIP & " RemotePort=" & g_RemotePort & " LocalIP=" & b_IP_address.ToString())
        sender.ReceiveTimeout = g_ReceiveAnswerTimeOut
        ' Connect errors are captured in lErr and sErr instead of raising, so a refused or
        ' unreachable host ends as "REFUSED" through Zavrsi, which still closes the socket.
        On Error Resume Next
        sender.Connect(remoteEndPoint)
        lErr = Err.Number
        sErr = Err.Description
        On Error GoTo 0

        If lErr = 0 Then
            WF(g_LogFile, Now & " Connected " & sender.RemoteEndPoint.ToString())
        Else
            WF(g_LogFile, Now & " Error " & lErr & " - " & sErr)
            sComStatus = "REFUSED" 'Connection lost
            GoTo Zavrsi
        End If

        Dim aSendBytes() As Byte = Encoding.ASCII.GetBytes(sMsg1)
        Dim dtSend As Date
        ' The message goes to the current log file first; only then is the counter advanced and
        ' the next name built, e.g. counter 10000 becomes 10001, wraps to 1 and gives
        ' HELREZMSG0001.LOG.
        WF(g_LogRezMsgFile, sMsg1)
        g_LogRezMsgRbr = g_LogRezMsgRbr + 1
        If g_LogRezMsgRbr >= 10001 Then
            g_LogRezMsgRbr = 1
        End If
        g_LogRezMsgFile = g_LogRezMsgFolder & "\HELREZMSG" & Format(g_LogRezMsgRbr, "0000") & ".LOG"
        ' Any old file with the next name is deleted in advance, with errors such as a missing
        ' file ignored, so the following message starts a fresh log.
        On Error Resume Next
        Kill(g_LogRezMsgFile)
        On Error GoTo 0
        Call ShowTransferUpu("", sMsg1)
        sender.Send(aSendBytes)

        dtSend = Now
        sAnswer = ""
        WF(g_LogFile, Now & " Receiving...")
        ' Bytes keep being appended to sAnswer until a complete frame is present or the seconds
        ' since sending reach g_ReceiveAnswerTimeOut/1000; with a 5000 ms timeout the loop stops
        ' once DateDiff reports 5 whole seconds.
        Do
            sender.ReceiveTimeout = g_ReceiveAnswerTimeOut
            ' A read that times out counts as no bytes read; the timeout branch below ends the loop.
            Dim l_NumberOfBytes As Integer = 0
            On Error Resume Next
            l_NumberOfBytes = sender.Receive(Bytes)
            On Error GoTo 0
            Dim sDataIn As String = "", i As Long
            sComStatus = ""
            iST = 0
            iST1 = 0

            If l_NumberOfBytes > 0 Then

                For i = 0 To l_NumberOfBytes - 1
                    ' Each byte becomes one character through Chr, so bytes map one to one rather
                    ' than being decoded as a multi-byte text.
                    sDataIn = sDataIn & Chr(Bytes(i))
                Next i
                sAnswer = sAnswer & sDataIn
                WF(g_LogFile, ReplaceConst(sAnswer))

            End If

            ' iST1 is searched from iST, so an end marker before the start marker is ignored; iST1
            ' stays 0 when no end is found, and the iST1 <= iST test treats that as incomplete.
            iST = InStr(1, sAnswer, SB)
            If iST > 0 Then
                iST1 = InStr(iST, sAnswer, EB & cR)
            End If

            If (iST = 0) Or (iST1 <= iST) Then
                If DateDiff(DateInterval.Second, dtSend, Now) < g_ReceiveAnswerTimeOut / 1000 Then
                    WF(g_LogFile, Now & " Nastavlja Receiving...")
                Else
                    Exit Do
                End If
            Else
                Exit Do
            End If
        Loop
        ' This is the same test as in the loop; an incomplete frame here means the time ran out.
        If (iST = 0) Or (iST1 <= iST) Then
            WF(g_LogFile, Now & " Isteklo preko " & g_ReceiveAnswerTimeOut / 1000 & " sec, Refused")

            sComStatus = "REFUSED" 'Connection lost - Nema odgovor
            GoTo Zavrsi
        End If
        ' Keeps only the text between the markers: with SB at position 1 and EB & cR at position
        ' 20, s holds characters 2 to 19.
        s = Left(sAnswer, iST1 - 1)
        s = Mid(s, iST + 1)
        If Left(s, 3) = "MSH" Then
            Dim aSS() As String, iiS As Integer
            ' Each cR-separated segment is checked in order; the first acknowledgement segment
            ' sets the result and stops the scan, while any other non-empty segment sets
            ' "REFUSED", which a later acknowledgement segment can still override.
            aSS = Split(s, cR)
            For iiS = LBound(aSS) To UBound(aSS)
                s = aSS(iiS)
                If Len(s) <> 0 Then
                    Select Case True
                        ' An acknowledgement needs word 9 equal to "ACK" (exact case) and word 15
                        ' equal to "Message accepted" ignoring case, both taken with zrWord and
                        ' SPIPE; word 16 then decides between PARTIAL and CONFIRMED.
                        Case Left(s, 4) = ("MSH" & SPIPE) And zrWord(s, 9, SPIPE, CompareMethod.Binary) = "ACK" And UCase(zrWord(s, 15, SPIPE, CompareMethod.Binary)) = UCase("Message accepted")
                            If UCase(zrWord(s, 16, SPIPE, CompareMethod.Binary)) = UCase("Message denied") Then
                                sComStatus = "PARTIAL"
                                Exit For
                            Else
                                sComStatus = "CONFIRMED"
                                Exit For
                            End If
                        Case Else
                            sComStatus = "REFUSED"
                    End Select
                End If
            Next iiS
        Else
            sComStatus = "REFUSED" 'Connection lost - Nema MSH odgovor
        End If
Zavrsi:
        ' Shutdown and Close errors are only logged, so cleanup never changes the status already
        ' chosen; Err is cleared between the two calls so Close's error is not mixed up with
        ' Shutdown's.
        On Error Resume Next
        sender.Shutdown(SocketShutdown.Both)
        lErr = Err.Number
        sErr = Err.Description
        Err.Clear()
        If lErr <> 0 Then
            WF(g_LogFile, Now & "sender.Shutdown   Error " & lErr & " - " & sErr)
        End If
        Err.Clear()
        sender.Close()
        lErr = Err.Number
        sErr = Err.Description
        Err.Clear()
        If lErr <> 0 Then
            WF(g_LogFile, Now & "sender.Close   Error " & lErr & " - " & sErr)
        End If
        On Error GoTo 0
        WF(g_LogFile, Now & " Ret=" & sComStatus)
        SendMsg = sComStatus

    End Function

    ''' <summary>
    ''' Appends a field for each selected source field to rsDest, or to a new client-side static
    ''' recordset, mapping some types and attributes; no rows are copied. sFields is a ';'-separated
    ''' list compared case-insensitively with the prefixed name, so with sPrefiks "X_" the list must
    ''' name "X_ID", not "ID".
    ''' </summary>
    Public Function zrCopyRsStructure(ByVal rsSource As ADODB.Recordset, Optional ByVal sFields As String = "", Optional ByVal rsDest As ADODB.Recordset = Nothing, Optional ByVal sPrefiks As String = "") As ADODB.Recordset
        Dim lp As Integer, s As String, lErr As Long, DT As ADODB.DataTypeEnum, SZ As Long, rs As ADODB.Recordset
        'ako rsDest nema then se kreira vo ovaa procedura a ako ima setira se neshto vo nego
        ' vo sFields moze da bidi prazen string so sto ednostavn se zema cela struktura na rsSource
        ' sFields moze da se zadade so PREFIKS (sPrefiks)
        If rsDest Is Nothing Then
            rs = New ADODB.Recordset
            rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            rs.CursorType = ADODB.CursorTypeEnum.adOpenStatic
            rs.LockType = ADODB.LockTypeEnum.adLockOptimistic
            ' The source's Source text is copied when it can be read; a failure is ignored.
            On Error Resume Next
            rs.Source = rsSource.Source.ToString()
            lErr = Err.Number
            On Error GoTo 0
        Else
            rs = rsDest
        End If

        For lp = 0 To rsSource.Fields.Count - 1
            s = sPrefiks & rsSource.Fields.Item(lp).Name
            DT = rsSource.Fields.Item(lp).Type
            SZ = rsSource.Fields.Item(lp).DefinedSize
            ' Wrapping both sides in ';' makes the match whole-name: the list "ID;NAME" becomes
            ' ";ID;NAME;", which contains ";ID;" but not ";I;".
            If sFields = "" Or InStr(";" & UCase(sFields) & ";", ";" & UCase(s) & ";") > 0 Then


                ' Numeric becomes an 8-byte integer type, variable numeric becomes double and
                ' chapter becomes variant; variable-length strings shorter than 10 are widened to
                ' 255.
                Select Case DT
                    Case ADODB.DataTypeEnum.adNumeric
                        DT = ADODB.DataTypeEnum.adInteger
                        SZ = 8

                    Case ADODB.DataTypeEnum.adChapter
                        DT = ADODB.DataTypeEnum.adVariant
                        SZ = 0

                    Case ADODB.DataTypeEnum.adVarNumeric
                        DT = ADODB.DataTypeEnum.adDouble
                        SZ = 8

                    Case ADODB.DataTypeEnum.adVarChar, ADODB.DataTypeEnum.adVarWChar
                        If SZ < 10 Then SZ = 255

                    Case Else

                End Select

                ' Integer division then Mod 2 tests one bit of the attributes: attributes 100 give
                ' 100 \ 4 = 25, which is odd, so bit value 4 is set and the source attributes are
                ' kept with both nullable flags added.
                If rsSource.Fields.Item(lp).Attributes \ 4 Mod 2 = 1 Then
                    ' Append errors are ignored, so a field that cannot be appended, such as one
                    ' whose name rsDest already has, is left out without notice.
                    On Error Resume Next
                    rs.Fields.Append(s, DT, SZ, rsSource.Fields.Item(lp).Attributes Or ADODB.FieldAttributeEnum.adFldMayBeNull Or ADODB.FieldAttributeEnum.adFldIsNullable)
                    On Error GoTo 0
                Else
                    ' With bit value 8192 set and bit value 4 clear, the source attributes are
                    ' dropped and only adFldUpdatable is given; otherwise the source attributes
                    ' gain updatable and both nullable flags.
                    If rsSource.Fields.Item(lp).Attributes \ 8192 Mod 2 = 1 Then
                        On Error Resume Next
                        rs.Fields.Append(s, DT, SZ, ADODB.FieldAttributeEnum.adFldUpdatable)
                        On Error GoTo 0
                    Else
                        On Error Resume Next
                        rs.Fields.Append(s, DT, SZ, rsSource.Fields.Item(lp).Attributes Or ADODB.FieldAttributeEnum.adFldUpdatable Or ADODB.FieldAttributeEnum.adFldMayBeNull Or ADODB.FieldAttributeEnum.adFldIsNullable)
                        On Error GoTo 0
                    End If

                End If


            End If
        Next lp
        zrCopyRsStructure = rs
        ' Only the local reference is cleared; the recordset itself is returned to the caller.
        If rsDest Is Nothing Then
            rs = Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns a random whole number from rMin to rMax, left-padded with zeros to the character
    ''' count of rMax, and with Moduo 1 followed by a mod-11 check digit. Randomize reseeds from the
    ''' system timer on every call.
    ''' </summary>
    Public Function zrRnd(ByVal rMin As Long, ByVal rMax As Long, Optional ByVal Moduo As Int32 = 0) As String
        Dim d As Int32, lp As Int32, li As Long, s As String
        d = Len(CStr(rMax))
        Randomize()
        ' Int of (range * Rnd + rMin) covers each value from rMin to rMax; for 1 to 5 the product
        ' lies in [0,5), so the result is 1 to 5.
        zrRnd = CStr(CLng(Int((rMax - rMin + 1) * Rnd() + rMin)))
        s = ""
        For lp = 1 To d - Len(zrRnd)
            s = s & "0"
        Next
        zrRnd = s & zrRnd
        If Moduo = 1 Then
            For lp = 1 To d
                ' Weights fall from d+1 to 2 across the digits; for "07" with rMax 99 the sum is
                ' 0*3 + 7*2 = 14, 14 Mod 11 = 3, the check digit is 11 - 3 = 8, and the result is
                ' "078".
                li = li + Val(Mid(zrRnd, lp, 1)) * (d - lp + 2)
            Next
            li = li Mod 11
            If li = 0 Then
                zrRnd = zrRnd & "0"
            Else
                ' A remainder of 1 gives 10, and Right keeps only "0", so remainders 0 and 1 both
                ' yield check digit 0.
                zrRnd = zrRnd & Right(CStr(11 - li), 1)
            End If
        End If
    End Function

    ''' <summary>
    ''' Increments and returns the counter in row Tabela = Table of table Path, first creating the
    ''' row with 0 if it is missing, so the first key for a table is 1 and a stored 41 yields 42. An
    ''' empty Table returns -1 without touching the database.
    ''' </summary>
    Public Function dbGetKey(ByVal Table As String, ByVal Path As String, ByRef cConn As ADODB.Connection, ByVal iSQLServer As Integer) As Long
        ' iSQLServer - po defolt (ili ako e 0) bazata e od Access tip
        Dim rs1 As ADODB.Recordset, rs2 As ADODB.Recordset, br As Long


        If Table = "" Then
            dbGetKey = -1
        Else
            If Path = "" Then Path = "NexTKeys"
            br = 0

1:
            ' vo slucaj na prekin vo konekcijata se povrzuva povtorno
            If br = 1 Then
                ' Reached only after 101 failed attempts: it waits without limit until OpenConn
                ' succeeds, then hands conn back to the caller through the ByRef cConn before new
                ' recordsets are built.
                Do While Not OpenConn()
                    Thread.Sleep(CInt(zrRnd(1, 5, Moduo:=0)))
                Loop
                cConn = conn
                br = 0
            End If

            rs1 = New ADODB.Recordset
            rs1.CursorLocation = ADODB.CursorLocationEnum.adUseServer
            rs1.CursorType = ADODB.CursorTypeEnum.adOpenDynamic
            rs1.LockType = ADODB.LockTypeEnum.adLockPessimistic
            ' Access connections (iSQLServer 0) use pessimistic locking; any other value uses
            ' optimistic locking.
            If iSQLServer <> 0 Then rs1.LockType = ADODB.LockTypeEnum.adLockOptimistic
            rs1.CacheSize = 1
            rs1.ActiveConnection = cConn

            rs2 = New ADODB.Recordset
            rs2.CursorLocation = ADODB.CursorLocationEnum.adUseServer
            rs2.CursorType = ADODB.CursorTypeEnum.adOpenDynamic
            rs2.LockType = ADODB.LockTypeEnum.adLockPessimistic
            If iSQLServer <> 0 Then rs2.LockType = ADODB.LockTypeEnum.adLockOptimistic
            rs2.CacheSize = 1
            rs2.ActiveConnection = cConn

            ' Each step below runs under Resume Next and checks Err; each failure path logs,
            ' pauses 1 to 5 ms, counts in br and retries from label 2, and after the 101st failure
            ' br is set to 1 so that label 1 reconnects.
            On Error Resume Next
            br = 0
2:
            rs2.Open("SELECT Tabela,Vrednost FROM " & Path & " WHERE Tabela='" & Replace(Table, "'", "''") & "'")
            If Err.Number <> 0 Then
                WF(g_LogFile, Err.Description)
                WF(g_LogFile, CStr(rs2.Source))
                Thread.Sleep(CInt(zrRnd(1, 5, Moduo:=0)))
                rs2.Close()
                Err.Clear()
                br = br + 1
                If br <= 100 Then GoTo 2
                br = 1
                GoTo 1
            End If

            ' A missing counter row is inserted with 0 through rs2 before the edit that follows.
            If rs2.BOF Or rs2.EOF Then
                rs2.AddNew()
                rs2.Fields.Item("Tabela").Value = Table
                rs2.Fields.Item("Vrednost").Value = 0
                rs2.Update()
            End If

            If Err.Number <> 0 Then
                WF(g_LogFile, Err.Description)
                WF(g_LogFile, "UPDATE")
                rs2.CancelUpdate()
                rs2.Close()
                Thread.Sleep(CInt(zrRnd(1, 5, Moduo:=0)))
                Err.Clear()
                br = br + 1
                If br <= 100 Then GoTo 2
                br = 1
                GoTo 1
            End If
            ' Assigning Vrednost to itself puts rs2's row into edit mode before rs1 reads the
            ' value; under pessimistic locking this keeps the row locked while it is read and
            ' rewritten.
            rs2.Fields.Item("Vrednost").Value = rs2.Fields.Item("Vrednost").Value
            If Err.Number <> 0 Then
                WF(g_LogFile, Err.Description)
                WF(g_LogFile, "Vrednost=Vrednost")
                rs2.CancelUpdate()
                rs2.Close()
                Thread.Sleep(CInt(zrRnd(1, 5, Moduo:=0)))
                Err.Clear()
                br = br + 1
                If br <= 100 Then GoTo 2
                br = 1
                GoTo 1
            End If

            ' rs1 reads the value through a second cursor on the same row; that value plus 1 is
            ' written back through rs2 and returned.
            rs1.Open("SELECT Tabela,Vrednost FROM " & Path & " WHERE Tabela='" & Replace(Table, "'", "''") & "'")
            If Err.Number <> 0 Then
                WF(g_LogFile, Err.Description)
                WF(g_LogFile, CStr(rs1.Source))
                rs2.CancelUpdate()
                rs2.Close()
                Thread.Sleep(CInt(zrRnd(1, 5, Moduo:=0)))
                Err.Clear()
                br = br + 1
                If br <= 100 Then GoTo 2
                br = 1
                GoTo 1
            End If
            If rs1.BOF Or rs1.EOF Then
                rs1.AddNew()
                rs1.Fields.Item("Tabela").Value = Table
                rs1.Fields.Item("Vrednost").Value = 0
                rs1.Update()
            End If
            dbGetKey = rs1.Fields.Item("Vrednost").Value
            rs1.Close()

            dbGetKey = dbGetKey + 1
            rs2.Fields.Item("Vrednost").Value = dbGetKey
            rs2.Update()
            ' Err is not cleared between steps, so this check also catches failures from inserting
            ' through rs1.
            If Err.Number <> 0 Then
                WF(g_LogFile, Err.Description)
                WF(g_LogFile, "UPDATE 2")
                rs2.CancelUpdate()
                rs2.Close()
                Thread.Sleep(CInt(zrRnd(1, 5, Moduo:=0)))
                Err.Clear()
                br = br + 1
                If br <= 100 Then GoTo 2
                br = 1
                GoTo 1
            End If

            rs2.Close()
            On Error GoTo 0
            rs1 = Nothing
        End If
    End Function

    ''' <summary>
    ''' True only when the check digit passes and JMBG2Date returns a ten-character date; an
    ''' iSQLServer of 1 or -1 also requires the date to fall within that function's range.
    ''' </summary>
    Public Function CheckJMBG(ByVal strBroj As String, Optional ByVal iSQLServer As Integer = 0) As Boolean
        Dim blnResult As Boolean

        blnResult = False

        If CheckMod11JMBG(strBroj) = True Then
            If Len(JMBG2Date(strBroj, iSQLServer)) = 10 Then blnResult = True
        End If

        CheckJMBG = blnResult
    End Function

    Public Function CheckMod11JMBG(ByVal strBroj As String) As Boolean
        Dim iSum As Integer, lp As Integer

        CheckMod11JMBG = False

        ' JMBG se sostoi od 7 cifri referentna oznaka, 2 cifri kod opstina, 3 cifri konsekutiven broj
        ' i 1 cifra kontrolen broj
        ' Kontrolniot broj se presmetuva po Mod11, so tezini:
        ' 7  6  5  4  3  2  7  6  5  4  3  2  (za prvite 12 cifri)
        ' Kontrolen broj = 11 - (suma Mod 11); ako e 11 kontrolnata cifra e 0, ako e 10 JMBG e greska

        If Len(strBroj) = 13 And IsNumeric(strBroj) And InStr(1, strBroj, ".") = 0 And strBroj Like "#############" Then
            ' A value of "66" in digits 8 and 9 is accepted without computing the check digit.
            If Mid(strBroj, 8, 2) = "66" Then
                CheckMod11JMBG = True
            Else
                iSum = 0
                For lp = 1 To 12
                    ' The weights 8 - lp for digits 1 to 6 and 14 - lp for digits 7 to 12 both run
                    ' from 7 down to 2.
                    If lp < 7 Then
                        iSum = iSum + CInt(Mid(strBroj, lp, 1) * (8 - lp))
                    Else
                        iSum = iSum + CInt(Mid(strBroj, lp, 1) * (14 - lp))
                    End If
                Next lp
                ' Mod binds tighter than subtraction, so this is 11 - (sum Mod 11): a sum of 104
                ' leaves 5 and requires a 13th digit of 6.
                iSum = 11 - iSum Mod 11
                If iSum = 11 Then
                    If CInt(Mid(strBroj, 13, 1)) = 0 Then
                        CheckMod11JMBG = True
                    Else
                        CheckMod11JMBG = False
                    End If
                ElseIf Not (iSum = CInt(Mid(strBroj, 13, 1))) Or iSum = 10 Then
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
    ''' Returns the first character of sMZ when digits 10 to 12 form a number under 500 and the
    ''' second otherwise, e.g. 123 gives the first and 512 the second; input that is not 13 numeric
    ''' characters gives "". An sMZ that is not exactly two characters falls back to "MŽ".
    ''' </summary>
    Public Function JMBG2Pol(ByVal JMBG As String, Optional ByVal sMZ As String = "MŽ") As String
        Dim s As String

        JMBG2Pol = ""
        If Len(JMBG) = 13 And IsNumeric(JMBG) And InStr(1, JMBG, ".") = 0 Then
            If Len(sMZ) <> 2 Then sMZ = "MŽ"
            s = Mid(JMBG, 10, 3)
            If IsNumeric(s) Then
                If CInt(s) < 500 Then
                    JMBG2Pol = Left(sMZ, 1)
                Else
                    JMBG2Pol = Right(sMZ, 1)
                End If
            End If
        End If
        Return JMBG2Pol
    End Function

    Public Function JMBG2Date(ByVal JMBG As String, Optional ByVal iSQLServer As Integer = 0) As String
        ' iSQLServer sluzi da se proveri Vrednosta na DATUM vo okvirite na min max vo SQL
        ' ozn. gi negativnite brojki - True=1 False=0
        Dim s As String, x As String

        'JMBG2Date ke vrakja datum na ragjanje od JMBG ili "" (duzinata na JMBG e 13 ili 7)
        JMBG2Date = ""
        If (Len(JMBG) = 13 Or Len(JMBG) = 7) And IsNumeric(JMBG) And InStr(1, JMBG, ".") = 0 Then
            ' Digit 5 chooses the century: "0" gives millennium digit 2 and anything else gives 1,
            ' so "0101990" yields "01.01.1990" and "0101005" yields "01.01.2005".
            x = Mid(JMBG, 5, 1)
            If x = "0" Then x = "2" Else x = "1"
            s = Left(JMBG, 2) & "." & Mid(JMBG, 3, 2) & "." & x & Mid(JMBG, 5, 3)
            ' Strings that are not a real date, such as day 31 of month 02, are dropped; the
            ' result is always "" or ten characters.
            If IsDate(s) Then
                ' Only an iSQLServer of 1 or -1 applies the range check; other values accept any
                ' valid date.
                If (Math.Abs(iSQLServer) = 1) Then
                    If (CDate(s) >= CDate("01.01.1900") And CDate(s) <= CDate("06.06.2079")) Then
                        JMBG2Date = s
                    End If
                Else
                    JMBG2Date = s
                End If
            End If
        End If
        Return JMBG2Date
    End Function

    ''' <summary>
    ''' Turns a day.month.year string with an optional time into a date literal, or into the text
    ''' Null when dDate is empty or "NULL" in any letter case.
    ''' </summary>
    Public Function zrSqlDate(ByVal dDate As String, Optional ByVal bSqlServer As Integer = 0) As String
        Dim vDate As String, vTime As String
        '   bSqlServer = 0  => Access format datum #09/16/2007 15:53:38#
        '   bSqlServer = 1  => SQLSERVER format datum '2007-09-16 15:53:38'
        '   bSqlServer = -1 => SQLSERVER format datum '2007-09-16'
        '   bSqlServer = 4  => SQLSERVER format datum '2007-09-16 15:53:38.000000'
        '   bSqlServer = 2  => SQLSERVER format datum '2012-03-16'
        If String.IsNullOrEmpty(dDate) Then
            zrSqlDate = "Null"
        ElseIf UCase(dDate) = "NULL" Or dDate = "" Then
            zrSqlDate = "Null"
        Else
            ' Hours, minutes and seconds are padded to two digits; a date without a time gives
            ' "00:00:00", which is then left out.
            vTime = Right("00" & DatePart("h", dDate), 2) & ":" & Right("00" & DatePart("n", dDate), 2) & ":" & Right("00" & DatePart("s", dDate), 2)
            ' Part 2 is placed before part 1, and only the first space-separated word of part 3 is
            ' taken as the year, so "16.09.2007 15:53:38" gives "09/16/2007".
            vDate = Right("00" & zrWord(dDate, 2, ".", CompareMethod.Binary), 2) & "/" & Right("00" & zrWord(dDate, 1, ".", CompareMethod.Binary), 2) & "/" & Right("0000" & zrWord(zrWord(dDate, 3, ".", CompareMethod.Binary), 1, " ", CompareMethod.Binary), 4)
            If bSqlServer = 4 Or bSqlServer = 1 Or bSqlServer = -1 Or bSqlServer = 2 Then vDate = Right(vDate, 4) & "-" & Mid(vDate, 1, 2) & "-" & Mid(vDate, 4, 2)
            ' The time is appended whenever it is not midnight, in every mode, and it is always
            ' appended for mode 4.
            If vTime <> "00:00:00" Or bSqlServer = 4 Then vDate = vDate & " " & vTime

            ' Tracing "16.09.2007 15:53:38" in mode 1: "09/16/2007" becomes "2007-09-16", the time
            ' is added, and the result is '2007-09-16 15:53:38'. Mode 3 quotes the month/day/year
            ' form unchanged, and 0 or any unlisted value uses # delimiters.
            If bSqlServer = 1 Or bSqlServer = -1 Then
                zrSqlDate = "'" & vDate & "'"
            ElseIf bSqlServer = 4 Then
                zrSqlDate = "'" & vDate & ".000000'"
            ElseIf bSqlServer = 3 Then
                zrSqlDate = "'" & vDate & "'"
            ElseIf bSqlServer = 2 Then
                zrSqlDate = "'" & vDate & "'"
            Else
                zrSqlDate = "#" & vDate & "#"
            End If
        End If
    End Function

End Module
