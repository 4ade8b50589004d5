' Gathers helpers for importing data: a recursive search of JSON tokens by property name, text and
' FTP file transfer, insert-or-refresh routines for the Lekar, Odeljenje, Dijagnoza and Vid tables
' over an ADODB connection, a builder for an in-memory table of analysis pairs, and a count of
' whole years between two dates. The public JSON search hands a fresh list to a private overload,
' which fills it through recursion. The Lekar and Odeljenje routines look a row up by one key and
' may fall back to another. When nothing matches, they insert a row whose code is MAX plus one,
' zero-padded. Otherwise they rewrite only the columns whose text differs. The routines share no
' state beyond the connection and the values passed to them.
Imports System.Collections.Generic
Imports System.Linq
Imports Newtonsoft
Imports Newtonsoft.Json.Linq

Public Module JsonExtensions

    ''' <summary>
    ''' Returns the value of every property, at any depth, whose name equals name exactly, in
    ''' document order. A match on an outer property comes before matches inside its value. A
    ''' container that is neither an object nor an array gives an empty list.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function FindTokens(ByVal containerToken As JToken, ByVal name As String) As List(Of JToken)
        Dim matches As New List(Of JToken)()
        FindTokens(containerToken, name, matches)
        Return matches
    End Function

    ''' <summary>
    ''' Walks depth-first, appending to the caller's list: objects are scanned property by property
    ''' and arrays element by element, while any other token ends that branch.
    ''' </summary>
    Private Sub FindTokens(ByVal containerToken As JToken, ByVal name As String, ByVal matches As List(Of JToken))
        If containerToken.Type = JTokenType.Object Then
            For Each child As JProperty In containerToken.Children(Of JProperty)()
                If child.Name = name Then
                    matches.Add(child.Value)
                End If
                ' Recursing after the Add also searches a matching value, so {a:{a:1}} yields the
                ' inner object first and then 1.
                FindTokens(child.Value, name, matches)
            Next
        ElseIf containerToken.Type = JTokenType.Array Then
            For Each child As JToken In containerToken.Children()
                FindTokens(child, name, matches)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Writes sText to sFilePath, replacing what was there. With Append, the old content is read
    ''' first and old plus new is written back, so the whole file is rewritten rather than extended
    ''' in place.
    ''' </summary>
    Sub StringToFile(ByVal sFilePath As String, ByVal sText As String, Optional ByVal Append As Boolean = False)
        Dim objFile As System.IO.StreamWriter
        Dim objReadFile As System.IO.StreamReader
        Dim bExists As Boolean
        Dim sPrevText As String
        sPrevText = ""
        If Append = True Then
            bExists = System.IO.File.Exists(sFilePath)
            If bExists Then
                objReadFile = New System.IO.StreamReader(sFilePath)
                ' If the read fails, the file is left as it is and the new text is dropped.
                On Error Resume Next
                sPrevText = objReadFile.ReadToEnd
                If Err.Number <> 0 Then
                    objReadFile.Close()
                    Exit Sub
                End If
                On Error GoTo 0
                objReadFile.Close()
                objReadFile = Nothing
            End If
        End If
        ' When Append is False or the file does not exist, sPrevText is still empty, so only the
        ' new text is written.
        sText = sPrevText + sText
        On Error Resume Next
        ' The StreamWriter(path) constructor creates or overwrites the file with UTF-8 encoding.
        ' Errors from here to Close are ignored under On Error Resume Next.
        objFile = New System.IO.StreamWriter(sFilePath)
        objFile.Write(sText)
        objFile.Close()
        On Error GoTo 0
        objFile = Nothing
    End Sub
    ''' <summary>
    ''' Reads the whole local file into memory and sends it as one FTP upload to ftpuri.
    ''' ContentLength is set from the byte count before the request stream is opened. Any exception,
    ''' such as a missing file or a refused login, is caught and discarded.
    ''' </summary>
    Private Sub FtpUploadFile(filetoupload As String, ftpuri As String, ftpusername As String, ftppassword As String)
        Dim request As System.Net.FtpWebRequest = DirectCast(System.Net.WebRequest.Create(ftpuri), System.Net.FtpWebRequest)
        Try
            request.Method = System.Net.WebRequestMethods.Ftp.UploadFile
            request.Credentials = New System.Net.NetworkCredential(ftpusername, ftppassword)
            Dim byt As Byte() = System.IO.File.ReadAllBytes(filetoupload)
            request.ContentLength = byt.Length

            Using responseStream = request.GetRequestStream()
                responseStream.Write(byt, 0, byt.Length)
                responseStream.Close()
            End Using
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' The download runs before the Try, so its errors reach the caller. Only errors while creating
    ''' or writing the local file are caught and dropped, and an existing file at downloadpath is
    ''' overwritten.
    ''' </summary>
    Private Sub FTPDownloadFile(downloadpath As String, ftpuri As String, ftpusername As String, ftppassword As String)
        Dim wc As System.Net.WebClient = New System.Net.WebClient() With {
        .Credentials = New System.Net.NetworkCredential(ftpusername, ftppassword)
        }
        Dim byte1 As Byte() = wc.DownloadData(ftpuri)
        Try
            Dim writefile As IO.FileStream = IO.File.Create(downloadpath)
            writefile.Write(byte1, 0, byte1.Length)
            writefile.Close()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Inserts or refreshes one Lekar row. With a usable JMBG, the row is sought by JMBG and then
    ''' by EksID among DrMedic rows; without one, only the EksID lookup runs. A new row is filled
    ''' and saved at once, while a found row is compared field by field and saved only if something
    ''' differs.
    ''' </summary>
    Sub AzurirajSifarnikLekara(ByRef conn As ADODB.Connection,
                               ByVal sJMBG As String, ByVal sLBO As String,
                               ByVal sPrezime As String, ByVal sIme As String,
                               ByVal sPrezimeIme As String,
                               ByVal sEksID As String, ByVal sTitula As String)
        Dim rs As ADODB.Recordset
        Dim LekarID As String
        Dim bExists As Boolean

        Dim bUpdate As Boolean
        Dim sOldLekar As String
        Dim bValidJMBG As Boolean
        bUpdate = False
        bExists = False

        ' VB's And evaluates every operand, so CheckJMBG runs even for an empty or repeated-digit
        ' value; the result is True only when all four tests pass.
        bValidJMBG = sJMBG <> "" And sJMBG <> "1111111111111" And sJMBG <> "0000000000000" And CheckJMBG(sJMBG, SQLServer)
        If bValidJMBG Then
            rs = zrGetRs(conn, "SELECT * FROM Lekar WHERE JMBG='" & Replace(sJMBG, "'", "''") & "'",
                         ADODB.CursorLocationEnum.adUseClient, 1, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic, True)
            If rs.BOF Or rs.EOF Then
                rs.Close()
                ' The EksID<>'' condition stops an empty sEksID from matching rows whose EksID is
                ' empty.
                rs = zrGetRs(conn, "SELECT * FROM Lekar WHERE EksID='" & Replace(sEksID, "'", "''") & "' AND EksID<>'' AND EksTag='DrMedic'",
                             ADODB.CursorLocationEnum.adUseClient, 1, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic, True)
                If rs.BOF Or rs.EOF Then
                    rs.AddNew()
                    ' A missing or Null MAX restarts numbering at zero. The same MAX query can run
                    ' up to three times in this chain.
                    If IsNothing(zrGetFieldValue("MAX(Lekar)", "Lekar", "Lekar<>''", conn, SQLServer, 0)) Then
                        sOldLekar = 0
                    ElseIf IsDBNull(zrGetFieldValue("MAX(Lekar)", "Lekar", "Lekar<>''", conn, SQLServer, 0)) Then
                        sOldLekar = 0
                    Else
                        sOldLekar = zrGetFieldValue("MAX(Lekar)", "Lekar", "Lekar<>''", conn, SQLServer, 0)
                    End If
                    ' Addition binds tighter than &. For example, a MAX of '00041' gives Val 41,
                    ' plus one is 42, and Right("00000" & 42, 5) is '00042'. A Null MAX gives
                    ' '00001', and past 99999 only the last five digits are kept.
                    LekarID = Right("00000" & Val(sOldLekar) + 1, 5)
                    rs.Fields("Lekar").Value = LekarID
                    rs.Fields("Prezime").Value = OT(sPrezime)
                    rs.Fields("Ime").Value = OT(sIme)
                    rs.Fields("PrezimeIme").Value = OT(sPrezimeIme)
                    rs.Fields("JMBG").Value = sJMBG
                    rs.Fields("LBO").Value = sLBO
                    rs.Fields("EksID").Value = sEksID
                    rs.Fields("EksImpEks").Value = "I"
                    ' The lookups compare EksTag with 'DrMedic' but rows are stored as 'DRMEDIC',
                    ' so finding them again depends on the column's collation ignoring case.
                    rs.Fields("EksTag").Value = "DRMEDIC"
                    rs.Fields("TitulaUzPrezimeIme").Value = sTitula


                    zrSetDefaultValues(rs, "")
                    rs.UpdateBatch()
                    ' bExists stays False after an insert, so the comparison block below is
                    ' skipped and the already closed recordset is not used again.
                    rs.Close()
                Else
                    bExists = True
                End If
            Else
                bExists = True
            End If
        Else
            ' Without a usable JMBG, a newly inserted row still stores sJMBG exactly as passed.
            rs = zrGetRs(conn, "SELECT * FROM Lekar WHERE EksID='" & Replace(sEksID, "'", "''") & "' AND EksID<>'' AND EksTag='DrMedic'",
                         ADODB.CursorLocationEnum.adUseClient, 1, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic, True)
            If rs.BOF Or rs.EOF Then
                rs.AddNew()
                If IsNothing(zrGetFieldValue("MAX(Lekar)", "Lekar", "Lekar<>''", conn, SQLServer, 0)) Then
                    sOldLekar = 0
                ElseIf IsDBNull(zrGetFieldValue("MAX(Lekar)", "Lekar", "Lekar<>''", conn, SQLServer, 0)) Then
                    sOldLekar = 0
                Else
                    sOldLekar = zrGetFieldValue("MAX(Lekar)", "Lekar", "Lekar<>''", conn, SQLServer, 0)
                End If
                LekarID = Right("00000" & Val(sOldLekar) + 1, 5)
                rs.Fields("Lekar").Value = LekarID
                rs.Fields("Prezime").Value = OT(sPrezime)
                rs.Fields("Ime").Value = OT(sIme)
                rs.Fields("PrezimeIme").Value = OT(sPrezimeIme)
                rs.Fields("JMBG").Value = sJMBG
                rs.Fields("LBO").Value = sLBO
                rs.Fields("EksID").Value = sEksID
                rs.Fields("EksImpEks").Value = "I"
                rs.Fields("EksTag").Value = "DRMEDIC"
                rs.Fields("TitulaUzPrezimeIme").Value = sTitula

                zrSetDefaultValues(rs, "")
                rs.UpdateBatch()
                rs.Close()
            Else
                bExists = True
            End If
        End If
        If bExists Then
            ' Prefixing "" turns a Null field into text, so an empty argument counts as equal to a
            ' Null column and triggers no write.
            ' A row found by EksID keeps its JMBG unless the passed one is valid.
            If bValidJMBG And "" & rs.Fields("JMBG").Value <> sJMBG Then
                rs.Fields("JMBG").Value = sJMBG
                bUpdate = True
            End If
            If "" & rs.Fields("LBO").Value <> sLBO Then
                rs.Fields("LBO").Value = sLBO
                bUpdate = True
            End If

            ' Changed names are stored as passed, without the OT call that the insert path
            ' applies.
            If "" & rs.Fields("PrezimeIme").Value <> sPrezimeIme Then
                rs.Fields("PrezimeIme").Value = sPrezimeIme
                bUpdate = True
            End If
            If "" & rs.Fields("Prezime").Value <> sPrezime Then
                rs.Fields("Prezime").Value = sPrezime
                bUpdate = True
            End If
            If "" & rs.Fields("Ime").Value <> sIme Then
                rs.Fields("Ime").Value = sIme
                bUpdate = True
            End If

            ' EksID is compared as well, because a row found by JMBG may carry a different or
            ' empty EksID; an empty sEksID clears it.
            If "" & rs.Fields("EksId").Value <> sEksID Then
                rs.Fields("EksID").Value = sEksID
                bUpdate = True
            End If
            If "" & rs.Fields("TitulaUzPrezimeIme").Value <> sTitula Then
                rs.Fields("TitulaUzPrezimeIme").Value = sTitula
                bUpdate = True
            End If
            ' EksTag and EksImpEks are rewritten only when some other column changed, so an
            ' unchanged row is not written at all.
            If bUpdate Then
                rs.Fields("EksTag").Value = "DRMEDIC"
                rs.Fields("EksImpEks").Value = "I" 'Nije bitno da li je bilo Export pa onda Import
                zrSetDefaultValues(rs, "")
                rs.UpdateBatch()
            End If
            rs.Close()
        End If
        rs = Nothing
    End Sub

    ''' <summary>
    ''' Inserts or refreshes one Odeljenje row. The row is keyed by EksID among DrMedic rows when
    ''' sEksID is given, and by Naziv otherwise. New rows get MAX(Odeljenje) plus one, padded to
    ''' four digits, so a MAX of '0007' gives '0008'.
    ''' </summary>
    Sub AzurirajSifarnikOdeljenja(ByRef conn As ADODB.Connection, ByVal sEksID As String, ByVal sNaziv As String)
        Dim rs As ADODB.Recordset
        Dim OdeljenjeID As String
        Dim bUpdate As Boolean
        Dim bExists As Boolean
        Dim sOldOdeljenje As String
        bUpdate = False
        bExists = False
        If sEksID <> "" Then
            rs = zrGetRs(conn, "SELECT * FROM Odeljenje WHERE EksID='" & Replace(sEksID, "'", "''") & "' AND EksID<>'' AND EksTag='DrMedic'",
            ADODB.CursorLocationEnum.adUseClient, 1, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic, True)
            If rs.BOF Or rs.EOF Then
                rs.AddNew()
                If IsNothing(zrGetFieldValue("MAX(Odeljenje)", "Odeljenje", "Odeljenje<>''", conn, SQLServer, 0)) Then
                    sOldOdeljenje = 0
                ElseIf IsDBNull(zrGetFieldValue("MAX(Odeljenje)", "Odeljenje", "Odeljenje<>''", conn, SQLServer, 0)) Then
                    sOldOdeljenje = 0
                Else
                    sOldOdeljenje = zrGetFieldValue("MAX(Odeljenje)", "Odeljenje", "Odeljenje<>''", conn, SQLServer, 0)
                End If
                OdeljenjeID = Right("0000" & Val(sOldOdeljenje) + 1, 4)
                rs.Fields("Odeljenje").Value = OdeljenjeID
                rs.Fields("Naziv").Value = OT(sNaziv)
                rs.Fields("EksID").Value = sEksID
                rs.Fields("EksImpEks").Value = "I"
                rs.Fields("EksTag").Value = "DRMEDIC"
                zrSetDefaultValues(rs, "")
                rs.UpdateBatch()
                rs.Close()
            Else
                bExists = True
            End If

        Else
            ' In the Naziv branch, a found row leaves bExists False, so it is never updated. A row
            ' inserted here gets no EksID.
            rs = zrGetRs(conn, "SELECT * FROM Odeljenje WHERE Naziv='" & Replace(sNaziv, "'", "''") & "' AND EksTag='DrMedic'",
            ADODB.CursorLocationEnum.adUseClient, 1, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic, True)
            If rs.BOF Or rs.EOF Then
                rs.AddNew()
                If IsNothing(zrGetFieldValue("MAX(Odeljenje)", "Odeljenje", "Odeljenje<>''", conn, SQLServer, 0)) Then
                    sOldOdeljenje = 0
                ElseIf IsDBNull(zrGetFieldValue("MAX(Odeljenje)", "Odeljenje", "Odeljenje<>''", conn, SQLServer, 0)) Then
                    sOldOdeljenje = 0
                Else
                    sOldOdeljenje = zrGetFieldValue("MAX(Odeljenje)", "Odeljenje", "Odeljenje<>''", conn, SQLServer, 0)
                End If
                OdeljenjeID = Right("0000" & Val(sOldOdeljenje) + 1, 4)
                rs.Fields("Odeljenje").Value = OdeljenjeID
                rs.Fields("Naziv").Value = OT(sNaziv)
                rs.Fields("EksImpEks").Value = "I"
                rs.Fields("EksTag").Value = "DRMEDIC"
                zrSetDefaultValues(rs, "")
                rs.UpdateBatch()
                rs.Close()
            End If
        End If
        ' Only the EksID branch reaches this block, so Naziv is the one column that can change.
        ' Unlike the Lekar routine, this update does not call zrSetDefaultValues.
        If bExists Then
            If "" & rs.Fields("Naziv").Value <> sNaziv Then
                rs.Fields("Naziv").Value = sNaziv
                bUpdate = True
            End If
            If bUpdate Then
                rs.Fields("EksTag").Value = "DRMEDIC"
                rs.Fields("EksImpEks").Value = "I" 'Nije bitno da li je bilo Export pa onda Import
                rs.UpdateBatch()
            End If
            rs.Close()
        End If
        rs = Nothing
    End Sub


    ''' <summary>
    ''' Adds sDijagnoza as a new row when no row holds exactly that value. Empty input does nothing,
    ''' and existing rows are never changed.
    ''' </summary>
    Sub AzurirajSifarnikDijagnoza(ByRef conn As ADODB.Connection, ByVal sDijagnoza As String)
        Dim rs As ADODB.Recordset
        If sDijagnoza <> "" Then
            rs = zrGetRs(conn, "SELECT Dijagnoza FROM Dijagnoza WHERE Dijagnoza='" & Replace(sDijagnoza, "'", "''") & "'",
                         ADODB.CursorLocationEnum.adUseClient, 1, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic, True)
            If rs.BOF Or rs.EOF Then
                rs.AddNew()
                rs.Fields("Dijagnoza").Value = sDijagnoza
                zrSetDefaultValues(rs, "")
                rs.UpdateBatch()
            End If
            rs.Close()
            rs = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Adds sVid as a new row when no row holds exactly that value. Empty input does nothing, and
    ''' existing rows are left untouched.
    ''' </summary>
    Sub AzurirajSifarnikVidova(ByRef conn As ADODB.Connection, ByVal sVid As String)
        Dim rs As ADODB.Recordset
        If sVid <> "" Then
            rs = zrGetRs(conn, "SELECT Vid FROM Vid WHERE Vid='" & Replace(sVid, "'", "''") & "'",
                         ADODB.CursorLocationEnum.adUseClient, 1, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic, True)
            If rs.BOF Or rs.EOF Then
                rs.AddNew()
                rs.Fields("Vid").Value = sVid
                zrSetDefaultValues(rs, "")
                rs.UpdateBatch()
            End If
            rs.Close()
            rs = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Builds a disconnected recordset of (Analiza, ObuhvataAnalizu) pairs from Analiza rows whose
    ''' SNexT holds an ObuhvataUputneAnalize entry. The text zrDesc returns for that entry is split
    ''' on commas, each piece is trimmed, and empty pieces are skipped, so 'A1, A2,,A3' yields three
    ''' rows. The caller receives the recordset still open.
    ''' </summary>
    Function DajObuhvataAnalize(ByRef conn As ADODB.Connection) As ADODB.Recordset
        Dim rs As ADODB.Recordset
        Dim rsAnalize As ADODB.Recordset, rsObuhvataAnalize As ADODB.Recordset
        Dim pronadjeno() As String
        Dim i As Long
        Dim sDesc As String
        rsObuhvataAnalize = New ADODB.Recordset
        ' ADO allows Fields.Append only on a closed recordset, so both columns are defined before
        ' Open. Each holds at most four characters.
        rsObuhvataAnalize.Fields.Append("Analiza", ADODB.DataTypeEnum.adVarChar, 4, ADODB.FieldAttributeEnum.adFldIsNullable Or ADODB.FieldAttributeEnum.adFldMayBeNull)
        rsObuhvataAnalize.Fields.Append("ObuhvataAnalizu", ADODB.DataTypeEnum.adVarChar, 4, ADODB.FieldAttributeEnum.adFldIsNullable Or ADODB.FieldAttributeEnum.adFldMayBeNull)
        rsObuhvataAnalize.Open()

        rsAnalize = zrGetRs(conn, "SELECT Analiza,SNexT FROM Analiza WHERE Analiza<>'' AND SNexT<>'' AND SNexT LIKE '%<::ObuhvataUputneAnalize:=:%'",
                            ADODB.CursorLocationEnum.adUseClient, 10, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic, False)
        Do While Not rsAnalize.EOF
            sDesc = rsAnalize.Fields("SNexT").Value
            sDesc = zrDesc(sDesc, "ObuhvataUputneAnalize", "", False)
            pronadjeno = Split(sDesc, ",")
            For i = LBound(pronadjeno) To UBound(pronadjeno)
                sDesc = Trim(pronadjeno(i))
                If sDesc <> "" Then
                    rsObuhvataAnalize.AddNew()
                    rsObuhvataAnalize.Fields("Analiza").Value = rsAnalize.Fields("Analiza").Value
                    rsObuhvataAnalize.Fields("ObuhvataAnalizu").Value = sDesc
                    rsObuhvataAnalize.Update()
                End If
            Next
            rsAnalize.MoveNext()
        Loop
        rsAnalize.Close()
        ' Clearing the Filter ensures the caller sees every added row.
        rsObuhvataAnalize.Filter = ""
        rs = rsObuhvataAnalize
        DajObuhvataAnalize = rs
    End Function

    ''' <summary>
    ''' Counts full years from sDatumRodjenja to sNaDatum, parsing both with the current culture
    ''' through IsDate and CDate. The result is -1 when the birth date is empty or '01.01.1900',
    ''' when either date does not parse, or when the target date is before birth.
    ''' </summary>
    Public Function DajBrojPunihGodinaStarosti(ByVal sDatumRodjenja As String, ByVal sNaDatum As String) As Long
        Dim lGodine As Long

        lGodine = -1
        If sDatumRodjenja <> "01.01.1900" And sDatumRodjenja <> "" And IsDate(sDatumRodjenja) And IsDate(sNaDatum) Then
            If CDate(sNaDatum) >= CDate(sDatumRodjenja) Then
                ' Starting from -1, the first test compares the birth date itself with the target,
                ' which must pass here, so the result is at least 0. The count rises exactly on
                ' each anniversary. DateAdd moves 29 February to 28 February in non-leap years, so
                ' such a birthday counts on the 28th.
                Do While DateAdd("yyyy", lGodine + 1, CDate(sDatumRodjenja)) <= CDate(sNaDatum)
                    lGodine = lGodine + 1
                Loop
            Else
                lGodine = -1
            End If
        Else
            lGodine = -1
        End If
        DajBrojPunihGodinaStarosti = lGodine
    End Function

End Module
