Imports System.IO

Partial Module modMedicRez


    ' Functions are put into module to be accessible from any context.
    Public Function CheckMod11JMBG(ByVal strBroj As String) As Boolean
        ' *****************************************************************************
        ' Function: CheckMod11JMBG
        ' Description: Ispitivanje ispravnosti JMBG
        ' Created: 05.04.2005.
        ' Parameters: strBroj - JMBG
        ' Returns: True/False
        ' *****************************************************************************
        Dim iCheck As Integer
        Dim iMod As Integer
        Dim n As Integer
        Dim bRez As Boolean

        bRez = False

        ' Proveri da li je JMBG dobre dužine i da li su svi karakteri cifre
        If Len(strBroj) = 13 And IsNumeric(strBroj) And InStr(1, strBroj, ".") = 0 And strBroj Like "#############" Then

            ' When digits 8 and 9 are "66", the number is accepted without the checksum.
            If Mid(strBroj, 8, 2) = "66" Then
                bRez = True

            Else

                iCheck = 0
                ' Po modulusu 11 (kontrolni broj)
                For n = 1 To 12
                    ' Digits 1-6 get weights 7 down to 2, and digits 7-12 again get weights 7 down
                    ' to 2.
                    If n < 7 Then
                        iCheck = iCheck + CInt(CDbl(Mid(strBroj, n, 1)) * (8 - n))
                    Else
                        iCheck = iCheck + CInt(CDbl(Mid(strBroj, n, 1)) * (14 - n))
                    End If
                Next

                ' Mod binds tighter than subtraction, so iMod is 11 minus the remainder and lies
                ' between 1 and 11. For example, a weighted sum of 124 leaves 124 Mod 11 = 3, so
                ' the check digit must be 8.
                iMod = 11 - iCheck Mod 11
                ' A remainder of 0 gives 11, and that case is matched by a check digit of 0.
                If iMod = 11 Then
                    If CInt(Mid(strBroj, 13, 1)) = 0 Then
                        bRez = True
                    Else
                        bRez = False
                    End If
                Else : If iMod <> CInt(Mid(strBroj, 13, 1)) Or iMod = 10 Then
                        bRez = False
                    Else
                        bRez = True
                    End If
                End If
            End If
        Else
            bRez = False
        End If

        CheckMod11JMBG = bRez

    End Function

    Public Function JMBG2Pol(ByVal JMBG As String, Optional ByVal sMZ As String = "MŽ") As String
        ' *****************************************************************************
        ' Function: JMBG2Pol
        ' Description: Pretvaranje JMBG-a u pol
        ' Created: 05.04.2005.
        ' Parameters: JMBG - jedinstveni matični broj građana, sMZ - default "MŽ"
        ' Returns: Pol (M ili Ž), prazan string je pogrešan JMBG
        ' *****************************************************************************
        Dim sPolJMBG As String
        JMBG2Pol = ""
        If Len(JMBG) = 13 And IsNumeric(JMBG) And InStr(1, JMBG, ".") = 0 Then
            ' sMZ must have exactly two characters; otherwise the default is used.
            If Len(sMZ) <> 2 Then sMZ = "MŽ"
            sPolJMBG = Mid(JMBG, 10, 3)
            If IsNumeric(sPolJMBG) Then
                ' Digits 10-12 below 500 give the first character of sMZ, and 500 and above give
                ' the second. The checksum is not verified here.
                If CInt(sPolJMBG) < 500 Then
                    JMBG2Pol = Left(sMZ, 1)
                Else
                    JMBG2Pol = Right(sMZ, 1)
                End If

            End If
        End If
    End Function

    Public Function JMBG2Date(ByVal JMBG As String, Optional ByVal iSQLServer As Integer = 0) As String
        ' *****************************************************************************
        ' Function: JMBG2Date
        ' Description: Dobijanje datuma rodjenja
        ' Created: 05.04.2005.
        ' Parameters: JMBG - jedinstveni matični broj građana
        ' Returns: Datum rođenja (dd.mm.yyyy), prazan string je pogrešan JMBG
        ' Revision History:
        ' 09.10.2008. 
        '   Proširen datum do 2079 godine (prelaz na 2000+ kada je peta cifra 0)
        '   Za SQL server od 1900 do 2079
        ' *****************************************************************************
        Dim sDatumJMBG As String
        JMBG2Date = ""
        ' A bare 7-digit date prefix is accepted as well as a full 13-digit number.
        If (Len(JMBG) = 13 Or Len(JMBG) = 7) And IsNumeric(JMBG) And InStr(1, JMBG, ".") = 0 Then
            sDatumJMBG = Mid(JMBG, 5, 1)
            ' A fifth digit of 0 puts "2" before the three year digits, anything else puts "1".
            ' For example, "012" gives 2012 and "985" gives 1985.
            If sDatumJMBG = "0" Then
                sDatumJMBG = "2"
            Else
                sDatumJMBG = "1"
            End If
            ' For example, the prefix "0101985" gives "01.01.1985".
            sDatumJMBG = Left(JMBG, 2) & "." & Mid(JMBG, 3, 2) & "." & sDatumJMBG & Mid(JMBG, 5, 3)

            If IsDate(sDatumJMBG) Then
                ' Only 1 and -1 apply the range check. The bounds are inclusive, and a date
                ' outside them returns "".
                If Math.Abs(iSQLServer) = 1 Then
                    If CDate(sDatumJMBG) >= CDate("01.01.1900") And CDate(sDatumJMBG) <= CDate("06.06.2079") Then
                        JMBG2Date = sDatumJMBG
                    End If
                Else
                    JMBG2Date = sDatumJMBG
                End If
            End If

        End If

    End Function

    Public Function zrSqlDate(ByVal dDate As String, Optional ByVal bSqlServer As Integer = 0) As String
        ' *****************************************************************************
        '   Converts date format to general SQL form (#MM/DD/YYYY#) or SQLServer form ('YYYY-MM-DD').
        '   Time (HH:MM:SS) is appended when it is not 00:00:00.
        '   Parameters:
        '       0 - #MM/DD/YYYY#
        '       1 - 'YYYY-MM-DD'
        '       2 - 'YYYY-MM-DD'
        '       3 - 'MM/DD/YYYY'
        '      -1 - 'YYYY-MM-DD'
        '       4 - 'YYYY-MM-DD HH:MM:SS.000000'
        ' 05.12.2007.
        ' *****************************************************************************
        Dim strTime As String
        Dim strDate As String

        ' Empty, Nothing or the text "null" give the bare SQL keyword Null, unquoted, so it can be
        ' concatenated into a statement as is.
        If String.IsNullOrEmpty(dDate) Then
            zrSqlDate = "Null"
        ElseIf UCase(dDate) = "NULL" Or dDate = "" Then
            zrSqlDate = "Null"
        Else
            strTime = Right("00" & DatePart("h", dDate), 2) & ":" & Right("00" & DatePart("n", dDate), 2) & ":" & Right("00" & DatePart("s", dDate), 2)

            ' Right("00" & x, 2) pads each part to fixed width, so "5" becomes "05" and the later
            ' slicing positions stay fixed.
            strDate = Right("00" & zrWord(dDate, 2, ".", CompareMethod.Binary), 2) & "/" & _
                Right("00" & zrWord(dDate, 1, ".", CompareMethod.Binary), 2) & "/" & _
                Right("0000" & zrWord(zrWord(dDate, 3, ".", CompareMethod.Binary), 1, " ", CompareMethod.Binary), 4)
            ' strDate is MM/DD/YYYY at this point, so Right 4 is the year, Mid 1,2 the month and
            ' Mid 4,2 the day. For example, "12/05/2007" becomes "2007-12-05".
            If bSqlServer = 4 Or bSqlServer = 1 Or bSqlServer = -1 Or bSqlServer = 2 Then strDate = Right(strDate, 4) & "-" & Mid(strDate, 1, 2) & "-" & Mid(strDate, 4, 2)

            ' Midnight is left out except in mode 4, which always carries a time.
            If strTime <> "00:00:00" Or bSqlServer = 4 Then
                strDate = strDate & " " & strTime
            End If

            If bSqlServer = 1 Or bSqlServer = -1 Then
                zrSqlDate = "'" & strDate & "'"
            ElseIf bSqlServer = 4 Then
                zrSqlDate = "'" & strDate & ".000000'"
            ElseIf bSqlServer = 3 Then
                zrSqlDate = "'" & strDate & "'"
            ElseIf bSqlServer = 2 Then
                zrSqlDate = "'" & strDate & "'"
            Else
                ' Mode 0 and any value not listed above use # delimiters.
                zrSqlDate = "#" & strDate & "#"
            End If
        End If
    End Function

    Public Function zrSetDefaultValues(ByVal rs As ADODB.Recordset, Optional ByVal NonEditFields As String = "") As Long
        ' *****************************************************************************
        ' Function: zrSetDefaultValues
        ' Description: For updatable fields in recordset sets zero ("0") for empty numeric fields, 
        '       Null for empty or "00:00:00" date/time and empty string ("") for empty string type.
        ' Created: 05.02.2008.
        ' Parameters: rs - recordset
        '       NonEditFields string of fields separated with ";" (not to test)
        ' Returns: Error code: 0 - OK;
        ' Revision History: 01.10.2008.
        '   Validate Nullable fields.
        ' *****************************************************************************
        Dim i As Integer
        Dim lCntFlds As Integer
        Dim strNonEdit As String

        strNonEdit = UCase(";" & NonEditFields & ";")

        lCntFlds = rs.Fields.Count - 1
        ' A field that refuses the assignment is skipped silently, and the loop goes on with the
        ' next field.
        On Error Resume Next
        For i = 0 To lCntFlds

            With rs.Fields(i)

                ' \ binds tighter than Mod, so these test the 4 (adFldUpdatable) and 8
                ' (adFldUnknownUpdatable) attribute bits. Fields with neither bit are left
                ' untouched.
                If .Attributes \ 4 Mod 2 = 1 Or .Attributes \ 8 Mod 2 = 1 Then

                    Select Case .Type
                        Case ADODB.DataTypeEnum.adSmallInt, ADODB.DataTypeEnum.adInteger, _
                        ADODB.DataTypeEnum.adSingle, ADODB.DataTypeEnum.adDouble, _
                        ADODB.DataTypeEnum.adCurrency, ADODB.DataTypeEnum.adDecimal, _
                        ADODB.DataTypeEnum.adTinyInt, ADODB.DataTypeEnum.adBigInt, _
                        ADODB.DataTypeEnum.adNumeric, ADODB.DataTypeEnum.adVarNumeric


                            If String.IsNullOrEmpty(.Value) Then
                                .Value = 0

                            ElseIf Val(.Value) = 0 Then
                                .Value = 0

                            End If

                        Case ADODB.DataTypeEnum.adDate, ADODB.DataTypeEnum.adFileTime, _
                            ADODB.DataTypeEnum.adDBDate, ADODB.DataTypeEnum.adDBTime, _
                            ADODB.DataTypeEnum.adDBTimeStamp
                            ' A zero time value is stored as Null rather than kept as midnight.
                            If .Value = "00:00:00" Or String.IsNullOrEmpty(.Value) Then
                                .Value = DBNull.Value
                            End If

                        Case ADODB.DataTypeEnum.adBSTR, ADODB.DataTypeEnum.adChar, _
                            ADODB.DataTypeEnum.adWChar, ADODB.DataTypeEnum.adVarChar, _
                            ADODB.DataTypeEnum.adLongVarChar, ADODB.DataTypeEnum.adVarWChar, _
                            ADODB.DataTypeEnum.adLongVarWChar


                            If String.IsNullOrEmpty(.Value) Then
                                .Value = ""
                            End If

                    End Select

                End If
            End With
        Next
        On Error GoTo 0

    End Function

    Public Function zrNz(ByVal zrNzExpr As Object, Optional ByVal zrNzIfNull As String = "") As String
        ' *****************************************************************************
        ' Function: zrNz
        ' Description: Null to something
        ' Created: 10.05.2008.
        ' Parameters: zrNzExpr - expression, 
        ' *****************************************************************************

        If zrNzExpr Is Nothing Then
            zrNz = zrNzIfNull
        ElseIf IsDBNull(zrNzExpr) Then
            zrNz = zrNzIfNull
        ElseIf String.IsNullOrEmpty(zrNzExpr) Then
            zrNz = zrNzIfNull
        Else
            zrNz = zrNzExpr.ToString
        End If
    End Function

    ''' <summary>
    ''' Removes the listed substrings from both ends, right end first. The list is trimStr split by
    ''' trimSeparator.
    ''' </summary>
    Public Function zrTrim(ByVal sourceStr As String, _
                            Optional ByVal trimStr As String = " ", _
                            Optional ByVal trimSeparator As String = ";", _
                            Optional ByVal bCaseSensitive As Boolean = False) As String
        ' *****************************************************************************
        ' Function: zrTrim
        ' Description: Trim and Ltrim Rtrim function from String
        ' Created: 06.05.2006.
        ' Parameters: sourceStr - string,
        '             trimStr - string with substrings seperated with ";"
        ' Revision History: 
        ' 06.09.2007. - Switch strings to Case Sensitive compare
        ' 23.10.2007.
        '   bCaseSensitive: Set if you need to force case sensitive function
        ' *****************************************************************************
        zrTrim = zrLTrim(zrRTrim(sourceStr, trimStr, trimSeparator, bCaseSensitive), _
                           trimStr, trimSeparator, bCaseSensitive)

    End Function

    Public Function zrRTrim(ByVal sourceStr As String, _
                          Optional ByVal trimStr As String = " ", _
                          Optional ByVal trimSeparator As String = ";", _
                            Optional ByVal bCaseSensitive As Boolean = False) As String
        ' *****************************************************************************
        ' Function: zrRTrim
        ' Description: RTrim function from String
        ' Created: 06.05.2006.
        ' Parameters: sourceStr - string,
        '             trimStr - string with substrings seperated with ";"
        ' Revision History: 
        ' 06.09.2007. - Switch strings to Case Sensitive compare
        ' 23.10.2007.
        '   bCaseSensitive: Set if you need to force case sensitive function
        ' *****************************************************************************
        Dim i As Integer
        Dim lLen As Integer
        Dim sTrimStrs() As String
        Dim bContinue As Integer
        Dim strRez As String

        strRez = sourceStr

        ' An empty trimStr or source returns the source unchanged.
        If trimStr = "" Or sourceStr = "" Then
            zrRTrim = strRez
            Exit Function
        End If

        sTrimStrs = Split(trimStr, trimSeparator)
        ' Posto funkcija zrRTrim moze vracati vrednost koja ima neki od podstring-ova
        ' trimStr-a na svom kraju, onda je potrebno ispitati da li je on u medjuvremenu
        ' postao jedan od podstringova i izvrsiti zrRTrim ponovo.

        bContinue = 1
        ' Passes repeat until one removes nothing, because removing one entry can expose another
        ' entry listed earlier. For example, trimming "xabc" by "a;bc" removes "bc" first, then
        ' "a" on the next pass, giving "x".
        Do While bContinue = 1
            bContinue = 0
            For i = 0 To UBound(sTrimStrs)
                lLen = Len(sTrimStrs(i))
                If bCaseSensitive Then
