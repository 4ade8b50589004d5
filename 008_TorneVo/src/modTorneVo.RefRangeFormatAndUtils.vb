' Formats laboratory reference ranges for printing and offers small string, file, FTP and database
' helpers. The formatter picks a number format for each parameter from the module's format-range
' recordset and formats each bound, turning any decimal point into a comma when the swap flag is
' "D". It then joins the bounds into a range and combines that range with the parameter note
' according to the print mode. The tagged-value helper relies on the segment extractor to find a
' `<::name:=:value::>` entry. Two routines fill gaps in the database: one sets a visit's checker
' from its analyses, and one spreads referral dates from neighbouring referral rows to visits.
Imports System.Threading
Imports System.IO

Partial Module modTorneVo

    ''' <summary>
    ''' Returns the printable reference text for one parameter. sStampaRefVrednosti picks the mode:
    ''' "1" gives the range only, "2" the note only, "3" range and note, and any other value gives
    ''' the range plus the note when g_StampaNapomeneHemParRefVrednost is "D", or the note alone
    ''' when there is no range. A leading "$" on the note is always removed, and in combined output
    ''' it puts the note on its own line.
    ''' </summary>
    Public Function FormatirajRefVrednostiBHMRezultata(ByVal sHemPar As String, ByVal bIzmeren As Boolean, _
            ByVal dVrednostN As Double, ByVal dDonjaVrednostN As Double, ByVal dGornjaVrednostN As Double, ByVal sNumFormat As String, _
            ByVal sPrirodaVrednosti As String, ByVal sStampaRefVrednosti As String, ByVal sNapomenaHP As String, ByVal sZTZ As String) As String

        Dim sRet As String = ""
        Dim sRefVrFormatted As String = ""

        ' An empty format argument falls back to the global result format, which is also the
        ' fallback when no format range matches.
        If sNumFormat = "" Then sNumFormat = g_FormatIspisivanjaLabRezultata

        ' "0.00" stays in force only when the result is unmeasured and both bounds are zero, and
        ' then no range text is built.
        Dim sNumFormatHP As String = "0.00"
        Dim dVrednostZaFormat As Double
        ' The format lookup uses the measured value, or else the midpoint of the bounds. Example:
        ' bounds 3.5 and 5.5 look up the format for 4.5.
        If bIzmeren Then
            dVrednostZaFormat = dVrednostN
            sNumFormatHP = OdrediNumFormatHemPar(sHemPar, dVrednostZaFormat, sNumFormat)
        ElseIf (dDonjaVrednostN <> 0) Or (dGornjaVrednostN <> 0) Then
            dVrednostZaFormat = (dGornjaVrednostN + dDonjaVrednostN) / 2
            sNumFormatHP = OdrediNumFormatHemPar(sHemPar, dVrednostZaFormat, sNumFormat)
        End If

        Dim sZameniTackaZarez As String
        ' A non-empty sZTZ overrides the global setting for swapping the decimal point and comma.
        If sZTZ = "" Then
            sZameniTackaZarez = g_ZamenaTackeZarezomPriStampiLabRezultata
        Else
            sZameniTackaZarez = sZTZ
        End If
        Dim sOdseciViskaNule As String = g_OdsecanjeTrailingNulaPriStampiLabRezultata

        Dim sDonjaVrednostFormat As String = ""
        Dim sGornjaVrednostFormat As String = ""
        ' A zero bound counts as "no bound". g_RefVrednostiStilStampeNule then decides its text:
        ' "1" prints a literal "0", "2" formats the zero with the chosen pattern, and any other
        ' value leaves it empty.
        If dDonjaVrednostN <> 0 Then
            sDonjaVrednostFormat = HemFormat(dDonjaVrednostN, sNumFormatHP, sZameniTackaZarez, sOdseciViskaNule)
        Else
            Select Case g_RefVrednostiStilStampeNule
                Case "1"
                    sDonjaVrednostFormat = "0"
                Case "2"
                    sDonjaVrednostFormat = HemFormat(dDonjaVrednostN, sNumFormatHP, sZameniTackaZarez, sOdseciViskaNule)
            End Select
        End If
        If dGornjaVrednostN <> 0 Then
            sGornjaVrednostFormat = HemFormat(dGornjaVrednostN, sNumFormatHP, sZameniTackaZarez, sOdseciViskaNule)
        Else
            Select Case g_RefVrednostiStilStampeNule
                Case "1"
                    sGornjaVrednostFormat = "0"
                Case "2"
                    sGornjaVrednostFormat = HemFormat(dGornjaVrednostN, sNumFormatHP, sZameniTackaZarez, sOdseciViskaNule)
            End Select
        End If
        ' Range text is built only when at least one bound is non-zero.
        If (dDonjaVrednostN <> 0) Or (dGornjaVrednostN <> 0) Then
            ' Styles "1" and "3" print one-sided limits as ">"/"<" and ">="/"<=" respectively.
            ' Style "2" always prints "low - high", so lower 0 under zero style "1" with upper 5.5
            ' gives "0 - 5.5". Any other style leaves the range empty.
            Select Case g_RefVrednostiStilStampe
                Case "1", "3"
                    If ((dDonjaVrednostN <> 0) And (dGornjaVrednostN <> 0)) Then
                        sRefVrFormatted = sDonjaVrednostFormat & " - " & sGornjaVrednostFormat
                    ElseIf dDonjaVrednostN <> 0 Then
                        Select Case g_RefVrednostiStilStampe
                            Case "1"
                                sRefVrFormatted = ">" & sDonjaVrednostFormat
                            Case "3"
                                sRefVrFormatted = ">=" & sDonjaVrednostFormat
                        End Select
                    ElseIf dGornjaVrednostN <> 0 Then
                        Select Case g_RefVrednostiStilStampe
                            Case "1"
                                sRefVrFormatted = "<" & sGornjaVrednostFormat
                            Case "3"
                                sRefVrFormatted = "<=" & sGornjaVrednostFormat
                        End Select
                    End If
                Case "2"
                    sRefVrFormatted = sDonjaVrednostFormat & " - " & sGornjaVrednostFormat
            End Select
        End If

        Select Case UCase(sStampaRefVrednosti)
            Case "1"
                sRet = sRefVrFormatted
            Case "2"
                If Left(sNapomenaHP, 1) = "$" Then sNapomenaHP = Mid(sNapomenaHP, 2)
                sRet = sNapomenaHP
            Case "3"
                ' With "$" the note goes on a new line. Otherwise two spaces separate it, and Trim
                ' drops the separator when either part is empty.
                If Left(sNapomenaHP, 1) = "$" Then
                    sNapomenaHP = Mid(sNapomenaHP, 2)
                    sRet = Trim(sRefVrFormatted & vbCrLf & sNapomenaHP)
                Else
                    sRet = Trim(sRefVrFormatted & "  " & sNapomenaHP)
                End If
            Case Else

                ' In the default mode the note is attached only when the global flag is "D". When
                ' no range exists, the note alone is returned.
                If sRefVrFormatted <> "" Then
                    If g_StampaNapomeneHemParRefVrednost = "D" Then
                        If Left(sNapomenaHP, 1) = "$" Then
                            sNapomenaHP = Mid(sNapomenaHP, 2)
                            sRet = Trim(sRefVrFormatted & vbCrLf & sNapomenaHP)
                        Else
                            sRet = Trim(sRefVrFormatted & "  " & sNapomenaHP)
                        End If
                    Else
                        If Left(sNapomenaHP, 1) = "$" Then sNapomenaHP = Mid(sNapomenaHP, 2)
                        sRet = sRefVrFormatted
                    End If
                Else
                    If Left(sNapomenaHP, 1) = "$" Then sNapomenaHP = Mid(sNapomenaHP, 2)
                    sRet = sNapomenaHP
                End If
        End Select

        sRet = Trim(sRet)

        FormatirajRefVrednostiBHMRezultata = sRet
    End Function

    ''' <summary>
    ''' Looks up the number format for a parameter and value. It filters the shared recordset to
    ''' that parameter and walks the rows by ascending VrednostOd, returning NumFormat from the
    ''' first row whose inclusive range holds the value. A zero VrednostOd or VrednostDo means that
    ''' end is open, and a row with both zero never matches. Example: rows (0,1,"0.000") and
    ''' (1,10,"0.00"): 0.5 gives "0.000" and 5 gives "0.00". With no match, sNumFormat is returned.
    ''' </summary>
    Function OdrediNumFormatHemPar(ByVal sHemPar As String, ByVal dVrednostN As Double, ByVal sNumFormat As String) As String
        Dim sRet As String = sNumFormat
        If sHemPar <> "" Then
            If g_bImaOpsegeFormataHemPar Then
                Dim sSavedFilter As String = g_rsHemParVrednostFormat.Filter
                g_rsHemParVrednostFormat.Filter = "HemPar='" & sHemPar & "'"
                ' Sorting on the lower bound means that where ranges overlap, the row with the
                ' lowest start is chosen, and open-start rows (VrednostOd 0) come first.
                g_rsHemParVrednostFormat.Sort = "VrednostOd"
                Do While Not g_rsHemParVrednostFormat.EOF
                    If (g_rsHemParVrednostFormat!VrednostOd.Value <> 0) And (g_rsHemParVrednostFormat!VrednostDo.Value <> 0) Then
                        If (dVrednostN >= g_rsHemParVrednostFormat!VrednostOd.Value) And (dVrednostN <= g_rsHemParVrednostFormat!VrednostDo.Value) Then
                            sRet = "" & g_rsHemParVrednostFormat!NumFormat.Value
                            Exit Do
                        End If
                    ElseIf (g_rsHemParVrednostFormat!VrednostOd.Value = 0) And (g_rsHemParVrednostFormat!VrednostDo.Value <> 0) Then
                        If (dVrednostN <= g_rsHemParVrednostFormat!VrednostDo.Value) Then
                            sRet = "" & g_rsHemParVrednostFormat!NumFormat.Value
                            Exit Do
                        End If
                    ElseIf (g_rsHemParVrednostFormat!VrednostOd.Value <> 0) And (g_rsHemParVrednostFormat!VrednostDo.Value = 0) Then
                        If (dVrednostN >= g_rsHemParVrednostFormat!VrednostOd.Value) Then
                            sRet = "" & g_rsHemParVrednostFormat!NumFormat.Value
                            Exit Do
                        End If
                    End If
                    g_rsHemParVrednostFormat.MoveNext()
                Loop
            End If
        End If
        OdrediNumFormatHemPar = sRet
    End Function
    ''' <summary>
    ''' Parses the number with Val, formats it with sFormat, and can trim trailing zeros and swap
    ''' the decimal point and comma. Example: 4.5 with "0.00" gives "4.50", trimming "D" gives
    ''' "4.5", and swapping "D" gives "4,5".
    ''' </summary>
    Function HemFormat(ByVal sBrojToFormat As String, ByVal sFormat As String, ByVal sZameniTackaZarez As String, ByVal sOdseciViskaNule As String) As String
        If sBrojToFormat = "" Then sBrojToFormat = "0"
        Dim sNumFormatted As String = Format(Val(sBrojToFormat), sFormat)
        If sOdseciViskaNule = "D" Then
            sNumFormatted = OdseciViskaNule(sNumFormatted, ".")
        End If
        ' This drops a bare trailing point such as "12." when trimming is off.
        If Right(sNumFormatted, 1) = "." Then
            sNumFormatted = Left(sNumFormatted, Len(sNumFormatted) - 1)
        End If
        If sZameniTackaZarez = "D" Then sNumFormatted = ZameniTackaZarez(sNumFormatted)
        HemFormat = sNumFormatted
    End Function
    ''' <summary>
    ''' Trailing zeros are cut only when the separator is present, so "100" stays "100". Example:
    ''' "4.500" becomes "4.5", and "3.000" becomes "3." and then "3". The scan stops at position 1,
    ''' so at least one character always remains.
    ''' </summary>
    Function OdseciViskaNule(ByVal sBroj As String, ByVal sDecSeparator As String) As String
        If InStr(1, sBroj, sDecSeparator) Then
            Dim lPos As Long = Len(sBroj)
            Do While lPos > 1
                If Mid(sBroj, lPos, 1) <> "0" Then
                    Exit Do
                End If
                lPos -= 1
            Loop
            If lPos Then
                sBroj = Left(sBroj, lPos)
            End If
            If Right(sBroj, 1) = sDecSeparator Then
                sBroj = Left(sBroj, Len(sBroj) - 1)
            End If
        End If
        OdseciViskaNule = sBroj
    End Function
    ''' <summary>
    ''' Chr(1) holds the points while commas become points, so both swap in one pass. Example:
    ''' "1,234.5" becomes "1.234,5".
    ''' </summary>
    Public Function ZameniTackaZarez(ByVal sBroj As String) As String
        sBroj = Replace(sBroj, ".", Chr(1))
        sBroj = Replace(sBroj, ",", ".")
        sBroj = Replace(sBroj, Chr(1), ",")
        ZameniTackaZarez = sBroj
    End Function


    ''' <summary>
    ''' Writes sText to the file and returns any error descriptions joined by spaces, or "" on
    ''' success. In append mode the old content is read and written back ahead of sText, because
    ''' StreamWriter(path) truncates the file.
    ''' </summary>
    Function StringToFile(ByVal sFilePath As String, ByVal sText As String, Optional ByVal Append As Boolean = False) As String
        Dim sRet As String = ""
        Dim TextOld As String = ""
        If Append Then
            If File.Exists(sFilePath) Then
                Dim sr As StreamReader = New StreamReader(sFilePath)
                ' A read failure leaves TextOld empty, so the file is then rewritten with sText
                ' alone.
                On Error Resume Next
                TextOld = sr.ReadToEnd
                On Error GoTo 0
                sr.Close()
                sr = Nothing
            End If
        End If
        sText = TextOld & sText
        ' If opening the writer fails, the Write and Close calls that follow also fail, and their
        ' messages are added to the result as well.
        On Error Resume Next
        Dim sw As System.IO.StreamWriter = New StreamWriter(sFilePath)
        If Err().Number Then
            sRet = Trim(sRet & " " & Err().Description)
            Err().Clear
        End If
        sw.Write(sText)
        If Err().Number Then
            sRet = Trim(sRet & " " & Err().Description)
            Err().Clear
        End If
        sw.Close()
        If Err().Number Then
            sRet = Trim(sRet & " " & Err().Description)
            Err().Clear
        End If
        On Error GoTo 0
        sw = Nothing
        StringToFile = sRet
    End Function
    Private Sub FtpUploadFile(ByVal filetoupload As String, ByVal ftpuri As String, ByVal ftpusername As String, ByVal ftppassword As String)
        Dim reqFTP As System.Net.FtpWebRequest
        ' The URI names the target file, because UploadFile stores the data under that remote
        ' path.
        reqFTP = CType(Net.FtpWebRequest.Create(ftpuri), System.Net.FtpWebRequest)
        reqFTP.Method = System.Net.WebRequestMethods.Ftp.UploadFile
        reqFTP.Credentials = New System.Net.NetworkCredential(ftpusername, ftppassword)
        ' The whole file is read into memory so ContentLength can be set before sending. Any
        ' failure here is passed on to the caller.
        Dim fileContents As Byte() = System.IO.File.ReadAllBytes(filetoupload)

        reqFTP.ContentLength = fileContents.Length

        Using stream As IO.Stream = reqFTP.GetRequestStream()
            stream.Write(fileContents, 0, fileContents.Length)
            stream.Close()
        End Using
    End Sub
    Private Sub FTPDownloadFile(ByVal downloadpath As String, ByVal ftpuri As String, ByVal ftpusername As String, ByVal ftppassword As String)
        Dim request As New System.Net.WebClient()
        request.Credentials = New System.Net.NetworkCredential(ftpusername, ftppassword)
        ' Download errors and failures while writing the local file reach the caller, and
        ' File.Create overwrites an existing file.
        Dim filedata As Byte() = request.DownloadData(ftpuri)
        Dim filestream As IO.FileStream = System.IO.File.Create(downloadpath)

        filestream.Write(filedata, 0, filedata.Length)
        filestream.Close()
    End Sub
    ''' <summary>
    ''' Reads or sets a tagged value of the form `&lt;::name:=:value::&gt;` inside sDesc. Without
    ''' sSet it returns the stored value, or "". With sSet it returns the whole updated text: an
    ''' existing tag is replaced, a missing one is appended, and an empty sValue removes the tag.
    ''' Example: setting A to 2 in "x&lt;::A:=:1::&gt;" gives "x&lt;::A:=:2::&gt;".
    ''' </summary>
    Function zrDesc(ByVal sDesc As String, ByVal sName As String, Optional ByVal sValue As String = "", Optional ByVal sSet As Boolean = False) As String
        Dim sNewVal As String
        Dim sRet As String = zrSegment(sDesc, "<::" & sName & ":=:", "::>")
        If sSet Then
            If sValue <> "" Then
                sNewVal = "<::" & sName & ":=:" & sValue & "::>"
            Else
                sNewVal = ""
            End If
            If sRet = "" Then
                sRet = sDesc & sNewVal
            Else
                sRet = Replace(sDesc, "<::" & sName & ":=:" & sRet & "::>", sNewVal)
            End If
        End If

        zrDesc = sRet
    End Function
    ''' <summary>
    ''' Returns the text between the segOrder-th segBegin and the segEnd that follows it, searching
    ''' from segPos, or "" when either marker is missing. A segOrder of -1 takes the first match and
    ''' writes back into segPos the position just after its end marker, so callers can step through
    ''' repeated segments. A non-zero segInclude keeps the markers in the result.
    ''' </summary>
    Public Function zrSegment( _
            ByVal segFrom As String, _
            ByVal segBegin As String, _
            ByVal segEnd As String, _
            Optional ByVal segOrder As Integer = 1, _
            Optional ByVal segInclude As Integer = 0, _
            Optional ByRef segPos As Long = 1, _
            Optional ByVal segRek As Boolean = False, _
            Optional ByVal optCompare As Microsoft.VisualBasic.CompareMethod = Microsoft.VisualBasic.CompareMethod.Binary) As String

        Dim lLenSegFrom As Long = Len(segFrom)
        Dim lLenBegin As Long = Len(segBegin)
        Dim lLenEnd As Long = Len(segEnd)
        Dim i As Long
        Dim [iF] As Long
        Dim iE As Long
        Dim iCount As Long

        Dim sRet As String = ""
        Dim sFromRAW As String
        Dim s As Long
        Dim e As Long

        If segOrder = -1 Then
            s = 1
        Else
            s = segOrder
        End If
        i = segPos
        ' For Text compare, uppercased copies are searched, but the result is cut from the
        ' original text so its case is kept.
        If optCompare = Microsoft.VisualBasic.CompareMethod.Text Then
            sFromRAW = segFrom
            segFrom = UCase(segFrom)
            segBegin = UCase(segBegin)
            segEnd = UCase(segEnd)
        Else
            sFromRAW = segFrom
        End If
        'izuzmi citavu sekciju
        Do While iCount < s
            [iF] = InStr(i, segFrom, segBegin, optCompare)
            If [iF] = 0 Then Return sRet
            [iF] = [iF] + lLenBegin
            iE = InStr([iF], segFrom, segEnd, optCompare)
            If iE = 0 Then Return sRet
            iCount = iCount + 1
            i = iE + lLenEnd
        Loop

        ' In recursive mode the end marker is matched by nesting depth instead of taking the first
        ' one. In "[x[y]z]" the depth goes 1→2→1→0, and the result is "x[y]z". If the depth never
        ' returns to zero, "" is returned.
        If segRek Then
            i = 1
            iE = 0
            e = [iF]

            Do While (i > 0) And (e <= lLenSegFrom)
                If Mid(segFrom, e, lLenBegin) = segBegin Then
                    i = i + 1
                    iE = e
                    e = e + lLenBegin
                ElseIf Mid(segFrom, e, lLenEnd) = segEnd Then
                    i = i - 1
                    iE = e
                    e = e + lLenEnd
                Else
                    e = e + 1
                End If
            Loop

            If i > 0 Then Return sRet

        End If

        If segInclude = 0 Then
            sRet = Mid(IIf(optCompare = Microsoft.VisualBasic.CompareMethod.Text, sFromRAW, segFrom), [iF], iE - [iF])
        Else
            sRet = Mid(IIf(optCompare = Microsoft.VisualBasic.CompareMethod.Text, sFromRAW, segFrom), [iF] - lLenBegin, iE - [iF] + lLenBegin + lLenEnd)
        End If
        If segOrder = -1 Then segPos = iE + Len(segEnd)
        zrSegment = sRet
    End Function
    ''' <summary>
    ''' Writes to Poseta.KontrolisaoBHM the Kontrolisao value that occurs most often among the
    ''' visit's analysed parameters. Empty and null values are ignored, and with none the visit is
    ''' left unchanged. Among values with equal counts, the database's row order decides which one
    ''' wins.
    ''' </summary>
    Public Sub SrediKontrolisaoPosetu(ByVal conn As ADODB.Connection, ByVal lIIDPosete As Long)
        Dim sSQL As String = "SELECT vPosetaAnalizaHemPar.Kontrolisao,COUNT(*) AS BrojKontrolisanih" & _
            " FROM vPosetaAnalizaHemPar" & _
            " WHERE vPosetaAnalizaHemPar.IIDPosete=" & lIIDPosete & _
            " AND vPosetaAnalizaHemPar.Kontrolisao <> ''" & _
            " AND vPosetaAnalizaHemPar.Kontrolisao IS NOT NULL" & _
            " GROUP BY vPosetaAnalizaHemPar.Kontrolisao" & _
            " ORDER BY COUNT(*) DESC"
        Dim rs As ADODB.Recordset
        rs = zrGetRs(conn, sSQL, ADODB.CursorLocationEnum.adUseClient, 10, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic, False)
        If Not (rs.BOF Or rs.EOF) Then
            ' Single quotes are doubled so the name stays inside the SQL string literal.
            sSQL = "UPDATE Poseta SET KontrolisaoBHM='" & Replace("" & rs!Kontrolisao.Value, "'", "''") & "' WHERE IID=" & lIIDPosete
            conn.Execute(sSQL)
        End If
        rs.Close()
        rs = Nothing
    End Sub

    ''' <summary>
    ''' Fills missing referral dates in three passes, and their order matters. First, each EUPUT row
    ''' without a date takes the date of the nearest lower IID that has one, or else the nearest
    ''' higher one. The later passes copy EUput dates into PosetaUput and Poseta through BrojUputa.
    ''' Those joins require a non-null EUput.Datum, so rows filled in the first pass are included.
    ''' </summary>
    Public Sub ProveriDatumeUputa()
        g_bConnOpen = False
        ' This blocks, retrying every five seconds, until OpenConn reports success.
        Do While Not g_bConnOpen
            g_bConnOpen = OpenConn()
            If Not (g_bConnOpen) Then Thread.Sleep(5000)
        Loop

        Dim sSQL As String = "SELECT EUPUT.IID" & _
                " FROM EUPUT" & _
                " WHERE EUPUT.IID <>0 AND EUPUT.Datum IS NULL" & _
                " ORDER BY EUPUT.IID"
        Dim rsPosetaUput As ADODB.Recordset
        rsPosetaUput = zrGetRs(conn, sSQL, ADODB.CursorLocationEnum.adUseClient, 10, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic, False)

        Dim rsEUPUT As ADODB.Recordset
        ' Each lookup queries the table again, so a date filled earlier in this loop can serve the
        ' next row. Example: IIDs 10 (dated D), 11 and 12 (null) both receive D.
        Do While Not rsPosetaUput.EOF

            sSQL = "SELECT TOP 1 EUPUT.Datum FROM EUPUT WHERE EUPUT.IID<" & rsPosetaUput!IID.Value & " AND EUput.Datum IS NOT NULL ORDER BY IID DESC"
            rsEUPUT = zrGetRs(conn, sSQL, ADODB.CursorLocationEnum.adUseClient, 10, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic, False)

            If Not (rsEUPUT.BOF Or rsEUPUT.EOF) Then
                sSQL = "UPDATE EUput SET Datum=" & zrSqlDate(rsEUPUT!Datum.Value, SQLServer) & " WHERE IID=" & rsPosetaUput!IID.Value
                conn.Execute(sSQL)
            Else
                ' The empty result is closed before the variable is reused for the search upward.
                rsEUPUT.Close()
                sSQL = "SELECT TOP 1 EUPUT.Datum FROM EUPUT WHERE EUPUT.IID>" & rsPosetaUput!IID.Value & " AND EUput.Datum IS NOT NULL ORDER BY IID ASC"
                rsEUPUT = zrGetRs(conn, sSQL, ADODB.CursorLocationEnum.adUseClient, 10, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic, False)
                If Not (rsEUPUT.BOF Or rsEUPUT.EOF) Then
                    sSQL = "UPDATE EUput SET Datum=" & zrSqlDate(rsEUPUT!Datum.Value, SQLServer) & " WHERE IID=" & rsPosetaUput!IID.Value
                    conn.Execute(sSQL)
                End If
            End If
            ' This closes whichever lookup recordset is current, from the downward search or from
            ' the upward one.
            rsEUPUT.Close()


            rsPosetaUput.MoveNext()
        Loop
        rsPosetaUput.Close()


        sSQL = "SELECT PosetaUput.IIDPosete,PosetaUput.RBr,EUput.Datum" & _
                " FROM PosetaUput INNER JOIN EUPUT ON PosetaUput.BrojUputa=EUput.Broj" & _
                " WHERE PosetaUput.IIDPosete<>0 AND PosetaUput.RBr<>'' AND PosetaUput.BrojUputa<>''" & _
                " AND PosetaUput.DatumUputa IS NULL AND EUput.Datum IS NOT NULL"
        rsPosetaUput = zrGetRs(conn, sSQL, ADODB.CursorLocationEnum.adUseClient, 10, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic, False)
        Do While Not rsPosetaUput.EOF
            ' The visit row is identified by IIDPosete and the text RBr, and RBr has its quotes
            ' doubled.
            sSQL = "UPDATE PosetaUput SET DatumUputa=" & zrSqlDate(rsPosetaUput!Datum.Value, SQLServer) & " WHERE IIDPosete=" & rsPosetaUput!IIDPosete.Value & " AND RBr='" & Replace("" & rsPosetaUput!RBr.Value, "'", "''") & "'"
            conn.Execute(sSQL)
            rsPosetaUput.MoveNext()
        Loop
        rsPosetaUput.Close()


        sSQL = "SELECT Poseta.IID,EUput.Datum" & _
                " FROM Poseta INNER JOIN EUPUT ON Poseta.BrojUputa=EUput.Broj" & _
                " WHERE Poseta.IID<>0 AND Poseta.BrojUputa<>''" & _
                " AND Poseta.DatumUputa IS NULL AND EUput.Datum IS NOT NULL"
        rsPosetaUput = zrGetRs(conn, sSQL, ADODB.CursorLocationEnum.adUseClient, 10, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic, False)
        Do While Not rsPosetaUput.EOF
            sSQL = "UPDATE Poseta SET DatumUputa=" & zrSqlDate(rsPosetaUput!Datum.Value, SQLServer) & " WHERE IID=" & rsPosetaUput!IID.Value
            conn.Execute(sSQL)
            rsPosetaUput.MoveNext()
        Loop
        rsPosetaUput.Close()

    End Sub

End Module
