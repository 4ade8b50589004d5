' Stand-in for the nstwcsLib COM library that drives the health insurance card reader (only the
' members 009_KZO calls). There is no reader here: the card in the reader is a text file named by
' the environment variable KZO_CARD_FILE, UTF-8, one "Item=value" line per card item, with the
' item names of the blocks below (e.g. LastNameLatin=Petrović). An item left out of the file is
' one the card does not carry (its ...Specified is False). No such file means no card in the reader.
Imports System.IO
Imports System.Runtime.InteropServices

Public Interface IZKDocumentBlock
    ReadOnly Property InsurerName As String
End Interface

Public Interface IZKFixedPersoBlock
    ReadOnly Property InsurantNumber As String
    ReadOnly Property LastNameLatin As String
    ReadOnly Property FirstNameLatin As String
    ReadOnly Property DateOfBirth As String
End Interface

Public Interface IZKVariablePersoBlock
    ReadOnly Property DateOfExpirySpecified As Boolean
    ReadOnly Property DateOfExpiry As String
    ReadOnly Property Permanent As String
End Interface

Public Interface IZKVariableAdminBlock
    ReadOnly Property CardID As String
    ReadOnly Property IDNumber As String
    ReadOnly Property Gender As String
    ReadOnly Property ParentNameLatinSpecified As Boolean
    ReadOnly Property ParentNameLatin As String
    ReadOnly Property InsurerBranch As String
    ReadOnly Property InsurerOffice As String
    ReadOnly Property BookletIssuerCode As String
    ReadOnly Property InsuranceBasisRZZOCode As String
    ReadOnly Property ParticipationFreeBecauseSpecified As Boolean
    ReadOnly Property ParticipationFreeBecause As String
    ReadOnly Property Place As String
    ReadOnly Property PostNumberSpecified As Boolean
    ReadOnly Property PostNumber As String
    ReadOnly Property Municipality As String
    ReadOnly Property Street As String
    ReadOnly Property Number As String
    ReadOnly Property CarrierIdNumberSpecified As Boolean
    ReadOnly Property CarrierIdNumber As String
    ReadOnly Property CarrierInsurantNumberSpecified As Boolean
    ReadOnly Property CarrierInsurantNumber As String
    ReadOnly Property CarrierLastNameLatinSpecified As Boolean
    ReadOnly Property CarrierLastNameLatin As String
    ReadOnly Property CarrierFirstNameLatinSpecified As Boolean
    ReadOnly Property CarrierFirstNameLatin As String
    ReadOnly Property CarrierRelationshipSpecified As Boolean
    ReadOnly Property CarrierRelationship As String
    ReadOnly Property TaxpayerIdNumberSpecified As Boolean
    ReadOnly Property TaxpayerIdNumber As String
    ReadOnly Property TaxpayerName As String
    ReadOnly Property TaxpayerNumberSpecified As Boolean
    ReadOnly Property TaxpayerNumber As String
    ReadOnly Property TaxpayerActivityCodeSpecified As Boolean
    ReadOnly Property TaxpayerActivityCode As String
    ReadOnly Property TaxpayerResidence As String
    ReadOnly Property CountryCode As String
End Interface

Public Class SmartCardService
    ''' <summary>The one reader of this machine.</summary>
    Public Function ListReaders() As String()
        Return {"Card file reader 0"}
    End Function
End Class

Public Class DocReadService
    Private Const SCARD_E_NO_SMARTCARD As Integer = &H8010000C
    Friend Const SCARD_E_UNREADABLE_CARD As Integer = &H80100073
    Private mCard As String

    ''' <summary>Opens the card in the reader: its file must exist.</summary>
    Public Function InitCard(ByVal readerName As String, ByVal flags As Integer) As Integer
        mCard = Environment.GetEnvironmentVariable("KZO_CARD_FILE")
        If String.IsNullOrEmpty(mCard) OrElse Not File.Exists(mCard) Then
            Throw New COMException("No card in reader " & readerName & ".", SCARD_E_NO_SMARTCARD)
        End If
        Return 0
    End Function

    Public Function ReadZKDocumentData() As IZKDocumentBlock
        Return Read()
    End Function

    Public Function ReadZKFixedPersoData() As IZKFixedPersoBlock
        Return Read()
    End Function

    Public Function ReadZKVariablePersoData() As IZKVariablePersoBlock
        Return Read()
    End Function

    Public Function ReadZKVariableAdminData() As IZKVariableAdminBlock
        Return Read()
    End Function

    ' Reads the card's items from its file; a line that is not Item=value makes the card unreadable.
    Private Function Read() As CardData
        If mCard Is Nothing Then Throw New COMException("Card not initialised.", SCARD_E_NO_SMARTCARD)
        Dim items As New Dictionary(Of String, String)
        For Each line As String In File.ReadAllLines(mCard, Text.Encoding.UTF8)
            If line.Trim() = "" Then Continue For
            Dim i As Integer = line.IndexOf("="c)
            If i < 1 Then Throw New COMException("Card data unreadable: " & line, SCARD_E_UNREADABLE_CARD)
            items(line.Substring(0, i).Trim()) = line.Substring(i + 1)
        Next
        Return New CardData(items)
    End Function
End Class

