''' <summary>
''' The conversion steps, each run as Convert runs it, on the stand-in databases.
''' </summary>
Public Class ConvertTests

    Private ReadOnly frm As frmMain

    ''' <summary>
    ''' xUnit builds a new instance for every test, so the reset and a fresh form come before each
    ''' one.
    ''' </summary>
    Public Sub New()
        ResetDatabases()
        frm = Form()
    End Sub

    <Fact>
    Public Sub CustomersComeFromTheAddressBookAndHouseAccounts()
        Exec(SourceDb, "INSERT INTO ADDRESSBOOK (ID, NAME, ADDRESS1, CITY, STATE, POSTALCODE, ABBREVIATION, ACTIVE) VALUES (1, 'ACME TITLE', '1 Main St', 'Columbus', 'Ohio', '43215', 'ACME', 1), (2, 'OLD TITLE', '', '', '', '', 'OLD', 0)")
        Exec(SourceDb, "INSERT INTO HOUSEACCOUNT (ID, NAME, STATE, PREPAY, CREDITLIMIT, PHONENUMBER, EMAIL, ACTIVE) VALUES (7, 'PREPAID LLC', 'OH', 1, 0, '555-1000', 'a@b.c', 1), (8, 'CHARGE INC', 'OH', 0, 100, '', '', 1)")
        ' A step that runs without problems reports the single line ': Done'.
        Assert.Equal({": Done"}, RunConvert(frm, frm.chkCust))
        ' The inactive OLD TITLE is not copied. Address-book rows take ABBREVIATION as ExternalID
        ' and house accounts their ID. The house account with PREPAY 0 gets Credit 1, while the
        ' prepaid one gets Debit 1.
        Assert.Equal("ACME TITLE|Columbus|OH|0|0|ACME;CHARGE INC||OH|1|0|8;PREPAID LLC||OH|0|1|7",
                     Rows(DestDb, "Name, City, State, Credit, Debit, ExternalID", "FROM Customers"))
        Assert.Contains("Truncating State for customer ACME TITLE", LogText())
    End Sub

    <Fact>
    Public Sub PartyLookupsComeFromNameAddress()
        Exec(SourceDb, "INSERT INTO NAMEADDRESS (NAME, ADDRESS1, CITY, STATE, ZIP, ABBREVIATION) VALUES ('FIRST BANK', '2 High St', 'Dayton', 'oh', '45402', 'FIRSTBANK')")
        RunConvert(frm, frm.chkPartyLookup)
        ' Unlike customers, the state stays as given ('oh'), while the abbreviation is cut to six
        ' characters for PartyCode.
        Assert.Equal("FIRST BANK|2 High St|Dayton|oh|45402|FIRSTB", Rows(DestDb, "PartyName, Address1, City, State, Zip, PartyCode", "FROM PartyLookup"))
    End Sub

    <Fact>
    Public Sub UsersComeFromXUser()
        Exec(SourceDb, "INSERT INTO XUSER (USERID, USERNAME, PASSWORD, ACTIVE) VALUES ('jsmith', 'Jane Smith', 'pw', 1), ('old', 'Old User', 'x', NULL)")
        RunConvert(frm, frm.chkUsers)
        ' A NULL ACTIVE comes out as Active 0, and both users get cash drawer 1.
        Assert.Equal("jsmith|Jane Smith|pw|1|1;old|Old User|x|1|0", Rows(DestDb, "UserName, FullName, Password, CashdrawerID, Active", "FROM Users"))
    End Sub

    <Fact>
    Public Sub SubdivisionsComeFromTheLookupSetting()
        ' With no lookup setting the step fails, and the log and the form are freed all the same.
        Assert.ThrowsAny(Of Exception)(Sub() RunConvert(frm, frm.chkSubdiv))
        Assert.True(frm.gbRun.Enabled)
        Assert.Contains("Converting subdivisions...", LogText())
        ' The setting's XML is stored as bytes. Each LookupObject gives one subdivision, with
        ' PropertyKey becoming SubCode and PropertyValue the name.
        Exec(SourceDb, "INSERT INTO SETTINGXML (SETTINGNAME, XMLDOCUMENT) VALUES ('empire.xml.lookup.legal.SubdivisionCode', ?)",
             Text.Encoding.UTF8.GetBytes("<lookup><LookupObject><PropertyKey>12</PropertyKey><PropertyValue>OAK HILLS</PropertyValue></LookupObject></lookup>"))
        RunConvert(frm, frm.chkSubdiv)
        Assert.Equal("OAK HILLS|12|0|0", Rows(DestDb, "SubdivisionName, SubCode, Condo, JurisdictionID", "FROM Subdivisions"))
    End Sub

    <Fact>
    Public Sub InstrumentsComeFromTheSevenDocumentTypeSettings()
        Dim groups = {"ComMin", "GenRec", "GenRecConf", "MA", "MARR", "PLAT", "TitleApp"}
        ' Group i becomes BookTypeID i + 1, as the expected rows show; the second group's code is
        ' long enough to be cut.
        For i As Integer = 0 To 6
            Dim code = If(i = 1, "GENERALRECORD", "C" & (i + 1))
            Exec(SourceDb, "INSERT INTO SETTINGXML (SETTINGNAME, XMLDOCUMENT) VALUES (?, ?)", "empire.idoc.doctype." & groups(i),
                 Text.Encoding.UTF8.GetBytes("<doctypes><subDocTypes><subtype id=""" & code & """ desc=""Type " & (i + 1) & """/></subDocTypes></doctypes>"))
        Next
        RunConvert(frm, frm.chkInst)
        ' GENERALRECORD is cut to its first ten characters.
        Assert.Equal("C1|Type 1|1;C3|Type 3|3;C4|Type 4|4;C5|Type 5|5;C6|Type 6|6;C7|Type 7|7;GENERALREC|Type 2|2", Rows(DestDb, "Code, Name, BookTypeID", "FROM Instruments"))
        Assert.Contains("Truncating code for instrument Type 2: GENERALRECORD", LogText())
    End Sub

    <Fact>
    Public Sub DocumentsStoreTheDocumentWithItsReceiptInstrumentAndEvents()
        ' Inserted in this order, admin is UserID 1 and jsmith UserID 2, the ids the creator and
        ' event checks below expect.
        Exec(DestDb, "INSERT INTO Users (UserName) VALUES ('admin'), ('jsmith')")
        Exec(DestDb, "INSERT INTO Customers (Name) VALUES ('ACME TITLE')")
        Exec(DestDb, "INSERT INTO Instruments (Code, Name) VALUES ('WD', 'Warranty Deed')")
        Exec(SourceDb, "INSERT INTO RECEIPT (RNUMBER, USERID, RDATE, DETAILXML) VALUES ('R-77', 'jsmith', '2014-03-05 10:00:00', '<receipt number=""77"" name=""ACME TITLE"" total=""20.00""/>')")
        AddDocument("D100", "application/idoc", DocXml({"System_ExternalId", "2014000100"}, {"System_DocumentType", "WD"}, {"IdocSysProp_ReceiptNumber", "R-77"},
            {"System_IDoc_AttachmentId", "A1", "A2"}, {"RecordingDate", "3/5/2014 10:15:00 AM"}, {"DocumentDate", "3/1/2014"}, {"TotalFees", "25.00"},
            {"NumberPages", "3"}, {"BookPage", "B12" & Chr(254) & "345"}, {"ReturnAddress1", "ACME TITLE"}, {"ReturnAddress2", "1 Main St"},
            {"ReturnAddress3", "Columbus, OH 43215"}, {"MailBackDate", "3/10/2014"}))
        Assert.Equal({": Done"}, RunConvert(frm, frm.chkDocs))

        Dim docId = Scalar(DestDb, "SELECT DocID FROM Documents WHERE DocNumber = '2014000100'")
        ' CreatorID 2 is jsmith, the receipt's USERID. DateReturned comes from MailBackDate, and
        ' OldDocNumber keeps the source id D100.
        Assert.Equal("2014000100|1|3|2014-03-01 00:00:00|2014-03-05 10:15:00|ACME TITLE|1 Main St|Columbus|OH|43215|2014-03-10 00:00:00|2014-03-05 09:30:00|2|D100|1",
                     Rows(DestDb, "DocNumber, DepartmentID, Pages, DocumentDate, RecordDateTime, ReturnTo, ReturnAdd1, ReturnCity, ReturnState, ReturnZip, DateReturned, CreateDateTime, CreatorID, OldDocNumber, ReceiptID", "FROM Documents"))
        ' The receipt is renumbered CO000001 and the old number 77 from the detail XML goes into
        ' the memo. Amount is the document's TotalFees of 25.00, not the receipt's 20.00 total.
        Assert.Equal("1|CO000001|2014-03-05 10:00:00|Original ReceiptNumber: 77|1|ACME TITLE|25.00", Rows(DestDb, "ReceiptID, ReceiptNumber, ReceiptDateTime, Memo, CustomerID, CustomerName, Amount", "FROM Receipts"))
        Assert.Equal($"1|{docId}|1|25.00", Rows(DestDb, "ReceiptID, DocID, InstrumentID, ChargeTotal", "FROM ReceiptItems"))
        ' One receipt item is balanced by two transactions: a -25.00 charge and a 25.00 cash
        ' payment.
        Assert.Equal($"1|1|{docId}|-25.00|Charge;1|1|{docId}|25.00|Cash", Rows(DestDb, "ReceiptID, ReceiptItemID, DocID, Amount, PaymentType", "FROM Transactions"))
        ' The BookPage value is split at the separator into Book B12 and Page 345.
        Assert.Equal($"{docId}|1|B12|345", Rows(DestDb, "DocID, InstrumentID, Book, Page", "FROM DocInstruments"))
        ' Converted and Returned are logged under admin (1), Created and Modified under jsmith
        ' (2).
        Assert.Equal($"Converted|1|{docId};Created|2|{docId};Modified|2|{docId};Returned|1|{docId}", Rows(DestDb, "Title, UserID, ItemID", "FROM EventLog WHERE EventDateTime IS NOT NULL"))
        ' Each attachment id gives its own ConversionKey row.
        Assert.Equal($"{docId}|D100|A1;{docId}|D100|A2", Rows(DestDb, "DocID, DocumentID, AttachmentID", "FROM ConversionKey"))

        ' XML in DOCUMENTDATA2 behind an empty DOCUMENTDATA row; a legacy receipt whose detail XML
        ' does not parse is still built.
        Exec(SourceDb, "INSERT INTO RECEIPT (RNUMBER, USERID, RDATE, DETAILXML) VALUES ('R-78', 'jsmith', '2014-03-06 10:00:00', '<receipt')")
        AddDocument("D101", "application/idoc", DocXml({"System_ExternalId", "2014000101"}, {"System_DocumentType", "WD"}, {"IdocSysProp_ReceiptNumber", "R-78"},
            {"RecordingDate", "3/6/2014"}, {"TotalFees", "5.00"}))
        MoveToDocumentData2("D101")
        ' Starting at D101 keeps the second run to the new document.
        frm.txtStartID.Text = "D101"
        Assert.Equal({": Done"}, RunConvert(frm, frm.chkDocs))
        ' The detail XML does not parse, so the memo has no number and no customer is matched. The
        ' receipt is still numbered CO000002 and takes the 5.00 TotalFees.
        Assert.Equal("2|CO000002|2014-03-06 10:00:00|Original ReceiptNumber: |0||5.00",
                     Rows(DestDb, "ReceiptID, ReceiptNumber, ReceiptDateTime, Memo, CustomerID, CustomerName, Amount", "FROM Receipts WHERE ReceiptID = 2"))
        Assert.Equal("2014000101|2", Rows(DestDb, "DocNumber, ReceiptID", "FROM Documents WHERE OldDocNumber = 'D101'"))
    End Sub

    <Fact>
    Public Sub DocumentTypesAreFoundByCodeOrNameOrAddedAsNewCodes()
        Exec(DestDb, "INSERT INTO Instruments (Code, Name) VALUES ('WD', 'Warranty Deed'), ('MTG', 'Mortgage')")
        AddDocument("D1", "application/idoc", DocXml({"System_ExternalId", "1"}, {"System_DocumentType", "WD"}, {"RecordingDate", "3/5/2014"}))
        AddDocument("D2", "application/idoc", DocXml({"System_ExternalId", "2"}, {"System_DocumentType", "Mortgage"}, {"RecordingDate", "3/5/2014"}))
        AddDocument("D3", "application/idoc", DocXml({"System_ExternalId", "3"}, {"System_DocumentType", "Warranty Assignment"}, {"RecordingDate", "3/5/2014"}))
        AddDocument("D4", "application/idoc", DocXml({"System_ExternalId", "4"}, {"System_DocumentType", "Lien"}, {"RecordingDate", "3/5/2014"}))
        RunConvert(frm, frm.chkDocs)
        ' WD matches a code and Mortgage a name, stored as MTG. The two unknown types are added as
        ' new instruments with codes WARRAN1 and Lien2.
        Assert.Equal("1|WD;2|MTG;3|WARRAN1;4|Lien2", Rows(DestDb, "d.DocNumber, i.Code", "FROM Documents d JOIN DocInstruments di ON di.DocID = d.DocID JOIN Instruments i ON i.InstrumentID = di.InstrumentID"))
    End Sub

    <Fact>
    Public Sub PartiesAreStoredForTheConvertedDocument()
        Dim docId = AddConvertedDocument("2014000200")
        AddDocument("D200", "application/idoc", DocXml({"System_ExternalId", "2014000200"}, {"Grantor", "SMITH JOHN", "SMITH JANE"}, {"Grantee", New String("X"c, 75)}))
        RunConvert(frm, frm.chkParties)
        ' Grantors are PartyType 1 and grantees 2, and SortOrder follows each value's position.
        ' The 75-character grantee is cut to 70 and logged.
        Assert.Equal($"{docId}|SMITH JANE|1|2;{docId}|SMITH JOHN|1|1;{docId}|{New String("X"c, 70)}|2|1", Rows(DestDb, "DocID, PartyName, PartyType, SortOrder", "FROM Parties"))
        Assert.Contains("2014000200> truncating Grantee 1: " & New String("X"c, 75), LogText())
    End Sub

    <Fact>
    Public Sub LegalsAreStoredAndAnInvalidTrsIsCleared()
        Dim docId = AddConvertedDocument("2014000300")
        Dim s = Chr(254)
        AddDocument("D300", "application/idoc", DocXml({"System_ExternalId", "2014000300"},
            {"PlattedLegal", "12" & s & "3" & s & "A" & s & "OAK HILLS" & s, "7" & s & "ABCD" & s & s & s & "NOTE", "8" & s & "1" & s & s & "77" & s, "9" & s & "1" & s & s & "77" & s},
            {"Sub", "12W" & s & "34N" & s & "5" & s & "N" & s & "NE"},
            {"PLSSLegal", "12W" & s & "34N" & s & "5" & s & "NE" & s & "SW" & s, "1E" & s & "2N" & s & "3N" & s},
            {"LegalRemarks", "first remark"}))
        RunConvert(frm, frm.chkLegals)
        Dim subdivisionId = Scalar(DestDb, "SELECT SubdivisionID FROM Subdivisions WHERE SubdivisionName = 'OAK HILLS'")
        ' A numeric subdivision code that no subdivision has is added once, under that code.
        Dim codeId = Scalar(DestDb, "SELECT SubdivisionID FROM Subdivisions WHERE SubCode = '77'")
        ' Two subdivisions exist afterwards: OAK HILLS and the one added for code 77, which lots 8
        ' and 9 both use.
        Assert.Equal(2L, Scalar(DestDb, "SELECT COUNT(*) FROM Subdivisions"))
        ' Block ABCD is cut to ABC, and a row with no subdivision gets SubdivisionID 0. The Sub
        ' value adds a fifth row with section 05 and its own LegalSort of 1. The invalid PLSS
        ' entry 1E 2N 3N adds no row.
        Assert.Equal($"{docId}|12|3||34N|12W|5|{subdivisionId}|first remark|1;{docId}|7|ABC|NOTE||||0||2;{docId}|8|1|||||{codeId}||3;{docId}|9|1|||||{codeId}||4;{docId}|||NEN2|34N|12W|05|0||1",
                     Rows(DestDb, "DocID, Lot, Block, Legal, Twp, Rge, Sec, SubdivisionID, Notes, LegalSort", "FROM Legals"))
        Assert.Contains("2014000300> truncating Block ABCD", LogText())
        Assert.Contains("2014000300> invalid TRS data: Twp = 2N; Rge = 1E; Sec = 3N", LogText())
    End Sub

    <Fact>
    Public Sub AssessorNumbersAreStoredForTheConvertedDocument()
        Dim docId = AddConvertedDocument("2014000400")
        AddDocument("D400", "application/idoc", DocXml({"System_ExternalId", "2014000400"}, {"ParcelNumber", "010-123-456", "010-999"}))
        RunConvert(frm, frm.chkAssessorNumbers)
        Assert.Equal($"{docId}|010-123-456;{docId}|010-999", Rows(DestDb, "DocID, AssessorNumber", "FROM AssessorNumbers"))
    End Sub

    <Fact>
    Public Sub RelatedDocumentsPointAtConvertedDocumentsOrKeepTheirText()
        Dim docId = AddConvertedDocument("2014000500")
        Dim targetId = AddConvertedDocument("2014000001")
        Dim bookPageId = AddConvertedDocument("2014000002")
        ' This Book B7, Page 12 is what the RelatedBookPage value B7, 12 must match.
        Exec(DestDb, "INSERT INTO DocInstruments (DocID, InstrumentID, Book, Page) VALUES (?, 1, 'B7', '12')", bookPageId)
        AddDocument("D500", "application/idoc", DocXml({"System_ExternalId", "2014000500"}, {"RelatedDocumentNumber", "2014000001", "1234"},
            {"RelatedBookPage", "B7" & Chr(254) & "12", "B9" & Chr(254) & "1", "B5" & Chr(254)}))
        MoveToDocumentData2("D500")
        RunConvert(frm, frm.chkRelated)
        ' The values are read from DOCUMENTDATA2. A number or book and page that matches a
        ' converted document gives its DocID. Unmatched ones keep their text, with the number
        ' zero-padded to eight characters (1234 to 00001234) and B5 kept with an empty page.
        Assert.Equal($"{docId}|0|00001234||;{docId}|0||B5|;{docId}|0||B9|1;{docId}|{targetId}|||;{docId}|{bookPageId}|||",
                     Rows(DestDb, "DocID, RelatedDocID, RelatedDocNumber, RelatedBook, RelatedPage", "FROM RelatedDocuments"))
    End Sub

    <Fact>
    Public Sub StartIdAndQtyLimitTheBatch()
        For i As Integer = 1 To 5
            AddDocument("D00" & i, "application/idoc", DocXml({"System_ExternalId", "DOC" & i}, {"RelatedDocumentNumber", "REL" & i}))
        Next
        ' Start ID D002 and quantity 2 take D002 and D003 only, so REL2 and REL3 remain, each
        ' zero-padded to eight characters.
        frm.txtStartID.Text = "D002"
        frm.txtQty.Text = "2"
        RunConvert(frm, frm.chkRelated)
        Assert.Equal("0000REL2;0000REL3", Rows(DestDb, "RelatedDocNumber", "FROM RelatedDocuments"))
    End Sub

    <Fact>
    Public Sub MarriageApplicationsStoreTheLicenseAndBothApplicantsOnce()
        ' ML-2014-9 is the value the MarriageLic field must match to find licenseDocId.
        Dim licenseDocId = AddConvertedDocument("2014000900", "ML-2014-9")
        Dim ohio = Scalar(DestDb, "SELECT StateID FROM States WHERE Abbreviation = 'OH'")
        AddDocument("M1", "application/idocMA", DocXml({"System_ExternalId", "LIC-9"}, {"MarriageLic", "ML-2014-9"}, {"CeremonyDate", "6/1/2014"},
            {"CeremonyCivil", "true"}, {"CeremonySelf", "maybe"}, {"RecordingCountyName", "Franklin"}, {"RecordingCountyFileNo", "F-1"}, {"MiscBloodRelated", "No"},
            {"GroomFirstName", "John"}, {"GroomLastName", "Smith"}, {"GroomState", "OH"}, {"GroomCountryZip", "USA 43215"}, {"GroomDateOfBirth", "1/2/1980"},
            {"GroomDriversLicense", "true"}, {"GroomSingle", "true"}, {"BrideFirstName", "Jane"}, {"BrideLastName", "Doe"}, {"BrideLastNameAtBirth", "Roe"},
            {"BrideState", "Ohio"}, {"BrideDivorced", "true"}, {"BrideDivorcedDate", "5/5/2010"}, {"BrideFathersName", "Richard Roe"}, {"BrideDateOfBirth", "unknown"}))
        ' LIC-10 has no other fields, and its XML lives in DOCUMENTDATA2.
        AddDocument("M2", "application/idocMA", DocXml({"System_ExternalId", "LIC-10"}))
        MoveToDocumentData2("M2")
        AddConvertedDocument("2014000901")
        ' An ordinary application/idoc document is not a marriage application and yields no
        ' license.
        AddDocument("D1", "application/idoc", DocXml({"System_ExternalId", "NOT-A-LICENSE"}))
        RunConvert(frm, frm.chkMarriage)
        ' The second run must not add the licenses or applicants again.
        RunConvert(frm, frm.chkMarriage)
        ' LIC-9 finds its license document, 'true' for CeremonyCivil gives Civil, and the
        ' unparsable CeremonySelf is only logged. LIC-10 gets DocID 0 and no ceremony date.
        Assert.Equal($"LIC-10|0|-||||;LIC-9|{licenseDocId}|2014-06-01 00:00:00|Civil|Franklin|F-1|No",
                     Rows(DestDb, "LicenseNumber, DocID, IFNULL(CeremonyDate, '-'), CeremonyType, RecordingCountyName, RecordingCountyFileNumber, AreApplicantsRelated", "FROM MarriageLicenses"))
        ' OH and Ohio both resolve to Ohio's StateID, 'USA 43215' yields zip 43215, and an unknown
        ' birth date stays NULL. The groom's driver's licence gives ProofType 1 and single gives
        ' EndReasonID 6. The divorced bride gets 3 with her divorce date.
        Assert.Equal($"1|John|Smith||{ohio}|43215|1980-01-02 00:00:00|1|6|-|;2|Jane|Doe|Roe|{ohio}||-|0|3|2010-05-05 00:00:00|Richard Roe",
                     Rows(DestDb, "Type, FirstName, LastName, LastNameAtBirth, StateID, Zip, IFNULL(DOB, '-'), ProofType, EndReasonID, IFNULL(DivorceDate, '-'), FatherName", "FROM MarriageParties WHERE LicenseID = 1"))
        Assert.Contains("LIC-9> Invalid entry for CeremonySelf: maybe", LogText())
    End Sub

End Class
