''' <summary>
''' Reads a health insurance card through the nstwcsLib smart card services and returns its data as
''' a single-row recordset that lives only in memory. The constructor fills rsKZOOKP with a code
''' mapping table once, and every later ReadKZO call filters that table to translate the card's
''' insurance basis code. ReadKZO builds the result schema and seeds defaults through
''' zrSetDefaultValues. It then runs service creation, reader lookup, card opening and block reads
''' in that order, and each stage runs only if all earlier stages succeeded. Text taken from the
''' card passes through Cyr2Lat and is cut to its target field's width before it is stored.
''' </summary>
Public Class KZO
    ''' <summary>
    ''' Lookup table shared by every ReadKZO call on the same instance. New fills it once, and
    ''' afterwards it is only filtered. Rows are never added or removed after construction.
    ''' </summary>
    Private rsKZOOKP As New ADODB.Recordset()

#Region "nstwcslib.dll constants"
    'constants for the field length definitions
    Const EID_MAX_DocRegNo As Long = 9 'Document registration number
    Const EID_MAX_DocumentType As Long = 2 'Document type
    Const EID_MAX_IssuingDate As Long = 10 'Date of issue
    Const EID_MAX_ExpiryDate As Long = 10 'Date of expiry of document
    Const EID_MAX_IssuingAuthority As Long = 100 'Issuing authority
    Const EID_MAX_PersonalNumber As Long = 13 'Personal number
    Const EID_MAX_Surname As Long = 200 'Surname
    Const EID_MAX_GivenName As Long = 200 'Given name
    Const EID_MAX_ParentGivenName As Long = 200 'Given name of parent
    Const EID_MAX_Sex As Long = 2 'Sex of the document bearer
    Const EID_MAX_PlaceOfBirth As Long = 200 'Place of birth
    Const EID_MAX_StateOfBirth As Long = 200 'State of birth 
    Const EID_MAX_DateOfBirth As Long = 10 'Date of birth
    Const EID_MAX_CommunityOfBirth As Long = 200 'Community of birth
    Const EID_MAX_State As Long = 100 'State
    Const EID_MAX_Community As Long = 200 'Community
    Const EID_MAX_Place As Long = 200 'Place
    Const EID_MAX_Street As Long = 200 'Street
    Const EID_MAX_HouseNumber As Long = 20 'House number
    Const EID_MAX_HouseLetter As Long = 8 'House letter
    Const EID_MAX_Entrance As Long = 10 'Entrance
    Const EID_MAX_Floor As Long = 6 'Floor
    Const EID_MAX_ApartmentNumber As Long = 12 'Apartment number
    Const EID_MAX_AddressDate As Long = 10 'Date of address
    Const EID_MAX_AddressLabel As Long = 60 'Address label
    Const EID_MAX_Portrait As Long = 7700 'Portrait
    Const EID_MAX_Certificate As Long = 2048 'Certificate
    ''' <summary>
    ''' Bit flag with value one, meant to be combined with other option flags by Or.
    ''' </summary>
    Const EID_O_KEEP_CARD_CLOSED As Long = &H1

    'consts for certificates
    Const EID_Cert_MoiIntermediateCA As Long = 1 'certificate of MoiIntermediateCa
    ''' <summary>
    ''' Certificate selectors are numbered from one, with the two user certificates following the
    ''' intermediate CA certificate.
    ''' </summary>
    Const EID_Cert_User1 As Long = 2 'certificate of user1
    Const EID_Cert_User2 As Long = 3 'certificate of user2
    ''' <summary>
    ''' Identifiers for four signature areas, numbered one to four. They form a separate set from
    ''' the certificate selectors, even where the numbers coincide.
    ''' </summary>
    Const EID_SIG_CARD As Long = 1
    Const EID_SIG_FIXED As Long = 2
    Const EID_SIG_VARIABLE As Long = 3
    Const EID_SIG_PORTRAIT As Long = 4

    ''' <summary>
    ''' Result codes: zero means success and each failure is a distinct negative number from -1 to
    ''' -15, so success is a single comparison with EID_OK.
    ''' </summary>
    Const EID_OK As Long = 0
    Const EID_E_GENERAL_ERROR As Long = -1
    Const EID_E_INVALID_PARAMETER As Long = -2
    Const EID_E_VERSION_NOT_SUPPORTED As Long = -3
    Const EID_E_NOT_INITIALIZED As Long = -4
    Const EID_E_UNABLE_TO_EXECUTE As Long = -5
    Const EID_E_READER_ERROR As Long = -6
    Const EID_E_CARD_MISSING As Long = -7
    Const EID_E_CARD_UNKNOWN As Long = -8
    Const EID_E_CARD_MISMATCH As Long = -9
    Const EID_E_UNABLE_TO_OPEN_SESSION As Long = -10
    Const EID_E_DATA_MISSING As Long = -11
    Const EID_E_CARD_SECFORMAT_CHECK_ERROR As Long = -12
    Const EID_E_SECFORMAT_CHECK_CERT_ERROR As Long = -13
    Const EID_E_INVALID_PASSWORD As Long = -14
    Const EID_E_PIN_BLOCKED As Long = -15
