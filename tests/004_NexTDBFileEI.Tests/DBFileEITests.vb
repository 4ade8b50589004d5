Imports System.IO
Imports Xunit

' Needs the MariaDB of database/start.sh; the tests keep their table in their own database NexTDBFileEI.
Public Class DBFileEITests
    ''' <summary>
    ''' Host and port are joined with a comma, the form the Sqloledb provider takes for a server
    ''' address.
    ''' </summary>
    Private Const Server As String = "127.0.0.1,53306"
    Private Const Pwd As String = "NexT2026"
    Private ReadOnly conn As New ADODB.Connection()
    ''' <summary>
    ''' All tests share this temporary folder for the files they write and the files they read back.
    ''' </summary>
    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "dbfileei_test")

    Sub New()
        ' The first connection uses the mysql catalog, because NexTDBFileEI may not exist yet when
        ' a test starts.
        Dim boot As New ADODB.Connection()
        boot.Open("Provider=Sqloledb;Initial Catalog=mysql;Server=" & Server & ";UID=sa;PWD=" & Pwd)
        boot.Execute("CREATE DATABASE IF NOT EXISTS NexTDBFileEI")
        boot.Close()
        conn.Open("Provider=Sqloledb;Initial Catalog=NexTDBFileEI;Server=" & Server & ";Use Procedure for Prepare=0;UID=sa;PWD=" & Pwd)
        ' Nalaz has no key constraint, so each test deletes its own ID first to keep one row per
        ' key.
        conn.Execute("CREATE TABLE IF NOT EXISTS Nalaz (ID int NOT NULL, Sifra varchar(20) NOT NULL DEFAULT '', Fajl longblob)")
        Directory.CreateDirectory(dir)
    End Sub

    ''' <summary>
    ''' A fixed seed gives the same bytes on every run, and a different seed per file keeps the
    ''' files distinct.
    ''' </summary>
    Private Function NewFile(name As String, size As Integer, seed As Integer) As String
        Dim b(size - 1) As Byte
        Dim r As New Random(seed)
        r.NextBytes(b)
        Dim p As String = Path.Combine(dir, name)
        File.WriteAllBytes(p, b)
        Return p
    End Function

    ''' <summary>
    ''' The return value is the key as the component formats it, or "" when nothing was stored.
    ''' </summary>
    Private Function Store(file As String, pkNames As String, pkValues As String, log As String) As String
        Dim busy As Boolean
        Return New NexTDBFileEI.DBFileEI().SnimiFajlUBazu(conn, Server, "NexTDBFileEI", Pwd, file, "Nalaz", pkNames, pkValues, "Fajl", log, True, busy)
    End Function

    <Fact>
    Public Sub StoresFileAndWritesItBack()
        conn.Execute("DELETE FROM Nalaz WHERE ID=5")
        Dim f As New NexTDBFileEI.DBFileEI()
        Dim back As String = Path.Combine(dir, "back5.bin")
        ' The first, 70000-byte file inserts row 5 and the second, 3000-byte file updates it.
        ' Comparing bytes after the smaller write shows that nothing of the larger file remains.
        For Each src In {NewFile("nalaz5.pdf", 70000, 1), NewFile("nalaz5b.pdf", 3000, 2)}   ' insert, then update
            Assert.Equal("5", Store(src, "ID", "5", ""))
            ' Opening with FileShare.None throws if the upload still holds a handle on the source
            ' file.
            File.Open(src, FileMode.Open, FileAccess.ReadWrite, FileShare.None).Close()   ' released after the upload
            Assert.Equal(back, f.NasnimiFajlIzBazeNaDisk(conn, back, "Nalaz", "ID", "5", "Fajl"))
            Assert.Equal(File.ReadAllBytes(src), File.ReadAllBytes(back))
        Next
    End Sub

    <Fact>
    Public Sub StoresFileUnderKeyOfTwoColumns()
        conn.Execute("DELETE FROM Nalaz WHERE ID=7")
        Dim src As String = NewFile("nalaz7.jpg", 5000, 3)
        Dim back As String = Path.Combine(dir, "back7.bin")
        ' With "ID;Sifra" and "7;O'B", the text value is quoted and its apostrophe doubled, giving
        ' "7 'O''B'".
        Assert.Equal("7 'O''B'", Store(src, "ID;Sifra", "7;O'B", ""))
        Assert.Equal(back, New NexTDBFileEI.DBFileEI().NasnimiFajlIzBazeNaDisk(conn, back, "Nalaz", "ID;Sifra", "7;O'B", "Fajl"))
        Assert.Equal(File.ReadAllBytes(src), File.ReadAllBytes(back))
    End Sub

    <Fact>
    Public Sub MissingFolderEndsTheCallsWithoutHangingAndExportGivesEmpty()
        conn.Execute("DELETE FROM Nalaz WHERE ID=6")
        Dim src As String = NewFile("nalaz6.pdf", 2000, 4)
        ' Task.Run with a 30-second Wait turns a hang into a failed assertion instead of a blocked
        ' test run.
        Dim upload = Threading.Tasks.Task.Run(Function() Store(src, "ID", "6", Path.Combine(dir, "no_such_dir", "dbfileei.log")))
        Assert.True(upload.Wait(TimeSpan.FromSeconds(30)), "the log in a missing folder must not hang the upload")
        Assert.Equal("6", upload.Result)
        ' The export's target folder does not exist, so "" is expected instead of the path.
        Assert.Equal("", New NexTDBFileEI.DBFileEI().NasnimiFajlIzBazeNaDisk(conn, Path.Combine(dir, "no_such_dir", "back6.bin"), "Nalaz", "ID", "6", "Fajl"))
    End Sub

    <Fact>
    Public Sub MissingFileGivesEmptyAndLogsWhy()
        Dim log As String = Path.Combine(dir, "dbfileei.log")
        Dim missing As String = Path.Combine(dir, "no_such_file.pdf")
        ' The log is deleted first, so the Contains check sees only this call's text.
        File.Delete(log)
        Assert.Equal("", Store(missing, "ID", "9", log))
        Assert.Contains("File does not exist. " & missing, File.ReadAllText(log))
    End Sub
End Class