NextSeparation:
                    ' The lLen > 0 test skips empty entries, such as those produced by a trailing
                    ' separator. Without it, an empty entry would match forever.
                    If Right(strRez, lLen) = sTrimStrs(i) And lLen > 0 Then
                        strRez = Left(strRez, Len(strRez) - lLen)
                        bContinue = 1
                        GoTo NextSeparation
                    End If
                Else
                    Do While UCase(Right(strRez, lLen)) = UCase(sTrimStrs(i)) And lLen > 0
                        strRez = Left(strRez, Len(strRez) - lLen)
                        bContinue = 1
                    Loop
                End If
            Next
        Loop

        zrRTrim = strRez

    End Function

    Public Function zrLTrim(ByVal sourceStr As String, _
                          Optional ByVal trimStr As String = " ", _
                          Optional ByVal trimSeparator As String = ";", _
                            Optional ByVal bCaseSensitive As Boolean = False) As String
        ' *****************************************************************************
        ' Function: zrLTrim
        ' Description: LTrim function from String
        ' Created: 06.05.2006.
        ' Parameters: sourceStr - string,
        '             trimStr - string with substrings seperated with ";"
        ' Revision History: 
        ' 06.09.2007. - Switch strings to Case Sensitive compare
        ' 23.10.2007.
        '   bCaseSensitive: Set if you need to force case sensitive function
        ' *****************************************************************************
        Dim i As Integer
        Dim lLen As Integer
        Dim sTrimStrs() As String
        Dim bContinue As Integer
        Dim strRez As String

        strRez = sourceStr

        If trimStr = "" Or sourceStr = "" Then
            zrLTrim = strRez
            Exit Function
        End If

        sTrimStrs = Split(trimStr, trimSeparator)
        ' Posto funkcija zrLTrim moze vracati vrednost koja ima neki od podstring-ova
        ' trimStr-a na svom pocetku, onda je potrebno ispitati da li je on u medjuvremenu
        ' postao jedan od podstringova i izvrsiti zrLTrim ponovo.

        bContinue = 1
        ' As in zrRTrim, passes repeat until one removes nothing, because a removal can expose an
        ' entry listed earlier.
        Do While bContinue = 1
            bContinue = 0
            For i = 0 To UBound(sTrimStrs)
                lLen = Len(sTrimStrs(i))
                If bCaseSensitive Then
