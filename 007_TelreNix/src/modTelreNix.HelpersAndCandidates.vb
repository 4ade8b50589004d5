' Helpers for an ADO-based sending job: defaulting recordset field values, null-to-text
' conversion, token trimming, a Luhn digit check, a file logger switched by g_bLog, a timestamp
' string and a wrapping message counter. DajKandidateZaESlanje ties them together. It opens the
' connection through OpenConn, builds a candidate query from the module's delay, time-limit and
' filter globals, and logs it through WF. It then reduces the returned rows to distinct visit IIDs
' that pass ProveraPodatakaEUputPoseta. Callers must set the g_Vreme* strings, the delays,
' g_sAdditionalWHERE and g_bSendPDF before each call, because the query reads them at build time.
Option Strict Off
Option Explicit On

Imports ADODB
Imports VB = Microsoft.VisualBasic
Imports System
Imports System.IO
Imports System.Net.Sockets
Imports Microsoft.Win32

Partial Module modTelreNix

    ''' <summary>
    ''' Module-level string; the parameter of zrSetDefaultValues and the local recordset in
    ''' DajKandidateZaESlanje share this name and hide it inside those routines.
    ''' </summary>
    Public rs As String

    ''' <summary>
    ''' Reset to False at the start of each DajKandidateZaESlanje call, so OpenConn always runs
    ''' again before the query.
    ''' </summary>
    Public g_bConnOpen As Boolean

    ''' <summary>
    ''' When False, WF returns at once and nothing is written to any log file.
    ''' </summary>
    Public g_bLog As Boolean

    ''' <summary>
    ''' A non-zero value adds the control-time window built from the three g_VremeVerifikacije*
    ''' strings; zero leaves control time unrestricted.
    ''' </summary>
    Public g_VerifikacijaDelay As Long
    ''' <summary>
    ''' A non-zero value adds the print-time window built from the three g_VremeStampe* strings.
    ''' </summary>
    Public g_StampaDelay As Long
    Public g_VremeVerifikacijeDo As String
    Public g_VremeVerifikacijeHitanDo As String
    Public g_VremeVerifikacijeCriticalDo As String
    Public g_VremeStampeDo As String
    Public g_VremeStampeHitanDo As String
    Public g_VremeStampeCriticalDo As String

    ''' <summary>
    ''' These four hold the pieces of the most recent candidate query; g_SQL is SELECT, WHERE and
    ''' ORDER BY joined, and the others stay readable after the call.
    ''' </summary>
    Public g_SELECT As String
    Public g_WHERE As String
    Public g_ORDERBY As String
    Public g_SQL As String

    ''' <summary>
    ''' Set back to 0 at the end of every DajKandidateZaESlanje call.
    ''' </summary>
    Public g_lRadi As Long
    ''' <summary>
    ''' Raw SQL condition ANDed into the candidate WHERE in its own parentheses, so any OR inside it
    ''' cannot widen the rest of the filter.
    ''' </summary>
    Public g_sAdditionalWHERE As String
    ''' <summary>
    ''' When True, only visits that already have a PDF time and a non-empty PDF file name are
    ''' selected.
    ''' </summary>
    Public g_bSendPDF As Boolean


    '-------------------------------------------------------------------
    Public Function zrSetDefaultValues(ByVal rs As ADODB.Recordset, Optional ByVal NonEditFields As String = "") As Long

        Dim lcNonEditFields
        Dim i As Integer
        Dim bIsEditFields As Boolean

        lcNonEditFields = UCase(";" & NonEditFields & ";")

        On Error Resume Next
        ' Errors are suppressed across the loop, so a field that rejects an assignment is skipped
        ' and the remaining fields are still processed; the result is always 0.
        For i = 0 To rs.Fields.Count - 1
            With rs.Fields(i)
                ' Backslash binds tighter than Mod, so this tests the bits worth 4 and 8, which in
                ' ADO's FieldAttributeEnum are adFldUpdatable and adFldUnknownUpdatable; fields
                ' flagged as neither are left alone.
                If .Attributes \ 4 Mod 2 = 1 Or .Attributes \ 8 Mod 2 = 1 Then
                    Select Case .Type
                        Case ADODB.DataTypeEnum.adChar, _
                             ADODB.DataTypeEnum.adWChar, _
                             ADODB.DataTypeEnum.adVarChar, _
                             ADODB.DataTypeEnum.adVarWChar, _
                             ADODB.DataTypeEnum.adLongVarChar, _
                             ADODB.DataTypeEnum.adLongVarWChar, _
                             ADODB.DataTypeEnum.adBSTR
                            If String.IsNullOrEmpty(.Value) Then .Value = ""
                        Case ADODB.DataTypeEnum.adBigInt, _
                             ADODB.DataTypeEnum.adTinyInt, _
                             ADODB.DataTypeEnum.adCurrency, _
                             ADODB.DataTypeEnum.adDecimal, _
                             ADODB.DataTypeEnum.adInteger, _
                             ADODB.DataTypeEnum.adDouble, _
                             ADODB.DataTypeEnum.adNumeric, _
                             ADODB.DataTypeEnum.adVarNumeric, _
                             ADODB.DataTypeEnum.adSingle, _
                             ADODB.DataTypeEnum.adSmallInt
                            ' Numeric fields end up as 0 when empty and also when Val reads them
                            ' as 0, so text such as "abc" or "0.00" becomes 0 while "12abc" (Val
                            ' 12) is kept.
                            If String.IsNullOrEmpty(.Value) Then
                                .Value = 0
                            ElseIf Val(.Value) = 0 Then
                                .Value = 0
                            End If
                        Case ADODB.DataTypeEnum.adDate, _
                             ADODB.DataTypeEnum.adFileTime, _
                             ADODB.DataTypeEnum.adDBDate, _
                             ADODB.DataTypeEnum.adDBTime, _
                             ADODB.DataTypeEnum.adDBTimeStamp
                            ' A time-only midnight value or an empty value is replaced with a
                            ' database NULL rather than kept as a zero date.
                            If .Value = "00:00:00" Or String.IsNullOrEmpty(.Value) Then
                                .Value = DBNull.Value
                            End If
                        Case Else
                    End Select
                End If
            End With
        Next

        On Error GoTo 0

        zrSetDefaultValues = 0

        Exit Function

    End Function


    '------------------------------------------------------------------------------------------
    Public Function zrNz(ByVal zrNzExpr As Object, Optional ByVal zrNzIfNull As String = "") As String
        '------------------------------------------------------------------------------------------

        If zrNzExpr Is Nothing Then
            zrNz = zrNzIfNull
        ElseIf IsDBNull(zrNzExpr) Then
            zrNz = zrNzIfNull
        ElseIf String.IsNullOrEmpty(zrNzExpr) Then
            zrNz = zrNzIfNull
        Else
            zrNz = zrNzExpr
        End If

        Exit Function

    End Function

    Public Function zrTrim(ByVal sourceStr As String, Optional ByVal trimStr As String = " ", Optional ByVal trimSeparator As String = ";", Optional ByVal bCaseSensitive As Boolean = False) As String
        '------------------------------------------------------------------------------------------
        Dim returnString As String

        ' Trims the right end first and then the left, using the same token list and case rule for
        ' both.
        returnString = zrLTrim(zrRTrim(sourceStr, trimStr, trimSeparator, bCaseSensitive), trimStr, trimSeparator, bCaseSensitive)

        zrTrim = returnString

        Exit Function

    End Function

    Public Function zrRTrim(ByVal sourceStr As String, Optional ByVal trimStr As String = " ", Optional ByVal trimSeparator As String = ";", Optional ByVal bCaseSensitive As Boolean = False) As String
        '------------------------------------------------------------------------------------------
        Dim returnString As String
        Dim field() As String
        Dim i As Integer
        Dim trimStrLen As Integer
        Dim someTrimmed As Integer

        returnString = sourceStr

        ' An empty token list or empty source returns the source unchanged.
        If trimStr = "" Or sourceStr = "" Then
            zrRTrim = returnString
            Exit Function
        End If

        ' trimStr is a list of tokens, not a character set; e.g. "x;Y" with separator ";" gives
        ' the tokens "x" and "Y".
        field = Split(trimStr, trimSeparator)

        someTrimmed = 1

        ' Passes repeat until one removes nothing, because tokens can interleave. Example:
        ' "abcXYx" with tokens "x" and "Y" case-insensitive loses "x", "Y", "X" over three passes
        ' and becomes "abc".
        Do While someTrimmed = 1
            someTrimmed = 0

            For i = 0 To UBound(field)
                trimStrLen = Len(field(i))

                If bCaseSensitive Then
                    ' The length check keeps empty tokens (from ";;" in trimStr) from matching
                    ' forever, since And evaluates both sides and Right(s, 0) is always "".
                    Do While Right(returnString, trimStrLen) = field(i) And trimStrLen > 0
                        returnString = Left(returnString, Len(returnString) - trimStrLen)
                        someTrimmed = 1
                    Loop
                Else
                    Do While UCase(Right(returnString, trimStrLen)) = UCase(field(i)) And trimStrLen > 0
                        returnString = Left(returnString, Len(returnString) - trimStrLen)
                        someTrimmed = 1
                    Loop
                End If

            Next
        Loop

        zrRTrim = returnString

        Exit Function

    End Function

    Public Function zrLTrim(ByVal sourceStr As String, Optional ByVal trimStr As String = " ", Optional ByVal trimSeparator As String = ";", Optional ByVal bCaseSensitive As Boolean = False) As String
        '------------------------------------------------------------------------------------------
        Dim returnString As String
        Dim field() As String
        Dim i As Integer
        Dim trimStrLen As Integer
        Dim someTrimmed As Integer

        returnString = sourceStr

        If trimStr = "" Or sourceStr = "" Then
            zrLTrim = returnString
            Exit Function
        End If

        ' Same token logic as zrRTrim, but applied at the start of the string, with Mid dropping
        ' the matched prefix.
        field = Split(trimStr, trimSeparator)

        someTrimmed = 1

        Do While someTrimmed = 1
            someTrimmed = 0

            For i = 0 To UBound(field)
                trimStrLen = Len(field(i))

                If bCaseSensitive Then
                    ' The trimStrLen > 0 test stops empty tokens from looping, as in zrRTrim.
                    Do While Left(returnString, trimStrLen) = field(i) And trimStrLen > 0
                        returnString = Mid(returnString, trimStrLen + 1)
                        someTrimmed = 1
                    Loop
                Else
                    Do While UCase(Left(returnString, trimStrLen)) = UCase(field(i)) And trimStrLen > 0
                        returnString = Mid(returnString, trimStrLen + 1)
                        someTrimmed = 1
                    Loop
                End If

            Next
        Loop

        zrLTrim = returnString

        Exit Function

    End Function

    Public Function jLuhnTest(ByVal sText As String) As Boolean
        '------------------------------------------------------------------------------------------
        Dim iSum As Long
        Dim i As Long
        Dim sDigit As String
        Dim iDigit As Long
        Dim iSubtotal As Long
        Dim iTelo As Long
        Dim iDeoT As Long
        Dim ii As Integer

        iSum = 0

        ' Blank or all-space input fails; spaces inside otherwise fail below as non-digits.
        If Trim(sText) = "" Then
            jLuhnTest = False
            Exit Function
        End If

        iTelo = Len(sText)
        iDeoT = 0
        ' Walks from the rightmost character, with iDeoT counting positions from the right, so
        ' every second digit counting from the check digit is doubled.
        For i = iTelo To 1 Step -1
            iDeoT = iDeoT + 1
            sDigit = Mid(sText, i, 1)
            ' Only characters '0' to '9' are accepted; any other character ends the test with
            ' False.
            If Asc(sDigit) > 47 And Asc(sDigit) < 58 Then
                If iDeoT Mod 2 = 0 Then
                    iSubtotal = CLng(sDigit) * 2
                    ' A doubled digit is at most 18, so summing its decimal digits gives 1 to 9;
                    ' e.g. 7 doubles to 14 and adds 5.
                    If iSubtotal > 9 Then
                        iDigit = 0
                        For ii = 1 To Len(CStr(iSubtotal))
                            iDigit = iDigit + CLng(Mid(CStr(iSubtotal), ii, 1))
                        Next
                        iSubtotal = iDigit
                    End If
                    iSum = iSum + iSubtotal
                Else
                    iSubtotal = sDigit
                    iSum = iSum + iSubtotal
                End If
            Else
                jLuhnTest = False
                Exit Function
            End If
        Next

        ' Example: "79927398713" sums to 70, which is divisible by 10, so it passes.
        If iSum Mod 10 = 0 Then
            jLuhnTest = True
        Else
            jLuhnTest = False
        End If

        Exit Function

    End Function
    Public Sub WF(ByVal sFilePath As String, ByVal sText As String)
        '------------------------------------------------------------------------------------------
        Dim fileExist As Boolean
        Dim f As StreamWriter
        Dim fr As StreamReader
        Dim s As String
        Dim sReadText As String

        ' Logging only happens while g_bLog is True.
        If Not g_bLog Then Exit Sub

        s = sText
        ' Appends by reading the whole existing file and rewriting it with a line break and the
        ' new text, so every entry rewrites the full log.
        If System.IO.File.Exists(sFilePath) Then
            fr = New StreamReader(sFilePath)
            On Error Resume Next
            ' If the read fails, the entry is dropped and the file is left as it is.
            sReadText = fr.ReadToEnd
            If Err.Number <> 0 Then
                fr.Close()
                Exit Sub
            End If
            On Error GoTo 0
            fr.Close()
            fr = Nothing
            s = sReadText & vbCrLf & s
        Else
            ' A new file therefore starts with an empty first line.
            s = "" & vbCrLf & s
        End If

        ' Open and write errors are swallowed, so a failed write loses the entry without raising.
        On Error Resume Next
        f = New StreamWriter(sFilePath)
        f.Write(s)
        On Error GoTo 0
        If Not f Is Nothing Then f.Close()
        f = Nothing

    End Sub
    Public Function GetSysTime() As String
        '------------------------------------------------------------------------------------------
        Dim s As String
        Dim dNow As Date = System.DateTime.Now
        ' Yields yyyyMMddHHmmss followed by the unpadded milliseconds, so the result is 15 to 17
        ' characters long depending on whether the milliseconds have one, two or three digits.
        s = Replace(Replace(Replace(Replace(Format(dNow, "yyyy-MM-dd HH:mm:ss") & "." & dNow.Millisecond, "-", ""), ":", ""), ".", ""), " ", "")
        GetSysTime = s
    End Function

    Public Function HL7InkrementirajMSGID(ByVal lMSGID As Long) As Long
        '------------------------------------------------------------------------------------------
        lMSGID = lMSGID + 1
        ' Keeps the ID within 1 to 32767: 5 gives 6, 32767 gives 1, and 0 gives 1.
        If lMSGID > 32767 Then
            lMSGID = 1
        End If
        HL7InkrementirajMSGID = lMSGID
    End Function

    Public Function DajKandidateZaESlanje(ByVal lIIDPosete As Long, ByVal sStatusIN As String) As ADODB.Recordset
        '------------------------------------------------------------------------------------------
        Dim rs As ADODB.Recordset
        Dim rs2 As ADODB.Recordset
        Dim s As String
        Dim sIntSelect As String
        Dim sIntWhere As String
        Dim sIntOrderBy As String
        Dim lCount As Long
        Dim lErr As Long
        Dim sErr As String
        Dim i As Integer
        Dim sSQL As String

        rs = New ADODB.Recordset
        rs.CursorLocation = CursorLocationEnum.adUseClient
        rs.LockType = LockTypeEnum.adLockOptimistic
        rs.CursorType = CursorTypeEnum.adOpenStatic
        rs.Fields.Append("IID", ADODB.DataTypeEnum.adInteger, 0, FieldAttributeEnum.adFldUnspecified)
        rs.Open()

        ' The globals are cleared first, so a failed query still leaves them holding only this
        ' call's text.
        s = ""
        g_SQL = ""
        g_SELECT = ""
        g_WHERE = ""
        g_ORDERBY = ""
        g_bConnOpen = False

        ' Blocks until OpenConn succeeds, retrying every 5 seconds with no limit.
        Do While Not g_bConnOpen
            g_bConnOpen = OpenConn()
            If Not g_bConnOpen Then
                System.Threading.Thread.Sleep(5000)
            End If
        Loop

        ' TOP 100 counts joined analysis and parameter rows, not visits, so one visit with many
        ' rows can fill several of the 100 and fewer distinct visits come back. The LEFT JOIN
        ' keeps analyses that have no parameter rows.
        s = "SELECT TOP 100 Poseta.IID FROM ((Poseta WITH (NOLOCK) INNER JOIN PosetaAnaliza WITH (NOLOCK) ON Poseta.IID=PosetaAnaliza.IIDPosete) INNER JOIN Analiza ON PosetaAnaliza.Analiza=Analiza.Analiza) LEFT JOIN PosetaAnalizaHemPar WITH (NOLOCK) ON PosetaAnaliza.IID=PosetaAnalizaHemPar.IIDPoseteAnalize "

        g_SELECT = s
        sIntSelect = ""

        ' An lIIDPosete of 0 selects across all visits; any other value restricts the query to
        ' that visit.
        s = IIf(lIIDPosete <> 0, " Poseta.IID=" & lIIDPosete & " AND ", "") & " Poseta.BrojUputa<>'' AND Poseta.EE<>'N' AND Poseta.Brisan<>'D' AND PosetaAnaliza.Brisan<>'D' AND Poseta.IID<>0 AND PosetaAnaliza.IID<>0 "
        sIntWhere = s

        Dim sAnalize As String
        sAnalize = ""
        '## 4. UZIMANJE UZORAKA
        sAnalize = " (Analiza.UzimanjeUzorka='D' AND PosetaAnaliza.EksImpeks IN(" & sStatusIN & ")) "
        sAnalize = sAnalize & " OR (Analiza.MCB='D' AND PosetaAnaliza.EksImpeks IN(" & sStatusIN & ") AND PosetaAnaliza.Kontrolisana='4') "
        sAnalize = sAnalize & " OR "
        '## 5. KONTROLA REZULTATA ANALIZA
        Dim sHemPar As String
        sHemPar = "("
        ' Parameter rows qualify only when measured and controlled ('4'), tagged with one of the
        ' given statuses, not marked 'N' for printing and not deleted.
        sHemPar = sHemPar & "PosetaAnalizaHemPar.Izmeren='4' AND PosetaAnalizaHemPar.Kontrolisan='4' AND PosetaAnalizaHemPar.Tag IN(" & sStatusIN & ") AND PosetaAnalizaHemPar.Stampa<>'N' AND PosetaAnalizaHemPar.Brisan<>'D' AND PosetaAnalizaHemPar.IID<>0  AND PosetaAnalizaHemPar.IIDPoseteAnalize<>0 "
        If g_VerifikacijaDelay <> 0 Then
            ' Control-time window: the normal limit, or the urgent limit for priority '4' visits,
            ' or the critical limit for critical statuses 5, 7 and 8; the final "))" closes both
            ' the last branch and the window.
            sHemPar = sHemPar & " AND (PosetaAnalizaHemPar.VremeKontrole<=" & zrSqlDate(g_VremeVerifikacijeDo, SQLServer)
            sHemPar = sHemPar & " OR (PosetaAnalizaHemPar.VremeKontrole<=" & zrSqlDate(g_VremeVerifikacijeHitanDo, 1) & " AND Poseta.Prioritet='4')"
            sHemPar = sHemPar & " OR (PosetaAnalizaHemPar.VremeKontrole<=" & zrSqlDate(g_VremeVerifikacijeCriticalDo, 1) & " AND Poseta.CriticalStatus IN ('5','7','8')))"
        End If
        If g_StampaDelay <> 0 Then
            sHemPar = sHemPar & " AND (PosetaAnalizaHemPar.VremeStampe<=" & zrSqlDate(g_VremeStampeDo, SQLServer)
            sHemPar = sHemPar & " OR (PosetaAnalizaHemPar.VremeStampe<=" & zrSqlDate(g_VremeStampeHitanDo, 1) & " AND Poseta.Prioritet='4')"
            sHemPar = sHemPar & " OR (PosetaAnalizaHemPar.VremeStampe<=" & zrSqlDate(g_VremeStampeCriticalDo, 1) & " AND Poseta.CriticalStatus IN ('5','7','8')))"
        End If
        sHemPar = sHemPar & ")"

        ' Analysis-level and parameter-level conditions are ORed inside one parenthesised group,
        ' so either route makes the visit a candidate.
        s = s & " AND (" & sAnalize & sHemPar & ")"
        sIntWhere = sIntWhere & " AND (" & sAnalize & sHemPar & ")"

        If g_sAdditionalWHERE <> "" Then
            s = s & " AND (" & g_sAdditionalWHERE & ")"
            sIntWhere = sIntWhere & " AND (" & g_sAdditionalWHERE & ")"
        End If

        If g_bSendPDF Then
            ' The date passed to zrSqlDate here acts as an empty-time marker and is excluded
            ' together with NULL.
            s = s & " AND Poseta.PDFVreme IS NOT NULL AND Poseta.PDFVreme<>" & zrSqlDate("01.01.1900", SQLServer) & " AND Poseta.PDFFileName <> '' AND Poseta.PDFFileName IS NOT NULL "
            sIntWhere = sIntWhere & " AND Poseta.PDFVreme IS NOT NULL AND Poseta.PDFVreme<>" & zrSqlDate("01.01.1900", SQLServer) & " AND Poseta.PDFFileName <> '' AND Poseta.PDFFileName IS NOT NULL "
        End If

        g_WHERE = sIntWhere

        ' This order decides which rows TOP 100 keeps. Rows with EksImpEks '' or 'I' come first,
        ' then higher priority, then higher critical status, then lower IDs.
        sIntOrderBy = "  CASE " & _
             " WHEN (PosetaAnaliza.EksImpEks='' OR PosetaAnaliza.EksImpEks='I') THEN 1 " & _
             " ELSE 2 END, " & _
             " Poseta.Prioritet DESC, Poseta.CriticalStatus DESC, Poseta.IID ASC, PosetaAnaliza.IID ASC "

        g_ORDERBY = sIntOrderBy

        g_SQL = g_SELECT & " WHERE " & g_WHERE & " ORDER BY " & g_ORDERBY
        s = g_SQL

        rs.Close()
        rs = New ADODB.Recordset
        rs.CursorLocation = CursorLocationEnum.adUseClient
        rs.LockType = LockTypeEnum.adLockOptimistic
        rs.CursorType = CursorTypeEnum.adOpenForwardOnly

        rs2 = New ADODB.Recordset
        rs2.CursorLocation = CursorLocationEnum.adUseClient
        rs2.LockType = LockTypeEnum.adLockOptimistic
        rs2.CursorType = CursorTypeEnum.adOpenStatic
        rs2.Fields.Append("IID", ADODB.DataTypeEnum.adInteger, 0, FieldAttributeEnum.adFldUnspecified)
        rs2.Open()

        WF(g_LogFile, VB.Now & " Dohvatanje kandidata za slanje...  " & vbNewLine & s)
        ' Errors from Open are captured and logged instead of raised; on failure the returned
        ' recordset is the unopened one from above.
        On Error Resume Next
        rs.Open(s, conn)
        lErr = Err.Number
        sErr = Err.Description
        On Error GoTo 0

        If lErr = 0 Then
            WF(g_LogFile, VB.Now & " TOP 100 kandidata (analiza i parametara): .RecordCount=" & rs.RecordCount)
            If rs.RecordCount > 0 Then
                ' The client-side sort by IID replaces the query order, so the distinct visits are
                ' collected in ascending IID order.
                rs.Sort = "IID"

                ' Builds a distinct IID list in rs2 by filtering for each IID and adding it only
                ' when absent; rows with IIDs 7, 7, 9 give 7 and 9.
                Do While Not rs.EOF
                    rs2.Filter = "IID=" & rs.Fields("IID").Value
                    If rs2.BOF Or rs2.EOF Then
                        rs2.AddNew()
                        rs2.Fields("IID").Value = rs.Fields("IID").Value
                        rs2.Update()
                    End If

                    rs.MoveNext()
                Loop

                rs.Close()
                rs = Nothing

                rs = New ADODB.Recordset
                rs.CursorLocation = CursorLocationEnum.adUseClient
                rs.LockType = LockTypeEnum.adLockOptimistic
                rs.CursorType = CursorTypeEnum.adOpenStatic
                rs.Fields.Append("IID", ADODB.DataTypeEnum.adInteger, 0, FieldAttributeEnum.adFldUnspecified)
                rs.Open()
                ' Clearing the filter makes all collected IIDs visible again and positions rs2 at
                ' its first record.
                rs2.Filter = 0

                Do While Not rs2.EOF

                    ' Only visits for which ProveraPodatakaEUputPoseta returns empty text go into
                    ' the result; visits with any returned text are dropped.
                    If ProveraPodatakaEUputPoseta(rs2.Fields("IID").Value) = "" Then
                        rs.AddNew()
                        rs.Fields("IID").Value = rs2.Fields("IID").Value
                        rs.Update()
                    End If

                    rs2.MoveNext()
                Loop

                rs.Filter = 0

            End If
            WF(g_LogFile, VB.Now & " Broj poseta za slanje: " & rs.RecordCount)
        Else
            WF(g_LogFile, VB.Now & " Greška pri dohvatanju kandidata za slanje: " & lErr & vbNewLine & sErr)
        End If

        rs2.Close()
        ' The caller receives a client-side recordset holding only an IID column; rs2 is closed
        ' here and not returned.
        DajKandidateZaESlanje = rs

        g_lRadi = 0

        Exit Function

    End Function

End Module
