Imports System.IO
Imports ADODB.DataTypeEnum
''' <summary>
''' Copies a file's bytes into one column of a table row found by primary-key values, and writes
''' such a column back to a file on disk. The private helpers open recordsets, format dates for SQL,
''' split strings and append lines to a log.
''' </summary>
Public Class DBFileEI
    ''' <summary>
    ''' Reads the whole file and looks for a row whose keys match sPKValues. If the row exists, its
    ''' sFieldName column is updated with the bytes; otherwise a new row is inserted with the keys
    ''' and the bytes. conn is used for the schema lookup and the existence check. A separate OleDb
    ''' connection, built from server, database and password, sends the bytes. Returns the formatted
    ''' key values joined by spaces on success and an empty string on every failure path; errors go
    ''' only to the log.
    ''' </summary>
    Public Function SnimiFajlUBazu(ByRef conn As ADODB.Connection, _
                                   ByVal sSQLServer As String, _
                                   ByVal sDBName As String, _
                                   ByVal sSaPWD As String, _
                                   ByVal sFilePath As String, _
                                   ByVal sTableName As String, _
                                   ByVal sPKNames As String, _
                                   ByVal sPKValues As String, _
                                   ByVal sFieldName As String, _
                                   ByVal sLogFile As String, _
                                   ByVal bLog As Boolean, _
                                   ByRef bPisanjeLogaUToku As Boolean) As String
        ' sError only feeds log messages; callers see failure solely through the empty return
        ' value.
        Dim sError As String = ""
        Dim sPKnypesOrdinal() As String
        Dim lPKnypesOrdinal As Long
        Dim rsWZ As ADODB.Recordset
        Dim sPKValuesOrdinal() As String
        Dim sFieldNameS As String
        Dim sPKValAndLb As String
        Dim fs As FileStream
        Dim FilePUT As Byte()
        Dim BinWriter2 As StreamReader
        Dim cmd As OleDb.OleDbCommand
        Dim connOleDB As OleDb.OleDbConnection
        Dim sConnString As String
        Dim sReturn As String = ""
        Dim bFileExists As Boolean = False

        ' A missing file and an exception from File.Exists both leave bFileExists False, so
        ' control goes to the final branch that logs sError with the path.
        On Error Resume Next
        bFileExists = File.Exists(sFilePath)
        If Err.Number = 0 Then
            If bFileExists Then
                WF(sLogFile, "Postoji fajl " & sFilePath, bLog, bPisanjeLogaUToku)
            Else
                sError = "File does not exist."
            End If
        Else
            bFileExists = False
            sError = Err.Description
        End If
        On Error GoTo 0

        If bFileExists Then
            ' The password is the last part of the string, so error logs can cut exactly
            ' Len(sSaPWD) characters off the end and show "***" instead.
            sConnString = "Provider=Sqloledb" & ";" & _
                    "Initial Catalog=" & sDBName & ";" & _
                    "Server=" & sSQLServer & ";" & _
                    "Use Procedure for Prepare=0;" & _
                    "UID=sa;" & _
                    "PWD=" & sSaPWD

            'za zapisivanje binarnog zapisa koristimo konekciju tipa Provider=Sqloledb jer OLE DB provider nije uspeo da upise promene
            '(samo u Vuzna bazu! u N4 je sve u redu) 14.04.2014. 
            On Error Resume Next
            ' An error from either the constructor or Open sends control to the branch that logs
            ' the connection failure.
            connOleDB = New OleDb.OleDbConnection(sConnString)
            connOleDB.Open()
            If Err.Number = 0 Then

                'ne testiramo vrednosti polja niti neka njihova odstupanja, pretpostavljamo da su iste redosledom date u ova dva parametra
                sPKnypesOrdinal = Split(sPKNames, ";")
                sPKValuesOrdinal = Split(sPKValues, ";")
                sFieldNameS = ""
                sPKValAndLb = ""

                Err.Clear()
                ' WHERE 1<>1 returns no rows but still exposes each column's ADO type, which
                ' decides how every key value is written into SQL.
                rsWZ = zrGetRs(conn, "SELECT * FROM " & sTableName & " WHERE 1<>1", ADODB.CursorLocationEnum.adUseClient, 1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockReadOnly, False)
                If Err.Number = 0 Then

                    ' When the schema recordset is not open, nothing further runs, nothing is
                    ' logged and the method returns an empty string.
                    If rsWZ.State = 1 Then
                        For lPKnypesOrdinal = LBound(sPKnypesOrdinal) To UBound(sPKnypesOrdinal)
                            If (Len(sPKnypesOrdinal(lPKnypesOrdinal)) > 0) Then
                                ' Text and binary types are quoted with embedded quotes doubled,
                                ' so O'Brien becomes Name='O''Brien'. Numeric types go through
                                ' Val. Date types go through zrSqlDate form 1, and any other type
                                ' is quoted. A type of -1 adds no condition, but the column is
                                ' still added to the select list.
                                Select Case rsWZ.Fields(sPKnypesOrdinal(lPKnypesOrdinal)).Type
                                    'adEmpty = 0
                                    'adSmallInt = 2
                                    'adInteger = 3
                                    'adSingle = 4
                                    'adDouble = 5
                                    'adCurrency = 6
                                    'adDBTimeStamp = 135
                                    'adChar = 129
                                    'adVarChar = 200
                                    'adDate = 7
                                    'adVariant = 12
                                    'http://msdn.microsoft.com/en-us/library/windows/desktop/ms675318(v=vs.85).aspx
                                    Case -1
                                    Case adBSTR, adChar, adWChar, adVarChar, _
                                            adLongVarChar, adVarWChar, adLongVarWChar, _
                                            adVarBinary, adLongVarBinary
                                        sPKValAndLb = sPKValAndLb & " AND " & sPKnypesOrdinal(lPKnypesOrdinal) & "='" & Replace(sPKValuesOrdinal(lPKnypesOrdinal), "'", "''") & "'"
                                        ' The array entry is replaced by its quoted form so that
                                        ' the same array can serve as the VALUES list of the
                                        ' INSERT.
                                        sPKValuesOrdinal(lPKnypesOrdinal) = "'" & Replace(sPKValuesOrdinal(lPKnypesOrdinal), "'", "''") & "'"
                                    Case adSmallInt, adInteger, adSingle, adDouble, _
                                            adCurrency, adDecimal, adTinyInt, adBigInt, _
                                            adNumeric, adVarNumeric
                                        ' Val keeps only the leading numeric part, so "42" gives
                                        ' 42 and "12abc" gives 12. The array entry keeps its
                                        ' original text, and that text is what the INSERT uses.
                                        sPKValAndLb = sPKValAndLb & " AND " & sPKnypesOrdinal(lPKnypesOrdinal) & "=" & Val(sPKValuesOrdinal(lPKnypesOrdinal))
                                    Case adDate, adFileTime, adDBDate, adDBTime, adDBTimeStamp
                                        sPKValAndLb = sPKValAndLb & " AND " & sPKnypesOrdinal(lPKnypesOrdinal) & "=" & zrSqlDate(sPKValuesOrdinal(lPKnypesOrdinal), 1, False, False)
                                        ' Form 1 of zrSqlDate gives a quoted yyyy-MM-dd literal,
                                        ' with the time added when it is not midnight. The array
                                        ' entry is replaced the same way for the INSERT.
                                        sPKValuesOrdinal(lPKnypesOrdinal) = zrSqlDate(sPKValuesOrdinal(lPKnypesOrdinal), 1, False, False)
                                    Case Else
                                        sPKValAndLb = sPKValAndLb & " AND " & sPKnypesOrdinal(lPKnypesOrdinal) & "='" & Replace(sPKValuesOrdinal(lPKnypesOrdinal), "'", "''") & "'"
                                        sPKValuesOrdinal(lPKnypesOrdinal) = "'" & Replace(sPKValuesOrdinal(lPKnypesOrdinal), "'", "''") & "'"
                                End Select
                                ' Wrapping both strings in commas makes the case-insensitive match
                                ' whole-name only, so "ID" is not found inside "UID,Rev", and
                                ' repeated key names are listed once.
                                If InStr(1, "," & sFieldNameS & ",", "," & sPKnypesOrdinal(lPKnypesOrdinal) & ",", vbTextCompare) = 0 Then
                                    sFieldNameS = sFieldNameS & "," & sPKnypesOrdinal(lPKnypesOrdinal)
                                End If
                            End If
                        Next lPKnypesOrdinal

                        ' sPKValues is reused as the return value. For an integer ID and a varchar
                        ' Rev, "17;B" becomes "17 'B'".
                        sPKValues = Join(sPKValuesOrdinal, " ")
                        Call rsWZ.Close()

                        ' The data column is appended unless it is already one of the key columns.
                        If InStr(1, "," & sFieldNameS & ",", "," & sFieldName & ",", vbTextCompare) = 0 Then
                            sFieldNameS = sFieldNameS & "," & sFieldName
                        End If
                        ' Mid strips the leading comma from the column list. From the condition it
                        ' removes the four characters " AND", so " AND ID=17" becomes " ID=17".
                        sFieldNameS = Mid(sFieldNameS, 2)
                        sPKValAndLb = Mid(sPKValAndLb, 5)
                        'citanje fajla iz datotekog sistema i zapisivanje u Vuzu
                        Err.Clear()

                        ' The whole file is loaded into one array sized to its length. An empty
                        ' file gives a zero-length array. Closing the StreamReader also closes the
                        ' FileStream it wraps.
                        fs = New FileStream(sFilePath, FileMode.Open, FileAccess.Read, FileShare.Read)

                        BinWriter2 = New StreamReader(fs)
                        ReDim FilePUT(fs.Length - 1)
                        fs.Read(FilePUT, 0, fs.Length)
                        BinWriter2.Close()

                        If Err.Number = 0 Then
                            Err.Clear()
                            ' A server-side cursor on conn is opened only to learn whether a row
                            ' with these keys already exists and to clear its data column.
                            rsWZ = New ADODB.RecordsetClass
                            With rsWZ
                                .CursorLocation = ADODB.CursorLocationEnum.adUseServer
                                .LockType = ADODB.LockTypeEnum.adLockPessimistic
                                .CursorType = ADODB.CursorTypeEnum.adOpenDynamic
                                .ActiveConnection = conn
                                .Open("SELECT " & sFieldNameS & " FROM " & sTableName & " WHERE " & sPKValAndLb)
                                If Not (.BOF Or .EOF) Then
                                    'ovo pokriva one slucajeve kada se pokusava da se fajl dodeli vec postojecem slogu
                                    'prvo se vrednosti u polju anuliraju
                                    'zatim update

                                    .Fields(sFieldName).Value = "" '  0? nedokumentovana anomalija u Accessu

                                    ' This clearing update goes through conn and finishes before
                                    ' the OleDb command writes the bytes through the other
                                    ' connection.
                                    .Update()

                                    ' The single positional ? is filled with the file bytes when
                                    ' the parameter is added.
                                    cmd = New OleDb.OleDbCommand("UPDATE " & sTableName & " SET " & sFieldName & " = (?) WHERE " & sPKValAndLb, connOleDB)

                                Else
                                    ' The column list is sPKNames with ";" turned into ",",
                                    ' matched in order with the formatted values. For example,
                                    ' "ID;Rev" and data column Doc give (ID,Rev,Doc) VALUES
                                    ' (17,'B',(?)).
                                    cmd = New OleDb.OleDbCommand("INSERT INTO " & sTableName & " (" & Replace(sPKNames, ";", ",") & "," & sFieldName & ") VALUES (" & Join(sPKValuesOrdinal, ",") & ",(?))", connOleDB)
                                End If
                                ' An error from opening, updating or building the command is
                                ' logged and cleared here. Execution still goes on to the binary
                                ' write.
                                If Err.Number <> 0 Then
                                    sError = Err.Description
                                    WF(sLogFile, "Greška pri update RecordSeta - pri anuliranju vrednosti polja za fajl " & sTableName & " - " & sFieldName & " " & sError, bLog, bPisanjeLogaUToku)
                                    Err.Clear()
                                End If
                                Call .Close()
                            End With
                            rsWZ = Nothing
                            'prelazimo na dodavanje fajla
                            Err.Clear()
                            ' OleDb binds parameters by position, so the name @bytes is not
                            ' matched to anything; the size is the file length.
                            cmd.Parameters.Add("@bytes", OleDb.OleDbType.Binary, FilePUT.Length).Value = FilePUT
                            cmd.ExecuteNonQuery()


                            ' Only this branch closes the OleDb connection and sets a non-empty
                            ' result.
                            If Err.Number = 0 Then
                                cmd = Nothing
                                connOleDB.Close()
                                sReturn = sPKValues
                                WF(sLogFile, "Fajl " & sFilePath & " uspesno upisan u bazu", bLog, bPisanjeLogaUToku)
                            Else
                                sError = Err.Description
                                WF(sLogFile, "Greška pri binarnom upisivanju fajla - izvršavanju komande " & sError, bLog, bPisanjeLogaUToku)
                                Err.Clear()
                            End If

                        Else
                            sError = Err.Description
                            WF(sLogFile, "Greška pri čitanju fajla u niz bajtova " & sFilePath & sError, bLog, bPisanjeLogaUToku)
                        End If

                    End If
                Else ' IF Err.Number = 0
                    sError = Err.Description
                    ' Left drops the trailing password characters. A string ending ";PWD=abc" is
                    ' logged as ending ";PWD=***".
                    WF(sLogFile, "Greška pri otvaranju RecordSeta na " & sTableName & " na VUZU. " & sError & vbNewLine & _
                        "Konekcioni string: " & Left(sConnString, Len(sConnString) - Len(sSaPWD)) & "***", bLog, bPisanjeLogaUToku)
                End If
                On Error GoTo 0

            Else ' IF Err.Number = 0
                sError = Err.Description
                WF(sLogFile, "Greška pri kreiranju konekcije na VUZU bazu za upis fajla. " & sError & vbNewLine & _
                    "Konekcioni string: " & Left(sConnString, Len(sConnString) - Len(sSaPWD)) & "***", bLog, bPisanjeLogaUToku)
            End If

        Else
            ' WF also does nothing for an empty path; this check only avoids building the message.
            If sLogFile <> "" Then  ' sekogas nije ni bitno upisivati u LOG
                WF(sLogFile, sError & " " & sFilePath, bLog, bPisanjeLogaUToku)
            End If
        End If

        ' sReturn stays empty unless the binary write succeeded.
        SnimiFajlUBazu = sReturn
        connOleDB = Nothing
    End Function


    ''' <summary>
    ''' Deletes the file at sFilePath, reads the sFieldName column of the row matched by the keys
    ''' through conn, and writes its bytes to a new file at that path. Key values are formatted as
    ''' in SnimiFajlUBazu, but the value array is not rewritten. Returns sFilePath when the write
    ''' raised no error, otherwise an empty string.
    ''' </summary>
    Public Function NasnimiFajlIzBazeNaDisk(ByRef conn As ADODB.Connection, _
                                            ByVal sFilePath As String, _
                                            ByVal sTableName As String, _
                                            ByVal sPKNames As String, _
                                            ByVal sPKValues As String, ByVal sFieldName As String) As String
        Dim FilePtr As Integer
        Dim FieldSize As Long
        Dim FilePointer As Long
        Dim PhotoArray() As Byte
        Dim sPKnypesOrdinal() As String
        Dim sPKValuesOrdinal() As String
        Dim sFieldNameS As String
        Dim sPKValAndLb As String

        Dim rsWZ As ADODB.Recordset
        Dim sReturn As String = ""
        Dim lPKnypesOrdinal As Long

        sPKValAndLb = ""
        sFieldNameS = ""

        'ne testiramo vrednosti polja niti neka njihova odstupanja, pretpostavljamo da su iste redosledom date u ova dva parametra
        sPKnypesOrdinal = Split(sPKNames, ";")
        sPKValuesOrdinal = Split(sPKValues, ";")

        ' Resume Next stays active until the end of the method, so the Kill, the query and the
        ' file writes can all fail silently. Only errors raised after the later Err.Clear affect
        ' the result.
        On Error Resume Next
        ' The schema-only query supplies the column types that choose the quoting of each key
        ' value.
        rsWZ = zrGetRs(conn, "SELECT * FROM " & sTableName & " WHERE 1<>1", ADODB.CursorLocationEnum.adUseClient, 1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockReadOnly, False)
        If rsWZ.State = 1 Then
            For lPKnypesOrdinal = LBound(sPKnypesOrdinal) To UBound(sPKnypesOrdinal)
                If (Len(sPKnypesOrdinal(lPKnypesOrdinal)) > 0) Then
                    Select Case rsWZ.Fields(sPKnypesOrdinal(lPKnypesOrdinal)).Type
                        'adEmpty = 0
                        'adSmallInt = 2
                        'adInteger = 3
                        'adSingle = 4
                        'adDouble = 5
                        'adCurrency = 6
                        'adDBTimeStamp = 135
                        'adChar = 129
                        'adVarChar = 200
                        'adDate = 7
                        'adVariant = 12
                        'http://msdn.microsoft.com/en-us/library/windows/desktop/ms675318(v=vs.85).aspx
                        Case -1
                        Case adBSTR, adChar, adWChar, adVarChar, _
                                adLongVarChar, adVarWChar, adLongVarWChar, _
                                adVarBinary, adLongVarBinary
                            sPKValAndLb = sPKValAndLb & " AND " & sPKnypesOrdinal(lPKnypesOrdinal) & "='" & Replace(sPKValuesOrdinal(lPKnypesOrdinal), "'", "''") & "'"
                        Case adSmallInt, adInteger, adSingle, adDouble, _
                            adCurrency, adDecimal, adTinyInt, adBigInt, _
                            adNumeric, adVarNumeric
                            sPKValAndLb = sPKValAndLb & " AND " & sPKnypesOrdinal(lPKnypesOrdinal) & "=" & Val(sPKValuesOrdinal(lPKnypesOrdinal))

                        Case adDate, adFileTime, adDBDate, adDBTime, adDBTimeStamp
                            sPKValAndLb = sPKValAndLb & " AND " & sPKnypesOrdinal(lPKnypesOrdinal) & "=" & zrSqlDate(sPKValuesOrdinal(lPKnypesOrdinal), 1, False, False)
                        Case Else
                            sPKValAndLb = sPKValAndLb & " AND " & sPKnypesOrdinal(lPKnypesOrdinal) & "='" & Replace(sPKValuesOrdinal(lPKnypesOrdinal), "'", "''") & "'"
                    End Select
                    If InStr(1, "," & sFieldNameS & ",", "," & sPKnypesOrdinal(lPKnypesOrdinal) & ",", vbTextCompare) = 0 Then
                        sFieldNameS = sFieldNameS & "," & sPKnypesOrdinal(lPKnypesOrdinal)
                    End If
                End If
            Next lPKnypesOrdinal

            If InStr(1, "," & sFieldNameS & ",", "," & sFieldName & ",", vbTextCompare) = 0 Then
                sFieldNameS = sFieldNameS & "," & sFieldName
            End If
            sFieldNameS = Mid(sFieldNameS, 2)
            sPKValAndLb = Mid(sPKValAndLb, 5)

            Call rsWZ.Close()

            rsWZ = New ADODB.RecordsetClass
            ' Deleting first matters because Binary mode appends at the end of an existing file.
            ' An error from Kill, such as no file at that path, is discarded by the Err.Clear that
            ' follows.
            Call Kill(sFilePath)

            Err.Clear()
            With rsWZ
                .CursorLocation = ADODB.CursorLocationEnum.adUseClient
                .LockType = ADODB.LockTypeEnum.adLockReadOnly
                .CursorType = ADODB.CursorTypeEnum.adOpenStatic
                .CacheSize = 1
                .ActiveConnection = conn
                ' Only the data column is read; the key columns are needed just in the WHERE
                ' clause.
                .Open("SELECT " & sFieldName & " FROM " & sTableName & " WHERE " & sPKValAndLb)
                If .State = ADODB.ObjectStateEnum.adStateOpen Then
                    Err.Clear()
                    ' The client-side static cursor keeps its fetched row after being detached
                    ' from conn.
                    .ActiveConnection = Nothing
                    ' With no matching row, no file is created, the earlier delete still stands,
                    ' and the result is empty.
                    If .RecordCount > 0 Then
                        FilePtr = FreeFile()
                        FileOpen(FilePtr, sFilePath, OpenMode.Binary) 'Open
                        ' ActualSize is the stored byte length. A size of zero writes nothing,
                        ' leaving an empty file whose path is still returned when no error
                        ' occurred.
                        FieldSize = .Fields(sFieldName).ActualSize
                        If FieldSize > 0 Then
                            ReDim PhotoArray(FieldSize)
                            ' LOF+1 is the position after the end of the file. Because the file
                            ' was just deleted, this is position 1.
                            FilePointer = LOF(FilePtr) + 1
                            Seek(FilePtr, FilePointer)
                            ' The field value replaces the array allocated just above, so the
                            ' array's final length comes from the data.
                            PhotoArray = .Fields(sFieldName).Value
                            FilePut(FilePtr, PhotoArray)  'Write
                        End If
                        FileClose(FilePtr)
                        ' Err was cleared after the query opened, so this reflects errors from
                        ' opening, writing or closing the file.
                        If Err.Number <> 0 Then
                            sReturn = ""
                        Else
                            sReturn = sFilePath
                        End If
                    End If
                    Call .Close()
                End If
            End With
            rsWZ = Nothing
        End If
        On Error GoTo 0
        rsWZ = Nothing
        NasnimiFajlIzBazeNaDisk = sReturn
    End Function

    ''' <summary>
    ''' Returns the first column of the first row of the built query, or vAkoNema when it returns no
    ''' rows. sUslov is added after WHERE only when non-empty.
    ''' </summary>
    Private Function zrGetFieldValue(ByVal sField As String, ByVal sTable As String, Optional ByVal sUslov As String = "", Optional ByRef cConn As ADODB.Connection = Nothing, Optional ByVal iSQLServer As Integer = -2, Optional ByVal vAkoNema As String = "") As String
        Dim ss As ADODB.Recordset
        ss = New ADODB.RecordsetClass
        ss = zrGetRs(cConn, "Select " & sField & " From " & sTable & IIf(sUslov <> "", " Where " & sUslov, ""), ADODB.CursorLocationEnum.adUseClient, 1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockReadOnly, False)
        If ss.RecordCount > 0 Then
            zrGetFieldValue = ss.Fields(0).Value
        Else
            zrGetFieldValue = vAkoNema
        End If
        ss.Close()
    End Function
    ''' <summary>
    ''' Opens a recordset with the given cursor location, cache size, cursor type and lock type. It
    ''' retries while Open raises one specific error number. SQL matching certain "-1" patterns is
    ''' refused, and the recordset returned then was never opened (State 0); the callers here check
    ''' that through State. Client-side recordsets are detached from the connection unless
    ''' bConnected is set.
    ''' </summary>
    Private Function zrGetRs(ByVal Connection As ADODB.Connection, ByVal sql As String, Optional ByVal CurLoc As ADODB.CursorLocationEnum = ADODB.CursorLocationEnum.adUseClient, Optional ByVal Cash As Integer = 10, Optional ByVal CurType As ADODB.CursorTypeEnum = ADODB.CursorTypeEnum.adOpenKeyset, Optional ByVal curLockType As ADODB.LockTypeEnum = ADODB.LockTypeEnum.adLockOptimistic, Optional ByVal bConnected As Boolean = False) As ADODB.Recordset
        Dim rsData As ADODB.Recordset
        Dim nError As Long
        Dim nPokusaj As Long
        Dim bLox As Boolean
        Dim I1, I2, I3 As Long, stConnStr As String
        rsData = New ADODB.RecordsetClass
        With rsData
            .CursorLocation = CurLoc
            .CacheSize = Cash
        End With

        If Not Connection Is Nothing Then
            stConnStr = UCase(Connection.ConnectionString)
        Else
            stConnStr = UCase(Connection.ToString)
        End If

        On Error Resume Next

        While 1 = 1
            ' The query is refused if it contains " Where -1 ", " And -1 " or "Wher-1", or " -1 "
            ' after "From" with no "Where" after it. So "SELECT * FROM T -1 " is refused, while
            ' "SELECT * FROM T Where X = -1 " is not.
            bLox = bLox Or InStr(1, sql, " Where -1 ", vbTextCompare) > 0
            bLox = bLox Or InStr(1, sql, " And -1 ", vbTextCompare) > 0
            bLox = bLox Or InStr(1, sql, "Wher-1", vbTextCompare) > 0
            I1 = InStr(1, sql, "From", vbTextCompare)
            I2 = InStr(I1 + 1, sql, " -1 ", vbTextCompare)
            I3 = InStr(I1 + 1, sql, "Where", vbTextCompare)
            bLox = bLox Or (I1 > 0 And I2 > 0 And I3 = 0)

            If Not bLox Then
                Err.Number = 0


                ' After a failure with that error number, nPokusaj counts up to 100 retries,
                ' giving at most 101 attempts with no pause. Success or any other error ends the
                ' loop at once.
                Call rsData.Open(sql, Connection, CurType, curLockType)
                nError = Err.Number
                If Err.Number = -2147467259 Then
                    If nPokusaj < 100 Then
                        nPokusaj = nPokusaj + 1
                    Else
                        Exit While
                    End If
                Else
                    Exit While
                End If
            Else
                ' Jumping to d also skips the detach step.
                GoTo d
            End If
        End While

        On Error GoTo 0

        ' A detached client cursor stays readable after its connection is set to Nothing. Every
        ' call in this class passes False, so their client-side recordsets are detached.
        If CurLoc = ADODB.CursorLocationEnum.adUseClient And Not bConnected Then
            rsData.ActiveConnection = Nothing
        End If