NextSeparation:
                    If Left(strRez, lLen) = sTrimStrs(i) And lLen > 0 Then
                        strRez = Mid(strRez, lLen + 1)
                        bContinue = 1
                        GoTo NextSeparation
                    End If
                Else
                    Do While UCase(Left(strRez, lLen)) = UCase(sTrimStrs(i)) And lLen > 0
                        strRez = Mid(strRez, lLen + 1)
                        bContinue = 1
                    Loop
                End If
            Next
        Loop

        zrLTrim = strRez

    End Function

    Public Function jLuhnTest(ByVal sText As String) As Boolean
        ' *****************************************************************************
        ' Function: jLuhnTest
        ' Description: Proverava da li je String odgovara mod 10 (Luhn algoritmu) 
        '       Koristi se za proveru brojeva kreditnih kartica i sl.
        ' Created: 07.07.2006.
        ' Parameters: sText - string koji se ispituje da li je validan (samo cifre)
        ' Returns: True/False
        ' *****************************************************************************
        Dim lSum As Long, lPos As Long
        Dim lIdx As Long, lDigit As Long, lDigitSum As Long
        Dim i As Integer, lLen As Long, sTmp As String

        lSum = 0

        If Trim(sText) = "" Then
            jLuhnTest = False
            Exit Function
        End If

        lLen = Len(sText)
        lPos = 0

        ' Digits are counted from the right, so every second digit from the end is doubled.
        For lIdx = lLen To 1 Step -1
            lPos = lPos + 1
            sTmp = Mid(sText, lIdx, 1)
            ' Any character outside ASCII 48-57, including inner spaces, fails the test at once.
            If Not (Asc(sTmp) > 47 And Asc(sTmp) < 58) Then
                jLuhnTest = False
                Exit Function
            End If
            If lPos Mod 2 = 0 Then
                lDigit = CLng(sTmp) * 2
                ' Ako je >9 sabrati cifre
                If lDigit > 9 Then
                    lDigitSum = 0
                    For i = 1 To Len(CStr(lDigit))
                        lDigitSum = lDigitSum + CLng(Mid(CStr(lDigit), i, 1))
                    Next
                    lDigit = lDigitSum
                End If

                lSum = lSum + lDigit
            Else
                lDigit = CLng(sTmp)
                lSum = lSum + lDigit
            End If
        Next

        ' For example, "79927398713" sums to 70 and passes.
        If lSum Mod 10 = 0 Then
            jLuhnTest = True
        Else
            jLuhnTest = False
        End If

    End Function

    ''' <summary>
    ''' Does nothing unless g_bLog is True.
    ''' </summary>
    Public Sub WF(ByVal sFilePath As String, ByVal sText As String)

        If g_bLog = True Then
            Dim objSrWrt As StreamWriter
            Dim objSrRd As StreamReader
            Dim sTextFile As String

            If System.IO.File.Exists(sFilePath) Then
                ' Ako fajl postoji, procitaj ga i dodaj mu red
                objSrRd = New StreamReader(sFilePath)

                On Error Resume Next
                sTextFile = objSrRd.ReadToEnd()
                If Err.Number <> 0 Then
                    objSrRd.Close()
                    Exit Sub
                End If
                On Error GoTo 0

                objSrRd.Close()
                objSrRd = Nothing
            Else
                ' Ako fajl ne postoji, samo dodaj ovaj red.
                sTextFile = ""
            End If

            ' The whole file is read and rewritten with the new line appended after a CRLF. As a
            ' result, a new file starts with an empty line, and each call costs the full file
            ' size.
            sText = sTextFile + vbCrLf + sText

            On Error Resume Next
            ' A StreamWriter opened with only a path overwrites the file, which is why the old
            ' content is included in sText.
            objSrWrt = New StreamWriter(sFilePath)
            objSrWrt.Write(sText)
            On Error GoTo 0

            If objSrWrt IsNot Nothing Then objSrWrt.Close()
            objSrWrt = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Returns yyyyMMddHHmmss followed by the milliseconds without padding, so the result is 15 to
    ''' 17 digits long.
    ''' </summary>
    Public Function GetSysTime() As String
        ' *****************************************************************************
        ' Function: GetSysTime
        ' Created: 13.10.2008.
        ' *****************************************************************************

        Dim dNow As Date = Date.Now
        GetSysTime = Replace(Replace(Replace(Replace(Format(dNow, "yyyy-MM-dd HH:mm:ss") & "." & dNow.Millisecond, "-", ""), ":", ""), ".", ""), " ", "")

    End Function

End Module
