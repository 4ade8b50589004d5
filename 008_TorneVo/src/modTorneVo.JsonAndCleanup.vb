' Provides three groups of helpers that share this module: a cleanup of old files under a folder,
' JSON text helpers, and repair routines for visit, referral and analysis tables. GetJSONStr
' escapes through ReplaceJSONSpecialChars and builds one "name":value pair. GetJSONVal pulls a
' single value out of raw JSON text by string searching rather than parsing, and
' ReturnJSONSpecialChars maps escapes back. The three Sredi routines run SQL through the module's
' conn connection and fix rows in place: duplicate measurements, surplus referrals and missing
' EksTag values.
Option Strict Off
Option Explicit On

Imports System.IO
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports ADODB
Imports System.ServiceProcess
Imports TorneVo.clsCrypt
Imports System.Text.RegularExpressions

Partial Module modTorneVo

    ''' <summary>
    ''' Deletes files in sFolder and its direct subfolders whose last write time is before
    ''' sOdDatuma, and removes subfolders that already hold no files.
    ''' </summary>
    Public Sub ObrisiBajateFajlove(ByVal sFolder As String, ByVal sOdDatuma As String)

        ' Every failing call is skipped and the loop goes on, so the sub never reports what it
        ' could not delete. Examples are a locked file or a subfolder that still holds its own
        ' subfolders.
        On Error Resume Next

        Dim sFiles() As String
        ' Only one level of subfolders is visited, and files deeper down are never checked.
        Dim sSubFolders() As String = IO.Directory.GetDirectories(sFolder)
        For i As Long = LBound(sSubFolders) To UBound(sSubFolders)
            sFiles = IO.Directory.GetFiles(sSubFolders(i))
            ' Emptiness is tested before any file in the subfolder is deleted, so a subfolder
            ' emptied during this pass is removed only on a later call.
            If UBound(sFiles) = -1 Then
                'Brisi go ako nema fajlovi
                IO.Directory.Delete(sSubFolders(i))
            Else
                For j As Long = LBound(sFiles) To UBound(sFiles)
                    ' Under Option Strict Off, sOdDatuma is converted implicitly to a Date. A file
                    ' written exactly at the cutoff is kept, because only strictly older times
                    ' pass the test.
                    If IO.Directory.GetLastWriteTime(sFiles(j)) < sOdDatuma Then
                        IO.File.Delete(sFiles(j))
                        IO.File.Delete(sFolder & "\" & sFiles(j))
                    End If
                Next
            End If
        Next

        ' The same age test is repeated for the files that sit directly in sFolder.
        sFiles = IO.Directory.GetFiles(sFolder)

        For i As Long = LBound(sFiles) To UBound(sFiles)
            If IO.Directory.GetLastWriteTime(sFiles(i)) < sOdDatuma Then
                IO.File.Delete(sFiles(i))
                IO.File.Delete(sFolder & "\" & sFiles(i))
            End If
        Next


        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Builds one JSON member as "tag":value and wraps the value in quotes only when
    ''' bDodajZnakeNavodaNaVrednost is True, so numbers and booleans can be passed unquoted.
    ''' </summary>
    Public Function GetJSONStr(ByVal sTag As String, ByVal sVrednost As String, ByVal bDodajZnakeNavodaNaVrednost As Boolean, Optional ConvertTextTo As TextType = TextType.AMERICKI) As String
        Dim vrednost As String

        ' The value is treated as LAT1250 text, so no conversion is needed when that is also the
        ' target.
        If ConvertTextTo <> TextType.LAT1250 Then sVrednost = ConvertString(sVrednost, TextType.LAT1250, ConvertTextTo, False)
        ' Escaping runs after conversion so it sees the final characters. The tag is inserted as
        ' given and is not escaped.
        sVrednost = ReplaceJSONSpecialChars(sVrednost)

        ' For example, tag Ime, value A"B and quoting on give "Ime":"A\"B".
        vrednost = """" & sTag & """:" & IIf(bDodajZnakeNavodaNaVrednost, Chr(34), "") & sVrednost & IIf(bDodajZnakeNavodaNaVrednost, Chr(34), "")

        Return vrednost

    End Function

    ''' <summary>
    ''' Escapes the backslash, line feed, carriage return, tab and double quote for use inside a
    ''' JSON string.
    ''' </summary>
    Public Function ReplaceJSONSpecialChars(ByVal sText As Object) As String

        ' The backslash must be doubled first. Otherwise the backslashes added by the later
        ' replacements would be doubled again, turning a tab into \\t.
        sText = Replace(sText, "\", "\\")
        sText = Replace(sText, vbLf, "\n")
        sText = Replace(sText, vbCr, "\r")
        sText = Replace(sText, vbTab, "\t")
        sText = Replace(sText, """", "\""")

        ReplaceJSONSpecialChars = sText

    End Function

    Public Function ReturnJSONSpecialChars(ByVal sText As Object) As String

        sText = Replace(sText, "\\", "\")
        sText = Replace(sText, "\n", vbLf)
        sText = Replace(sText, "\r", vbCr)
        sText = Replace(sText, "\t", vbTab)
        sText = Replace(sText, "\""", """")

        ReturnJSONSpecialChars = sText

    End Function

    Public Function GetJSONVal(ByVal sJSON As String, ByVal sName As String, Optional ByVal bReplaceNullToEmptyString As Boolean = False) As String

        Dim sBodyTemp As String
        Dim lChar As Long
        Dim bEndAdaptedWith As Boolean

        ' The two msSegment calls narrow sJSON to the text after the quoted name and the colon
        ' that follows it. Only the first occurrence of the name is used, wherever it is nested.
        sBodyTemp = msSegment(sJSON, """" & sName & """", "", True, 0)
        sBodyTemp = msSegment(sBodyTemp, ":", "", False, 0)

        'Ako ima zapirka prvo pojavena podocna, odnosno ne pocnuva so string vo navodnici, a imeto na tagot ne sodrzi zapirka, zema cela vrednost do pojava na zapirka, bez obzir na navodnici vo vistinski tekst
        If InStr(1, sBodyTemp, ",") Then
            ' The text up to the first comma is trimmed of CR and LF characters. If it is then
            ' enclosed in quotes, it is taken as the whole value and the search below is skipped.
            Dim sBodyDoZapirka As String = zrTrim(msSegment(sBodyTemp, "", ",", False, 0), vbCr & ";" & vbLf & ";" & vbCr & ";" & vbLf, ";", False)
            If Left(sBodyDoZapirka, 1) = """" And Right(sBodyDoZapirka, 1) = """" Then
                bEndAdaptedWith = True
                sBodyTemp = Mid(sBodyDoZapirka, 2)
                ' If the piece is a lone quote, both end tests pass, Mid leaves an empty string
                ' and the Len check stops Left from getting a negative length.
                If Len(sBodyTemp) Then sBodyTemp = Left(sBodyTemp, Len(sBodyTemp) - 1)
            End If
        End If

        ' The branches are tried in order: an unquoted value ending at a comma, then a quoted
        ' value followed by ",", "]" or "}", then an unquoted value ending at "]" or "}", and
        ' finally a value that is quoted from end to end.
        If Not bEndAdaptedWith Then
            'Ako vrednosta ne e vo nvodnici ili ne pocnuva so navodnici
            If InStr(1, sBodyTemp, ",") > 0 And (InStr(1, sBodyTemp, """") = 0 Or InStr(1, sBodyTemp, """") > InStr(1, sBodyTemp, ",")) Then
                'Oddeli do zapirka
                sBodyTemp = zrTrim(msSegment(sBodyTemp, "", ",", False, 0), vbCr & ";" & vbLf & ";" & vbCr & ";" & vbLf, ";", False)
                If Left(sBodyTemp, 1) = """" And Right(sBodyTemp, 1) = """" Then
                    sBodyTemp = Left(sBodyTemp, Len(sBodyTemp) - 1)
                    sBodyTemp = Mid(sBodyTemp, 2)
                End If
                'Ako pocnuva vo nvodnici ima zapirka vo nvodnici
            ElseIf InStr(InStr(1, sBodyTemp, """") + 1, sBodyTemp, """,") > 0 Then
                'Oddeli do nvodnici zapirka
                sBodyTemp = zrTrim(msSegment(sBodyTemp, """", """", False, 0), vbCr & ";" & vbLf & ";" & vbCr & ";" & vbLf, ";", False)
                If Left(sBodyTemp, 1) = """" And Right(sBodyTemp, 1) = """" Then
                    sBodyTemp = Left(sBodyTemp, Len(sBodyTemp) - 1)
                    sBodyTemp = Mid(sBodyTemp, 2)
                End If
            ElseIf InStr(InStr(1, sBodyTemp, """") + 1, sBodyTemp, """]") > 0 Then
                sBodyTemp = zrTrim(msSegment(sBodyTemp, """", """", False, 0), vbCr & ";" & vbLf & ";" & vbCr & ";" & vbLf, ";", False)
                If Left(sBodyTemp, 1) = """" And Right(sBodyTemp, 1) = """" Then
                    sBodyTemp = Left(sBodyTemp, Len(sBodyTemp) - 1)
                    sBodyTemp = Mid(sBodyTemp, 2)
                End If
            ElseIf InStr(InStr(1, sBodyTemp, """") + 1, sBodyTemp, """}") > 0 Then
                sBodyTemp = zrTrim(msSegment(sBodyTemp, """", """", False, 0), vbCr & ";" & vbLf & ";" & vbCr & ";" & vbLf, ";", False)
                If Left(sBodyTemp, 1) = """" And Right(sBodyTemp, 1) = """" Then
                    sBodyTemp = Left(sBodyTemp, Len(sBodyTemp) - 1)
                    sBodyTemp = Mid(sBodyTemp, 2)
                End If
            ElseIf InStr(1, sBodyTemp, "]") > 0 And (InStr(1, sBodyTemp, """") = 0 Or InStr(1, sBodyTemp, """") > InStr(1, sBodyTemp, "]")) Then
                'Oddeli do zatvorena zagradi
                sBodyTemp = zrTrim(msSegment(sBodyTemp, "", "]", False, 0), vbCr & ";" & vbLf & ";" & vbCr & ";" & vbLf, ";", False)
                If Left(sBodyTemp, 1) = """" And Right(sBodyTemp, 1) = """" Then
                    sBodyTemp = Left(sBodyTemp, Len(sBodyTemp) - 1)
                    sBodyTemp = Mid(sBodyTemp, 2)
                End If
            ElseIf InStr(1, sBodyTemp, "}") > 0 And (InStr(1, sBodyTemp, """") = 0 Or InStr(1, sBodyTemp, """") > InStr(1, sBodyTemp, "}")) Then
                'Oddeli do zatvorena zagradi
                sBodyTemp = zrTrim(msSegment(sBodyTemp, "", "}", False, 0), vbCr & ";" & vbLf & ";" & vbCr & ";" & vbLf, ";", False)
                If Left(sBodyTemp, 1) = """" And Right(sBodyTemp, 1) = """" Then
                    sBodyTemp = Left(sBodyTemp, Len(sBodyTemp) - 1)
                    sBodyTemp = Mid(sBodyTemp, 2)
                End If
            ElseIf Left(sBodyTemp, 1) = """" And Right(sBodyTemp, 1) = """" Then
                sBodyTemp = Left(sBodyTemp, Len(sBodyTemp) - 1)
                sBodyTemp = Mid(sBodyTemp, 2)
            End If
        End If


        ' The match is case-insensitive, so Null and NULL also become empty. Without the flag, the
        ' word null is returned as text.
        If bReplaceNullToEmptyString And LCase(sBodyTemp) = "null" Then sBodyTemp = ""

        ' The replacement loops run only when an escape is present, because they call Replace tens
        ' of thousands of times.
        If InStr(1, sBodyTemp, "\u") > 0 Then
            For lChar = 0 To 31
                sBodyTemp = Replace(sBodyTemp, "\u" & Right("0000" & Hex(lChar), 4), CStr(Chr(lChar)))
            Next
            For lChar = 127 To 255
                sBodyTemp = Replace(sBodyTemp, "\u" & Right("0000" & Hex(lChar), 4), CStr(Chr(lChar)))
            Next
            For lChar = 256 To 2709
                sBodyTemp = Replace(sBodyTemp, "\u" & Right("0000" & Hex(lChar), 4), CStr(ChrW(lChar)))
            Next
            For lChar = 2710 To 65535
                sBodyTemp = Replace(sBodyTemp, "\u" & Hex(lChar), CStr(ChrW(lChar)))
            Next
        End If

        GetJSONVal = sBodyTemp

    End Function


    ''' <summary>
    ''' Marks repeated measured parameter rows with Tag 'E' and keeps the earliest one for each
    ''' visit and HemPar.
    ''' </summary>
    Public Sub SrediDupleHemPar()

        Dim rsTemp, rsTemp2 As ADODB.Recordset
        Dim sSQL As String

        ' Finds each visit and HemPar pair with more than one live, measured, checked row not yet
        ' tagged 'E'. Because of that tag filter, already marked rows are not counted on a second
        ' run.
        sSQL = "SELECT PosetaAnaliza.IIDPosete, PosetaAnalizaHemPar.HemPar " & _
            "FROM PosetaAnaliza INNER JOIN PosetaAnalizaHemPar ON PosetaAnaliza.IID = PosetaAnalizaHemPar.IIDPoseteAnalize " & _
            "WHERE PosetaAnaliza.Brisan<>'D' AND PosetaAnalizaHemPar.Brisan<>'D' AND PosetaAnaliza.IID<>0 AND PosetaAnalizaHemPar.IID<>0 AND PosetaAnalizaHemPar.HemPar<>'' AND PosetaAnalizaHemPar.Tag<>'E' AND PosetaAnalizaHemPar.Izmeren = '4' AND PosetaAnalizaHemPar.Kontrolisan IN ('2','4') " & _
            "GROUP BY PosetaAnaliza.IIDPosete, PosetaAnalizaHemPar.HemPar " & _
            "HAVING COUNT(*) >1 " & _
            "ORDER BY IIDPosete, HemPar"

        rsTemp = zrGetRs(conn, sSQL, CursorLocationEnum.adUseClient, 10, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic, False)

        Dim lBrojac As Long

        While rsTemp.EOF = False

            sSQL = "SELECT PosetaAnalizaHemPar.IID " & _
            "FROM PosetaAnaliza INNER JOIN PosetaAnalizaHemPar ON PosetaAnaliza.IID = PosetaAnalizaHemPar.IIDPoseteAnalize " & _
            "WHERE PosetaAnaliza.Brisan<>'D' AND PosetaAnalizaHemPar.Brisan<>'D' AND PosetaAnaliza.IID<>0 AND PosetaAnalizaHemPar.IID<>0 AND PosetaAnalizaHemPar.HemPar<>'' AND PosetaAnalizaHemPar.Tag<>'E' AND PosetaAnalizaHemPar.Izmeren = '4' AND PosetaAnalizaHemPar.Kontrolisan IN ('2','4') AND PosetaAnaliza.IIDPosete=" & rsTemp.Fields("IIDPosete").Value & " AND HemPar='" & Replace(rsTemp.Fields("HemPar").Value & "", "'", "''") & _
            "' ORDER BY IID"
            rsTemp2 = zrGetRs(conn, sSQL, CursorLocationEnum.adUseClient, 10, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic, False)
            ' The rows are ordered by IID, so skipping the first one keeps the row with the lowest
            ' IID. Each row after it is tagged.
            rsTemp2.MoveNext()
            While rsTemp2.EOF = False
                sSQL = "UPDATE PosetaAnalizaHemPar SET PosetaAnalizaHemPar.Tag='E' WHERE IID=" & rsTemp2.Fields("IID").Value
                conn.Execute(sSQL, lBrojac)
                rsTemp2.MoveNext()
            End While
            rsTemp2.Close()
            rsTemp.MoveNext()

        End While
        rsTemp.Close()

    End Sub

    ''' <summary>
    ''' For visits with several live referrals, gives blank RBr values the visit's highest RBr, then
    ''' deletes referral rows that have no analysis under their RBr.
    ''' </summary>
    Public Sub SrediViseUputaPosete()

        Dim rsTemp, rsTemp2 As ADODB.Recordset
        Dim sSQL, sRBr As String
        Dim lBrojac As Long

        sSQL = "SELECT PosetaUput.IIDPosete FROM PosetaUput WHERE PosetaUput.IIDPosete<>0 AND PosetaUput.Brisan <>'D' GROUP BY PosetaUput.IIDPosete HAVING COUNT(*) > 1"
        rsTemp = zrGetRs(conn, sSQL, CursorLocationEnum.adUseClient, 100, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockReadOnly, False)
        While rsTemp.EOF = False
            ' The highest RBr of the visit is read, with "01" passed as the fallback argument.
            sRBr = zrGetFieldValue("MAX(RBR)", "PosetaUput", "IIDPosete=" & rsTemp.Fields("IIDPosete").Value, conn, SQLServer, "01")
            ' Blank RBr values in all three tables are filled first. Analyses that had no number
            ' then line up with an existing referral and keep it from being deleted below.
            sSQL = "UPDATE PosetaUput SET RBr='" & Replace(sRBr & "", "'", "''") & "' WHERE PosetaUput.IIDPosete=" & rsTemp.Fields("IIDPosete").Value & " AND RBR=''"
            conn.Execute(sSQL, lBrojac)

            sSQL = "UPDATE PosetaUputAnaliza SET RBr='" & Replace(sRBr & "", "'", "''") & "' WHERE IIDPosete=" & rsTemp.Fields("IIDPosete").Value & " AND RBR=''"
            conn.Execute(sSQL, lBrojac)

            sSQL = "UPDATE PosetaAnaliza SET RBr='" & Replace(sRBr & "", "'", "''") & "' WHERE IIDPosete=" & rsTemp.Fields("IIDPosete").Value & " AND RBR=''"
            conn.Execute(sSQL, lBrojac)

            ' This pass reads all referral rows of the visit, including those marked deleted. The
            ' static read-only cursor is not affected by the deletes made inside the loop.
            sSQL = "SELECT PosetaUput.IIDPosete,RBr FROM PosetaUput WHERE PosetaUput.IIDPosete<>0 AND PosetaUput.IIDPosete = " & rsTemp.Fields("IIDPosete").Value & " ORDER BY RBr"
            rsTemp2 = zrGetRs(conn, sSQL, CursorLocationEnum.adUseClient, 100, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockReadOnly, False)
            While rsTemp2.EOF = False
                sRBr = zrGetFieldValue("MAX(RBR)", "PosetaUput", "IIDPosete=" & rsTemp.Fields("IIDPosete").Value, conn, SQLServer, "01")
                sRBr = Format(Val(sRBr) + 1, "00")

                ' A referral is removed only when neither PosetaUputAnaliza nor PosetaAnaliza has
                ' a row for that visit and RBr.
                If zrGetFieldValue("COUNT(*)", "PosetaUputAnaliza", "IIDPosete=" & rsTemp2.Fields("IIDPosete").Value & " AND RBR='" & Replace(rsTemp2.Fields("RBr").Value & "", "'", "''") & "'", conn, SQLServer, 0) = 0 _
                    And _
                    zrGetFieldValue("COUNT(*)", "PosetaAnaliza", "IIDPosete=" & rsTemp2.Fields("IIDPosete").Value & " AND RBR='" & Replace(rsTemp2.Fields("RBr").Value & "", "'", "''") & "'", conn, SQLServer, 0) = 0 Then
                    sSQL = "DELETE FROM PosetaUput WHERE IIDPosete=" & rsTemp2.Fields("IIDPosete").Value & " AND RBR='" & Replace(rsTemp2.Fields("RBr").Value & "", "'", "''") & "'"
                    conn.Execute(sSQL, lBrojac)
                End If
                rsTemp2.MoveNext()
            End While
            rsTemp2.Close()
            rsTemp.MoveNext()
        End While
        rsTemp.Close()

    End Sub

    ''' <summary>
    ''' Copies EksTag in both directions between the referral and analysis rows of one visit,
    ''' matched on RBr, and fills only empty values.
    ''' </summary>
    Public Sub SrediEksTag(ByVal lIIDPosete As Long)
        Dim sSQL As String
        Dim lBr As Long

        ' The referral is filled from its analyses first, so the second statement can pass that
        ' value on to the other analyses of the same RBr. For example, if analysis A has tag X and
        ' analysis B has none, the referral gets X and then B gets X.
        sSQL = "UPDATE PosetaUput SET PosetaUput.EksTag=PosetaAnaliza.EksTag " & _
        "FROM PosetaUput INNER JOIN PosetaAnaliza ON (PosetaUput.RBr = PosetaAnaliza.RBr) AND (PosetaUput.IIDPosete = PosetaAnaliza.IIDPosete) " & _
        "WHERE PosetaUput.IIDPosete=" & lIIDPosete & " AND PosetaUput.EksTag='' AND PosetaAnaliza.EksTag<>''"
        conn.Execute(sSQL, lBr)

        ' Only empty analysis values are overwritten, so an analysis that already has its own
        ' EksTag keeps it even when the referral differs.
        sSQL = "UPDATE PosetaAnaliza SET PosetaAnaliza.EksTag=PosetaUput.EksTag " & _
        "FROM PosetaUput INNER JOIN PosetaAnaliza ON (PosetaUput.RBr = PosetaAnaliza.RBr) AND (PosetaUput.IIDPosete = PosetaAnaliza.IIDPosete) " & _
        "WHERE PosetaUput.IIDPosete=" & lIIDPosete & " AND PosetaAnaliza.EksTag='' AND PosetaUput.EksTag<>''"
        conn.Execute(sSQL, lBr)
    End Sub

End Module
