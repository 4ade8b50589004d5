' Validates and decodes 13-digit JMBG numbers (control digit, a two-letter code from digits 10–12,
' the date in digits 1–7) and formats date strings as literals for several database targets. It
' also fills default values into updatable ADODB recordset fields and provides null-to-text
' conversion, token trimming, a Luhn check, log appending and a compact timestamp. The functions
' are independent and share no state except the g_bLog flag read by WF. zrTrim is built from
' zrRTrim and zrLTrim, and zrSqlDate calls zrWord to split its input.
Imports ADODB

Partial Module modTorneVo

    Public Function CheckMod11JMBG(ByVal strBroj As String) As Boolean
        '--------------------------------------------------------------
        '--- Namjena: 	Funkcija vrsi provjeru JMBG-a                              ---
        '--- Ulazi: 	ByVal strBroj As String - broj koji se provjerava          ---
        '--- Izlazi:  Boolean - da li je JMBG ispravan odnosno neispravan        ---
        '--------------------------------------------------------------
        Dim i As Integer
        Dim varBroj1 As Integer
        Dim varBroj2 As Integer
        Dim bRet As Boolean
        bRet = False
    
        ' Input must be exactly 13 characters, all digits. The Like pattern rejects signs, spaces
        ' and other forms IsNumeric would accept, and the dot test guards against decimals.
        If Len(strBroj) = 13 And IsNumeric(strBroj) And (InStr(1, strBroj, ".") = 0) And (strBroj Like "#############") Then
            ' When digits 8 and 9 are "66", the number is accepted without checking the control
            ' digit.
            If Mid(strBroj, 8, 2) = "66" Then
                bRet = True
            Else
                varBroj1 = 0
                ' Weights run from 7 down to 2 over digits 1–6 (8 - i), and again from 7 down to 2
                ' over digits 7–12 (14 - i). Digit 13 is the control digit.
                For i = 1 To 12
                    If i < 7 Then
                        varBroj1 = varBroj1 + CInt(Mid(strBroj, i, 1) * (8 - i))
                    Else
                        varBroj1 = varBroj1 + CInt(Mid(strBroj, i, 1) * (14 - i))
                    End If
                Next
                ' Example: a weighted sum of 102 leaves remainder 3, so varBroj2 is 8 and the 13th
                ' digit must be 8. Remainder 0 gives 11, which requires a 0. Remainder 1 gives 10,
                ' which no single digit can match, so such numbers are always rejected.
                varBroj2 = 11 - (varBroj1 Mod 11)
                If varBroj2 = 11 Then
                    If CInt(Mid(strBroj, 13, 1)) = 0 Then
                        bRet = True
                    Else
                        bRet = False
                    End If
                ElseIf varBroj2 <> CInt(Mid(strBroj, 13, 1)) Or varBroj2 = 10 Then
                    bRet = False
                Else
                    bRet = True
                End If
            End If
        Else
            bRet = False
        End If

        CheckMod11JMBG = bRet

    End Function


    ''' <summary>
    ''' Returns "" for anything that is not a 13-character numeric string. sMZ supplies the two
    ''' result letters and falls back to "MŽ" when it is not exactly two characters long.
    ''' </summary>
    Public Function JMBG2Pol(ByVal JMBG As String, Optional sMZ As String = "MŽ") As String

        Dim varPom As String

        JMBG2Pol = ""

        If Len(JMBG) = 13 And IsNumeric(JMBG) And (InStr(1, JMBG, ".") = 0) Then

            If Len(sMZ) <> 2 Then
                sMZ = "MŽ"
            End If
            varPom = Mid(JMBG, 10, 3)

            If IsNumeric(varPom) Then
                ' Digits 10–12 from 000 to 499 give the first letter of sMZ, and 500 to 999 give
                ' the second.
                If CInt(varPom) < 500 Then
                    JMBG2Pol = Left(sMZ, 1)
                Else
                    JMBG2Pol = Right(sMZ, 1)
                End If
            Else
                JMBG2Pol = ""
            End If
        End If

    End Function


    Public Function JMBG2Date(ByVal JMBG As String, Optional iSQLServer As Integer = 0) As String

        JMBG2Date = ""

        ' Accepts either a full 13-digit number or only its first 7 digits, since only digits 1–7
        ' are read.
        If (Len(JMBG) = 13 Or Len(JMBG) = 7) And IsNumeric(JMBG) And (InStr(1, JMBG, ".") = 0) Then
            Dim VarPom As String
            VarPom = Mid(JMBG, 5, 1)
            ' The fifth digit is the first of the three year digits: 0 puts the year in the 2000s
            ' and anything else in the 1900s. So "012" becomes 2012 and "987" becomes 1987.
            If VarPom = "0" Then
                VarPom = "2"
            Else
                VarPom = "1"
            End If

            ' The result has the form DD.MM.YYYY and is returned only when IsDate accepts it;
            ' otherwise the function returns "".
            VarPom = Left(JMBG, 2) & "." & Mid(JMBG, 3, 2) & "." & VarPom & Mid(JMBG, 5, 3)

            If IsDate(VarPom) Then
                ' With iSQLServer of 1 or -1, dates outside the fixed bounds below are discarded.
                ' These bounds match the SQL Server smalldatetime range.
                If Math.Abs(iSQLServer) = 1 Then
                    If (CDate(VarPom) >= CDate("01.01.1900") And (CDate(VarPom) <= CDate("06.06.2079"))) Then
                        JMBG2Date = VarPom
                    Else
                        JMBG2Date = ""
                    End If
                Else
                    JMBG2Date = VarPom
                End If

            End If

        End If

    End Function

    ''' <summary>
    ''' Turns a dotted day.month.year string, optionally followed by a space and a time, into a date
    ''' literal for the target selected by bSqlServer. Empty or "NULL" input yields the unquoted
    ''' word Null so it can go straight into SQL text.
    ''' </summary>
    Function zrSqlDate(ByVal dDate As String, Optional bSqlServer As Integer = 0) As String
        Dim sMonth As String
        Dim sRet As String
        Dim sTime As String

        If String.IsNullOrEmpty(dDate) Then
            zrSqlDate = "Null"
        ElseIf UCase(dDate) = "NULL" Or dDate = "" Then
            zrSqlDate = "Null"
        Else
            ' Time parts are read with DatePart and zero-padded to two digits, so input without a
            ' time gives "00:00:00".
            sTime = Right("00" & DatePart("h", dDate), 2) & ":" & Right("00" & DatePart("n", dDate), 2) & ":" & Right("00" & DatePart("s", dDate), 2)
            ' Builds MM/DD/YYYY from the '.'-separated pieces taken through zrWord. The year piece
            ' is cut again at the first space to drop any time.
            sMonth = Right("00" & zrWord(dDate, 2, ".", CompareMethod.Binary), 2)
            sMonth = sMonth & "/" & Right("00" & zrWord(dDate, 1, ".", CompareMethod.Binary), 2)
            sMonth = sMonth & "/" & Right("0000" & zrWord(zrWord(dDate, 3, ".", CompareMethod.Binary), 1, " ", CompareMethod.Binary), 4)
            sRet = sMonth

            ' Modes 1, -1, 2 and 4 reorder the date to YYYY-MM-DD. Mode 3 and all other values
            ' keep MM/DD/YYYY.
            If bSqlServer = 4 Or bSqlServer = 1 Or bSqlServer = -1 Or bSqlServer = 2 Then  'bSQLserver = 4 ==galveRen
                sRet = Right(sRet, 4) & "-" & Mid(sRet, 1, 2) & "-" & Mid(sRet, 4, 2)
            End If

            ' A midnight time is left off, except in mode 4, which always carries a time.
            If (sTime <> "00:00:00" Or bSqlServer = 4) Then
                sRet = sRet & " " & sTime
            End If

            ' Example: "DD.MM.YYYY hh:nn:ss" in mode 1 gives 'YYYY-MM-DD hh:nn:ss', and mode 4
            ' adds ".000000" inside the quotes. Mode 0 with a midnight time gives #MM/DD/YYYY#.
            If bSqlServer = 1 Or bSqlServer = -1 Then
                zrSqlDate = "'" & sRet & "'"
            ElseIf bSqlServer = 4 Then  'galveRen
                zrSqlDate = "'" & sRet & ".000000'"
            ElseIf bSqlServer = 3 Then
                zrSqlDate = "'" & sRet & "'" 'SIMS
            ElseIf bSqlServer = 2 Then
                zrSqlDate = "'" & sRet & "'" 'SIMQA
            Else
                zrSqlDate = "#" & sRet & "#" ' Access
            End If

        End If
    End Function

    Public Function zrSetDefaultValues(ByVal rs As Recordset, Optional ByVal NonEditFields As String = "") As Long
        Dim i As Integer
        Dim NonEditF As String

        NonEditF = UCase(";" & NonEditFields & ";")

        ' Errors from any field read or assignment are suppressed, so a field that rejects a value
        ' keeps its old value and the loop goes on.
        On Error Resume Next

        With rs
            For i = 0 To .Fields.Count - 1
                With .Fields(i)
                    ' Only fields with the ADO adFldUpdatable (4) or adFldUnknownUpdatable (8)
                    ' attribute bit set are touched.
                    If ((.Attributes \ 4) Mod 2) = 1 Or ((.Attributes \ 8) Mod 2) = 1 Then
                        ' Select Case
                        Dim Field_Parameters As Field = rs.Fields(i)

                        Select Case Field_Parameters.Type
                            Case ADODB.DataTypeEnum.adNumeric, ADODB.DataTypeEnum.adVarNumeric, ADODB.DataTypeEnum.adBigInt, ADODB.DataTypeEnum.adCurrency, ADODB.DataTypeEnum.adDecimal, ADODB.DataTypeEnum.adDouble, ADODB.DataTypeEnum.adInteger, ADODB.DataTypeEnum.adSingle, ADODB.DataTypeEnum.adSmallInt, ADODB.DataTypeEnum.adTinyInt
                                ' Numeric fields that are empty or evaluate to zero through Val
                                ' are set to 0.
                                If String.IsNullOrEmpty(Field_Parameters.Value) Then
                                    Field_Parameters.Value = 0
                                ElseIf Val(Field_Parameters.Value) = 0 Then
                                    Field_Parameters.Value = 0
                                End If
                            Case ADODB.DataTypeEnum.adBSTR, ADODB.DataTypeEnum.adChar, ADODB.DataTypeEnum.adWChar, ADODB.DataTypeEnum.adVarChar, ADODB.DataTypeEnum.adLongVarChar, ADODB.DataTypeEnum.adVarWChar, ADODB.DataTypeEnum.adLongVarWChar
                                ' Text fields that are empty are set to "".
                                If String.IsNullOrEmpty(Field_Parameters.Value) Then
                                    Field_Parameters.Value = ""
                                End If
                            Case ADODB.DataTypeEnum.adDate, ADODB.DataTypeEnum.adFileTime, ADODB.DataTypeEnum.adDBDate, ADODB.DataTypeEnum.adDBTime, ADODB.DataTypeEnum.adDBTimeStamp
                                ' Date and time fields that hold only "00:00:00" or nothing are
                                ' set to DBNull.
                                If Field_Parameters.Value = "00:00:00" Or String.IsNullOrEmpty(Field_Parameters.Value) Then
                                    Field_Parameters.Value = DBNull.Value
                                End If
                        End Select
                    End If

                End With
            Next

        End With

        On Error GoTo 0

    End Function

    ''' <summary>
    ''' Returns zrNzIfNull for Nothing, DBNull or an empty string, and otherwise the value's
    ''' ToString, so numbers come back as text (0 gives "0").
    ''' </summary>
    Function zrNz(ByVal zrNzExpr As Object, Optional ByVal zrNzIfNull As String = "") As String

        ' There is an expression:

        If zrNzExpr Is Nothing Then  'must be first
            zrNz = zrNzIfNull
        ElseIf IsDBNull(zrNzExpr) Then
            zrNz = zrNzIfNull
        ElseIf String.IsNullOrEmpty(zrNzExpr) Then
            zrNz = zrNzIfNull
        Else
            zrNz = zrNzExpr.ToString
        End If

    End Function


    Public Function zrTrim(ByVal sourceStr As String, Optional ByVal trimStr As String = " ", Optional ByVal trimSeparator As String = ";", Optional ByVal bCaseSensitive As Boolean = False) As String

        ' trimStr is a list of tokens split on trimSeparator, and both ends lose any run of those
        ' tokens. Matching ignores case unless bCaseSensitive is set. Example: "xxabcyx" with
        ' "x;y" gives "abc".
        zrTrim = zrLTrim(zrRTrim(sourceStr, trimStr, trimSeparator, bCaseSensitive), trimStr, trimSeparator, bCaseSensitive)

    End Function
    Public Function zrRTrim(ByVal sourceStr As String, Optional ByVal trimStr As String = " ", Optional ByVal trimSeparator As String = ";", Optional ByVal bCaseSensitive As Boolean = False) As String
        Dim i As Integer, j As Integer, k As Integer
        Dim varTrimString() As String
        Dim strRet As String

        strRet = sourceStr

        If trimStr = "" Or sourceStr = "" Then
            zrRTrim = strRet
            Exit Function
        End If

        varTrimString = Split(trimStr, trimSeparator)
        k = 1

        ' The pass over all tokens repeats until a pass removes nothing, so tokens may be
        ' interleaved. With tokens "x;y", "abcyx" loses "x", then "y", and ends as "abc".
        Do While k = 1
            k = 0
            For i = 0 To UBound(varTrimString)
                ' Empty tokens, such as those from doubled separators, have length 0 and are
                ' skipped by the j > 0 test.
                j = Len(varTrimString(i))
                If bCaseSensitive Then
                    Do While Right(strRet, j) = varTrimString(i) And j > 0
                        strRet = Left(strRet, Len(strRet) - j)
                        k = 1
                    Loop
                Else
                    Do While UCase(Right(strRet, j)) = UCase(varTrimString(i)) And j > 0
                        strRet = Left(strRet, Len(strRet) - j)
                        k = 1
                    Loop
                End If
            Next
        Loop

        zrRTrim = strRet
    End Function
    Public Function zrLTrim(ByVal sourceStr As String, Optional ByVal trimStr As String = " ", Optional ByVal trimSeparator As String = ";", Optional ByVal bCaseSensitive As Boolean = False) As String
        Dim i As Integer, j As Integer, k As Integer
        Dim varTrimString() As String
        Dim strRet As String

        strRet = sourceStr

        If trimStr = "" Or sourceStr = "" Then
            zrLTrim = strRet
            Exit Function
        End If

        varTrimString = Split(trimStr, trimSeparator)
        k = 1
        ' This is the same repeat-until-unchanged loop as zrRTrim, but it cuts tokens from the
        ' start with Mid.
        Do While k = 1
            k = 0
            For i = 0 To UBound(varTrimString)
                j = Len(varTrimString(i))
                If bCaseSensitive Then
                    Do While Left(strRet, j) = varTrimString(i) And j > 0
                        strRet = Mid(strRet, j + 1)
                        k = 1
                    Loop
                Else
                    Do While UCase(Left(strRet, j)) = UCase(varTrimString(i)) And j > 0
                        strRet = Mid(strRet, j + 1)
                        k = 1
                    Loop
                End If
            Next
        Loop


        zrLTrim = strRet

    End Function
    ' Function checks luhn formula for kartica ukucanost
    Public Function jLuhnTest(ByVal sText As String) As Boolean
        Dim i, j As Long
        Dim T, R As Long
        Dim iL As Integer
        Dim S As Long
        Dim sDigit As String

        R = 0 ' suma
        S = 0 ' parna ili neparna
        ' Blank or whitespace-only input fails here. Spaces mixed with digits pass this test but
        ' fail the digit check in the loop.
        If Trim(sText) = "" Then
            jLuhnTest = False
            Exit Function
        End If

        ' Walks from the last character, with S as the 1-based position from the right. Every
        ' character must be an ASCII digit.
        For i = Len(sText) To 1 Step -1 'idemo od kraja 
            S = S + 1
            sDigit = Mid(sText, CInt(i), 1)
            'provjeri je ln broj
            If Not ((Asc(sDigit) > 47) And (Asc(sDigit) < 58)) Then
                jLuhnTest = False
                Exit Function
            End If

            ' Every second digit from the right is doubled, and a two-digit product is replaced by
            ' the sum of its digits; for example, 8 gives 16 and then 7.
            If S Mod 2 = 0 Then 'm U neparnoj poziciji upisani broj se mnozi sa 2
                T = CLng(sDigit) * 2
                If T > 9 Then
                    j = 0
                    For iL = 1 To Len(CStr(T)) 'duzina broja dobijenog mnozenjem
                        j = j + CLng(Mid(T, iL, 1)) 'uzmi jednu cifru i saberi sa prethodnom cifrom (postojecom sumom)
                    Next
                    T = j
                End If
                R = R + T
            Else
                T = CLng(sDigit)
                R = R + T
            End If
        Next

        ' Example: "79927398713" sums to 70 and passes. Changing its last digit to 0 gives 67,
        ' which fails.
        If R Mod 10 = 0 Then
            jLuhnTest = True
        Else
            jLuhnTest = False
        End If

    End Function
    ''' <summary>
    ''' Writes only when g_bLog is set. It reads the whole file, joins the old content, a CrLf and
    ''' the new text, and rewrites the file, so a new file begins with a line break.
    ''' </summary>
    Public Sub WF(ByVal sFilePath As String, ByVal sText As String)
        If g_bLog Then
            On Error Resume Next

            Dim objStream As System.IO.StreamWriter
            Dim objStreamGetText As System.IO.StreamReader
            Dim strText As String

            If System.IO.File.Exists(sFilePath) Then
                objStreamGetText = New System.IO.StreamReader(sFilePath)
                strText = objStreamGetText.ReadToEnd
                ' If reading fails, the reader is closed and nothing is written, so the existing
                ' content stays. Other errors are ignored under Resume Next.
                If Err.Number <> 0 Then
                    objStreamGetText.Close()
                    Exit Sub
                End If
                objStreamGetText.Close()
                objStreamGetText = Nothing
            Else
                strText = ""
            End If

            sText = strText & vbCrLf & sText

            ' The StreamWriter opens without append and replaces the file with the combined text,
            ' so each call costs time and memory in proportion to the file's size.
            objStream = New System.IO.StreamWriter(sFilePath)
            objStream.Write(sText)
            objStream.Close()
            objStream = Nothing
            On Error GoTo 0
        End If

    End Sub
    Function GetSysTime() As String
        Dim dNow As Date = DateTime.Now
        ' Produces yyyyMMddHHmmss followed by the milliseconds without padding, so 7 ms adds "7"
        ' and 123 ms adds "123". The result is 15 to 17 characters long.
        GetSysTime = Replace(Replace(Replace(Replace(Format$(dNow, "yyyy-MM-dd HH:mm:ss") + "." + CStr(dNow.Millisecond), "-", ""), ":", ""), ".", ""), " ", "")
    End Function


End Module