#End Region

    ''' <summary>
    ''' Card and reader failures do not propagate out of this function. The failing stage sets
    ''' StatusZahteva to 2 and writes an error number and message to Greska, and the partly filled
    ''' recordset is still returned. After a full read, StatusZahteva is 1.
    ''' </summary>
    Function ReadKZO() As ADODB.Recordset
        Dim rs As New ADODB.Recordset
        Dim dl As nstwcsLib.SmartCardService = Nothing
        Dim dr As nstwcsLib.DocReadService
        Dim DocData As nstwcsLib.IZKDocumentBlock
        Dim PersoDataVar As nstwcsLib.IZKVariablePersoBlock
        Dim PersoDataFix As nstwcsLib.IZKFixedPersoBlock
        Dim AdminData As nstwcsLib.IZKVariableAdminBlock
        Dim Rdr As String
        Dim ReaderName As String
        Dim InsurerName, InsurerLatin As String
        ' bErr gates every later stage: once a stage sets it, all following If blocks are skipped
        ' and the recordset keeps the error written by that stage.
        Dim bErr As Boolean

        'rs - Zahtev
        With rs
            ' Every field is nullable, and the string widths match the Left calls below, so
            ' truncated card values fit. Fields that the mapping below never assigns, such as
            ' Filijala, Ispostava, OO and POO, keep whatever zrSetDefaultValues left in them.
            .Fields.Append("StatusZahteva", ADODB.DataTypeEnum.adInteger, , ADODB.FieldAttributeEnum.adFldIsNullable Or ADODB.FieldAttributeEnum.adFldMayBeNull)  '0 - Kreiran zahtev; 1 - Poslat zahtev; 2 - Greska prilikom poziva
            .Fields.Append("Poreklo", ADODB.DataTypeEnum.adVarChar, 4, ADODB.FieldAttributeEnum.adFldIsNullable Or ADODB.FieldAttributeEnum.adFldMayBeNull) 'CARD - Blankodosije; KZOH - Ponovo izdat KZOO na osnovu KZOH
            .Fields.Append("Osiguravac", ADODB.DataTypeEnum.adVarChar, 255, ADODB.FieldAttributeEnum.adFldIsNullable Or ADODB.FieldAttributeEnum.adFldMayBeNull) 'RFZO
            .Fields.Append("NazivOsiguravaca", ADODB.DataTypeEnum.adVarChar, 255, ADODB.FieldAttributeEnum.adFldIsNullable Or ADODB.FieldAttributeEnum.adFldMayBeNull) 'Republicki fond zdrastvenog osiguranja
            .Fields.Append("BZK", ADODB.DataTypeEnum.adVarChar, 32, ADODB.FieldAttributeEnum.adFldIsNullable Or ADODB.FieldAttributeEnum.adFldMayBeNull) 'Broj zdravstvene karte
            .Fields.Append("LBO", ADODB.DataTypeEnum.adVarChar, 32, ADODB.FieldAttributeEnum.adFldIsNullable Or ADODB.FieldAttributeEnum.adFldMayBeNull)
            .Fields.Append("JMBG", ADODB.DataTypeEnum.adVarChar, 13, ADODB.FieldAttributeEnum.adFldIsNullable Or ADODB.FieldAttributeEnum.adFldMayBeNull)
            .Fields.Append("Prezime", ADODB.DataTypeEnum.adVarChar, 255, ADODB.FieldAttributeEnum.adFldIsNullable Or ADODB.FieldAttributeEnum.adFldMayBeNull)
            .Fields.Append("Ime", ADODB.DataTypeEnum.adVarChar, 255, ADODB.FieldAttributeEnum.adFldIsNullable Or ADODB.FieldAttributeEnum.adFldMayBeNull)
            .Fields.Append("ImeRoditelja", ADODB.DataTypeEnum.adVarChar, 255, ADODB.FieldAttributeEnum.adFldIsNullable Or ADODB.FieldAttributeEnum.adFldMayBeNull)
            .Fields.Append("DatumRodjenja", ADODB.DataTypeEnum.adDate, , ADODB.FieldAttributeEnum.adFldIsNullable Or ADODB.FieldAttributeEnum.adFldMayBeNull)
            .Fields.Append("Pol", ADODB.DataTypeEnum.adVarChar, 1, ADODB.FieldAttributeEnum.adFldIsNullable Or ADODB.FieldAttributeEnum.adFldMayBeNull)
            .Fields.Append("NazivFilijale", ADODB.DataTypeEnum.adVarChar, 255, ADODB.FieldAttributeEnum.adFldIsNullable Or ADODB.FieldAttributeEnum.adFldMayBeNull)
            .Fields.Append("NazivIspostave", ADODB.DataTypeEnum.adVarChar, 255, ADODB.FieldAttributeEnum.adFldIsNullable Or ADODB.FieldAttributeEnum.adFldMayBeNull)
            .Fields.Append("Filijala", ADODB.DataTypeEnum.adVarChar, 2, ADODB.FieldAttributeEnum.adFldIsNullable Or ADODB.FieldAttributeEnum.adFldMayBeNull)
            .Fields.Append("Ispostava", ADODB.DataTypeEnum.adVarChar, 4, ADODB.FieldAttributeEnum.adFldIsNullable Or ADODB.FieldAttributeEnum.adFldMayBeNull)
            .Fields.Append("IzdavacCode", ADODB.DataTypeEnum.adVarChar, 32, ADODB.FieldAttributeEnum.adFldIsNullable Or ADODB.FieldAttributeEnum.adFldMayBeNull)
            .Fields.Append("OO", ADODB.DataTypeEnum.adVarChar, 2, ADODB.FieldAttributeEnum.adFldIsNullable Or ADODB.FieldAttributeEnum.adFldMayBeNull) 'Organizaciona Oblast
            .Fields.Append("POO", ADODB.DataTypeEnum.adVarChar, 2, ADODB.FieldAttributeEnum.adFldIsNullable Or ADODB.FieldAttributeEnum.adFldMayBeNull) 'Pod Organizaciona Oblast
            .Fields.Append("OsnovKP", ADODB.DataTypeEnum.adVarChar, 4, ADODB.FieldAttributeEnum.adFldIsNullable Or ADODB.FieldAttributeEnum.adFldMayBeNull)
            .Fields.Append("OsnovKPCode", ADODB.DataTypeEnum.adVarChar, 32, ADODB.FieldAttributeEnum.adFldIsNullable Or ADODB.FieldAttributeEnum.adFldMayBeNull)
            .Fields.Append("Vid", ADODB.DataTypeEnum.adVarChar, 3, ADODB.FieldAttributeEnum.adFldIsNullable Or ADODB.FieldAttributeEnum.adFldMayBeNull)
            .Fields.Append("DrzavaCode", ADODB.DataTypeEnum.adVarChar, 3, ADODB.FieldAttributeEnum.adFldIsNullable Or ADODB.FieldAttributeEnum.adFldMayBeNull)
            .Fields.Append("Drzava", ADODB.DataTypeEnum.adVarChar, 3, ADODB.FieldAttributeEnum.adFldIsNullable Or ADODB.FieldAttributeEnum.adFldMayBeNull)
            .Fields.Append("NazivMesta", ADODB.DataTypeEnum.adVarChar, 255, ADODB.FieldAttributeEnum.adFldIsNullable Or ADODB.FieldAttributeEnum.adFldMayBeNull)
            .Fields.Append("PTTBroj", ADODB.DataTypeEnum.adVarChar, 32, ADODB.FieldAttributeEnum.adFldIsNullable Or ADODB.FieldAttributeEnum.adFldMayBeNull)
            .Fields.Append("Ulica", ADODB.DataTypeEnum.adVarChar, 255, ADODB.FieldAttributeEnum.adFldIsNullable Or ADODB.FieldAttributeEnum.adFldMayBeNull)
            .Fields.Append("Broj", ADODB.DataTypeEnum.adVarChar, 255, ADODB.FieldAttributeEnum.adFldIsNullable Or ADODB.FieldAttributeEnum.adFldMayBeNull)
            .Fields.Append("NazivOpstine", ADODB.DataTypeEnum.adVarChar, 255, ADODB.FieldAttributeEnum.adFldIsNullable Or ADODB.FieldAttributeEnum.adFldMayBeNull)
            .Fields.Append("Nosilac", ADODB.DataTypeEnum.adVarChar, 1, ADODB.FieldAttributeEnum.adFldIsNullable Or ADODB.FieldAttributeEnum.adFldMayBeNull)
            .Fields.Append("BZKNosioca", ADODB.DataTypeEnum.adVarChar, 32, ADODB.FieldAttributeEnum.adFldIsNullable Or ADODB.FieldAttributeEnum.adFldMayBeNull)
            .Fields.Append("LBONosioca", ADODB.DataTypeEnum.adVarChar, 32, ADODB.FieldAttributeEnum.adFldIsNullable Or ADODB.FieldAttributeEnum.adFldMayBeNull)
            .Fields.Append("JMBGNosioca", ADODB.DataTypeEnum.adVarChar, 13, ADODB.FieldAttributeEnum.adFldIsNullable Or ADODB.FieldAttributeEnum.adFldMayBeNull)
            .Fields.Append("PrezimeNosioca", ADODB.DataTypeEnum.adVarChar, 255, ADODB.FieldAttributeEnum.adFldIsNullable Or ADODB.FieldAttributeEnum.adFldMayBeNull)
            .Fields.Append("ImeNosioca", ADODB.DataTypeEnum.adVarChar, 255, ADODB.FieldAttributeEnum.adFldIsNullable Or ADODB.FieldAttributeEnum.adFldMayBeNull)
            .Fields.Append("Srodstvo", ADODB.DataTypeEnum.adVarChar, 255, ADODB.FieldAttributeEnum.adFldIsNullable Or ADODB.FieldAttributeEnum.adFldMayBeNull)
            .Fields.Append("MaticniBrojObveznika", ADODB.DataTypeEnum.adVarChar, 13, ADODB.FieldAttributeEnum.adFldIsNullable Or ADODB.FieldAttributeEnum.adFldMayBeNull)
            .Fields.Append("NazivObveznika", ADODB.DataTypeEnum.adVarChar, 255, ADODB.FieldAttributeEnum.adFldIsNullable Or ADODB.FieldAttributeEnum.adFldMayBeNull)
            .Fields.Append("PIBObveznika", ADODB.DataTypeEnum.adVarChar, 15, ADODB.FieldAttributeEnum.adFldIsNullable Or ADODB.FieldAttributeEnum.adFldMayBeNull)
            .Fields.Append("RegBrObveznika", ADODB.DataTypeEnum.adVarChar, 32, ADODB.FieldAttributeEnum.adFldIsNullable Or ADODB.FieldAttributeEnum.adFldMayBeNull)
            .Fields.Append("SifraDelObveznika", ADODB.DataTypeEnum.adVarChar, 255, ADODB.FieldAttributeEnum.adFldIsNullable Or ADODB.FieldAttributeEnum.adFldMayBeNull)
            .Fields.Append("SedisteObveznika", ADODB.DataTypeEnum.adVarChar, 255, ADODB.FieldAttributeEnum.adFldIsNullable Or ADODB.FieldAttributeEnum.adFldMayBeNull)
            .Fields.Append("DatumDo", ADODB.DataTypeEnum.adDate, , ADODB.FieldAttributeEnum.adFldIsNullable Or ADODB.FieldAttributeEnum.adFldMayBeNull)
            .Fields.Append("Trajno", ADODB.DataTypeEnum.adVarChar, 1, ADODB.FieldAttributeEnum.adFldIsNullable Or ADODB.FieldAttributeEnum.adFldMayBeNull)
            .Fields.Append("OverenaDo", ADODB.DataTypeEnum.adDate, , ADODB.FieldAttributeEnum.adFldIsNullable Or ADODB.FieldAttributeEnum.adFldMayBeNull)
            .Fields.Append("DatumOdjave", ADODB.DataTypeEnum.adDate, , ADODB.FieldAttributeEnum.adFldIsNullable Or ADODB.FieldAttributeEnum.adFldMayBeNull)
            .Fields.Append("DatumPonistavanja", ADODB.DataTypeEnum.adDate, , ADODB.FieldAttributeEnum.adFldIsNullable Or ADODB.FieldAttributeEnum.adFldMayBeNull)
            .Fields.Append("UP", ADODB.DataTypeEnum.adVarChar, 255, ADODB.FieldAttributeEnum.adFldIsNullable Or ADODB.FieldAttributeEnum.adFldMayBeNull)
            .Fields.Append("Greska", ADODB.DataTypeEnum.adVarChar, 255, ADODB.FieldAttributeEnum.adFldIsNullable Or ADODB.FieldAttributeEnum.adFldMayBeNull)
            ' A client-side static cursor lets Open run with no connection or source. This creates
            ' an empty, editable recordset built from the appended fields.
            .CursorLocation = ADODB.CursorLocationEnum.adUseClient
            .LockType = ADODB.LockTypeEnum.adLockOptimistic
            .CursorType = ADODB.CursorTypeEnum.adOpenStatic
            .Open()
            ' AddNew creates the only row. Every later assignment in ReadKZO edits this row, and
            ' the Update calls commit it.
            .AddNew()

            ' Runs while every field of the new row is still unset, applying the per-type defaults
            ' before Poreklo is set.
            zrSetDefaultValues(rs)
            .Fields("Poreklo").Value = "CARD"
            rs.Update()
        End With

        'Init CardReader
        ReaderName = ""
        'Connect CArd Reader
        bErr = False
        ' Each stage runs under On Error Resume Next, so a COM failure is read from Err instead of
        ' propagating. On Error GoTo 0 afterwards restores normal exception handling for the code
        ' that follows.
        If bErr = False Then
            On Error Resume Next
            dl = New nstwcsLib.SmartCardService()
            If Err.Number <> 0 Then
                bErr = True
                Dim ERR_MESSAGE As String = "ERROR " & Err.Description
                rs.Fields("StatusZahteva").Value = 2
                ' Greska holds the error number first, then the fixed text for the failed step,
                ' then the library's own message.
                rs.Fields("Greska").Value = Err.Number & " Greška pri instanciranju nstwcsLib.SmartCardService" & Err.Description
                rs.Update()
            End If
            Err.Clear()
            On Error GoTo 0
        End If

        If bErr = False Then
            On Error Resume Next
            ' Both services must exist before any card access: the reader list comes from dl, and
            ' every card read goes through dr.
            dr = New nstwcsLib.DocReadService()
            If Err.Number <> 0 Then
                bErr = True
                Dim ERR_MESSAGE As String = "ERROR " & Err.Description
                rs.Fields("StatusZahteva").Value = 2
                rs.Fields("Greska").Value = Err.Number & " Greška pri instanciranju nstwcsLib.DocReadService" & Err.Description
                rs.Update()
            End If
            Err.Clear()
            On Error GoTo 0
        End If

        If bErr = False Then
            On Error Resume Next
            ' Every listed reader is visited and only the last name is kept, so with several
            ' readers attached the last one ListReaders returns is used. If the list has no
            ' entries, the loop body never runs and ReaderName stays empty when it reaches
            ' InitCard.
            For Each Rdr In dl.ListReaders()
                ReaderName = Rdr
            Next
            If Err.Number <> 0 Then
                bErr = True
                rs.Fields("StatusZahteva").Value = 2
                rs.Fields("Greska").Value = Err.Number & " Reader not present."
                rs.Update()
            End If
            On Error GoTo 0
        End If

        If bErr = False Then
            On Error Resume Next
            ' Opens the card in the chosen reader. Any failure here is reported with the same
            ' insert-card text, so only the error number in Greska tells causes apart.
            dr.InitCard(ReaderName, 1)
            If Err.Number <> 0 Then
                bErr = True
                rs.Fields("StatusZahteva").Value = 2
                rs.Fields("Greska").Value = Err.Number & " Insert card."
                ' Called again after the error fields are set. It only rewrites null or empty
                ' values and numbers that read as zero, so StatusZahteva 2 and the Greska text
                ' survive it.
                zrSetDefaultValues(rs)
                rs.Update()
            End If
            On Error GoTo 0
        End If

        'Read data on smart card and fill the form fields with specific data
        If bErr = False Then
            On Error Resume Next
            ' The four block reads run back to back under Resume Next, so a failure in one does
            ' not stop the others. Any failure leaves Err.Number non-zero, and the single check
            ' below then treats the whole read as failed and stores no card data.
            DocData = dr.ReadZKDocumentData()
            PersoDataVar = dr.ReadZKVariablePersoData()
            PersoDataFix = dr.ReadZKFixedPersoData()
            AdminData = dr.ReadZKVariableAdminData()
            If Err.Number <> 0 Then
                bErr = True
                rs.Fields("StatusZahteva").Value = 2
                rs.Fields("Greska").Value = Err.Number & " Insert card."
                zrSetDefaultValues(rs)
                rs.Update()
            Else
            Err.Clear()

            ' Reached only when all four blocks were read. Resume Next is still active for the
            ' whole mapping, so an exception while copying one value skips only that statement,
            ' and the final Update still runs.
            rs.Fields("StatusZahteva").Value = 1
            InsurerName = DocData.InsurerName
            ' InsurerName and InsurerLatin serve as scratch variables for every transliterated
            ' value below, not only for insurer data.
            InsurerLatin = Cyr2Lat(InsurerName)
            ' Osiguravac is always the fixed code RFZO, while the insurer's display name comes
            ' from the card's document block.
            rs.Fields("Osiguravac").Value = "RFZO"
            ' Left cuts a value to its field width: a 300-character name keeps its first 255
            ' characters, and a shorter one is unchanged.
            rs.Fields("NazivOsiguravaca").Value = Left(InsurerLatin, 255)
            ' BZK, LBO and JMBG are copied as read, without transliteration or truncation.
            rs.Fields("BZK").Value = AdminData.CardID
            rs.Fields("LBO").Value = PersoDataFix.InsurantNumber
            rs.Fields("JMBG").Value = AdminData.IDNumber
            rs.Fields("Prezime").Value = Left(PersoDataFix.LastNameLatin, 255)
            rs.Fields("Ime").Value = Left(PersoDataFix.FirstNameLatin, 255)


            ' Optional card values are guarded by their Specified flags. When a flag is false, the
            ' field keeps its default.
            If AdminData.ParentNameLatinSpecified Then rs.Fields("ImeRoditelja").Value = Left(AdminData.ParentNameLatin, 255)
            ' IsDate guards the assignment, so a value it rejects leaves DatumRodjenja at its
            ' default. A stored value equal to the date parsed from the first literal is replaced
            ' by the date from the second, so that day never reaches the result. CDate parses both
            ' literals with the current culture's date settings.
            If IsDate(PersoDataFix.DateOfBirth) Then
                rs.Fields("DatumRodjenja").Value = PersoDataFix.DateOfBirth
                If rs.Fields("DatumRodjenja").Value = CDate("31.12.1899") Then
                    rs.Fields("DatumRodjenja").Value = CDate("01.01.1900")
                End If
            End If
            ' Only the first character of the gender value is kept, which fits the one-character
            ' Pol field.
            rs.Fields("Pol").Value = Left(AdminData.Gender, 1)
            InsurerName = AdminData.InsurerBranch
            InsurerLatin = Left(Cyr2Lat(InsurerName), 255)
            rs.Fields("NazivFilijale").Value = InsurerLatin
            InsurerName = AdminData.InsurerOffice
            InsurerLatin = Left(Cyr2Lat(InsurerName), 255)
            rs.Fields("NazivIspostave").Value = InsurerLatin
            InsurerName = AdminData.BookletIssuerCode
            ' The booklet issuer code is transliterated and cut to 32 characters, the width of
            ' IzdavacCode.
            InsurerLatin = Left(Cyr2Lat(InsurerName), 32)
            rs.Fields("IzdavacCode").Value = InsurerLatin
            'Osnov Prava Zdrastvene Zastite
            Dim sOKP As String = Left(AdminData.InsuranceBasisRZZOCode, 32)
            ' The card's insurance basis code, cut to 32 characters, is stored unchanged in
            ' OsnovKPCode. The same value is the lookup key for rsKZOOKP just below.
            rs.Fields("OsnovKPCode").Value = sOKP
            ' Selects the mapping row for the card's code that is valid today: VaziOd on or before
            ' today, and VaziDo either after today or null. Doubling single quotes keeps a quote
            ' inside the card value from ending the literal. The dates go between # delimiters, in
            ' the current culture's short date format. Setting Filter replaces whatever filter the
            ' previous call left on this shared recordset.
            rsKZOOKP.Filter = "(KZOO = '" & Replace(sOKP, "'", "''") & "' AND VaziOd<=#" & DateTime.Today.ToShortDateString & "# AND VaziDo>#" & DateTime.Today.ToShortDateString & "#) OR (KZOO = '" & Replace(sOKP, "'", "''") & "' AND VaziOd<=#" & DateTime.Today.ToShortDateString & "# AND VaziDo = null)"
            ' After the filter is set, the recordset sits on the first matching row, and its
            ' OsnovKP is copied. With no match, BOF and EOF are both true and OsnovKP keeps its
            ' default. Example: card code 105 matches the row mapping 105 to 1710, so OsnovKP
            ' becomes 1710. Code 103, which is absent from the table, leaves OsnovKP unchanged.
            If Not (rsKZOOKP.BOF Or rsKZOOKP.EOF) Then rs.Fields("OsnovKP").Value = rsKZOOKP.Fields("OsnovKP").Value
            '------------- POC osiguranje bez participacije
            If AdminData.ParticipationFreeBecauseSpecified Then
                InsurerName = AdminData.ParticipationFreeBecause
                InsurerLatin = Cyr2Lat(InsurerName)
                ' Vid receives the first three transliterated characters of the exemption value,
                ' and only when the card specifies one.
                rs.Fields("Vid").Value = Left(InsurerLatin, 3)
            End If
            '------------- KRAJ osiguranje bez participacije
            'Mesto prebivalista
            InsurerName = AdminData.Place
            ' Place and municipality are always written, while the post number is written only
            ' when the card specifies it.
            InsurerLatin = Cyr2Lat(InsurerName)
            rs.Fields("NazivMesta").Value = Left(InsurerLatin, 255)
            If AdminData.PostNumberSpecified Then
                InsurerName = AdminData.PostNumber
                InsurerLatin = Cyr2Lat(InsurerName)
                rs.Fields("PTTBroj").Value = Left(InsurerLatin, 32)
            End If
            InsurerName = AdminData.Municipality
            InsurerLatin = Cyr2Lat(InsurerName)
            rs.Fields("NazivOpstine").Value = Left(InsurerLatin, 255)
            'Ulica i broj
            InsurerName = AdminData.Street
            InsurerLatin = Cyr2Lat(InsurerName)
            ' Street and house number each pass through Cyr2Lat and are cut to 255 characters.
            rs.Fields("Ulica").Value = Left(InsurerLatin, 255)
            InsurerName = AdminData.Number
            InsurerLatin = Cyr2Lat(InsurerName)
            rs.Fields("Broj").Value = Left(InsurerLatin, 255)
            '------------- POC nosilac
            If AdminData.CarrierIdNumberSpecified Then
                ' The presence of a carrier ID number decides Nosilac: it is N when the ID is
                ' present, and the carrier fields are then filled from whichever optional values
                ' exist. Without a carrier ID, Nosilac is D and every carrier field keeps its
                ' default.
                rs.Fields("Nosilac").Value = "N"
                ' JMBGNosioca is cut to its 13-character width, while LBONosioca is copied as
                ' read.
                rs.Fields("JMBGNosioca").Value = Left(AdminData.CarrierIdNumber, 13)
                If AdminData.CarrierInsurantNumberSpecified Then rs.Fields("LBONosioca").Value = AdminData.CarrierInsurantNumber
                If AdminData.CarrierLastNameLatinSpecified Then
                    InsurerName = AdminData.CarrierLastNameLatin
                    InsurerLatin = Cyr2Lat(InsurerName)
                    rs.Fields("PrezimeNosioca").Value = Left(InsurerLatin, 255)
                End If
                If AdminData.CarrierFirstNameLatinSpecified Then
                    InsurerName = AdminData.CarrierFirstNameLatin
                    InsurerLatin = Cyr2Lat(InsurerName)
                    rs.Fields("ImeNosioca").Value = Left(InsurerLatin, 255)
                End If
                If AdminData.CarrierRelationshipSpecified Then
                    InsurerName = AdminData.CarrierRelationship
                    InsurerLatin = Cyr2Lat(InsurerName)
                    rs.Fields("Srodstvo").Value = Left(InsurerLatin, 255)
                End If
            Else
                rs.Fields("Nosilac").Value = "D"
            End If
            '------------- KRAJ nosilac
            '------------- POC Poslodavac
            If AdminData.TaxpayerIdNumberSpecified Then
                ' Employer block: the two identification numbers and the activity code are taken
                ' only when specified, while name and residence are always written. Each value is
                ' transliterated and cut to its width: 13 for MaticniBrojObveznika and 15 for
                ' PIBObveznika.
                InsurerName = AdminData.TaxpayerIdNumber
                InsurerLatin = Cyr2Lat(InsurerName)
                rs.Fields("MaticniBrojObveznika").Value = Left(InsurerLatin, 13)
            End If
            InsurerName = AdminData.TaxpayerName
            InsurerLatin = Cyr2Lat(InsurerName)
            rs.Fields("NazivObveznika").Value = Left(InsurerLatin, 255)
            If AdminData.TaxpayerNumberSpecified Then
                InsurerName = AdminData.TaxpayerNumber
                InsurerLatin = Cyr2Lat(InsurerName)
                rs.Fields("PIBObveznika").Value = Left(InsurerLatin, 15)
            End If
            If AdminData.TaxpayerActivityCodeSpecified Then
                InsurerName = AdminData.TaxpayerActivityCode
                InsurerLatin = Cyr2Lat(InsurerName)
                rs.Fields("SifraDelObveznika").Value = Left(InsurerLatin, 255)
            End If
            InsurerName = AdminData.TaxpayerResidence
            InsurerLatin = Cyr2Lat(InsurerName)
            rs.Fields("SedisteObveznika").Value = Left(InsurerLatin, 255)
            '------------- KRAJ Poslodavac
            'Register verification
            If PersoDataVar.DateOfExpirySpecified Then
                'ja dobijam 31.12.1899 ovo je error u bazi podataka
                If IsDate(PersoDataVar.DateOfExpiry) Then
                    ' OverenaDo gets the same IsDate check and date replacement as DatumRodjenja,
                    ' but only when the card marks the expiry date as specified.
                    rs.Fields("OverenaDo").Value = PersoDataVar.DateOfExpiry
                    If rs.Fields("OverenaDo").Value = CDate("31.12.1899") Then
                        rs.Fields("OverenaDo").Value = CDate("01.01.1900")
                    End If
                End If
            End If
            ' Trajno and DrzavaCode are copied without transliteration or truncation.
            rs.Fields("Trajno").Value = PersoDataVar.Permanent
            rs.Fields("DrzavaCode").Value = AdminData.CountryCode
            rs.Fields("UP").Value = ""
            ' One Update commits all mapped values. Because Resume Next is active, it runs even if
            ' some assignments above failed.
            rs.Update()
            End If
            On Error GoTo 0
        End If
        ' Returned on success and on failure alike; callers tell the outcomes apart through
        ' StatusZahteva and Greska.
        Return rs

    End Function

    ''' <summary>
    ''' Normalizes empty values in every updatable field of the current row according to its data
    ''' type, leaves other values alone, and always returns 0. The caller must call Update to commit
    ''' the changes. Resume Next suppresses errors on any field, so one field that cannot be read or
    ''' written does not stop the rest.
    ''' </summary>
    Private Function zrSetDefaultValues(ByVal rs As ADODB.Recordset, Optional ByVal NonEditFields As String = "") As Long
        Dim basic As ADODB.Field
        Dim lIdx As Integer

        NonEditFields = UCase(";" & NonEditFields & ";")

        On Error Resume Next

        For lIdx = 0 To rs.Fields.Count - 1
            basic = rs.Fields.Item(lIdx)
            ' Integer division followed by Mod 2 isolates a single attribute bit: dividing by 4
            ' tests adFldUpdatable (4), and dividing by 8 tests adFldUnknownUpdatable (8).
            ' Example: attributes 100 (adFldMayBeNull 64 + adFldIsNullable 32 + adFldUpdatable 4)
            ' give 100 \ 4 = 25, and 25 Mod 2 = 1, so the field is processed.
            If (basic.Attributes \ 4) Mod 2 = 1 Or (basic.Attributes \ 8) Mod 2 = 1 Then
                Select Case basic.Type
                    ' String types: a null or empty value becomes an empty string.
                    Case ADODB.DataTypeEnum.adBSTR, ADODB.DataTypeEnum.adChar, ADODB.DataTypeEnum.adWChar, ADODB.DataTypeEnum.adVarChar, ADODB.DataTypeEnum.adLongVarChar, ADODB.DataTypeEnum.adVarWChar, ADODB.DataTypeEnum.adLongVarWChar
                        If String.IsNullOrEmpty(basic.Value) Then
                            basic.Value = ""
                        End If
                    ' Numeric types: a null or empty value becomes 0, and Exit Select skips the
                    ' Val test that follows.
                    Case ADODB.DataTypeEnum.adSmallInt, ADODB.DataTypeEnum.adInteger, ADODB.DataTypeEnum.adSingle, ADODB.DataTypeEnum.adDouble, ADODB.DataTypeEnum.adCurrency, ADODB.DataTypeEnum.adDecimal, ADODB.DataTypeEnum.adTinyInt, ADODB.DataTypeEnum.adBigInt, ADODB.DataTypeEnum.adNumeric, ADODB.DataTypeEnum.adVarNumeric
                        If String.IsNullOrEmpty(basic.Value) Then
                            basic.Value = 0
                            Exit Select
                        End If

                        ' Val reads the leading number of the value's text, so any value it reads
                        ' as 0 is rewritten as 0, while a value such as 2 stays as it is.
                        If Val(basic.Value) = 0 Then basic.Value = 0
                    Case ADODB.DataTypeEnum.adDate, ADODB.DataTypeEnum.adFileTime, ADODB.DataTypeEnum.adDBDate, ADODB.DataTypeEnum.adDBTime, ADODB.DataTypeEnum.adDBTimeStamp
                        ' Date types: a value whose text is 00:00:00, or that is null or empty, is
                        ' cleared to DBNull, so a bare midnight time counts as no date.
                        If basic.Value = "00:00:00" Or String.IsNullOrEmpty(basic.Value) Then basic.Value = DBNull.Value
                End Select
            End If
            ' Drops the reference to the current Field before the next iteration.
            basic = Nothing
        Next

        On Error GoTo 0

        Return 0
    End Function

    ''' <summary>
    ''' Builds the in-memory KZOO-to-OsnovKP table that ReadKZO filters. Each row sets KZOO, OsnovKP
    ''' and VaziOd, but VaziDo is never assigned, so every row has a null end date. This means every
    ''' row falls under the second half of ReadKZO's filter from its VaziOd onward. Each KZOO code
    ''' appears exactly once, so at most one row can match a card code.
    ''' </summary>
    Sub New()
        With rsKZOOKP
            .Fields.Append("KZOO", ADODB.DataTypeEnum.adVarChar, 4, ADODB.FieldAttributeEnum.adFldIsNullable Or ADODB.FieldAttributeEnum.adFldMayBeNull)
            .Fields.Append("OsnovKP", ADODB.DataTypeEnum.adVarChar, 4, ADODB.FieldAttributeEnum.adFldIsNullable Or ADODB.FieldAttributeEnum.adFldMayBeNull)
            .Fields.Append("VaziOd", ADODB.DataTypeEnum.adDate, , ADODB.FieldAttributeEnum.adFldIsNullable Or ADODB.FieldAttributeEnum.adFldMayBeNull)
            .Fields.Append("VaziDo", ADODB.DataTypeEnum.adDate, , ADODB.FieldAttributeEnum.adFldIsNullable Or ADODB.FieldAttributeEnum.adFldMayBeNull)
            ' Uses the same client-side, connectionless setup as the result recordset in ReadKZO,
            ' so the table lives only in memory and supports Filter.
            .CursorLocation = ADODB.CursorLocationEnum.adUseClient
            .CursorType = ADODB.CursorTypeEnum.adOpenStatic
            .LockType = ADODB.LockTypeEnum.adLockOptimistic
            .Open()
            ' Each entry is an AddNew, three field assignments and an Update. Adding a code means
            ' repeating that group with a new KZOO value, and keeping KZOO unique keeps the lookup
            ' to one row.
            .AddNew()
            .Fields("KZOO").Value = "101"
            .Fields("OsnovKP").Value = "1010"
            ' CDate parses every VaziOd literal with the current culture's date settings.
            .Fields("VaziOd").Value = CDate("01.10.2010")
            .Update()
            .AddNew()
            .Fields("KZOO").Value = "102"
            .Fields("OsnovKP").Value = "1011"
            .Fields("VaziOd").Value = CDate("01.10.2010")
            .Update()
            .AddNew()
            .Fields("KZOO").Value = "104"
            .Fields("OsnovKP").Value = "1014"
            .Fields("VaziOd").Value = CDate("01.10.2010")
            .Update()
            .AddNew()
            .Fields("KZOO").Value = "105"
            .Fields("OsnovKP").Value = "1710"
            .Fields("VaziOd").Value = CDate("01.10.2010")
            .Update()
            .AddNew()
            .Fields("KZOO").Value = "106"
            .Fields("OsnovKP").Value = "1711"
            .Fields("VaziOd").Value = CDate("01.10.2010")
            .Update()
            .AddNew()
            .Fields("KZOO").Value = "108"
            .Fields("OsnovKP").Value = "1017"
            .Fields("VaziOd").Value = CDate("01.10.2010")
            .Update()
            .AddNew()
            .Fields("KZOO").Value = "109"
            .Fields("OsnovKP").Value = "1015"
            .Fields("VaziOd").Value = CDate("01.10.2010")
            .Update()
            .AddNew()
            .Fields("KZOO").Value = "110"
            .Fields("OsnovKP").Value = "1013"
            .Fields("VaziOd").Value = CDate("01.10.2010")
            .Update()
            .AddNew()
            .Fields("KZOO").Value = "112"
            .Fields("OsnovKP").Value = "1020"
            .Fields("VaziOd").Value = CDate("01.10.2010")
            .Update()
            .AddNew()
            .Fields("KZOO").Value = "113"
            .Fields("OsnovKP").Value = "1610"
            .Fields("VaziOd").Value = CDate("01.10.2010")
            .Update()
            .AddNew()
            .Fields("KZOO").Value = "114"
            .Fields("OsnovKP").Value = "1611"
            .Fields("VaziOd").Value = CDate("01.10.2010")
            .Update()
            .AddNew()
            .Fields("KZOO").Value = "115"
            .Fields("OsnovKP").Value = "1111"
            .Fields("VaziOd").Value = CDate("01.10.2010")
            .Update()
            .AddNew()
            .Fields("KZOO").Value = "116"
            .Fields("OsnovKP").Value = "1110"
            .Fields("VaziOd").Value = CDate("01.10.2010")
            .Update()
            .AddNew()
            .Fields("KZOO").Value = "117"
            .Fields("OsnovKP").Value = "1018"
            .Fields("VaziOd").Value = CDate("01.10.2010")
            .Update()
            .AddNew()
            .Fields("KZOO").Value = "120"
            .Fields("OsnovKP").Value = "2110"
            .Fields("VaziOd").Value = CDate("01.10.2010")
            .Update()
            .AddNew()
            .Fields("KZOO").Value = "124"
            .Fields("OsnovKP").Value = "1912"
            .Fields("VaziOd").Value = CDate("01.01.2013")
            .Update()
            .AddNew()
            .Fields("KZOO").Value = "125"
            .Fields("OsnovKP").Value = "1612"
            .Fields("VaziOd").Value = CDate("01.01.2013")
            .Update()
            .AddNew()
            .Fields("KZOO").Value = "126"
            .Fields("OsnovKP").Value = "1016"
            .Fields("VaziOd").Value = CDate("24.09.2013")
            .Update()


            ' Codes in the 200 range map many-to-one: most of them share OsnovKP 1311 or 1312.
            .AddNew()
            .Fields("KZOO").Value = "201"
            .Fields("OsnovKP").Value = "1311"
            .Fields("VaziOd").Value = CDate("01.10.2010")
            .Update()
            .AddNew()
            .Fields("KZOO").Value = "202"
            .Fields("OsnovKP").Value = "1311"
            .Fields("VaziOd").Value = CDate("01.10.2010")
            .Update()
            .AddNew()
            .Fields("KZOO").Value = "203"
            .Fields("OsnovKP").Value = "1312"
            .Fields("VaziOd").Value = CDate("01.10.2010")
            .Update()
            .AddNew()
            .Fields("KZOO").Value = "204"
            .Fields("OsnovKP").Value = "1311"
            .Fields("VaziOd").Value = CDate("01.10.2010")
            .Update()
            .AddNew()
            .Fields("KZOO").Value = "205"
            .Fields("OsnovKP").Value = "1311"
            .Fields("VaziOd").Value = CDate("01.10.2010")
            .Update()
            .AddNew()
            .Fields("KZOO").Value = "206"
            .Fields("OsnovKP").Value = "1310"
            .Fields("VaziOd").Value = CDate("01.10.2010")
            .Update()
            .AddNew()
            .Fields("KZOO").Value = "207"
            .Fields("OsnovKP").Value = "1010"
            .Fields("VaziOd").Value = CDate("01.10.2010")
            .Update()
            .AddNew()
            .Fields("KZOO").Value = "208"
            .Fields("OsnovKP").Value = "1311"
            .Fields("VaziOd").Value = CDate("01.10.2010")
            .Update()
            .AddNew()
            .Fields("KZOO").Value = "209"
            .Fields("OsnovKP").Value = "1311"
            .Fields("VaziOd").Value = CDate("01.10.2010")
            .Update()
            .AddNew()
            ' From here on KZOO is assigned as an integer rather than a string, and ADO stores it
            ' as text in the four-character varchar field.
            .Fields("KZOO").Value = 210
            .Fields("OsnovKP").Value = "1312"
            .Fields("VaziOd").Value = CDate("01.10.2010")
            .Update()
            .AddNew()
            .Fields("KZOO").Value = 211
            .Fields("OsnovKP").Value = "1312"
            .Fields("VaziOd").Value = CDate("01.10.2010")
            .Update()
            .AddNew()
            .Fields("KZOO").Value = 212
            .Fields("OsnovKP").Value = "1311"
            .Fields("VaziOd").Value = CDate("01.10.2010")
            .Update()
            .AddNew()
            .Fields("KZOO").Value = 213
            .Fields("OsnovKP").Value = "1311"
            .Fields("VaziOd").Value = CDate("01.10.2010")
            .Update()
            .AddNew()
            .Fields("KZOO").Value = 214
            .Fields("OsnovKP").Value = "1311"
            .Fields("VaziOd").Value = CDate("01.10.2010")
            .Update()
            .AddNew()
            .Fields("KZOO").Value = 215
            .Fields("OsnovKP").Value = "1312"
            .Fields("VaziOd").Value = CDate("01.10.2010")
            .Update()
            .AddNew()
            .Fields("KZOO").Value = 216
            .Fields("OsnovKP").Value = "1313"
            .Fields("VaziOd").Value = CDate("01.10.2010")
            .Update()
            .AddNew()
            .Fields("KZOO").Value = 217
            .Fields("OsnovKP").Value = "1312"
            .Fields("VaziOd").Value = CDate("01.01.2013")
            .Update()
            .AddNew()
            .Fields("KZOO").Value = 218
            .Fields("OsnovKP").Value = "1311"
            .Fields("VaziOd").Value = CDate("01.10.2010")
            .Update()
            .AddNew()
            .Fields("KZOO").Value = 219
            .Fields("OsnovKP").Value = "1314"
            .Fields("VaziOd").Value = CDate("01.10.2010")
            .Update()
            .AddNew()
            .Fields("KZOO").Value = 220
            .Fields("OsnovKP").Value = "1314"
            .Fields("VaziOd").Value = CDate("01.10.2010")
            .Update()
            .AddNew()
            .Fields("KZOO").Value = 221
            .Fields("OsnovKP").Value = "1612"
            .Fields("VaziOd").Value = CDate("01.10.2010")
            .Update()
            .AddNew()
            .Fields("KZOO").Value = 222
            .Fields("OsnovKP").Value = "1612"
            .Fields("VaziOd").Value = CDate("01.10.2010")
            .Update()
            .AddNew()
            .Fields("KZOO").Value = 224
            .Fields("OsnovKP").Value = "1111"
            .Fields("VaziOd").Value = CDate("01.10.2010")
            .Update()


            ' Codes in the 300 range map to 1410, except 308, which maps to 1411.
            .AddNew()
            .Fields("KZOO").Value = 302
            .Fields("OsnovKP").Value = "1410"
            .Fields("VaziOd").Value = CDate("01.10.2010")
            .Update()
            .AddNew()
            .Fields("KZOO").Value = 303
            .Fields("OsnovKP").Value = "1410"
            .Fields("VaziOd").Value = CDate("01.10.2010")
            .Update()
            .AddNew()
            .Fields("KZOO").Value = 304
            .Fields("OsnovKP").Value = "1410"
            .Fields("VaziOd").Value = CDate("01.10.2010")
            .Update()
            .AddNew()
            .Fields("KZOO").Value = 306
            .Fields("OsnovKP").Value = "1410"
            .Fields("VaziOd").Value = CDate("01.10.2010")
            .Update()
            .AddNew()
            .Fields("KZOO").Value = 307
            .Fields("OsnovKP").Value = "1410"
            .Fields("VaziOd").Value = CDate("01.10.2010")
            .Update()
            .AddNew()
            .Fields("KZOO").Value = 308
            .Fields("OsnovKP").Value = "1411"
            .Fields("VaziOd").Value = CDate("01.10.2010")
            .Update()
            .AddNew()
            .Fields("KZOO").Value = 309
            .Fields("OsnovKP").Value = "1410"
            .Fields("VaziOd").Value = CDate("01.01.2013")
            .Update()

            .AddNew()
            ' 401 and 402 map to 1210 and 1213. After them, 411 through 423 map in step to 1810
            ' through 1822, so each step of one in KZOO is one step in OsnovKP.
            .Fields("KZOO").Value = 401
            .Fields("OsnovKP").Value = "1210"
            .Fields("VaziOd").Value = CDate("01.10.2010")
            .Update()
            .AddNew()
            .Fields("KZOO").Value = 402
            .Fields("OsnovKP").Value = "1213"
            .Fields("VaziOd").Value = CDate("01.10.2010")
            .Update()
            .AddNew()
            .Fields("KZOO").Value = 411
            .Fields("OsnovKP").Value = "1810"
            .Fields("VaziOd").Value = CDate("01.10.2010")
            .Update()
            .AddNew()
            .Fields("KZOO").Value = 412
            .Fields("OsnovKP").Value = "1811"
            .Fields("VaziOd").Value = CDate("01.10.2010")
            .Update()
            .AddNew()
            .Fields("KZOO").Value = 413
            .Fields("OsnovKP").Value = "1812"
            .Fields("VaziOd").Value = CDate("01.10.2010")
            .Update()
            .AddNew()
            .Fields("KZOO").Value = 414
            .Fields("OsnovKP").Value = "1813"
            .Fields("VaziOd").Value = CDate("01.10.2010")
            .Update()
            .AddNew()
            .Fields("KZOO").Value = 415
            .Fields("OsnovKP").Value = "1814"
            .Fields("VaziOd").Value = CDate("01.10.2010")
            .Update()
            .AddNew()
            .Fields("KZOO").Value = 416
            .Fields("OsnovKP").Value = "1815"
            .Fields("VaziOd").Value = CDate("01.10.2010")
            .Update()
            .AddNew()
            .Fields("KZOO").Value = 417
            .Fields("OsnovKP").Value = "1816"
            .Fields("VaziOd").Value = CDate("01.10.2010")
            .Update()
            .AddNew()
            .Fields("KZOO").Value = 418
            .Fields("OsnovKP").Value = "1817"
            .Fields("VaziOd").Value = CDate("01.10.2010")
            .Update()
            .AddNew()
            .Fields("KZOO").Value = 419
            .Fields("OsnovKP").Value = "1818"
            .Fields("VaziOd").Value = CDate("01.10.2010")
            .Update()
            .AddNew()
            .Fields("KZOO").Value = 420
            .Fields("OsnovKP").Value = "1819"
            .Fields("VaziOd").Value = CDate("01.10.2010")
            .Update()
            .AddNew()
            .Fields("KZOO").Value = 421
            .Fields("OsnovKP").Value = "1820"
            .Fields("VaziOd").Value = CDate("01.10.2010")
            .Update()
            .AddNew()
            .Fields("KZOO").Value = 422
            .Fields("OsnovKP").Value = "1821"
            .Fields("VaziOd").Value = CDate("01.04.2013")
            .Update()
            .AddNew()
            .Fields("KZOO").Value = 423
            .Fields("OsnovKP").Value = "1822"
            .Fields("VaziOd").Value = CDate("01.04.2013")
            .Update()


            .AddNew()
            ' 431, 432 and 434 follow the same offset pattern onto 1910, 1911 and 1913.
            .Fields("KZOO").Value = 431
            .Fields("OsnovKP").Value = "1910"
            .Fields("VaziOd").Value = CDate("01.10.2010")
            .Update()
            .AddNew()
            .Fields("KZOO").Value = 432
            .Fields("OsnovKP").Value = "1911"
            .Fields("VaziOd").Value = CDate("01.10.2010")
            .Update()
            .AddNew()
            .Fields("KZOO").Value = 434
            .Fields("OsnovKP").Value = "1913"
            .Fields("VaziOd").Value = CDate("01.10.2010")
            .Update()

            .AddNew()
            ' 441 through 451 map onto 1510 through 1519 with 443 skipped: 442 maps to 1511, and
            ' 444 continues at 1512.
            .Fields("KZOO").Value = 441
            .Fields("OsnovKP").Value = "1510"
            .Fields("VaziOd").Value = CDate("01.10.2010")
            .Update()
            .AddNew()
            .Fields("KZOO").Value = 442
            .Fields("OsnovKP").Value = "1511"
            .Fields("VaziOd").Value = CDate("01.10.2010")
            .Update()
            .AddNew()
            .Fields("KZOO").Value = 444
            .Fields("OsnovKP").Value = "1512"
            .Fields("VaziOd").Value = CDate("01.10.2010")
            .Update()
            .AddNew()
            .Fields("KZOO").Value = 445
            .Fields("OsnovKP").Value = "1513"
            .Fields("VaziOd").Value = CDate("01.10.2010")
            .Update()
            .AddNew()
            .Fields("KZOO").Value = 446
            .Fields("OsnovKP").Value = "1514"
            .Fields("VaziOd").Value = CDate("01.10.2010")
            .Update()
            .AddNew()
            .Fields("KZOO").Value = 447
            .Fields("OsnovKP").Value = "1515"
            .Fields("VaziOd").Value = CDate("01.10.2010")
            .Update()
            .AddNew()
            .Fields("KZOO").Value = 448
            .Fields("OsnovKP").Value = "1516"
            .Fields("VaziOd").Value = CDate("01.10.2010")
            .Update()
            .AddNew()
            .Fields("KZOO").Value = 449
            .Fields("OsnovKP").Value = "1517"
            .Fields("VaziOd").Value = CDate("01.10.2010")
            .Update()
            .AddNew()
            .Fields("KZOO").Value = 450
            .Fields("OsnovKP").Value = "1518"
            .Fields("VaziOd").Value = CDate("01.10.2010")
            .Update()
            .AddNew()
            .Fields("KZOO").Value = 451
            .Fields("OsnovKP").Value = "1519"
            .Fields("VaziOd").Value = CDate("01.10.2010")
            .Update()

            .AddNew()
            ' 461 and 462 map to 1713 and 1714.
            .Fields("KZOO").Value = 461
            .Fields("OsnovKP").Value = "1713"
            .Fields("VaziOd").Value = CDate("01.10.2010")
            .Update()
            .AddNew()
            .Fields("KZOO").Value = 462
            .Fields("OsnovKP").Value = "1714"
            .Fields("VaziOd").Value = CDate("01.10.2010")
            .Update()

            .AddNew()
            ' The 500-range codes reuse existing targets: 501 shares 1210 with 401, and 502 shares
            ' 1111 with 115 and 224. Their VaziOd is later than most other rows.
            .Fields("KZOO").Value = 501
            .Fields("OsnovKP").Value = "1210"
            .Fields("VaziOd").Value = CDate("07.08.2013")
            .Update()
            .AddNew()
            .Fields("KZOO").Value = 502
            .Fields("OsnovKP").Value = "1111"
            .Fields("VaziOd").Value = CDate("07.08.2013")
            .Update()
        End With
    End Sub
    ''' <summary>
    ''' Converts SourceData from UTF-16 to the code page named by CharSet using Encoding.Convert.
    ''' Encoding.GetEncoding throws ArgumentException when CharSet names no known encoding.
    ''' </summary>
    Private Function EncodeString(ByRef SourceData As String, ByRef CharSet As String) As String
        'Code String from Unicode to specified code page, defined by MIBS
        Dim byBuffEnc As Byte() = System.Text.Encoding.Unicode.GetBytes(SourceData)
        Dim converted As Byte()
        Dim l As Long
        Dim enc As System.Text.Encoding = System.Text.Encoding.GetEncoding(CharSet)
        Dim S As String = ""

        converted = System.Text.Encoding.Convert(System.Text.Encoding.Unicode, enc, byBuffEnc)
        S = enc.GetString(converted)

        Dim encASCII As System.Text.Encoding = System.Text.Encoding.ASCII
        Dim encUTF32 As System.Text.Encoding = System.Text.Encoding.UTF32
        Dim byBuffUTF32 As Byte() = encUTF32.GetBytes(SourceData)
        Dim convertedASCII As Byte() = System.Text.Encoding.Convert(encUTF32, encASCII, byBuffUTF32)
        Dim uChar(encASCII.GetCharCount(convertedASCII, 0, convertedASCII.Length) - 1) As Char
        encASCII.GetChars(convertedASCII, 0, convertedASCII.Length, uChar, 0)

        Dim sASCII As String = New String(uChar)


        For l = LBound(converted) To UBound(converted)
            S = S & Chr(converted(l))
        Next

        EncodeString = S

    End Function

    ''' <summary>
    ''' Transliterates Serbian Cyrillic to Latin by calling Replace once for each letter in two
    ''' parallel lists. The lists must keep the same length and order, because Cyr(i) maps to
    ''' Lat(i). Replace compares case-sensitively by default, so each letter has separate uppercase
    ''' and lowercase entries. Three letters become digraphs written fully in capitals in their
    ''' uppercase form, so Љуба becomes LJuba. Characters outside the list pass through unchanged.
    ''' </summary>
    Private Function Cyr2Lat(ByVal sText As String) As String
        Dim Cyr() As String, Lat() As String, i As Long
        Cyr = Split("А;а;Б;б;В;в;Г;г;Д;д;Ђ;ђ;Е;е;Ж;ж;З;з;И;и;Ј;ј;К;к;Л;л;Љ;љ;М;м;Н;н;Њ;њ;О;о;П;п;Р;р;С;с;Т;т;Ћ;ћ;У;у;Ф;ф;Х;х;Ц;ц;Ч;ч;Џ;џ;Ш;ш", ";")
        Lat = Split("A;a;B;b;V;v;G;g;D;d;Đ;đ;E;e;Ž;ž;Z;z;I;i;J;j;K;k;L;l;LJ;lj;M;m;N;n;NJ;nj;O;o;P;p;R;r;S;s;T;t;Ć;ć;U;u;F;f;H;h;C;c;Č;č;DŽ;dž;Š;š", ";")

        Cyr2Lat = sText 'Ako u textu nema cirilicnih slova vraca isti text
        ' The order of the passes does not change the result, because no Latin replacement
        ' contains a Cyrillic letter that a later pass could rewrite.
        For i = LBound(Cyr) To UBound(Cyr)
            Cyr2Lat = Replace(Cyr2Lat, Cyr(i), Lat(i))
        Next
    End Function


End Class
