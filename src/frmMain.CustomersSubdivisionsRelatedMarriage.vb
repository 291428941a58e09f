' Converts a source OLE DB database into destination tables: customers from address-book and
' house-account rows, subdivisions from an XML lookup setting, and related-document links and
' marriage license applications from per-document XML. Each method takes an open source and
' destination connection. It reads the source with one command and writes with another. Length
' cuts and failed inserts are logged through WriteLogEntry, progress goes through UpdateStatus,
' and the loop continues with the next row. The two document methods share the start-ID and
' quantity text boxes and the same XML-to-DirtyDocumentField extraction cleaned by
' DocumentXmlCleaner. Both look up destination IDs by number, so links resolve only to rows
' already written there.
Imports Atalasoft.Imaging
Imports Atalasoft.Imaging.Codec
Imports Atalasoft.Imaging.Dicom
Imports Atalasoft.Imaging.AtalaFormats
Imports System.Data.OleDb
Imports ConversionStorage
Imports ConversionStorage.Domain
Imports RenleMex.Helper
Imports RenleMex.Domain
Imports System.Data.SqlClient


Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Sub Methods and Functions"

    ''' <summary>
    ''' Reads active rows from ADDRESSBOOK and then HOUSEACCOUNT and inserts each as a Customers
    ''' row. Text is cut to fixed lengths: 50 for name, addresses and city, 2 for address-book
    ''' state, 10 for zip, 20 for ExternalID and 50 for house-account email. Each cut writes a log
    ''' line. A failed insert is logged and the loop moves on, so one bad row does not stop the
    ''' rest.
    ''' </summary>
    Public Sub ConvertCust(ByVal conSrc As OleDbConnection, ByVal conDest As OleDbConnection)

        'Connect to customer table in the source access db and select all active customers.

        Dim cmdSrc As New OleDbCommand
        Dim cmdDest As New OleDbCommand
        Dim daDB As New OleDbDataAdapter()
        Dim drDB As OleDbDataReader
        Dim dtDB As New DataTable
        cmdSrc.Connection = conSrc
        cmdDest.Connection = conDest

        Dim amt As Decimal
        Dim intCredit As Integer
        Dim intPrepayDebit As Integer
        Dim SQL As String
        Dim custname As String
        Dim address1 As String
        Dim address2 As String
        Dim city As String
        Dim state As String

        Dim zip As String
        Dim abbrev As String
        Dim phone As String
        Dim fax As String
        Dim email As String

        ' Only rows flagged ACTIVE = 1 are converted; inactive address-book entries are left
        ' behind.
        SQL = "SELECT * FROM ADDRESSBOOK WHERE ACTIVE = 1"
        cmdSrc.CommandText = SQL
        drDB = cmdSrc.ExecuteReader
        Do While drDB.Read()
            ' Appending String.Empty turns a null column into an empty string, so the Length
            ' checks never meet Nothing; every field read below uses the same idiom.
            custname = drDB("NAME") & String.Empty
            ' A 60-character name is logged in full and then keeps only its first 50 characters;
            ' the shortened name is what later log lines for this row show.
            If custname.Length > 50 Then
                WriteLogEntry("Truncating customer name: " & custname)
                custname = custname.Substring(0, 50)
            End If

            address1 = drDB("ADDRESS1") & String.Empty
            If address1.Length > 50 Then
                WriteLogEntry("Truncating Address1 for customer " & custname & ": " & address1)
                address1 = address1.Substring(0, 50)
            End If

            address2 = drDB("ADDRESS2") & String.Empty
            If address2.Length > 50 Then
                WriteLogEntry("Truncating Address2 for customer " & custname & ": " & address2)
                address2 = address2.Substring(0, 50)
            End If

            city = drDB("CITY") & String.Empty
            If city.Length > 50 Then
                WriteLogEntry("Truncating city for customer " & custname & ": " & city)
                city = city.Substring(0, 50)
            End If

            state = drDB("STATE") & String.Empty
            If state.Length > 2 Then
                WriteLogEntry("Truncating State for customer " & custname & ". The database was not using the two letter abbreviaion for this entry: " & state & ". Please verify the entry in the Customers table.")
                ' A state longer than two characters keeps its first two, upper-cased, so "Texas"
                ' becomes "TE"; the log line asks for the entry to be checked because the result
                ' is a cut, not a real abbreviation.
                state = state.Substring(0, 2).ToUpper()
            End If

            zip = drDB("POSTALCODE") & String.Empty
            If zip.Length > 10 Then
                WriteLogEntry("Truncating zip code for customer " & custname & ": " & zip)
                zip = zip.Substring(0, 10)
            End If

            ' The address-book ABBREVIATION is what becomes the customer's ExternalID column, cut
            ' to 20 characters.
            abbrev = drDB("ABBREVIATION") & String.Empty
            If abbrev.Length > 20 Then
                WriteLogEntry("Truncating ExternalID for customer " & custname & ": " & abbrev)
                abbrev = abbrev.Substring(0, 20)
            End If

            ' Address-book rows supply no phone, fax or email here, so empty strings are inserted
            ' for those three columns.
            phone = String.Empty
            fax = String.Empty
            email = String.Empty

            UpdateStatus("Converting customers " & custname, False)

            ' Credit is fixed at 0 and PrintReturnLabels at 1. Debit takes intPrepayDebit, which
            ' is still its default 0 on this pass because only the house-account loop below
            ' assigns it. Each text value is passed through SqlSafe and placed inside quotes.
            SQL = "INSERT INTO Customers ([Name], [Address1], [Address2], [City], [State], [Zip], [Phone], [Fax], [Email], [Credit], [Debit], [PrintReturnLabels], [ExternalID]) " &
            "VALUES ('" & SqlSafe(custname) & "', '" & SqlSafe(address1) & "', '" & SqlSafe(address2) & "', '" & SqlSafe(city) & "', '" & SqlSafe(state) & "', '" & SqlSafe(zip) & "', '" & SqlSafe(phone) & "', '" & SqlSafe(fax) & "', '" & SqlSafe(email) & "', " & 0 & ", " & intPrepayDebit & ", " & 1 & ", '" & SqlSafe(abbrev) & "')"
            cmdDest.CommandText = SQL

            'inserts the information into a customer field and prints log if any errors
            Try
                cmdDest.ExecuteNonQuery()
            Catch ex As Exception
                WriteLogEntry("Exception occurred writing customer " & custname & ": " & ex.Message)
            End Try
        Loop
        ' The reader is closed before cmdSrc runs the next query, since the source connection
        ' cannot hand out a second reader while this one is open.
        drDB.Close()

        ' Second pass: house accounts, also limited to ACTIVE = 1, are inserted into the same
        ' Customers table as the address-book rows.
        SQL = "SELECT * FROM HOUSEACCOUNT WHERE ACTIVE = 1"
        cmdSrc.CommandText = SQL
        drDB = cmdSrc.ExecuteReader
        Do While drDB.Read()
            custname = drDB("NAME") & String.Empty
            If custname.Length > 50 Then
                WriteLogEntry("Truncating customer name: " & custname)
                custname = custname.Substring(0, 50)
            End If

            address1 = drDB("ADDRESS1") & String.Empty
            If address1.Length > 50 Then
                WriteLogEntry("Truncating Address1 for customer " & custname & ": " & address1)
                address1 = address1.Substring(0, 50)
            End If

            address2 = drDB("ADDRESS2") & String.Empty
            If address2.Length > 50 Then
                WriteLogEntry("Truncating Address2 for customer " & custname & ": " & address2)
                address2 = address2.Substring(0, 50)
            End If

            city = drDB("CITY") & String.Empty
            If city.Length > 50 Then
                WriteLogEntry("Truncating city for customer " & custname & ": " & city)
                city = city.Substring(0, 50)
            End If

            state = drDB("STATE") & String.Empty
            zip = drDB("POSTALCODE") & String.Empty
            If zip.Length > 10 Then
                WriteLogEntry("Truncating zip code for customer " & custname & ": " & zip)
                zip = zip.Substring(0, 10)
            End If

            ' House accounts use their ID column, not an abbreviation, as ExternalID, cut to 20
            ' characters.
            abbrev = drDB("ID") & String.Empty
            If abbrev.Length > 20 Then
                WriteLogEntry("Truncating ExternalID for customer " & custname & ": " & abbrev)
                abbrev = abbrev.Substring(0, 20)
            End If


            ' PREPAY of 1 marks a debit account and gives Debit 1, Credit 0; any other value gives
            ' Credit 1, Debit 0. Both flags are set on every row, so nothing carries over from the
            ' previous account.
            If drDB("PREPAY") = 1 Then
                intPrepayDebit = 1
                intCredit = 0
            Else
                intPrepayDebit = 0
                intCredit = 1
            End If

            amt = Val(drDB("CREDITLIMIT") & "")

            phone = drDB("PHONENUMBER") & String.Empty
            fax = drDB("FAXNUMBER") & String.Empty


            ' Only email gets a length cut among the contact fields; phone and fax are inserted as
            ' read.
            email = drDB("EMAIL") & String.Empty
            If email.Length > 50 Then
                WriteLogEntry("Truncating email for customer " & custname & ": " & email)
                email = email.Substring(0, 50)
            End If

            UpdateStatus("Converting debit customers " & custname, False)

            ' Same column list as the address-book insert, but Credit and Debit come from the
            ' PREPAY flags set above, with PrintReturnLabels still 1.
            SQL = "INSERT INTO Customers ([Name], [Address1], [Address2], [City], [State], [Zip], [Phone], [Fax], [Email], [Credit], [Debit], [PrintReturnLabels], [ExternalID]) " &
            "VALUES ('" & SqlSafe(custname) & "', '" & SqlSafe(address1) & "', '" & SqlSafe(address2) & "', '" & SqlSafe(city) & "', '" & SqlSafe(state) & "', '" & SqlSafe(zip) & "', '" & SqlSafe(phone) & "', '" & SqlSafe(fax) & "', '" & SqlSafe(email) & "', " & intCredit & ", " & intPrepayDebit & ", " & 1 & ", '" & SqlSafe(abbrev) & "')"
            cmdDest.CommandText = SQL

            'inserts the information into a customer field and prints log if any errors
            Try
                cmdDest.ExecuteNonQuery()
            Catch ex As Exception
                WriteLogEntry("Exception occurred writing customer " & custname & ": " & ex.Message)
            End Try
        Loop
        drDB.Close()
        ' Only the commands are disposed; both connections stay open for the caller.
        cmdSrc.Dispose()
        cmdDest.Dispose()
    End Sub

    ''' <summary>
    ''' Reads one XML setting from SETTINGXML, the subdivision-code lookup, and inserts each of its
    ''' entries as a Subdivisions row with a code and a name.
    ''' </summary>
    Public Sub ConvertSubdiv(ByVal conSrc As OleDbConnection, ByVal conDest As OleDbConnection)
        Dim cmdSrc As New OleDbCommand
        Dim cmdDest As New OleDbCommand
        cmdSrc.Connection = conSrc
        cmdDest.Connection = conDest
        Dim SQL As String

        ' XNamespace.Get("") is the empty namespace, so these names match elements written without
        ' any namespace prefix.
        Dim ns As XNamespace = XNamespace.Get("")
        Dim lookupObject As XName = ns.GetName("LookupObject")
        Dim propertyKey As XName = ns.GetName("PropertyKey")
        Dim propertyValue As XName = ns.GetName("PropertyValue")

        SQL = "SELECT XMLDOCUMENT FROM SETTINGXML WHERE SETTINGNAME = 'empire.xml.lookup.legal.SubdivisionCode'"
        cmdSrc.CommandText = SQL
        ' ExecuteScalar returns the first column of the first matching row. The setting is stored
        ' as bytes, which XmlConverter parses into the document queried below.
        Dim settingData As Byte() = CType(cmdSrc.ExecuteScalar(), Byte())
        Dim settingDoc As New XmlConverter(settingData)
        ' Takes LookupObject elements two levels below the top of the document; PropertyKey
        ' becomes the code and PropertyValue the name. CStr of an element gives its text. The
        ' query is deferred and only runs when the For Each below enumerates it.
        Dim subdivselect = From Lookups In settingDoc.Elements.Elements(lookupObject) _
                           Select Id = CStr(Lookups.Element(propertyKey)), Value = CStr(Lookups.Element(propertyValue))

        Dim listSubdiv As New List(Of Subdivision)
        Dim SubdivisionCode As String = String.Empty
        Dim SubdivName As String = String.Empty

        For Each subdiv In subdivselect
            SubdivisionCode = subdiv.Id
            ' Codes are cut to 10 characters, so "ABCDEFGHIJKL" is stored as "ABCDEFGHIJ"; the log
            ' names the subdivision by its value, not its code.
            If SubdivisionCode.Length > 10 Then
                WriteLogEntry("Truncating SubCode for Subdivision " & subdiv.Value)
                SubdivisionCode = SubdivisionCode.Substring(0, 10)
            End If

            SubdivName = subdiv.Value
            ' Names are cut to 70 characters after the code, so the code's log line shows the
            ' full, uncut name.
            If SubdivName.Length > 70 Then
                WriteLogEntry("Truncating name of Subdivision " & SubdivName)
                SubdivName = SubdivName.Substring(0, 70)
            End If

            ' Condo and JurisdictionID are written as 0 for every subdivision; the setting carries
            ' only a code and a name.
            SQL = "INSERT INTO Subdivisions ([SubdivisionName], [SubCode], [Condo], [JurisdictionID]) VALUES ('" & SqlSafe(SubdivName) & "', '" & SqlSafe(SubdivisionCode) & "', " & 0 & ", " & 0 & ")"
            cmdDest.CommandText = SQL

            Try
                ' A failed insert skips that subdivision with a log entry, and the loop continues.
                cmdDest.ExecuteNonQuery()
            Catch ex As Exception
                WriteLogEntry("Exception occurred writing subdivision " & SubdivName & ": " & ex.Message)
            End Try
        Next
        cmdSrc.Dispose()
        cmdDest.Dispose()

    End Sub

    ''' <summary>
    ''' For each non-marriage idoc document in the source, reads its XML and cleans it into a
    ''' document object. It then stores one RelatedDocument row per related entry, linking to a
    ''' destination ID when the referenced document can be found and otherwise keeping its number,
    ''' book and page as text.
    ''' </summary>
    Public Sub ConvertRelatedDocs(ByVal conSrc As OleDbConnection, ByVal conDest As OleDbConnection)
        'Link documents table to related docs.
        Dim cmdDocs As New OleDbCommand
        Dim cmdDest As New OleDbCommand
        ' A separate command is used for the per-document XML reads because cmdDocs holds the open
        ' document reader for the whole loop.
        Dim cmdGetXML As New OleDbCommand
        Dim drDocs As OleDbDataReader
        Dim SQL As String = String.Empty
        Dim docnum As String = String.Empty
        Dim docid As String = String.Empty
        Dim thisDocID As Integer = 0
        Dim relatednumber As String = String.Empty
        Dim RelatedDocID As Integer = 0
        Dim relatedbook As String = String.Empty
        Dim relatedPage As String = String.Empty
        Dim startID As String = String.Empty
        Dim whereClause As String = String.Empty
        Dim recordQty As String = String.Empty
        Dim recordLimit As String = String.Empty
        cmdDocs.Connection = conSrc
        cmdDest.Connection = conDest
        cmdGetXML.Connection = conSrc

        ' Resume point: when a start ID is typed, only documents with DOCUMENTID at or after it
        ' are read; an empty box reads from the beginning.
        startID = txtStartID.Text & String.Empty
        If Not String.IsNullOrEmpty(startID) Then
            whereClause = "AND DOCUMENTID >= '" & SqlSafe(startID) & "' "
        Else
            whereClause = String.Empty
        End If

        recordQty = txtQty.Text & String.Empty
        ' "ALL", "all" or "*" mean no limit. Another casing such as "All" does not match here, but
        ' since it is not all digits it also ends with no limit.
        If recordQty = "ALL" Or recordQty = "all" Or recordQty = "*" Then
            recordQty = String.Empty
        End If
        ' Only an all-digit value becomes a TOP clause. "500" gives "SELECT Top 500 * FROM
        ' DOCUMENT ...", while "5a" adds no limit.
        If Not String.IsNullOrEmpty(recordQty) AndAlso recordQty.All(AddressOf Char.IsDigit) Then
            recordLimit = " Top " & recordQty
        End If
        ' Takes idoc-format documents, skipping titles that begin with TN and formats that end in
        ' MA, which ConvertMarriageApps reads instead. ORDER BY DOCUMENTID lets the TOP count and
        ' the start ID walk the table in batches.
        SQL = "SELECT" & recordLimit & " * FROM DOCUMENT WHERE DOCUMENTFORMAT LIKE 'application/idoc%' AND DOCUMENTTITLE NOT LIKE 'TN%' AND DOCUMENTFORMAT NOT LIKE '%MA' " & whereClause & "ORDER BY DOCUMENTID"
        cmdDocs.CommandText = SQL
        drDocs = cmdDocs.ExecuteReader

        ' Element and attribute names in the document XML: fields sit under system and user
        ' sections, each field with n (name) and c (type) attributes and v child elements for its
        ' values.
        Dim ns As XNamespace = XNamespace.Get("")
        Dim xSystem As XName = ns.GetName("system")
        Dim xN As XName = ns.GetName("n")
        Dim xC As XName = ns.GetName("c")
        Dim xV As XName = ns.GetName("v")
        Dim xUser As XName = ns.GetName("user")

        Do While drDocs.Read()
            docid = drDocs("DOCUMENTID") & String.Empty

            ' Queries both data tables at once. ExecuteScalar keeps only the first row's value,
            ' and TryCast gives Nothing when that value is not a byte array.
            SQL = "SELECT DOCUMENTDATA FROM DOCUMENTDATA WHERE DOCUMENTID = '" & SqlSafe(docid) & "' UNION SELECT DOCUMENTDATA FROM DOCUMENTDATA2 WHERE DOCUMENTID = '" & SqlSafe(docid) & "';"
            cmdGetXML.CommandText = SQL
            Dim t As Byte() = TryCast(cmdGetXML.ExecuteScalar(), Byte())
            ' A DOCUMENTDATA row without data can come first; the XML is then read from DOCUMENTDATA2.
            If t Is Nothing Then
                cmdGetXML.CommandText = "SELECT DOCUMENTDATA FROM DOCUMENTDATA2 WHERE DOCUMENTID = ?"
                cmdGetXML.Parameters.AddWithValue("@DocumentID", docid)
                t = CType(cmdGetXML.ExecuteScalar(), Byte())
                ' Clearing the bound ID matters because the next document's query is built by
                ' concatenation with no placeholder, and a leftover parameter would be sent with
                ' it.
                cmdGetXML.Parameters.Clear()
            End If
            Dim converter As New XmlConverter(t)

            ' Both section queries are deferred and are read only when their union is enumerated
            ' below.
            Dim workSection = From sectionselect In converter.Elements.Elements(xSystem).Elements
                              Select fieldname = CStr(sectionselect.Attribute(xN)), fieldtype = CStr(sectionselect.Attribute(xC)), fieldvalues = sectionselect.Elements(xV)

            Dim userSection = From sectionselect In converter.Elements.Elements(xUser).Elements
                              Select fieldname = CStr(sectionselect.Attribute(xN)), fieldtype = CStr(sectionselect.Attribute(xC)), fieldvalues = sectionselect.Elements(xV)

            ClearVariables()

            Dim dirtyFields As New List(Of DirtyDocumentField)
            ' Each field becomes a DirtyDocumentField: the type comes from c through
            ' ConvertDataType, the name from n, and each v element adds one string value in
            ' document order. System fields are read before user fields.
            For Each field In workSection.Union(userSection)
                Dim f = New DirtyDocumentField()
                f.DataType = f.ConvertDataType(field.fieldtype)
                f.FieldName = field.fieldname
                For Each value In field.fieldvalues
                    f.Values.Add(CStr(value))
                Next
                dirtyFields.Add(f)
            Next

            ' Clean turns the raw fields into the document object whose ExternalId and RelatedDoc
            ' entries drive the rest of this loop.
            Dim doc = DocumentXmlCleaner.Clean(dirtyFields)


            docnum = doc.ExternalId
            ' This document's own ID is looked up on the destination by its external number; a
            ' result of 0 is treated as no match.
            thisDocID = GetDocID(conDest, docnum)

            UpdateStatus("Converting Related docs for " & docnum, False)

            ' The related rows for one document are gathered here and stored in one call after the
            ' loop over its entries.
            Dim listRelatedDoc As New List(Of RelatedDocument)

            ' section to convert the related doc data into the related doc table  
            '*******************************************************************************

            Dim relatedNum As String
            Dim relatedBookDoc As String
            Dim relatedPageDoc As String

            For Each sect In doc.RelatedDoc
                ' Trim returns an empty string for Nothing, so each field is safe for the length
                ' checks that follow.
                relatedNum = Trim(sect.RelatedDocNumber) & String.Empty
                relatedBookDoc = Trim(sect.RelatedBook) & String.Empty
                relatedPageDoc = Trim(sect.RelatedPage) & String.Empty


                ' Number, book and page are cut to 20, 30 and 10 characters before any lookup, so
                ' lookups use the shortened values.
                If relatedNum.Length > 20 Then
                    WriteLogEntry(docnum & "> truncating Related Doc Number " & relatedNum)
                    relatedNum = relatedNum.Substring(0, 20)
                End If

                If relatedBookDoc.Length > 30 Then
                    WriteLogEntry(docnum & "> truncating Related Book " & relatedBookDoc)
                    relatedBookDoc = relatedBookDoc.Substring(0, 30)
                End If

                If relatedPageDoc.Length > 10 Then
                    WriteLogEntry(docnum & "> truncating Related Page " & relatedPageDoc)
                    relatedPageDoc = relatedPageDoc.Substring(0, 10)
                End If

                Dim foundDocID As Integer

                ' A related number takes priority. If GetDocID finds it, say as 4321, only
                ' RelatedDocID 4321 is stored and the text is blanked; if it returns 0, the
                ' number, book and page are kept as text with ID 0.
                If Not String.IsNullOrEmpty(relatedNum) Then
                    foundDocID = GetDocID(conDest, relatedNum)
                    If foundDocID = 0 Then
                        relatednumber = relatedNum
                        relatedbook = relatedBookDoc
                        relatedPage = relatedPageDoc
                        RelatedDocID = 0
                    Else
                        relatednumber = String.Empty
                        relatedbook = String.Empty
                        relatedPage = String.Empty
                        RelatedDocID = foundDocID
                    End If
                ElseIf Not String.IsNullOrEmpty(relatedBookDoc) And Not String.IsNullOrEmpty(relatedPageDoc) Then
                    'check for book and page combo
                    Dim docNumCheck As Integer

                    ' With no number but both book and page, the destination's DocInstruments is
                    ' searched. No row gives Nothing, which becomes "" and Val("") = 0, so book
                    ' "123" page "45" with no match keeps its text; a found DocID replaces the
                    ' text.
                    SQL = "SELECT DocID FROM DocInstruments WHERE Book = '" & SqlSafe(relatedBookDoc) & "' AND Page = '" & SqlSafe(relatedPageDoc) & "'"
                    cmdDest.CommandText = SQL
                    docNumCheck = CInt(Val(cmdDest.ExecuteScalar & String.Empty))
                    If docNumCheck = 0 Then
                        relatedbook = relatedBookDoc
                        relatedPage = relatedPageDoc
                        relatednumber = relatedNum
                        RelatedDocID = 0
                    Else
                        relatedbook = String.Empty
                        relatedPage = String.Empty
                        relatednumber = String.Empty
                        RelatedDocID = docNumCheck
                    End If
                Else
                    ' Neither a number nor a complete book and page pair: whatever text exists,
                    ' such as a book without a page, is stored as is with ID 0.
                    relatednumber = relatedNum
                    relatedbook = relatedBookDoc
                    relatedPage = relatedPageDoc
                    RelatedDocID = 0
                End If

                ' Each row holds either a resolved RelatedDocID with empty text or ID 0 with the
                ' text, never both. DocID is this document's destination ID.
                listRelatedDoc.Add(New RelatedDocument With {
                            .RelatedDocID = RelatedDocID,
                        .DocID = thisDocID,
                        .RelatedDocNumber = relatednumber,
                        .RelatedBook = relatedbook,
                        .RelatedPage = relatedPage
                        })

            Next

            'end related doc section
            '*******************************************************************************

            DataController.relatedDocs.StoreRelatedDocs(listRelatedDoc)

        Loop
        drDocs.Close()

        cmdDocs.Dispose()
        cmdDest.Dispose()
        cmdGetXML.Dispose()
    End Sub

    ''' <summary>
    ''' Converts the marriage license applications, the idoc documents whose format ends in MA, into
    ''' MarriageLicenses with the groom (Type 1) and the bride (Type 2) in MarriageParties. A license
    ''' or party already in the destination is found again and not written twice.
    ''' </summary>
    Public Sub ConvertMarriageApps(ByVal conSrc As OleDbConnection, ByVal conDest As OleDbConnection)
        Dim cmdDocs As New OleDbCommand
        Dim cmdDest As New OleDbCommand
        Dim cmdGetXML As New OleDbCommand
        Dim drDocs As OleDbDataReader
        Dim SQL As String = String.Empty
        Dim docid As String = String.Empty
        Dim licNum As String = String.Empty
        Dim licID As Integer = 0
        Dim startID As String = String.Empty
        Dim recordQty As String = String.Empty
        Dim topCount As Integer
        Dim recordLimit As String = String.Empty
        Dim whereClause As String = String.Empty
        cmdDocs.Connection = conSrc
        cmdDest.Connection = conDest
        cmdGetXML.Connection = conSrc

        ' The start ID is bound as a parameter to cmdDocs, so the ? in whereClause is the only
        ' placeholder in the document query.
        startID = txtStartID.Text & String.Empty
        If Not String.IsNullOrEmpty(startID) Then
            whereClause = "AND DOCUMENTID >= ? "
            cmdDocs.Parameters.AddWithValue("@StartID", startID)
        End If

        recordQty = txtQty.Text & String.Empty
        If recordQty = "ALL" Or recordQty = "all" Or recordQty = "*" Then
            recordQty = String.Empty
        End If
        ' Integer.TryParse decides the limit here: "250" gives " Top 250", while "all" has already
        ' been cleared above and adds nothing.
        If Not String.IsNullOrEmpty(recordQty) AndAlso Integer.TryParse(recordQty, topCount) Then
            recordLimit = " Top " & topCount
        End If

        ' The complement of the ConvertRelatedDocs filter: only idoc formats ending in MA, again
        ' in DOCUMENTID order.
        SQL = "SELECT" & recordLimit & " * FROM DOCUMENT WHERE DOCUMENTFORMAT LIKE 'application/idoc%' AND DOCUMENTTITLE NOT LIKE 'TN%' AND DOCUMENTFORMAT LIKE '%MA' " & whereClause & "ORDER BY DOCUMENTID"
        cmdDocs.CommandText = SQL
        drDocs = cmdDocs.ExecuteReader

        Dim ns As XNamespace = XNamespace.Get("")
        Dim xSystem As XName = ns.GetName("system")
        Dim xN As XName = ns.GetName("n")
        Dim xC As XName = ns.GetName("c")
        Dim xV As XName = ns.GetName("v")
        Dim xUser As XName = ns.GetName("user")

        Do While drDocs.Read()
            docid = drDocs("DOCUMENTID") & String.Empty

            ' The application's XML is in DOCUMENTDATA, or else in DOCUMENTDATA2.
            cmdGetXML.CommandText = "SELECT DOCUMENTDATA FROM DOCUMENTDATA WHERE DOCUMENTID = ?"
            ' Parameters are cleared before each document, so the fallback query below reuses this
            ' same @DocumentID binding, matched to its ? by position.
            cmdGetXML.Parameters.Clear()
            cmdGetXML.Parameters.AddWithValue("@DocumentID", docid)
            Dim t As Byte() = TryCast(cmdGetXML.ExecuteScalar(), Byte())
            If t Is Nothing Then
                cmdGetXML.CommandText = "SELECT DOCUMENTDATA FROM DOCUMENTDATA2 WHERE DOCUMENTID = ?"
                t = CType(cmdGetXML.ExecuteScalar(), Byte())
            End If
            Dim converter As New XmlConverter(t)

            Dim workSection = From sectionselect In converter.Elements.Elements(xSystem).Elements
                              Select fieldname = CStr(sectionselect.Attribute(xN)), fieldtype = CStr(sectionselect.Attribute(xC)), fieldvalues = sectionselect.Elements(xV)

            Dim userSection = From sectionselect In converter.Elements.Elements(xUser).Elements
                              Select fieldname = CStr(sectionselect.Attribute(xN)), fieldtype = CStr(sectionselect.Attribute(xC)), fieldvalues = sectionselect.Elements(xV)

            ClearVariables()

            Dim dirtyFields As New List(Of DirtyDocumentField)
            For Each field In workSection.Union(userSection)
                Dim f = New DirtyDocumentField()
                f.DataType = f.ConvertDataType(field.fieldtype)
                f.FieldName = field.fieldname
                For Each value In field.fieldvalues
                    f.Values.Add(CStr(value))
                Next
                dirtyFields.Add(f)
            Next

            Dim doc = DocumentXmlCleaner.Clean(dirtyFields)

            licNum = doc.ExternalId & String.Empty
            UpdateStatus("Converting marriage license application " & licNum, False)
            ' Any ErrorLog that Clean produced is written to the log with the license number in
            ' front.
            If Not String.IsNullOrEmpty(doc.ErrorLog) Then
                WriteLogEntry(licNum & "> " & doc.ErrorLog)
            End If

            ' 0 means no license row yet. After the insert, the number is looked up again to get
            ' the new ID; if the insert failed and no row exists, licID stays 0 and the party loop
            ' below writes nothing.
            licID = GetLicenseID(conDest, licNum)
            If licID = 0 Then
                ' OLE DB matches ? placeholders by position, so the parameters must be added in
                ' the column order of this list; their names are only labels.
                SQL = "INSERT INTO MarriageLicenses ([LicenseNumber], [DocID], [CeremonyDate], [CeremonyType], [RecordingCountyName], [RecordingCountyFileNumber], [AreApplicantsRelated], [HowRelated]) VALUES (?, ?, ?, ?, ?, ?, ?, ?)"
                cmdDest.CommandText = SQL
                cmdDest.Parameters.Clear()
                cmdDest.Parameters.AddWithValue("@LicenseNumber", licNum)
                ' DocID is 0 when the application names no recorded document in ML; otherwise it
                ' is GetRecordedDocID's result for that value.
                cmdDest.Parameters.AddWithValue("@DocID", If(String.IsNullOrEmpty(doc.ML), 0, GetRecordedDocID(conDest, doc.ML)))
                cmdDest.Parameters.AddWithValue("@CeremonyDate", DateOrNull(doc.CeremonyDate))
                ' Appending String.Empty sends a missing text value as an empty string rather than
                ' Nothing.
                cmdDest.Parameters.AddWithValue("@CeremonyType", doc.CeremonyType & String.Empty)
                cmdDest.Parameters.AddWithValue("@RecordingCountyName", doc.RecordingCountyName & String.Empty)
                cmdDest.Parameters.AddWithValue("@RecordingCountyFileNumber", doc.RecordingCountyFileNumber & String.Empty)
                cmdDest.Parameters.AddWithValue("@AreApplicantsRelated", doc.AreApplicantsRelated & String.Empty)
                cmdDest.Parameters.AddWithValue("@HowRelated", doc.HowRelated & String.Empty)
                Try
                    cmdDest.ExecuteNonQuery()
                Catch ex As Exception
                    WriteLogEntry("Exception occurred writing marriage license " & licNum & ": " & ex.Message)
                End Try
                licID = GetLicenseID(conDest, licNum)
            End If

            ' One value list per applicant, in the column order of the insert below.
            Dim applicants As New List(Of Object())
            ' The groom is Type 1 and has an empty LastNameAtBirth. His state text goes through
            ' GetMarriagePartyState for the StateID column. The 28 values match the 28 columns
            ' after LicenseID.
            applicants.Add(New Object() {1, doc.GroomFirstName, doc.GroomMiddleName, doc.GroomLastName, String.Empty, doc.GroomSSN, doc.GroomStreetAddress, doc.GroomCity,
                GetMarriagePartyState(conDest, doc.GroomState & String.Empty), doc.GroomZip, DateOrNull(doc.GroomDOB), doc.GroomBirthCity, doc.GroomBirthState,
                doc.GroomProofType, doc.GroomEndReasonID, DateOrNull(doc.GroomDivorceDate), doc.GroomDivorcePlace, doc.GroomCourtType, doc.GroomOtherSpecify,
                doc.GroomFatherName, doc.GroomFatherCity, doc.GroomFatherState, doc.GroomMotherName, doc.GroomMotherCity, doc.GroomMotherState,
                doc.GroomGuardianName, doc.GroomGuardianCity, doc.GroomGuardianState})
            ' The bride is Type 2 and, unlike the groom, supplies a LastNameAtBirth; the rest of
            ' her list has the same layout.
            applicants.Add(New Object() {2, doc.BrideFirstName, doc.BrideMiddleName, doc.BrideLastName, doc.BrideLastNameAtBirth, doc.BrideSSN, doc.BrideStreetAddress, doc.BrideCity,
                GetMarriagePartyState(conDest, doc.BrideState & String.Empty), doc.BrideZip, DateOrNull(doc.BrideDOB), doc.BrideBirthCity, doc.BrideBirthState,
                doc.BrideProofType, doc.BrideEndReasonID, DateOrNull(doc.BrideDivorceDate), doc.BrideDivorcePlace, doc.BrideCourtType, doc.BrideOtherSpecify,
                doc.BrideFatherName, doc.BrideFatherCity, doc.BrideFatherState, doc.BrideMotherName, doc.BrideMotherCity, doc.BrideMotherState,
                doc.BrideGuardianName, doc.BrideGuardianCity, doc.BrideGuardianState})

            For Each applicant As Object() In applicants
                ' A party is written only when a license row exists and GetMarriagePartyID finds
                ' no party of this type for it. A rerun over the same documents therefore adds no
                ' second groom or bride.
                If licID > 0 AndAlso GetMarriagePartyID(conDest, applicant(0), licID) = 0 Then
                    SQL = "INSERT INTO MarriageParties ([LicenseID], [Type], [FirstName], [MiddleName], [LastName], [LastNameAtBirth], [SSN], [StreetAddress], [City], [StateID], [Zip], " &
                        "[DOB], [BirthCity], [BirthState], [ProofType], [EndReasonID], [DivorceDate], [DivorcePlace], [CourtType], [OtherSpecify], [FatherName], [FatherCity], " &
                        "[FatherState], [MotherName], [MotherCity], [MotherState], [GuardianName], [GuardianCity], [GuardianState]) " &
                        "VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)"
                    cmdDest.CommandText = SQL
                    cmdDest.Parameters.Clear()
                    ' LicenseID fills the first placeholder; the applicant's 28 values fill the
                    ' other 28, giving the 29 in the statement.
                    cmdDest.Parameters.AddWithValue("@LicenseID", licID)
                    ' Index 0 is the Type number, so @p0 carries 1 or 2 and the remaining values
                    ' follow the column list.
                    For i As Integer = 0 To applicant.Length - 1
                        ' A field the application leaves out is written as an empty string.
                        cmdDest.Parameters.AddWithValue("@p" & i, If(applicant(i), String.Empty))
                    Next
                    Try
                        cmdDest.ExecuteNonQuery()
                    Catch ex As Exception
                        ' The log names the party by its Type number, 1 for the groom and 2 for
                        ' the bride.
                        WriteLogEntry("Exception occurred writing marriage party " & applicant(0) & " for license " & licNum & ": " & ex.Message)
                    End Try
                End If
            Next

        Loop
        drDocs.Close()

        ' The source and destination connections are not closed here; only the three commands are
        ' disposed.
        cmdDocs.Dispose()
        cmdDest.Dispose()
        cmdGetXML.Dispose()

    End Sub

    ''' <summary>
    ''' A missing date is written as NULL.
    ''' </summary>
    Private Function DateOrNull(ByVal value As Nullable(Of Date)) As Object
        ' A date with a value is returned boxed, while Nothing gives DBNull.Value, which OLE DB
        ' sends as NULL. Because DBNull.Value is not Nothing, the empty-string default in the
        ' party loop leaves these dates as NULL.
        If value.HasValue Then Return value.Value
        Return DBNull.Value
    End Function

#End Region
End Class
