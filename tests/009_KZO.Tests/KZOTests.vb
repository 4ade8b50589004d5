Imports System.IO
Imports Xunit

' ReadKZO reads the card named by KZO_CARD_FILE (stubs/nstwcsLib). Run with LANG=de_CH.UTF-8.
Public Class KZOTests
    Private Shared Function ReadCard(lines As String) As ADODB.Recordset
        ' One fixed file and one process-wide environment variable are shared by all tests, so
        ' these tests depend on running one at a time.
        Dim card As String = Path.Combine(Path.GetTempPath(), "kzo_test_card.txt")
        ' The file is deleted first, so a card left by an earlier test cannot be read when lines
        ' is Nothing.
        File.Delete(card)
        If lines IsNot Nothing Then File.WriteAllText(card, lines, Text.Encoding.UTF8)
        Environment.SetEnvironmentVariable("KZO_CARD_FILE", card)
        ' ReadKZO returns a recordset whose fields the tests read directly.
        Return New Global.KZO.KZO().ReadKZO()
    End Function

    <Fact>
    Public Sub CardGivesRowWithMappedOsnovKP()
        ' The Cyrillic values test conversion: the insurer name must come back in Latin, and the
        ' street's Њ as "NJ". Dates in dd.MM.yyyy form must parse into Date values.
        Dim rs = ReadCard("InsurerName=Републички фонд за здравствено осигурање" & vbLf &
                          "InsurantNumber=12345678901" & vbLf & "CardID=88000012345" & vbLf & "IDNumber=2405980715123" & vbLf &
                          "LastNameLatin=Petrović" & vbLf & "FirstNameLatin=Ljubica" & vbLf & "DateOfBirth=24.05.1980" & vbLf &
                          "Gender=Ж" & vbLf & "InsuranceBasisRZZOCode=217" & vbLf & "Street=Његошева" & vbLf & "Number=12" & vbLf &
                          "PostNumber=11000" & vbLf & "DateOfExpiry=31.12.2027" & vbLf & "Permanent=0" & vbLf & "CountryCode=RS" & vbLf)
        Assert.Equal(1, rs.Fields("StatusZahteva").Value)
        Assert.Equal("CARD", rs.Fields("Poreklo").Value)
        Assert.Equal("RFZO", rs.Fields("Osiguravac").Value)
        Assert.Equal("Republički fond za zdravstveno osiguranje", rs.Fields("NazivOsiguravaca").Value)
        Assert.Equal("Petrović", rs.Fields("Prezime").Value)
        Assert.Equal("Ljubica", rs.Fields("Ime").Value)
        Assert.Equal("12345678901", rs.Fields("LBO").Value)
        Assert.Equal("2405980715123", rs.Fields("JMBG").Value)
        Assert.Equal(New Date(1980, 5, 24), rs.Fields("DatumRodjenja").Value)
        Assert.Equal("NJegoševa", rs.Fields("Ulica").Value)
        Assert.Equal("11000", rs.Fields("PTTBroj").Value)
        Assert.Equal(New Date(2027, 12, 31), rs.Fields("OverenaDo").Value)
        ' With Permanent=0 and no other date given, DatumOdjave must be DBNull, not an empty
        ' string.
        Assert.IsType(Of DBNull)(rs.Fields("DatumOdjave").Value)
        Assert.Equal("D", rs.Fields("Nosilac").Value)
        Assert.Equal("217", rs.Fields("OsnovKPCode").Value)
        ' The card's insurance basis code is kept in OsnovKPCode and mapped to a different value
        ' in OsnovKP.
        Assert.Equal("1312", rs.Fields("OsnovKP").Value)
        Assert.Equal("", rs.Fields("Greska").Value)
    End Sub

    <Fact>
    Public Sub NoCardGivesStatus2WithGreska()
        ' With no card file, the expected result is status 2 and the " Insert card." message, and
        ' Poreklo is still set.
        Dim rs = ReadCard(Nothing)
        Assert.Equal(2, rs.Fields("StatusZahteva").Value)
        Assert.EndsWith(" Insert card.", rs.Fields("Greska").Value)
        Assert.Equal("CARD", rs.Fields("Poreklo").Value)
    End Sub

    <Fact>
    Public Sub UnreadableCardGivesStatus2()
        ' One line without "=" makes the whole card unreadable, even though a valid field comes
        ' before it.
        Dim rs = ReadCard("LastNameLatin=Petrović" & vbLf & "not a card item" & vbLf)
        Assert.Equal(2, rs.Fields("StatusZahteva").Value)
        Assert.EndsWith(" Insert card.", rs.Fields("Greska").Value)
    End Sub
End Class
