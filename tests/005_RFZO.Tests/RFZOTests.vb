Imports System.ServiceModel
Imports InsurerService
Imports Xunit

' The RFZO jobs through modRFZO as the service runs them (Pocetak, then one ObradamvTimeraHTTP tick)
' against the MariaDB of RFZO.INI and the insurer stand-in on the INI's port, with osiguranici.json.
Public Class RFZOTests
    Implements IDisposable

    ''' <summary>
    ''' The connection is opened after Pocetak, as its string is built from the globals myDB,
    ''' mySQLServer and mysaPWD.
    ''' </summary>
    Private ReadOnly mConn As New ADODB.Connection
    ''' <summary>
    ''' mInsurer stays Nothing in tests that never call StartInsurer, which is how the "insurer not
    ''' answering" case is made; Dispose checks for it.
    ''' </summary>
    Private mInsurer As InsurerServer

    Public Sub New()
        Pocetak()
        mConn.Open("Provider=Sqloledb;Initial Catalog=" & myDB & ";Server=" & mySQLServer & ";UID=sa;PWD=" & mysaPWD)
        ' Both tables are emptied for each test, so Rows and the Assert.Empty checks see only that
        ' test's rows.
        mConn.Execute("DELETE FROM Zahtev")
        mConn.Execute("DELETE FROM WebZahtev")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If mInsurer IsNot Nothing Then mInsurer.Stop()
        mConn.Close()
    End Sub

    Private Sub StartInsurer()
        ' The port is taken from the g_RFZOServer URL, so the server listens exactly where the
        ' service sends its calls, and it expects g_ApiKey.
        mInsurer = New InsurerServer(New Uri(g_RFZOServer).Port, "osiguranici.json", g_ApiKey)
        mInsurer.Start()
    End Sub

    Private Shared Sub Tick()
        ' The handler is called directly, so the tick finishes before the test reads the tables.
        ObradamvTimeraHTTP(Nothing, Nothing, New Timers.Timer())
    End Sub

    Private Sub Add(table As String, sGUID As String, bzk As String, lbo As String, vreme As Date, Optional status As Integer = 0)
        Dim rs As New ADODB.Recordset
        ' WHERE 1=0 opens an empty updatable keyset, used only to AddNew one row with optimistic
        ' locking.
        rs.Open("SELECT * FROM " & table & " WHERE 1=0", mConn, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic)
        rs.AddNew()
        rs.Fields("sGUID").Value = sGUID
        rs.Fields("StatusZahteva").Value = status
        rs.Fields("BZK").Value = bzk
        rs.Fields("LBO").Value = lbo
        rs.Fields("VremeZahteva").Value = vreme
        rs.Update()
        rs.Close()
    End Sub

    ' Every row of the table, keyed by keyColumn.
    Private Function Rows(table As String, keyColumn As String) As Dictionary(Of String, Dictionary(Of String, Object))
        ' If two rows share a key, the later one replaces the earlier in the dictionary.
        Dim all As New Dictionary(Of String, Dictionary(Of String, Object))
        Dim rs As New ADODB.Recordset
        rs.Open("SELECT * FROM " & table, mConn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockReadOnly)
        Do Until rs.EOF
            Dim row As New Dictionary(Of String, Object)
            For i = 0 To rs.Fields.Count - 1
                row(rs.Fields(i).Name) = rs.Fields(i).Value
            Next
            ' Prefixing "" turns the key column's value into text, so a numeric or empty key still
            ' yields a string key.
            all("" & row(keyColumn)) = row
            rs.MoveNext()
        Loop
        rs.Close()
        Return all
    End Function

    <Fact>
    Public Sub KnownBzkEndsWithStatus1AndThePersonInZahtevAndWebZahtev()
        StartInsurer()
        Add("Zahtev", "t-ok", "12345678901", "", Now)
        Tick()
        Dim z = Rows("Zahtev", "sGUID")("t-ok")
        Assert.Equal(1, CInt(z("StatusZahteva")))
        Assert.Equal("10203040506", z("LBO"))
        Assert.Equal("Petrović", z("Prezime"))
        Assert.Equal("Marko", z("ImeRoditelja"))
        ' VB date literals are month/day/year, so this is 13 May 1985.
        Assert.Equal(#5/13/1985#, z("DatumRodjenja"))
        Assert.Equal(#12/31/2099#, z("OverenaDo"))
        Assert.Equal("1010", z("OsnovKP"))
        Assert.Equal("100000001", z("PIBObveznika"))
        ' WebZahtev rows point back to their Zahtev row through sGUIDZahteva.
        Dim w = Rows("WebZahtev", "sGUIDZahteva")("t-ok")
        Assert.Equal(1, CInt(w("StatusZahteva")))
        Assert.Equal("1305985710014", w("JMBG"))
        Assert.Equal("Laboratorija d.o.o.", w("NazivObveznika"))
    End Sub

    <Fact>
    Public Sub InsuranceBasis131IsStoredAs1520()
        StartInsurer()
        Add("Zahtev", "t-131", "13131313131", "", Now)
        Tick()
        ' The insurer's basis 131 for this BZK is stored under the code 1520, not as sent.
        Assert.Equal("1520", Rows("Zahtev", "sGUID")("t-131")("OsnovKP"))
    End Sub

    <Fact>
    Public Sub InvalidBzkAndLboGiveStatus3WithoutACall()
        ' No insurer is started here, because validation rejects the request before any call is
        ' made; WebZahtev therefore stays empty.
        Add("Zahtev", "t-bad", "11111111111", "00000000000", Now)
        Tick()
        Dim z = Rows("Zahtev", "sGUID")("t-bad")
        Assert.Equal(3, CInt(z("StatusZahteva")))
        Assert.Equal("Nije validan zahtevani BZK/LBO", z("Greska"))
        Assert.Empty(Rows("WebZahtev", "sGUID"))
    End Sub

    <Fact>
    Public Sub InsurerNotAnsweringGivesStatus2()
        ' Nothing listens on the insurer's port, so the call fails and both tables record status 2
        ' with an error text.
        Add("Zahtev", "t-down", "12345678901", "", Now)
        Tick()
        Dim z = Rows("Zahtev", "sGUID")("t-down")
        Assert.Equal(2, CInt(z("StatusZahteva")))
        Assert.NotEqual("", z("Greska"))
        Assert.Equal(2, CInt(Rows("WebZahtev", "sGUIDZahteva")("t-down")("StatusZahteva")))
    End Sub

    <Fact>
    Public Sub ExpiredCardQueuesAndRunsAnLboRequest()
        StartInsurer()
        Add("Zahtev", "t-exp", "98765432109", "", Now)
        Tick()
        ' The queued LBO request is stored under the original sGUID with "-" in front, so "t-exp"
        ' gives "-t-exp", and the same tick runs it.
        Dim z = Rows("Zahtev", "sGUID")
        Assert.Equal(1, CInt(z("t-exp")("StatusZahteva")))
        Assert.Equal("20304050607", z("-t-exp")("LBO"))
        Assert.Equal(1, CInt(z("-t-exp")("StatusZahteva")))
        Assert.Equal("Jovanović", Rows("WebZahtev", "sGUIDZahteva")("-t-exp")("Prezime"))
    End Sub

    <Fact>
    Public Sub RequestsOlderThan32DaysArePurged()
        ' Rows of 33 and 31 days sit on either side of the 32-day limit. Status 1 keeps them from
        ' being sent as new requests.
        Add("Zahtev", "t-old", "12345678901", "", Now.AddDays(-33), 1)
        Add("Zahtev", "t-new", "12345678901", "", Now.AddDays(-31), 1)
        Add("WebZahtev", "w-old", "12345678901", "", Now.AddDays(-33), 1)
        Tick()
        ' Assert.Equal compares the arrays element by element, so "t-new" must be the only key
        ' left.
        Assert.Equal({"t-new"}, Rows("Zahtev", "sGUID").Keys.ToArray())
        Assert.Empty(Rows("WebZahtev", "sGUID"))
    End Sub

    <Fact>
    Public Sub SoapClientGetsAPersonThroughTheInsurer()
        StartInsurer()
        ' BasicHttpBinding talks plain SOAP over HTTP to the service path under g_RFZOServer.
        Dim client As New RFZOService.RzzoServiceClient(New BasicHttpBinding(), New EndpointAddress(g_RFZOServer & "/RFZOService/RzzoService"))
        Dim r = client.GetInsuranceDataF(New RFZOService.request With {.zk = "12345678901"})
        Assert.Equal("Petrović", r.prezime)
        Assert.Equal("10203040506", r.lbo)
        ' The second call is made by the LBO that the first call returned.
        Dim o = client.GetInsuranceDataFObv(New RFZOService.request With {.lbo = "10203040506"})
        Assert.Equal("Laboratorija d.o.o.", o.obveznik_naziv)
        client.Close()
    End Sub
End Class