Friend Class CardData
    Implements IZKDocumentBlock, IZKFixedPersoBlock, IZKVariablePersoBlock, IZKVariableAdminBlock

    ' Each item of the file sets the property of its name, and its ...Specified flag when it has one.
    Sub New(items As Dictionary(Of String, String))
        For Each p In GetType(CardData).GetProperties()
            If p.PropertyType Is GetType(String) Then p.SetValue(Me, "")
        Next
        For Each item In items
            Dim p = GetType(CardData).GetProperty(item.Key)
            If p Is Nothing OrElse p.PropertyType IsNot GetType(String) Then Throw New COMException("Card data unreadable: " & item.Key, DocReadService.SCARD_E_UNREADABLE_CARD)
            p.SetValue(Me, item.Value)
            Dim f = GetType(CardData).GetProperty(item.Key & "Specified")
            If f IsNot Nothing Then f.SetValue(Me, True)
        Next
    End Sub

    Public Property InsurerName As String Implements IZKDocumentBlock.InsurerName
    Public Property InsurantNumber As String Implements IZKFixedPersoBlock.InsurantNumber
    Public Property LastNameLatin As String Implements IZKFixedPersoBlock.LastNameLatin
    Public Property FirstNameLatin As String Implements IZKFixedPersoBlock.FirstNameLatin
    Public Property DateOfBirth As String Implements IZKFixedPersoBlock.DateOfBirth
    Public Property DateOfExpirySpecified As Boolean Implements IZKVariablePersoBlock.DateOfExpirySpecified
    Public Property DateOfExpiry As String Implements IZKVariablePersoBlock.DateOfExpiry
    Public Property Permanent As String Implements IZKVariablePersoBlock.Permanent
    Public Property CardID As String Implements IZKVariableAdminBlock.CardID
    Public Property IDNumber As String Implements IZKVariableAdminBlock.IDNumber
    Public Property Gender As String Implements IZKVariableAdminBlock.Gender
    Public Property ParentNameLatinSpecified As Boolean Implements IZKVariableAdminBlock.ParentNameLatinSpecified
    Public Property ParentNameLatin As String Implements IZKVariableAdminBlock.ParentNameLatin
    Public Property InsurerBranch As String Implements IZKVariableAdminBlock.InsurerBranch
    Public Property InsurerOffice As String Implements IZKVariableAdminBlock.InsurerOffice
    Public Property BookletIssuerCode As String Implements IZKVariableAdminBlock.BookletIssuerCode
    Public Property InsuranceBasisRZZOCode As String Implements IZKVariableAdminBlock.InsuranceBasisRZZOCode
    Public Property ParticipationFreeBecauseSpecified As Boolean Implements IZKVariableAdminBlock.ParticipationFreeBecauseSpecified
    Public Property ParticipationFreeBecause As String Implements IZKVariableAdminBlock.ParticipationFreeBecause
    Public Property Place As String Implements IZKVariableAdminBlock.Place
    Public Property PostNumberSpecified As Boolean Implements IZKVariableAdminBlock.PostNumberSpecified
    Public Property PostNumber As String Implements IZKVariableAdminBlock.PostNumber
    Public Property Municipality As String Implements IZKVariableAdminBlock.Municipality
    Public Property Street As String Implements IZKVariableAdminBlock.Street
    Public Property Number As String Implements IZKVariableAdminBlock.Number
    Public Property CarrierIdNumberSpecified As Boolean Implements IZKVariableAdminBlock.CarrierIdNumberSpecified
    Public Property CarrierIdNumber As String Implements IZKVariableAdminBlock.CarrierIdNumber
    Public Property CarrierInsurantNumberSpecified As Boolean Implements IZKVariableAdminBlock.CarrierInsurantNumberSpecified
    Public Property CarrierInsurantNumber As String Implements IZKVariableAdminBlock.CarrierInsurantNumber
    Public Property CarrierLastNameLatinSpecified As Boolean Implements IZKVariableAdminBlock.CarrierLastNameLatinSpecified
    Public Property CarrierLastNameLatin As String Implements IZKVariableAdminBlock.CarrierLastNameLatin
    Public Property CarrierFirstNameLatinSpecified As Boolean Implements IZKVariableAdminBlock.CarrierFirstNameLatinSpecified
    Public Property CarrierFirstNameLatin As String Implements IZKVariableAdminBlock.CarrierFirstNameLatin
    Public Property CarrierRelationshipSpecified As Boolean Implements IZKVariableAdminBlock.CarrierRelationshipSpecified
    Public Property CarrierRelationship As String Implements IZKVariableAdminBlock.CarrierRelationship
    Public Property TaxpayerIdNumberSpecified As Boolean Implements IZKVariableAdminBlock.TaxpayerIdNumberSpecified
    Public Property TaxpayerIdNumber As String Implements IZKVariableAdminBlock.TaxpayerIdNumber
    Public Property TaxpayerName As String Implements IZKVariableAdminBlock.TaxpayerName
    Public Property TaxpayerNumberSpecified As Boolean Implements IZKVariableAdminBlock.TaxpayerNumberSpecified
    Public Property TaxpayerNumber As String Implements IZKVariableAdminBlock.TaxpayerNumber
    Public Property TaxpayerActivityCodeSpecified As Boolean Implements IZKVariableAdminBlock.TaxpayerActivityCodeSpecified
    Public Property TaxpayerActivityCode As String Implements IZKVariableAdminBlock.TaxpayerActivityCode
    Public Property TaxpayerResidence As String Implements IZKVariableAdminBlock.TaxpayerResidence
    Public Property CountryCode As String Implements IZKVariableAdminBlock.CountryCode
End Class
