' Turns a JSON lab referral into rows in the EUput and EUputSadrzaj tables and keeps the doctor,
' department, diagnosis and Vid code tables in step with it. Small helpers cover JSON search, file
' and FTP transfer, age calculation and old-file cleanup. UpisiUput drives the work: it opens the
' connection through the shared g_bConnOpen flag and fills an in-memory referral record. It then
' splits the ordered test codes into content rows, matches them to analyses using g_rsAnalize and
' g_rsAHP, writes everything with INSERT statements and finally calls the four AzurirajSifarnik
' methods. UpisiUput reads g_rsAnalize through the same field names that DajrsAnalizaHemPar
' creates, and many of its database errors are logged through WF to g_LogFile and reflected in its
' 0 or 1 result rather than raised.
Imports System.IO
Imports Newtonsoft.Json.Linq
Imports System.Net


Module JsonExtensions
    ''' <summary>
    ''' Returns the value of every property with the given name anywhere under the token, in
    ''' depth-first document order, or an empty list when nothing matches.
    ''' </summary>
    Public Function FindTokens(containerToken As JToken, name As String) As List(Of JToken)
        Dim matches = New List(Of JToken)()
        FindTokens(containerToken, name, matches)
        Return matches
    End Function

    ''' <summary>
    ''' Walks objects and arrays recursively, and primitive tokens end the walk. A matching
    ''' property's value is added before its own children are searched, so for {"a":{"a":1}} and
    ''' name "a" the outer object comes first and 1 second.
    ''' </summary>
    Private Sub FindTokens(containerToken As JToken, name As String, matches As List(Of JToken))
        If containerToken.Type = JTokenType.[Object] Then
            For Each child As JProperty In containerToken.Children(Of JProperty)()
                If child.Name = name Then
                    matches.Add(child.Value)
                End If
                ' Recursion also continues into matched values, so nested properties with the same
                ' name are all collected.
                FindTokens(child.Value, name, matches)
            Next
        ElseIf containerToken.Type = JTokenType.Array Then
            For Each child As JToken In containerToken.Children()
                FindTokens(child, name, matches)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Prepares a value for a single-quoted SQL literal: concatenating with "" turns Nothing into
    ''' an empty string, and each quote is doubled, so it's becomes it''s.
    ''' </summary>
    Private Function SqlTxt(ByVal vValue As Object) As String
        Return ("" & vValue).Replace("'", "''")
    End Function

    ''' <summary>
    ''' Makes text usable inside a file name by replacing each character listed by
    ''' Path.GetInvalidFileNameChars with an underscore; on Windows "A/B:C" becomes "A_B_C". Nothing
    ''' yields an empty string.
    ''' </summary>
    Private Function DeoImenaFajla(ByVal sNaziv As String) As String
        Dim sRez As String = "" & sNaziv
        For Each c As Char In Path.GetInvalidFileNameChars()
            sRez = sRez.Replace(c, "_"c)
        Next
        Return sRez
    End Function

    ''' <summary>
    ''' Append works by reading the whole file and rewriting it with the new text added. If the read
    ''' fails, the file is left as it is and the new text is dropped.
    ''' </summary>
    Public Sub StringToFile(sFilePath As String, sText As String, Optional ByVal Append As Boolean = False)
        Dim sr As StreamReader
        Dim oFile As StreamWriter
        Dim PriorText As String = ""

        If Append Then
            If File.Exists(sFilePath) Then
                sr = New StreamReader(sFilePath)
                On Error Resume Next
                PriorText = sr.ReadToEnd()
                If Err.Number <> 0 Then
                    sr.Close()
                    Exit Sub
                End If
                On Error GoTo 0
                sr.Close()
                sr = Nothing
            End If
        End If
        ' With Append off, PriorText stays empty, so the file ends up holding sText alone.
        sText = PriorText & sText

        ' A StreamWriter on a path creates the file or truncates an existing one. Errors while
        ' creating, writing or closing are passed over and the method returns normally.
        On Error Resume Next
        oFile = New StreamWriter(sFilePath)
        oFile.Write(sText)
        oFile.Close()
        On Error GoTo 0
        oFile = Nothing
    End Sub


    ''' <summary>
    ''' Uploads a local file to the FTP URI in one request: the whole file is read into memory, its
    ''' length is sent as ContentLength and the bytes are written to the request stream. Any
    ''' exception, such as a missing local file or a rejected request, ends the method without being
    ''' reported.
    ''' </summary>
    Private Sub FtpUploadFile(ByVal filetoupload As String, ByVal ftpuri As String, ByVal ftpusername As String, ByVal ftppassword As String)
        Dim request As FtpWebRequest = CType(WebRequest.Create(ftpuri), FtpWebRequest)
        Try
            request.Method = WebRequestMethods.Ftp.UploadFile
            request.Credentials = New NetworkCredential(ftpusername, ftppassword)
            Dim fileContents As Byte() = File.ReadAllBytes(filetoupload)
            request.ContentLength = fileContents.Length
            Using requestStream As Stream = request.GetRequestStream()
                requestStream.Write(fileContents, 0, fileContents.Length)
                requestStream.Close()
            End Using
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Downloads the FTP resource fully into memory with WebClient and writes it to downloadpath,
    ''' creating or overwriting the file. DownloadData sits outside the Try, so download errors
    ''' reach the caller, while errors creating or writing the local file are passed over.
    ''' </summary>
    Private Sub FTPDownloadFile(ByVal downloadpath As String, ByVal ftpuri As String, ByVal ftpusername As String, ByVal ftppassword As String)
        Dim request As System.Net.WebClient = New System.Net.WebClient()
        request.Credentials = New NetworkCredential(ftpusername, ftppassword)

        Dim filebytes() As Byte = request.DownloadData(ftpuri)

        Try
            Dim ss As System.IO.FileStream = File.Create(downloadpath)
            ss.Write(filebytes, 0, filebytes.Length)
            ss.Close()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Finds or creates the Lekar row for a doctor and refreshes its fields. A valid JMBG is looked
    ''' up first by JMBG and then by EksID; an invalid one is looked up only by EksID. The EksID
    ''' lookup only sees IZISRS rows with a non-empty EksID, so an empty EksID with an invalid JMBG
    ''' always creates a new row. bNewRecord is True when an existing row was found and should be
    ''' updated, not when one was inserted.
    ''' </summary>
    Public Sub AzurirajSifarnikLekara(ByRef conn As ADODB.Connection, ByVal sJMBG As String, ByVal sLBO As String, ByVal sPrezime As String, ByVal sIme As String, ByVal sPrezimeIme As String, ByVal sEksID As String, ByVal sTitula As String)
        Dim rs As ADODB.Recordset
        Dim sLekar As String
        Dim bUpd As Boolean
        Dim bNewRecord As Boolean
        bUpd = False
        bNewRecord = False
        Dim maxLekar As String
        Dim bValidJMBG As Boolean

        ' A JMBG counts as valid only when it is non-empty, not all ones or all zeros, and
        ' accepted by CheckJMBG. And does not short-circuit, so CheckJMBG runs even for those
        ' rejected values.
        bValidJMBG = sJMBG <> "" And sJMBG <> "1111111111111" And sJMBG <> "0000000000000" And CheckJMBG(sJMBG, SQLServer)
        If bValidJMBG Then
            rs = zrGetRs(conn, "SELECT * FROM Lekar WHERE JMBG='" & SqlTxt(sJMBG) & "'", ADODB.CursorLocationEnum.adUseClient, 1, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic, True)
            If rs.BOF Or rs.EOF Then
                rs.Close()
                rs = zrGetRs(conn, "SELECT * FROM Lekar WHERE EksID='" & SqlTxt(sEksID) & "' AND EksID<>'' AND EksTag='IZISRS'", ADODB.CursorLocationEnum.adUseClient, 1, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic, True)
                If rs.BOF Or rs.EOF Then
                    ' Not found by either key: the new row gets the next five-digit code after the
                    ' largest non-empty Lekar value.
                    rs.AddNew()

                    ' An empty table or a NULL maximum gives a starting value of "0", so the first
                    ' code becomes "00001".
                    If IsNothing(zrGetFieldValue("MAX(Lekar)", "Lekar", "Lekar<>''", conn, SQLServer, 0)) Then
                        maxLekar = 0
                    ElseIf IsDBNull(zrGetFieldValue("MAX(Lekar)", "Lekar", "Lekar<>''", conn, SQLServer, 0)) Then
                        maxLekar = 0
                    Else
                        maxLekar = zrGetFieldValue("MAX(Lekar)", "Lekar", "Lekar<>''", conn, SQLServer, 0)
                    End If

                    ' + binds tighter than &, so the number is incremented first and then padded:
                    ' a maximum of "00041" gives Val 41, then 42, then "0000042", and Right keeps
                    ' "00042". A maximum of "99999" gives "00000100000", and Right keeps "00000".
                    sLekar = Right("00000" & Val(maxLekar) + 1, 5)
                    rs("Lekar").Value = sLekar
                    rs("Prezime").Value = OT(sPrezime)
                    rs("Ime").Value = OT(sIme)
                    rs("PrezimeIme").Value = OT(sPrezimeIme)
                    rs("JMBG").Value = sJMBG
                    rs("LBO").Value = sLBO
                    rs("EksID").Value = sEksID
                    rs("EksImpEks").Value = "I"
                    rs("EksTag").Value = "IZISRS"
                    rs("TitulaUzPrezimeIme").Value = sTitula

                    zrSetDefaultValues(rs, "")

                    rs.UpdateBatch()
                    rs.Close()
                Else
                    bNewRecord = True
                End If
            Else
                bNewRecord = True
            End If
        Else
            ' Without a usable JMBG the doctor can only be matched through EksID; the insert below
            ' repeats the branch above with the same code numbering.
            rs = zrGetRs(conn, "SELECT * FROM Lekar WHERE EksID='" & SqlTxt(sEksID) & "' AND EksID<>'' AND EksTag='IZISRS'", ADODB.CursorLocationEnum.adUseClient, 1, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic, True)
            If rs.BOF Or rs.EOF Then
                rs.AddNew()

                If IsNothing(zrGetFieldValue("MAX(Lekar)", "Lekar", "Lekar<>''", conn, SQLServer, 0)) Then
                    maxLekar = 0
                ElseIf IsDBNull(zrGetFieldValue("MAX(Lekar)", "Lekar", "Lekar<>''", conn, SQLServer, 0)) Then
                    maxLekar = 0
                Else
                    maxLekar = zrGetFieldValue("MAX(Lekar)", "Lekar", "Lekar<>''", conn, SQLServer, 0)
                End If

                sLekar = Right("00000" & Val(maxLekar) + 1, 5)
                rs("Lekar").Value = sLekar
                rs("Prezime").Value = OT(sPrezime)
                rs("Ime").Value = OT(sIme)
                rs("PrezimeIme").Value = OT(sPrezimeIme)
                rs("JMBG").Value = sJMBG
                rs("LBO").Value = sLBO
                rs("EksID").Value = sEksID
                rs("EksImpEks").Value = "I"
                rs("EksTag").Value = "IZISRS"
                rs("TitulaUzPrezimeIme").Value = sTitula

                zrSetDefaultValues(rs, "")

                rs.UpdateBatch()
                rs.Close()
            Else
                bNewRecord = True
            End If
        End If
        ' Each field is compared as text, where "" & value turns NULL into "", and is written only
        ' when it differs. bUpd records whether anything changed, so an unchanged row is not
        ' saved.
        If bNewRecord Then
            ' A row found by EksID keeps its JMBG unless the passed one is valid.
            If bValidJMBG And "" & rs("JMBG").Value <> sJMBG Then
                rs("JMBG").Value = sJMBG
                bUpd = True
            End If
            If "" & rs("LBO").Value <> sLBO Then
                rs("LBO").Value = sLBO
                bUpd = True
            End If
            If "" & rs("PrezimeIme").Value <> sPrezimeIme Then
                rs("PrezimeIme").Value = sPrezimeIme
                bUpd = True
            End If
            If "" & rs("Prezime").Value <> sPrezime Then
                rs("Prezime").Value = sPrezime
                bUpd = True
            End If
            If "" & rs("Ime").Value <> sIme Then
                rs("Ime").Value = sIme
                bUpd = True
            End If
            If "" & rs("EksId").Value <> sEksID Then
                rs("EksID").Value = sEksID
                bUpd = True
            End If
            If "" & rs("TitulaUzPrezimeIme").Value <> sTitula Then
                rs("TitulaUzPrezimeIme").Value = sTitula
                bUpd = True
            End If

            ' The tag and the import marker are rewritten only together with a real change.
            If bUpd Then
                rs("EksTag").Value = "IZISRS"
                rs("EksImpEks").Value = "I"
                zrSetDefaultValues(rs, "")
                rs.UpdateBatch()
            End If

            rs.Close()
        End If
        rs = Nothing
    End Sub

    ''' <summary>
    ''' Finds or creates an Odeljenje row. With an EksID, the row is matched by EksID among IZISRS
    ''' rows and its Naziv is refreshed when it differs. Without one, it is matched by Naziv among
    ''' IZISRS rows, and a row found that way is left untouched. New rows get the next four-digit
    ''' code and are written without an EksID when none was given.
    ''' </summary>
    Public Sub AzurirajSifarnikOdeljenja(ByRef conn As ADODB.Connection, ByVal sEksID As String, ByVal sNaziv As String)
        Dim rs As ADODB.Recordset
        Dim sOdeljenje As String
        Dim bUpd As Boolean
        Dim bNewRecord As Boolean
        Dim maxOdeljenje As String
        bUpd = False
        bNewRecord = False

        If Not sEksID = "" Then
            rs = zrGetRs(conn, "SELECT * FROM Odeljenje WHERE EksID='" & SqlTxt(sEksID) & "' AND EksID<>'' AND EksTag='IZISRS'", ADODB.CursorLocationEnum.adUseClient, 1, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic, True)
            If rs.BOF Or rs.EOF Then
                rs.AddNew()

                If IsNothing(zrGetFieldValue("MAX(Odeljenje)", "Odeljenje", "Odeljenje<>''", conn, SQLServer, 0)) Then
                    maxOdeljenje = 0
                ElseIf IsDBNull(zrGetFieldValue("MAX(Odeljenje)", "Odeljenje", "Odeljenje<>''", conn, SQLServer, 0)) Then
                    maxOdeljenje = 0
                Else
                    maxOdeljenje = zrGetFieldValue("MAX(Odeljenje)", "Odeljenje", "Odeljenje<>''", conn, SQLServer, 0)
                End If

                ' Same numbering as for doctors but with four digits: a maximum of "0099" gives
                ' 100, then "0000100", then "0100"; past "9999" only the last four digits remain,
                ' giving "0000".
                sOdeljenje = Right("0000" & Val(maxOdeljenje) + 1, 4)
                rs("Odeljenje").Value = sOdeljenje
                rs("Naziv").Value = OT(sNaziv)
                rs("EksID").Value = sEksID
                rs("EksImpEks").Value = "I"
                rs("EksTag").Value = "IZISRS"

                zrSetDefaultValues(rs, "")

                rs.UpdateBatch()
                rs.Close()
            Else
                bNewRecord = True
            End If
        Else
            rs = zrGetRs(conn, "SELECT * FROM Odeljenje WHERE Naziv='" & SqlTxt(sNaziv) & "' AND EksTag='IZISRS'", ADODB.CursorLocationEnum.adUseClient, 1, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic, True)
            If rs.BOF Or rs.EOF Then
                rs.AddNew()

                If IsNothing(zrGetFieldValue("MAX(Odeljenje)", "Odeljenje", "Odeljenje<>''", conn, SQLServer, 0)) Then
                    maxOdeljenje = 0
                ElseIf IsDBNull(zrGetFieldValue("MAX(Odeljenje)", "Odeljenje", "Odeljenje<>''", conn, SQLServer, 0)) Then
                    maxOdeljenje = 0
                Else
                    maxOdeljenje = zrGetFieldValue("MAX(Odeljenje)", "Odeljenje", "Odeljenje<>''", conn, SQLServer, 0)
                End If

                sOdeljenje = Right("0000" & Val(maxOdeljenje) + 1, 4)
                rs("Odeljenje").Value = sOdeljenje
                rs("Naziv").Value = OT(sNaziv)
                rs("EksImpEks").Value = "I"
                rs("EksTag").Value = "IZISRS"

                zrSetDefaultValues(rs, "")

                rs.UpdateBatch()
                rs.Close()
            Else
                ' Found by name: there is nothing to update, and bNewRecord stays False, so the
                ' update block below is skipped.
                rs.Close()
            End If
        End If
        If bNewRecord Then
            If "" & rs("Naziv").Value <> sNaziv Then
                rs("Naziv").Value = sNaziv
                bUpd = True
            End If

            If bUpd Then
                rs("EksTag").Value = "IZISRS"
                rs("EksImpEks").Value = "I"
                rs.UpdateBatch()
            End If

            rs.Close()
        End If
        rs = Nothing
    End Sub

    ''' <summary>
    ''' Inserts the diagnosis code into Dijagnoza when no row holds exactly that value; existing
    ''' rows are not changed, and an empty code does nothing.
    ''' </summary>
    Public Sub AzurirajSifarnikDijagnoza(ByRef conn As ADODB.Connection, ByVal sDijagnoza As String)
        Dim rs As ADODB.Recordset

        If sDijagnoza = "" Then Exit Sub
        rs = zrGetRs(conn, "SELECT Dijagnoza FROM Dijagnoza WHERE Dijagnoza='" & SqlTxt(sDijagnoza) & "'", ADODB.CursorLocationEnum.adUseClient, 1, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic, True)
        If rs.BOF Or rs.EOF Then
            rs.AddNew()
            rs("Dijagnoza").Value = sDijagnoza
            zrSetDefaultValues(rs, "")
            rs.UpdateBatch()
        End If
        rs.Close()
        rs = Nothing
    End Sub

    ''' <summary>
    ''' Same insert-if-missing rule, applied to the Vid table.
    ''' </summary>
    Public Sub AzurirajSifarnikVidova(ByRef conn As ADODB.Connection, ByVal sVid As String)
        Dim rs As ADODB.Recordset

        If sVid = "" Then Exit Sub
        rs = zrGetRs(conn, "SELECT Vid FROM Vid WHERE Vid='" & SqlTxt(sVid) & "'", ADODB.CursorLocationEnum.adUseClient, 1, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic, True)
        If rs.BOF Or rs.EOF Then
            rs.AddNew()
            rs("Vid").Value = sVid
            zrSetDefaultValues(rs, "")
            rs.UpdateBatch()
        End If
        rs.Close()
        rs = Nothing
    End Sub

    ''' <summary>
    ''' Counts completed years between two dates given as text. It returns -1 when the birth date is
    ''' empty, equal to the fixed placeholder date, unparseable or later than the target date, or
    ''' when the target date is unparseable. Parsing follows the current culture through IsDate and
    ''' CDate.
    ''' </summary>
    Public Function DajBrojPunihGodinaStarosti(ByVal sDatumRodjenja As String, ByVal sNaDatum As String) As Long
        Dim nStarost As Long
        nStarost = -1
        If sDatumRodjenja <> "01.01.1900" And sDatumRodjenja <> "" And IsDate(sDatumRodjenja) And IsDate(sNaDatum) Then
            If CDate(sNaDatum) >= CDate(sDatumRodjenja) Then
                ' Starting from -1, the first test adds zero years, so any valid pair yields at
                ' least 0; the count then grows while each further anniversary falls on or before
                ' the target date. For a target one day before the seventh birthday, anniversaries
                ' 0 to 6 pass and the seventh fails, giving 6. DateAdd keeps month-end days valid,
                ' so a 29 February birth counts the year on 28 February in common years.
                While DateAdd("yyyy", nStarost + 1, CDate(sDatumRodjenja)) <= CDate(sNaDatum)
                    nStarost = nStarost + 1
                End While
            Else
                nStarost = -1
            End If
        Else
            nStarost = -1
        End If
        Return nStarost
    End Function

    ''' <summary>
    ''' Builds an in-memory recordset with one row per active analysis (non-empty Analiza, Status
    ''' 'A'). HemijskiParametri holds a static recordset of the linked parameters where neither the
    ''' link nor the parameter has Status 'N' and the parameter has an external code. BrojParametara
    ''' holds their count. Ispuna starts at 0 and BrojPrepoznatihParametara stays empty; UpisiUput
    ''' fills both for each referral.
    ''' </summary>
    Public Function DajrsAnalizaHemPar(ByRef conn As ADODB.Connection) As ADODB.Recordset
        Dim rs As ADODB.Recordset
        Dim rsz As ADODB.Recordset

        rs = New ADODB.Recordset
        With rs.Fields
            .Append("Analiza", ADODB.DataTypeEnum.adVarChar, 4, ADODB.FieldAttributeEnum.adFldIsNullable Or ADODB.FieldAttributeEnum.adFldMayBeNull)
            .Append("Naziv", ADODB.DataTypeEnum.adVarChar, 255, ADODB.FieldAttributeEnum.adFldIsNullable Or ADODB.FieldAttributeEnum.adFldMayBeNull)
            .Append("EksSifra", ADODB.DataTypeEnum.adVarChar, 32, ADODB.FieldAttributeEnum.adFldIsNullable Or ADODB.FieldAttributeEnum.adFldMayBeNull)
            .Append("BrojParametara", ADODB.DataTypeEnum.adInteger, , ADODB.FieldAttributeEnum.adFldIsNullable Or ADODB.FieldAttributeEnum.adFldMayBeNull)
            .Append("BrojPrepoznatihParametara", ADODB.DataTypeEnum.adInteger, , ADODB.FieldAttributeEnum.adFldIsNullable Or ADODB.FieldAttributeEnum.adFldMayBeNull)
            .Append("Ispuna", ADODB.DataTypeEnum.adDouble, , ADODB.FieldAttributeEnum.adFldIsNullable Or ADODB.FieldAttributeEnum.adFldMayBeNull)
            .Append("HemijskiParametri", ADODB.DataTypeEnum.adVariant, , ADODB.FieldAttributeEnum.adFldIsNullable Or ADODB.FieldAttributeEnum.adFldMayBeNull)
        End With
        ' Opening without a connection creates a purely in-memory recordset from the appended
        ' fields, which lets rows be added and updated freely.
        rs.Open()

        rsz = zrGetRs(conn, "SELECT Analiza,Naziv,EksSifra FROM Analiza WHERE Analiza<>'' AND Analiza.Status='A'", ADODB.CursorLocationEnum.adUseClient, 1000, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly, False)
        While Not rsz.EOF
            rs.AddNew()
            rs("Analiza").Value = rsz("Analiza").Value
            rs("Naziv").Value = rsz("Naziv").Value
            rs("EksSifra").Value = rsz("EksSifra").Value
            rs("Ispuna").Value = 0

            Dim rsz2 As ADODB.Recordset = zrGetRs(conn, "SELECT HemPar.HemPar,HemPar.Naziv,HemPar.EksSifra FROM HemPar INNER JOIN AnalizaHemPar ON HemPar.HemPar=AnalizaHemPar.HemPar WHERE AnalizaHemPar.Analiza='" & SqlTxt(rsz("Analiza").Value) & "' AND AnalizaHemPar.HemPar<>'' AND AnalizaHemPar.Status<>'N' AND HemPar.Status<>'N' AND HemPar.EksSifra<>''", ADODB.CursorLocationEnum.adUseClient, 20, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockReadOnly, False)
            ' RecordCount is reliable because the inner query uses a client-side static cursor. An
            ' analysis with no qualifying parameters gets 0, which matches the BrojParametara=0
            ' filter that UpisiUput uses for codes ordered as whole analyses.
            rs("BrojParametara").Value = rsz2.RecordCount
            rs("HemijskiParametri").Value = rsz2
            rs.Update()
            ' The inner recordset is only dereferenced, not closed, since the row just saved keeps
            ' using it.
            rsz2 = Nothing
            rsz.MoveNext()
        End While

        rsz.Close()
        Return rs
    End Function

    ''' <summary>
    ''' Builds the reverse view: one row per active parameter, with Analize holding the non-'N'
    ''' analyses it belongs to and BrojAnaliza their count. The correlated COUNT gives each listed
    ''' analysis its total number of non-'N' parameter links, not only the link being iterated.
    ''' </summary>
    Public Function DajrsHemParAnaliza(ByRef conn As ADODB.Connection) As ADODB.Recordset
        Dim rs As ADODB.Recordset
        Dim rsz As ADODB.Recordset

        rs = New ADODB.Recordset
        With rs.Fields
            .Append("HemPar", ADODB.DataTypeEnum.adVarChar, 4, ADODB.FieldAttributeEnum.adFldIsNullable Or ADODB.FieldAttributeEnum.adFldMayBeNull)
            .Append("Naziv", ADODB.DataTypeEnum.adVarChar, 255, ADODB.FieldAttributeEnum.adFldIsNullable Or ADODB.FieldAttributeEnum.adFldMayBeNull)
            .Append("EksSifra", ADODB.DataTypeEnum.adVarChar, 32, ADODB.FieldAttributeEnum.adFldIsNullable Or ADODB.FieldAttributeEnum.adFldMayBeNull)
            .Append("BrojAnaliza", ADODB.DataTypeEnum.adInteger, , ADODB.FieldAttributeEnum.adFldIsNullable Or ADODB.FieldAttributeEnum.adFldMayBeNull)
            .Append("Ispuna", ADODB.DataTypeEnum.adDouble, , ADODB.FieldAttributeEnum.adFldIsNullable Or ADODB.FieldAttributeEnum.adFldMayBeNull)
            .Append("Analize", ADODB.DataTypeEnum.adVariant, , ADODB.FieldAttributeEnum.adFldIsNullable Or ADODB.FieldAttributeEnum.adFldMayBeNull)
        End With
        rs.Open()

        rsz = zrGetRs(conn, "SELECT HemPar,Naziv,EksSifra FROM HemPar WHERE HemPar<>'' AND HemPar.Status='A'", ADODB.CursorLocationEnum.adUseClient, 1000, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly, False)
        While Not rsz.EOF
            rs.AddNew()
            rs("HemPar").Value = rsz("HemPar").Value
            rs("Naziv").Value = rsz("Naziv").Value
            rs("EksSifra").Value = rsz("EksSifra").Value
            rs("Ispuna").Value = 0

            Dim rsz2 As ADODB.Recordset = zrGetRs(conn, "SELECT Analiza.Analiza,Analiza.Naziv,Analiza.EksSifra,(SELECT COUNT(*) FROM AnalizaHemPar WHERE AnalizaHemPar.Analiza=[Analiza].[Analiza] AND AnalizaHemPar.HemPar<>'' AND AnalizaHemPar.Status<>'N') AS BrojParametara FROM Analiza INNER JOIN AnalizaHemPar ON Analiza.Analiza=AnalizaHemPar.Analiza WHERE AnalizaHemPar.HemPar='" & SqlTxt(rsz("HemPar").Value) & "' AND AnalizaHemPar.Analiza<>'' AND AnalizaHemPar.Status<>'N' AND Analiza.Status<>'N'", ADODB.CursorLocationEnum.adUseClient, 20, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockReadOnly, False)
            rs("BrojAnaliza").Value = rsz2.RecordCount
            rs("Analize").Value = rsz2
            rs.Update()
            rsz2 = Nothing
            rsz.MoveNext()
        End While

        rsz.Close()
        Return rs
    End Function


    ''' <summary>
    ''' Stores one JSON referral and returns 1 when no step flagged an error, otherwise 0; it also
    ''' returns 0 at once when the referral has no "value" token. The steps run in a fixed order:
    ''' build the EUput row, split the tests into content rows, assign analyses, allocate keys,
    ''' replace older unprocessed copies, insert, then update the code tables. g_lRadi is set to 0
    ''' on both exits.
    ''' </summary>
    Public Function UpisiUput(ByRef jUput As JToken) As Long
        Dim rs As ADODB.Recordset
        Dim rsUput As ADODB.Recordset
        Dim rsEUputSadrzaj As ADODB.Recordset
        Dim sPID As String
        Dim sVid As String
        Dim nLabBroj As Long
        Dim nLoop1, nLoop2, nLoop3 As Long
        Dim sSQL As String
        Dim sTmp As String
        Dim sDate As String
        Dim nErrNumber As Long
        Dim sErrDescription As String
        Dim bErr As Boolean

        Dim nNaStanju As Long

        Dim rsAnaliza As ADODB.Recordset
        Dim rsParametri As ADODB.Recordset
        Dim nBrojPrepoznatihParametara As Long

        Dim bNadjeno As Boolean
        Dim nStarost As Long

        Dim rsnext As ADODB.Recordset


        Dim jLabUputnica, jCard, jValue, cTest As JToken, jPatient, jPhysician As JObject
        Dim lstCards, lstTokens As List(Of JToken)

        ' The referral may arrive wrapped in a LabUputnica property or as the bare object; both
        ' are read the same way afterwards.
        jLabUputnica = jUput.SelectToken("LabUputnica")

        If jLabUputnica Is Nothing Then
            jLabUputnica = jUput
        End If

        jValue = jLabUputnica.SelectToken("value")
        If jValue Is Nothing Then
            ' This exit comes before the connection is opened, so no CloseConn is needed here.
            g_lRadi = 0
            Return 0
        End If

        Dim sSadrzajUputnice, sImeFajla, sFullImeFajla As String
        sSadrzajUputnice = ""
        sImeFajla = ""

        g_bConnOpen = False
        ' Retries OpenConn every 200 ms with no limit; the method does not go on until a
        ' connection is open.
        Do While Not g_bConnOpen
            g_bConnOpen = OpenConn()
            If Not g_bConnOpen Then
                System.Threading.Thread.Sleep(200)
            End If
        Loop

        ' Three in-memory recordsets share the table layouts. rsUput is the referral row plus
        ' three doctor fields that only feed AzurirajSifarnikLekara. rsEUputSadrzaj collects the
        ' content rows to insert, and rsnext is a parallel work list that tracks which test codes
        ' already belong to an analysis.
        rsUput = zrCopyRsStructure(g_rsEUput, "", Nothing, "")
        rsUput.Fields.Append("PrezimeLekara", ADODB.DataTypeEnum.adVarChar, 50, ADODB.FieldAttributeEnum.adFldIsNullable Or ADODB.FieldAttributeEnum.adFldMayBeNull)
        rsUput.Fields.Append("ImeLekara", ADODB.DataTypeEnum.adVarChar, 30, ADODB.FieldAttributeEnum.adFldIsNullable Or ADODB.FieldAttributeEnum.adFldMayBeNull)
        rsUput.Fields.Append("TitulaLekara", ADODB.DataTypeEnum.adVarChar, 64, ADODB.FieldAttributeEnum.adFldIsNullable Or ADODB.FieldAttributeEnum.adFldMayBeNull)
        rsUput.Open()

        rsEUputSadrzaj = zrCopyRsStructure(g_rsEUputSadrzaj, "", Nothing, "")
        rsEUputSadrzaj.Open()

        rsnext = zrCopyRsStructure(g_rsEUputSadrzaj, "", Nothing, "")
        rsnext.Open()

        rsUput.AddNew()
        zrSetDefaultValues(rsUput, "")
        Dim dNow As Date
        dNow = Now()
        ' The new EUput key becomes IID, and its negative is stored in ELabBroj, so key 125 gives
        ' -125.
        nLabBroj = dbGetKey("EUput", "", conn, SQLServer)
        rsUput("IID").Value = nLabBroj
        rsUput("ELabBroj").Value = -1 * nLabBroj

        ' The whole referral JSON text is kept in Sadrzaj and is also what the backup file
        ' receives later.
        sSadrzajUputnice = jLabUputnica.ToString
        rsUput("Sadrzaj").Value = sSadrzajUputnice
        rsUput.Update()

        Dim bIsLekar As Boolean
        bIsLekar = False

        sPID = jLabUputnica.SelectToken("_id")
        sPID = jLabUputnica.SelectToken("external_id")

        ' The external_id text serves as both EksID and Broj; EksID is also the key used later to
        ' find earlier copies of the same referral.
        rsUput("EksID").Value = sPID
        rsUput("Broj").Value = sPID

        ' The backup name is the key, the external id with invalid file-name characters turned
        ' into underscores, and a day-month-year-hour-minute-second timestamp. Key 125 with id
        ' "A/1" gives 125_A_1_, then the timestamp, then .TXT.
        sImeFajla = nLabBroj & "_" & DeoImenaFajla(sPID) & "_" & Format(Now(), "ddMMyyyyHHmmss") & ".TXT"

        sDate = jLabUputnica.SelectToken("order_date")
        ' Reorders character positions 4-5, 1-2 and 7-10 into day.month.year, which fits an
        ' order_date written as month/day/year. If the result is not a date, today's date is used
        ' instead.
        sDate = Mid(sDate, 4, 2) & "." & Mid(sDate, 1, 2) & "." & Mid(sDate, 7, 4)
        If Not IsDate(sDate) Then
            sDate = Format(Today(), "dd.MM.yyyy")
        End If
        If IsDate(sDate) Then rsUput("Datum").Value = CDate(sDate)

        sVid = OT(jLabUputnica.SelectToken("visit_number"))
        rsUput("EksIDPosete").Value = sVid

        jPatient = jValue.SelectToken("patient")
        lstCards = FindTokens(jValue, "cards")
        jPhysician = jLabUputnica.SelectToken("physician")
        cTest = jLabUputnica.SelectToken("ordered_tests")

        ' sDate is reused as a scratch string throughout the method; here it carries the JMBG, cut
        ' to the column's defined size.
        sDate = jPatient.SelectToken("jmbg")
        rsUput("JMBG").Value = Left(sDate, rsUput("JMBG").DefinedSize)
        rsUput("EksIDPacijenta").Value = OT(jPatient.SelectToken("internal_id"))
        rsUput("Prezime").Value = OT(jPatient.SelectToken("lastname"))
        rsUput("Ime").Value = OT(jPatient.SelectToken("firstname"))
        rsUput("ImeRoditelja").Value = OT(jPatient.SelectToken("parent_name"))

        sDate = jPatient.SelectToken("date_of_birth")
        ' date_of_birth is read as year-month-day: the last two characters become the day,
        ' positions 6-7 the month and the first four characters the year.
        If sDate <> "" Then sDate = Right(sDate, 2) & "." & Mid(sDate, 6, 2) & "." & Left(sDate, 4)
        ' If parsing fails, the birth date comes from a JMBG accepted by CheckJMBG, or else falls
        ' back to the fixed placeholder date. A parsed date earlier than the placeholder is raised
        ' to it.
        If Not IsDate(sDate) Then
            If CheckJMBG("" & rsUput("JMBG").Value, SQLServer) Then
                sDate = JMBG2Date("" & rsUput("JMBG").Value, SQLServer)
            Else
                sDate = "01.01.1900"
            End If
        Else
            If CDate(sDate) < CDate("01.01.1900") Then sDate = "01.01.1900"
        End If
        ' Makes sure the CDate below always receives a parseable value, whatever JMBG2Date
        ' returned.
        If Not IsDate(sDate) Then sDate = "01.01.1900"
        rsUput("DatumRodjenja").Value = CDate(sDate)

        ' M stays M, and Ž, Z and F all become Ž. Anything else comes from the JMBG when it passes
        ' CheckJMBG, otherwise it is left empty, as when "sex" is missing.
        sDate = UCase(CStr(jPatient.SelectToken("sex")))
        Select Case sDate
            Case "M"
            Case "Ž", "Z", "F"
                sDate = "Ž"
            Case Else
                If CheckJMBG("" & rsUput("JMBG").Value, SQLServer) Then
                    sDate = JMBG2Pol("" & rsUput("JMBG").Value, SQLServer)
                Else
                    sDate = ""
                End If
        End Select
        rsUput("Pol").Value = sDate
        rsUput("Adresa").Value = OT(jPatient.SelectToken("address"))
        rsUput("EMail").Value = ""
        rsUput("Telefon").Value = OT(jPatient.SelectToken("phone_number"))

        ' Every card_no and lbo found under any card overwrites the previous one, so with several
        ' cards the last match in document order is kept; each value is cut to the column size.
        For nLoop1 = 0 To lstCards.Count - 1
            lstTokens = FindTokens(lstCards(nLoop1), "card_no")
            For nLoop2 = 0 To lstTokens.Count - 1
                jCard = lstTokens(nLoop2)
                rsUput("BZK").Value = OT(Left(jCard.ToString, rsUput("BZK").DefinedSize))
            Next
            lstTokens = FindTokens(lstCards(nLoop1), "lbo")
            For nLoop2 = 0 To lstTokens.Count - 1
                jCard = lstTokens(nLoop2)
                rsUput("LBO").Value = OT(Left(jCard.ToString, rsUput("LBO").DefinedSize))
            Next
        Next


        rsUput("EksIDLekara").Value = OT(jPhysician.SelectToken("internal_id"))
        rsUput("JMBGLekara").Value = OT(jPhysician.SelectToken("jmbg"))
        ' PrezimeImeLekara is built as forename, a space and surname, and the same two tokens also
        ' fill PrezimeLekara and ImeLekara.
        rsUput("PrezimeImeLekara").Value = OT(jPhysician.SelectToken("forename")) & " " & OT(jPhysician.SelectToken("surname"))
        rsUput("PrezimeLekara").Value = OT(jPhysician.SelectToken("forename"))
        rsUput("ImeLekara").Value = OT(jPhysician.SelectToken("surname"))
        rsUput("LBOLekara").Value = OT(jPhysician.SelectToken("lbo"))
        rsUput("TitulaLekara").Value = OT(jPhysician.SelectToken("title"))

        sDate = OT(jLabUputnica.SelectToken("location"))

        ' location may end with an underscore and a short id. When the part after the last
        ' underscore is at most 10 characters, it becomes EksIDOdeljenja and the part before it
        ' becomes the name, so "Interna_12" gives id "12" and name "Interna". Without an
        ' underscore the whole text is the name, cut to the column size.
        nLoop3 = InStrRev(sDate, "_", -1)
        If nLoop3 > 0 And (Len(sDate) - nLoop3) <= 10 Then
            rsUput("EksIDOdeljenja").Value = Mid(sDate, nLoop3 + 1)
            sDate = Left(sDate, nLoop3 - 1)
        End If
        sDate = Left(sDate, rsUput("NazivOdeljenja").DefinedSize)
        rsUput("NazivOdeljenja").Value = sDate

        rsUput("Vid").Value = OT(jLabUputnica.SelectToken("oop"))
        rsUput("Dijagnoza").Value = OT(jLabUputnica.SelectToken("diagnosis"))
        ' A note that cannot be stored is skipped without stopping the import.
        On Error Resume Next
        rsUput("Napomena").Value = OT(jLabUputnica.SelectToken("note"))
        On Error GoTo 0

        sDate = OT(jLabUputnica.SelectToken("priority"))
        ' Only priority "S", in either case, sets Prioritet to "4"; other values leave the default
        ' in place.
        Select Case UCase(sDate)
            Case "S"
                rsUput("Prioritet").Value = "4"
                rsUput.Update()
        End Select

        ' Age is taken on the referral date: ages 0 to 6 set NacinSlanjaRez to "P", while an
        ' unknown age (-1) leaves it unchanged.
        nStarost = DajBrojPunihGodinaStarosti(rsUput("DatumRodjenja").Value, rsUput("Datum").Value)
        If nStarost >= 0 And nStarost < 7 Then
            rsUput("NacinSlanjaRez").Value = "P"
        End If
        rsUput.Update()

        'analize
        sSQL = cTest.ToString()
        ' The ordered_tests JSON text goes through zrTrim with a list of bracket, backslash and
        ' quote characters, and the result is split on commas; each non-empty trimmed piece is one
        ' test code.
        sSQL = zrTrim(sSQL, "[;];\;[;];" & Chr(34) & ";'", ";", False)
        Dim sArr() As String
        sArr = Split(sSQL, ",")
        nNaStanju = 0
        For Each item In sArr
            sDate = OT(Trim(item.ToString))
            If sDate = "" Then Continue For
            ' nNaStanju numbers the pieces 1, 2, 3 and so on as temporary IIDs. The same number
            ' goes into both rsEUputSadrzaj and rsnext, so a rsnext row can later find its twin by
            ' IID; real keys replace these numbers after matching.
            nNaStanju = nNaStanju + 1
            rsEUputSadrzaj.AddNew()
            zrSetDefaultValues(rsEUputSadrzaj, "")
            rsEUputSadrzaj("IID").Value = nNaStanju
            rsEUputSadrzaj("IIDEUputa").Value = rsUput("IID").Value
            rsEUputSadrzaj("EksSifraHemPar").Value = sDate
            rsEUputSadrzaj("Preskoci").Value = "N"
            rsEUputSadrzaj.Update()

            rsnext.AddNew()
            zrSetDefaultValues(rsnext, "")
            rsnext("IID").Value = nNaStanju
            rsnext("IIDEUputa").Value = rsUput("IID").Value
            rsnext("EksSifraHemPar").Value = sDate
            rsnext("Preskoci").Value = "N"
            rsnext.Update()


        Next
        'analize
        rsAnaliza = g_rsAnalize
        ' g_rsAnalize is shared across referrals, so its per-referral counters are reset first;
        ' clearing Filter and Sort lets the reset reach every row.
        rsAnaliza.Filter = 0
        rsAnaliza.Sort = ""

        While Not rsAnaliza.EOF
            rsAnaliza("Ispuna").Value = 0
            rsAnaliza("BrojPrepoznatihParametara").Value = 0
            rsAnaliza.Update()
            rsAnaliza.MoveNext()
        End While

        ' First pass, largest analyses first: for each analysis, count how many of its parameter
        ' codes were ordered and store that share as Ispuna. With 10 parameters and 9 ordered,
        ' Ispuna is 0.9; an analysis with no ordered parameter keeps 0.
        rsAnaliza.Sort = "BrojParametara DESC"
        While Not rsAnaliza.EOF
            rsParametri = rsAnaliza("HemijskiParametri").Value
            rsParametri.Filter = 0
            nBrojPrepoznatihParametara = 0

            While Not rsParametri.EOF
                rsEUputSadrzaj.Filter = "EksSifraHemPar='" & rsParametri("EksSifra").Value & "'"
                If rsEUputSadrzaj.RecordCount > 0 Then
                    nBrojPrepoznatihParametara = nBrojPrepoznatihParametara + 1
                End If
                rsParametri.MoveNext()
            End While
            If nBrojPrepoznatihParametara > 0 Then
                rsAnaliza("BrojPrepoznatihParametara").Value = nBrojPrepoznatihParametara
                rsAnaliza("Ispuna").Value = nBrojPrepoznatihParametara / rsAnaliza("BrojParametara").Value
            End If
            rsAnaliza.MoveNext()
        End While

        ' Second pass, larger and fuller analyses first: an analysis is used only when Ispuna is
        ' above 0.9, so 9 of 10 is not enough while 10 of 10 is. Every code counted in the first
        ' pass must also still be unclaimed in rsnext. If a 3-parameter analysis shares one code
        ' with an accepted 4-parameter one, its recount is 2 instead of 3, so it is skipped.
        rsAnaliza.Sort = "BrojParametara DESC, Ispuna DESC"
        While Not rsAnaliza.EOF
            If rsAnaliza("Ispuna").Value > 0.9 Then
                nBrojPrepoznatihParametara = 0

                rsParametri = rsAnaliza("HemijskiParametri").Value
                rsParametri.Filter = 0
                While Not rsParametri.EOF
                    rsnext.Filter = "EksSifraHemPar='" & rsParametri("EksSifra").Value & "' AND Analiza=''"
                    If rsnext.RecordCount > 0 Then
                        nBrojPrepoznatihParametara = nBrojPrepoznatihParametara + 1
                    End If
                    rsParametri.MoveNext()
                End While

                If nBrojPrepoznatihParametara = rsAnaliza("BrojPrepoznatihParametara").Value Then
                    rsParametri = rsAnaliza("HemijskiParametri").Value
                    rsParametri.Filter = 0
                    While Not rsParametri.EOF

                        rsnext.Filter = "EksSifraHemPar='" & rsParametri("EksSifra").Value & "' AND Analiza=''"
                        If rsnext.RecordCount > 0 Then
                            ' The rsnext row is marked with the analysis so later analyses skip
                            ' it. The content row with the same temporary IID gets the analysis
                            ' and, when g_rsAHP holds that analysis-code pair, the internal HemPar
                            ' and RBrHemPar.
                            rsnext("Analiza").Value = rsAnaliza("Analiza").Value

                            rsEUputSadrzaj.Filter = "IID=" & rsnext("IID").Value
                            rsEUputSadrzaj("Analiza").Value = rsAnaliza("Analiza").Value

                            g_rsAHP.Filter = "Analiza='" & rsAnaliza("Analiza").Value & "' AND EksSifraHemPar='" & rsParametri("EksSifra").Value & "'"
                            If g_rsAHP.RecordCount > 0 Then
                                rsEUputSadrzaj("HemPar").Value = g_rsAHP("HemPar").Value
                                rsEUputSadrzaj("RBrHemPar").Value = g_rsAHP("RBrHemPar").Value
                            End If
                            rsEUputSadrzaj.Update()
                            rsnext.Update()
                        End If
                        rsParametri.MoveNext()
                    End While

                End If
            End If

            rsAnaliza.MoveNext()
        End While


        ' Codes that no analysis claimed are tried as analysis codes. A g_rsAnalize row with no
        ' parameters and the same EksSifra turns the content row into an order for that whole
        ' analysis, moving the code from EksSifraHemPar to EksSifraAnalize.
        rsnext.Filter = "EksSifraHemPar<>'' And Analiza=''"
        While Not rsnext.EOF
            rsAnaliza.Filter = "BrojParametara=0 AND EksSifra='" & rsnext("EksSifraHemPar").Value & "'"
            If rsAnaliza.RecordCount > 0 Then
                rsEUputSadrzaj.Filter = "IID=" & rsnext("IID").Value
                rsEUputSadrzaj("Analiza").Value = rsAnaliza("Analiza").Value
                rsEUputSadrzaj("EksSifraAnalize").Value = rsnext("EksSifraHemPar").Value
                rsEUputSadrzaj("EksSifraHemPar").Value = ""
                rsEUputSadrzaj.Update()
            End If
            rsnext.MoveNext()
        End While
        rsEUputSadrzaj.Filter = "Analiza=''"
        nNaStanju = rsEUputSadrzaj.RecordCount
        rsEUputSadrzaj.Filter = 0
        rsEUputSadrzaj.Sort = ""
        ' Temporary IIDs are swapped for real EUputSadrzaj keys. When dbGetKey fails or yields 0,
        ' the row gets IID -1, the error is logged and bErr makes the result 0.
        While Not rsEUputSadrzaj.EOF
            On Error Resume Next
            dNow = Now()
            rsEUputSadrzaj("IID").Value = dbGetKey("EUputSadrzaj", "", conn, SQLServer)
            nErrNumber = Err.Number
            sErrDescription = Err.Description
            sTmp = Format(Now(), "yyyyMMddHHmmss")
            If nErrNumber <> 0 Or zrNz(rsEUputSadrzaj("IID").Value, 0) = 0 Then
                rsEUputSadrzaj("IID").Value = -1
                bErr = True
                WF(g_LogFile, sTmp & " Greška: " & nErrNumber & " - " & sErrDescription)
            End If
            On Error GoTo 0
            rsEUputSadrzaj.MoveNext()
        End While
        rsEUputSadrzaj.Filter = ""
        rsnext = zrCopyRsStructure(rsEUputSadrzaj, "", Nothing, "")
        rsnext.Open()
        While Not rsEUputSadrzaj.EOF
            rsnext.AddNew()
            rsnext("IID").Value = rsEUputSadrzaj("IID")
            rsnext("IIDEUputa").Value = rsEUputSadrzaj("IIDEUputa")
            rsnext("EksSifraAnalize").Value = rsEUputSadrzaj("EksSifraAnalize")
            rsnext("Analiza").Value = rsEUputSadrzaj("Analiza")
            rsnext("Preskoci").Value = rsEUputSadrzaj("Preskoci")
            rsnext.Update()
            rsEUputSadrzaj.MoveNext()
        End While
        rsnext.Filter = ""
        rsEUputSadrzaj.Filter = ""

        'obrada upisania
        If rsUput.RecordCount > 0 Then

            rsUput.Update()
            bIsLekar = False
            ' Earlier EUput rows with the same EksID are checked before inserting. Rows with an
            ' empty Status are deleted together with their content, while a row with Status 'I' or
            ' 'E' sets bIsLekar and keeps this referral from being inserted. Rows with other
            ' statuses neither block the insert nor get deleted.
            rs = zrGetRs(conn, "SELECT IID,Status FROM EUput WHERE EUput.EksID='" & SqlTxt(rsUput("EksID").Value) & "'", ADODB.CursorLocationEnum.adUseClient, 10, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockReadOnly, False)
            Do While Not rs.EOF
                If zrNz("" & rs("Status").Value, "") = "" Then
                    sSQL = "DELETE FROM EUputSadrzaj WHERE IIDEUputa=" & rs("IID").Value
                    conn.Execute(sSQL)
                    sSQL = "DELETE FROM EUput WHERE IID=" & rs("IID").Value
                    conn.Execute(sSQL)
                ElseIf zrNz("" & rs("Status").Value, "") = "I" Or zrNz("" & rs("Status").Value, "") = "E" Then
                    bIsLekar = True
                End If
                rs.MoveNext()
            Loop
            rs.Close()

            If Not bIsLekar Then
                On Error Resume Next
                ' The row is inserted through a built SQL statement: text goes through SqlTxt and
                ' dates through zrSqlDate. VremeAddNew is the current time, the LIS import columns
                ' are left NULL or empty, and EMetod is the literal IZISRS.
                sSQL = "INSERT INTO EUPUT(IID,ELabBroj,EksID,Broj,Datum,Sadrzaj,Status,VremeAddNew,VremeLISImporta,KorisnikLISImporta,ComputerLISImporta,JMBG,BebaBroj,EksIDPacijenta,EksIDPosete,BZK,LBO,Prezime,Ime,ImeRoditelja,DatumRodjenja,Pol,EMail,Telefon,Mesto,Adresa,NosilacOsiguranja,Vid,OsnovKP,FilijalaID,IspostavaID,VrstaLecenja,Drzava,NazivDrzave,PrezimeImeLekara,JMBGLekara,LBOLekara,EksIDLekara,EksIDOdeljenja,NazivOdeljenja,Napomena,Dijagnoza,OpisDijagnoze,Prioritet,EMetod,Brisan,VremeDelete,SNexT,NacinSlanjaRez) "
                sSQL = sSQL & " VALUES("
                With rsUput
                    sSQL = sSQL & .Fields("IID").Value & "," & .Fields("ELabBroj").Value & ",'" & SqlTxt(.Fields("EksID").Value) & "','" & SqlTxt(.Fields("Broj").Value) & "'," & zrSqlDate("" & .Fields("Datum").Value, SQLServer) & ",'" & SqlTxt(.Fields("Sadrzaj").Value) & "','" & SqlTxt(.Fields("Status").Value) & "'," & zrSqlDate(Date.Now, SQLServer) & ",NULL,'','','" & SqlTxt(.Fields("JMBG").Value) & "','" & SqlTxt(.Fields("BebaBroj").Value) & "','" & SqlTxt(.Fields("EksIDPacijenta").Value) & "','" & SqlTxt(.Fields("EksIDPosete").Value) & "','" & SqlTxt(.Fields("BZK").Value) & "','" & SqlTxt(.Fields("LBO").Value) & "','" & SqlTxt(.Fields("Prezime").Value) & "','" & SqlTxt(.Fields("Ime").Value) & "','" & SqlTxt(.Fields("ImeRoditelja").Value) & "'," & zrSqlDate("" & .Fields("DatumRodjenja").Value, SQLServer) & ",'" & SqlTxt(.Fields("Pol").Value) & "',"
                    sSQL = sSQL & "'" & SqlTxt(.Fields("EMail").Value) & "','" & SqlTxt(.Fields("Telefon").Value) & "','" & SqlTxt(.Fields("Mesto").Value) & "','" & SqlTxt(.Fields("Adresa").Value) & "','" & SqlTxt(.Fields("NosilacOsiguranja").Value) & "',"
                    sSQL = sSQL & "'" & SqlTxt(.Fields("Vid").Value) & "','" & SqlTxt(.Fields("OsnovKP").Value) & "','" & SqlTxt(.Fields("FilijalaID").Value) & "','" & SqlTxt(.Fields("IspostavaID").Value) & "','" & SqlTxt(.Fields("VrstaLecenja").Value) & "','" & SqlTxt(.Fields("Drzava").Value) & "','" & SqlTxt(.Fields("NazivDrzave").Value) & "','" & SqlTxt(.Fields("PrezimeImeLekara").Value) & "','" & SqlTxt(.Fields("JMBGLekara").Value) & "','" & SqlTxt(.Fields("LBOLekara").Value) & "','" & SqlTxt(.Fields("EksIDLekara").Value) & "','" & SqlTxt(.Fields("EksIDOdeljenja").Value) & "','" & SqlTxt(.Fields("NazivOdeljenja").Value) & "','" & SqlTxt(.Fields("Napomena").Value) & "','" & SqlTxt(.Fields("Dijagnoza").Value) & "','" & SqlTxt(.Fields("OpisDijagnoze").Value) & "','" & SqlTxt(.Fields("Prioritet").Value) & "','IZISRS','" & SqlTxt(.Fields("Brisan").Value) & "',NULL,'" & SqlTxt(.Fields("SNexT").Value) & "','" & SqlTxt(.Fields("NacinSlanjaRez").Value) & "'"
                End With
                sSQL = sSQL & ")"

                ' Errors raised while building the statement are captured before Execute. The
                ' capture after Execute replaces them only if Execute itself fails, so either
                ' failure is logged together with the statement.
                nErrNumber = Err.Number
                sErrDescription = Err.Description
                If nErrNumber <> 0 Then
                    bErr = True
                End If
                dNow = Now()
                conn.Execute(sSQL)
                If Err.Number <> 0 Then
                    nErrNumber = Err.Number
                    sErrDescription = Err.Description
                End If
                On Error GoTo 0

                If nErrNumber <> 0 Then
                    bErr = True
                    sTmp = Format(Now(), "yyyyMMddHHmmss")
                    WF(g_LogFile, sTmp & " Greška: " & nErrNumber & " - " & sErrDescription & vbNewLine & sSQL)
                    WF(g_LogFile, sSQL)
                End If

                ' rsnext now refers to the same recordset as rsEUputSadrzaj, so this filter
                ' selects the referral's content rows, all of which were created with Preskoci
                ' 'N'.
                rsnext = rsEUputSadrzaj
                rsnext.Filter = "IIDEUputa=" & rsUput("IID").Value & " AND Preskoci='N'"
                While Not rsnext.EOF
                    bNadjeno = True
                    If bNadjeno Then

                        sSQL = "INSERT INTO EUputSadrzaj(IID,IIDEUputa,RBrAnalize,Analiza,RFZOSifra,EksSifraAnalize,RBrHemPar,HemPar,EksSifraHemPar,EksID) "
                        sSQL = sSQL & "VALUES ("
                        With rsnext
                            sSQL = sSQL & .Fields("IID").Value & "," & .Fields("IIDEUputa").Value & ",'" & SqlTxt(.Fields("RBrAnalize").Value) & "','" & SqlTxt(.Fields("Analiza").Value) & "','" & SqlTxt(.Fields("RFZOSifra").Value) & "','" & SqlTxt(.Fields("EksSifraAnalize").Value) & "','" & SqlTxt(.Fields("RBrHemPar").Value) & "','" & SqlTxt(.Fields("HemPar").Value) & "','" & SqlTxt(.Fields("EksSifraHemPar").Value) & "','" & SqlTxt(.Fields("EksID").Value) & "'"
                        End With
                        sSQL = sSQL & ")"

                        On Error Resume Next
                        conn.Execute(sSQL)
                        nErrNumber = Err.Number
                        sErrDescription = Err.Description
                        On Error GoTo 0
                        If nErrNumber <> 0 Then
                            bErr = True
                            sTmp = Format(Now(), "yyyyMMddHHmmss")
                            WF(g_LogFile, sTmp & " Greška: " & nErrNumber & " - " & sErrDescription)
                            WF(g_LogFile, sSQL)
                        End If

                        If rsnext("Analiza").Value <> "" Then

                            ' The analysis code is searched as ",code," in g_AnalizeHitno,
                            ' ignoring case, so the list needs commas at both ends and code 12
                            ' does not match 123. A hit sets the stored referral's Prioritet to
                            ' '4'.
                            If InStr(1, g_AnalizeHitno, "," & rsnext("Analiza").Value & ",", vbTextCompare) > 0 Then
                                sSQL = "UPDATE EUput SET Prioritet='4' WHERE IID=" & rsUput("IID").Value
                                On Error Resume Next
                                conn.Execute(sSQL)
                                nErrNumber = Err.Number
                                sErrDescription = Err.Description
                                On Error GoTo 0
                                If nErrNumber <> 0 Then
                                    bErr = True
                                    sTmp = Format(Now(), "yyyyMMddHHmmss")
                                    WF(g_LogFile, sTmp & " Greška: " & nErrNumber & " - " & sErrDescription)
                                    WF(g_LogFile, sSQL)
                                End If

                            End If

                            ' The same comma-delimited test is run against g_AnalizePrint; a hit
                            ' sets NacinSlanjaRez to 'P' on the stored referral.
                            If InStr(1, g_AnalizePrint, "," & rsnext("Analiza").Value & ",", vbTextCompare) > 0 Then
                                sSQL = "UPDATE EUput SET NacinSlanjaRez='P' WHERE IID=" & rsUput("IID").Value
                                On Error Resume Next
                                conn.Execute(sSQL)
                                nErrNumber = Err.Number
                                sErrDescription = Err.Description
                                On Error GoTo 0
                                If nErrNumber <> 0 Then
                                    bErr = True
                                    sTmp = Format(Now(), "yyyyMMddHHmmss")
                                    WF(g_LogFile, sTmp & " Greška: " & nErrNumber & " - " & sErrDescription)
                                    WF(g_LogFile, sSQL)
                                End If
                            End If

                        End If
                    End If

                    rsnext.MoveNext()
                End While
            End If
            GetSysTime()
            ' The result is 1 only when no step set bErr; otherwise the function value stays 0.
            If bErr = False Then UpisiUput = 1

            'snimi backup podatke

            If g_PreuzetiUputiPath <> "" Then
                ' The raw referral text is saved under g_PreuzetiUputiPath with the name built
                ' earlier, only when g_bLog is set, replacing any file of that name.
                sFullImeFajla = g_PreuzetiUputiPath & "\" & sImeFajla
                If g_bLog Then StringToFile(sFullImeFajla, sSadrzajUputnice, False)
            Else
                If g_FTPPreuzetiUputiPath <> "" Then

                End If
            End If

            ' Each code-table update runs under On Error Resume Next, with Err cleared before the
            ' next call. A failure is logged under its own label and does not stop the remaining
            ' updates or change the result.
            On Error Resume Next
            AzurirajSifarnikLekara(conn, zrNz("" & rsUput("JMBGLekara").Value, ""), zrNz("" & rsUput("LBOLekara").Value, ""), zrNz("" & rsUput("PrezimeLekara").Value, ""), zrNz("" & rsUput("ImeLekara").Value, ""), zrNz("" & rsUput("PrezimeImeLekara").Value, ""), zrNz("" & rsUput("EksIDLekara").Value, ""), zrNz("" & rsUput("TitulaLekara").Value, ""))
            If Err.Number <> 0 Then
                sDate = Format(Now(), "yyyyMMddHHmmss")
                WF(g_LogFile, sDate & " Lekari: " & Err.Description)
            End If

            Err.Clear()
            AzurirajSifarnikOdeljenja(conn, zrNz("" & rsUput("EksIDOdeljenja").Value, ""), zrNz("" & rsUput("NazivOdeljenja").Value, ""))
            If Err.Number <> 0 Then
                WF(g_LogFile, Now() & " Odeljenja: " & Err.Description)
            End If

            Err.Clear()
            AzurirajSifarnikDijagnoza(conn, zrNz("" & rsUput("Dijagnoza").Value, ""))
            If Err.Number <> 0 Then
                sDate = Format(Now(), "yyyyMMddHHmmss")
                WF(g_LogFile, sDate & " Dijagnoze: " & Err.Description)
            End If
            Err.Clear()
            AzurirajSifarnikVidova(conn, zrNz("" & rsUput("Vid").Value, ""))
            If Err.Number <> 0 Then
                sDate = Format(Now(), "yyyyMMddHHmmss")
                WF(g_LogFile, sDate & " Vidovi: " & Err.Description)
            End If

            On Error GoTo 0
        Else
            UpisiUput = 0
        End If

        ' The connection is closed and g_bConnOpen reset on the path that opened it, and g_lRadi
        ' is cleared.
        CloseConn()
        g_bConnOpen = False

        g_lRadi = 0


    End Function

    ''' <summary>
    ''' Deletes files whose last write time is earlier than sOdDatuma, both in sFolder and in its
    ''' direct subfolders, and deletes direct subfolders that hold no files. Deeper folders are not
    ''' visited, and a subfolder emptied here stays until a later run. Every error is passed over by
    ''' On Error Resume Next, including the delete of a file-free subfolder that still contains
    ''' folders.
    ''' </summary>
    Public Sub ObrisiBajateFajlove(ByVal sFolder As String, ByVal sOdDatuma As String)
        On Error Resume Next
        Dim arrDirs() As String
        Dim arrFiles() As String
        Dim dirLoop, fileLoop As Int64
        arrDirs = Directory.GetDirectories(sFolder)
        For dirLoop = LBound(arrDirs) To UBound(arrDirs)
            arrFiles = Directory.GetFiles(arrDirs(dirLoop))
            ' UBound of an empty array is -1, which marks a subfolder with no files.
            If UBound(arrFiles) = -1 Then
                Directory.Delete(arrDirs(dirLoop))
            Else
                For fileLoop = LBound(arrFiles) To UBound(arrFiles)
                    ' Directory.GetLastWriteTime also accepts a file path and then returns that
                    ' file's own last write time.
                    If Directory.GetLastWriteTime(arrFiles(fileLoop)) < CDate(sOdDatuma) Then
                        File.Delete(arrFiles(fileLoop))
                    End If
                Next
            End If
        Next
        arrFiles = Directory.GetFiles(sFolder)
        For fileLoop = LBound(arrFiles) To UBound(arrFiles)
            If Directory.GetLastWriteTime(arrFiles(fileLoop)) < CDate(sOdDatuma) Then
                File.Delete(arrFiles(fileLoop))
            End If
        Next
        On Error GoTo 0
    End Sub


End Module