d:
        zrGetRs = rsData
        rsData = Nothing
    End Function

    ''' <summary>
    ''' Turns date text into a SQL literal. The value is first normalised to dd.MM.yyyy HH:mm:ss and
    ''' then rebuilt as MM/dd/yyyy, or as yyyy-MM-dd for forms 1, -1, 2 and 4. Time and delimiters
    ''' are added according to the form and flags. Empty text and "null" in any case give the
    ''' unquoted word Null.
    ''' </summary>
    Private Function zrSqlDate(ByVal sDate As String, Optional ByVal bSqlServer As Integer = 0, Optional ByVal bBezGranicnika As Boolean = False, Optional ByVal bT As Boolean = False) As String
        Dim dDate As Date
        Dim sWork As String, s2 As String
        If IsDBNull(sDate) Then
            zrSqlDate = "Null"
            Exit Function
        ElseIf String.IsNullOrEmpty(sDate) Then
            zrSqlDate = "Null"
            Exit Function
        ElseIf UCase((sDate)) = "NULL" Or sDate = "" Then
            zrSqlDate = "Null"
            Exit Function
        Else
            ' The preset value marks failure. If neither conversion below changes dDate, the text
            ' is reworked by hand instead of being reformatted.
            dDate = "01.01.1900"
            On Error Resume Next
            ' The first attempt converts the text to a date and back. If that raises, the fallback
            ' formats the text itself and converts the result.
            dDate = CDate(Strings.Format(CDate(sDate), "dd.MM.yyyy HH:mm:ss"))

            If Err.Number <> 0 Then
                Err.Clear()
                dDate = CDate(Strings.Format(sDate, "dd.MM.yyyy HH:mm:ss"))
            End If
            On Error GoTo 0
            If dDate = "01.01.1900" Then
                ' Slash-separated text has its first two parts swapped into dotted form: a/b/c
                ' becomes b.a.c, matching the day-first order used below.
                If InStr(sDate, "/") > 0 Then sDate = zrWord(sDate, 2, "/") & "." & zrWord(sDate, 1, "/") & "." & zrWord(sDate, 3, "/")
            Else
                sDate = Strings.Format(dDate, "dd.MM.yyyy HH:mm:ss")
            End If
        End If
        ' Hours, minutes and seconds are each padded to two digits to build hh:mm:ss.
        s2 = Right("00" & DatePart("h", sDate), 2) & ":" & Right("00" & DatePart("n", sDate), 2) & ":" & Right("00" & DatePart("s", sDate), 2)
        ' From dotted text "DD.MM.YYYY hh:mm:ss" this takes parts 2, 1 and 3, the year being cut
        ' at the space, and gives "MM/DD/YYYY".
        sWork = Right("00" & zrWord(sDate, 2, "."), 2) & "/" & Right("00" & zrWord(sDate, 1, "."), 2) & "/" & Right("0000" & zrWord(zrWord(sDate, 3, "."), 1, " "), 4)
        ' For these forms the characters are moved so that "MM/DD/YYYY" becomes "YYYY-MM-DD".
        If (bSqlServer = 4) Or (bSqlServer = 1) Or (bSqlServer = -1) Or (bSqlServer = 2) Then sWork = Right(sWork, 4) & "-" & Mid(sWork, 1, 2) & "-" & Mid(sWork, 4, 2)
        ' With bT, the time is always joined with "T". Otherwise it is added after a space only
        ' when it is not midnight, or always for form 4.
        If bT Then
            If s2 = "" Then s2 = "00:00:00"
            sWork = sWork & "T" & s2
        ElseIf (s2 <> "00:00:00") Or (bSqlServer = 4) Then
            sWork = sWork & " " & s2
        End If
        ' Form 4 gets quotes plus a ".000000" fraction. Forms 1, -1, 2 and 3 get plain quotes. Any
        ' other form, including the default 0, is wrapped in #. bBezGranicnika returns the text
        ' with no delimiters.
        If bBezGranicnika Then
            zrSqlDate = sWork
        ElseIf (bSqlServer = 1) Or (bSqlServer = -1) Then
            zrSqlDate = "'" & sWork & "'"
        ElseIf (bSqlServer = 4) Then
            zrSqlDate = "'" & sWork & ".000000" & "'"
        ElseIf (bSqlServer = 3) Then
            zrSqlDate = "'" & sWork & "'"
        ElseIf (bSqlServer = 2) Then
            zrSqlDate = "'" & sWork & "'"
        Else
            zrSqlDate = "#" & sWork & "#"
        End If
    End Function

    ''' <summary>
    ''' Returns the Ord-th piece, counted from 1, or "" when there are fewer pieces. For example,
    ''' zrWord("a.b.c", 2, ".") gives "b" and Ord 4 gives "".
    ''' </summary>
    Private Function zrWord(ByVal sourceStr As String, Optional ByVal Ord As Long = 1, Optional ByVal Separator As String = ";", Optional ByVal optCompare As CompareMethod = CompareMethod.Binary) As String
        Dim arr() As String

        arr = Split(sourceStr, Separator, , optCompare)
        If UBound(arr) < (Ord - 1) Then
            zrWord = ""
        Else
            zrWord = arr(Ord - 1)
        End If
    End Function

    ''' <summary>
    ''' Appends a line to a log by reading the whole file and rewriting it, and only when bLog is
    ''' set and a path is given. bPisanjeLogaUToku is True while this runs, and the caller sees it
    ''' through ByRef.
    ''' </summary>
    Private Sub WF(ByVal sFilePath As String, ByVal sText As String, ByVal bLog As Boolean, ByRef bPisanjeLogaUToku As Boolean)
        'pravo prostora za pogresno koriscenje ima u stvarnim višekorisnickim okruzenjima
        Dim sw As StreamWriter, sr As StreamReader
        Dim sOld As String
        Dim nPokusaj As Long
        If bLog And sFilePath <> "" Then
            bPisanjeLogaUToku = True

            On Error Resume Next
            ' The read is retried up to 100 times. After the last failure control jumps past the
            ' write, so that message is lost.
            While 1 = 1
                Err.Clear()
                If System.IO.File.Exists(sFilePath) Then
                    sr = New StreamReader(sFilePath)
                    If sr Is Nothing Then
                        Err.Clear()
                        GoTo a
                    End If
                    sOld = sr.ReadToEnd
                    sr.Close()
                    sr = Nothing
                Else
                    sOld = ""
                End If

                If Err.Number = 0 Then Exit While
a:
                nPokusaj = nPokusaj + 1
                If nPokusaj >= 100 Then GoTo b
            End While

            ' The new content is the old text, a line break, the current time and the message, so
            ' a new log starts with a blank line.
            sText = sOld & vbNewLine & Date.Now & " " & sText
            nPokusaj = 0
            ' StreamWriter with only a path overwrites the file, which is why the old text is read
            ' first. Opening is retried up to 100 times.
            Do
                Err.Clear()
                sw = New StreamWriter(sFilePath)
                nPokusaj = nPokusaj + 1
            Loop While Err.Number <> 0 And nPokusaj < 100
            sw.Write(sText)
            sw.Close()
            sw = Nothing

b:
            bPisanjeLogaUToku = False
            On Error GoTo 0
        End If
    End Sub
End Class
