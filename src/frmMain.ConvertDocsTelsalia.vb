' Converts recorded documents from a source database into a destination database, one source row
' at a time. The caller passes in an open ODBC source connection and an OLE DB destination
' connection. Each document's XML field data is read from DOCUMENTDATA or DOCUMENTDATA2, turned
' into a list of fields, and cleaned into one document object. Its dates, book and page, return
' address and fees are then normalized. Depending on the form's check boxes, the method writes the
' document, receipt, instrument, event log, transaction and image-key rows, followed by parties,
' legals and parcel numbers, which are linked by the destination DocID looked up from the document
' number.
Option Explicit On

Imports System.Data.OleDb
Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports System.Xml.Linq

Partial Public Class frmMain

#Region "Telsalia conversion subs"

    ''' <summary>
    ''' The caller must pass conSrc and conDest already open, and this method never closes them. It
    ''' opens and closes only its own SqlConnection, built from the server and database text boxes.
    ''' The chkDocs, chkParties, chkLegals and chkAssessorNumbers boxes choose which kinds of
    ''' records are written, and chkDocs also turns on most of the per-document log entries.
    ''' </summary>
    Public Sub ConvertDocsTelsalia(ByVal conSrc As OdbcConnection, ByVal conDest As OleDbConnection)

        ' The document XML uses no namespace, so these names match plain element and attribute
        ' names: "system" and "user" group the fields, "n" is a field's name attribute and "v"
        ' holds each of its values.
        Dim ns As XNamespace = ""
        Dim xe_system As XName = ns.GetName("system")
        Dim xe_n As XName = ns.GetName("n")
        Dim xe_c As XName = ns.GetName("c")
        Dim xe_v As XName = ns.GetName("v")
        Dim xe_user As XName = ns.GetName("user")

        Dim conSource As SqlConnection = New SqlConnection()
        Dim cmdSrc As OdbcCommand = New OdbcCommand()
        Dim cmdSource As SqlCommand = New SqlCommand()
        Dim cmdLookup As OdbcCommand = New OdbcCommand()
        Dim cmdDest As OleDbCommand = New OleDbCommand()
        Dim strCreatedBy As String
        Dim strModifiedBy As String
        Dim strDocID As String
        Dim intModUserID As Integer
        Dim intCreatedBy As Integer
        Dim dtmCreateDate As DateTime
        Dim dtmModDate As DateTime
        Dim strImagePath As String = String.Empty
        Dim strStartID As String = String.Empty
        Dim strDocFilter As String = String.Empty
        Dim intDocTypeCount As Integer = 0
        Dim strInstrumentCode As String = String.Empty
        Dim qty As String = String.Empty
        Dim strTop As String = String.Empty
        Dim strTempDocNum As String = String.Empty
        Dim intReceiptCount As Integer = 0
        Dim dataReader As OdbcDataReader
        Dim lngDocID As Integer
        Dim lngInstrumentID As Integer
        Dim lngReceiptID As Integer
        Dim strSourceConn As String
        Dim strSQL As String
        Dim strRelBook As String
        Dim strRelatedPage As String
        Dim strDocNumber As String
        Dim strRecDateTime As String
        Dim strDocDate As String
        Dim strScanDate As String
        Dim dtmReturned As String
        Dim dtmReturnDate As String
        Dim strReturn As String
        Dim strReturnAddress1 As String
        Dim strReturnAddress2 As String
        Dim strReturnAddress3 As String
        Dim strNotes As String
        Dim legalValue As String
        Dim strFileNumber As String
        Dim strReceiptNum As String
        Dim intpages As Integer
        Dim decRecFee As Decimal
        Dim decTotal As Decimal
        Dim dblconsideration As Decimal

        ' SQL_CLIENT is a connection string template whose [server] and [database] placeholders
        ' are replaced with the source server and database typed on the form.
        strSourceConn = Replace(Replace(SQL_CLIENT, "[server]", txtSrcServer.Text), "[database]", txtSrcDatabase.Text)
        cmdSrc.Connection = conSrc
        conSource.ConnectionString = strSourceConn
        conSource.Open()
        cmdSource.Connection = conSource
        cmdLookup.Connection = conSrc
        cmdDest.Connection = conDest

        'create ConversionKey table if it doesn't exist
        If Not HasKeyTable() Then

            'create conversion key table
            strSQL = "CREATE TABLE ConversionKey ([DocID] int, [DocumentID] varchar(50), [AttachmentID] varchar(50))"
            ' ConversionKey is created only when it does not exist yet, so later runs add to the
            ' same table. It links each destination DocID to its source DocumentID and to every
            ' attachment ID of that document.
            cmdDest.CommandText = strSQL
            cmdDest.ExecuteNonQuery()

            'create index on conversion key table
            strSQL = "CREATE INDEX idxID ON ConversionKey (DocID, DocumentID)"
            ' The index covers DocID and DocumentID together, the pair each key row stores for
            ' every attachment.
            cmdDest.CommandText = strSQL
            cmdDest.ExecuteNonQuery()

        End If

        'get Resources path
        strSQL = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"
        cmdDest.CommandText = strSQL
        ' Whatever OptionValue the resource_path row returns is taken as the base folder, and
        ' "\Images\" is appended to it.
        strImagePath = cmdDest.ExecuteScalar & "\Images\"

        ' Concatenating String.Empty turns a Nothing text value into "". The same idiom is used on
        ' every nullable value read below.
        strStartID = txtStartID.Text & String.Empty
        If Not String.IsNullOrEmpty(strStartID) Then
            ' The start ID is compared as text, so documents are resumed in the same string order
            ' as the ORDER BY DOCUMENTID below.
            strDocFilter = "AND DOCUMENTID >= '" & SqlSafe(strStartID) & "' "
        Else
            strDocFilter = String.Empty
        End If

        qty = txtQty.Text & String.Empty
        ' "ALL", "all" or "*" means no limit, so qty is cleared and no TOP clause is built.
        If qty = "ALL" Or qty = "all" Or qty = "*" Then
            qty = String.Empty
        End If
        If Not String.IsNullOrEmpty(qty) Then
            ' Val keeps the leading numeric part of the text. For example, "250" becomes " Top
            ' 250" and the query returns the first 250 matching documents.
            strTop = " Top " & CLng(Val(qty))
        End If

        'query the documents to convert
        strSQL = "SELECT" & strTop & " * FROM DOCUMENT WHERE DOCUMENTFORMAT LIKE 'application/idoc%' AND DOCUMENTTITLE NOT LIKE 'TN%' AND DOCUMENTFORMAT NOT LIKE '%MA' " & strDocFilter & "ORDER BY DOCUMENTID"
        ' Only idoc-format documents are taken, and titles starting with TN and formats ending in
        ' MA are left out. strTop starts with a space and strDocFilter ends with one, so the pieces
        ' join correctly.
        cmdSrc.CommandText = strSQL
        ' This reader stays open on conSrc for the whole loop, while cmdLookup runs its own
        ' queries on the same connection for each row.
        dataReader = cmdSrc.ExecuteReader

        'process documents
        While dataReader.Read

            'get data from current row
            strDocID = dataReader.Item("DOCUMENTID") & String.Empty
            ' Creator and modifier names are mapped to destination user IDs through GetUserID. The
            ' IDs are used later in the Documents insert and the event log rows.
            strModifiedBy = dataReader.Item("MODIFIEDBY") & String.Empty
            intModUserID = GetUserID(conDest, strModifiedBy)
            strCreatedBy = dataReader.Item("CREATEDBY") & String.Empty
            intCreatedBy = GetUserID(conDest, strCreatedBy)
            ' The date and time parts are joined into text and converted back into a DateTime. For
            ' example, a CREATEDATE of 3/4/2010 2:15:00 PM becomes "3/4/2010 2:15:00 PM".
            dtmCreateDate = DateValue(dataReader.Item("CREATEDATE")) & " " & TimeValue(dataReader.Item("CREATEDATE"))
            dtmModDate = DateValue(dataReader.Item("MODIFICATIONDATE")) & " " & TimeValue(dataReader.Item("MODIFICATIONDATE"))

            ' ExecuteScalar returns only the first column of the first row of the UNION. TryCast
            ' yields Nothing when that value is not a byte array, such as a DBNull.
            strSQL = "SELECT DOCUMENTDATA FROM DOCUMENTDATA WHERE DOCUMENTID = '" & SqlSafe(strDocID) & "' UNION SELECT DOCUMENTDATA FROM DOCUMENTDATA2 WHERE DOCUMENTID = '" & SqlSafe(strDocID) & "';"
            cmdLookup.CommandText = strSQL
            Dim byData As Byte() = TryCast(cmdLookup.ExecuteScalar(), Byte())
            ' A DOCUMENTDATA row without data can come first; the XML is then read from DOCUMENTDATA2.
            If byData Is Nothing Then
                ' ODBC binds "?" placeholders by position, so the parameter name given here only
                ' labels the value.
                cmdLookup.CommandText = "SELECT DOCUMENTDATA FROM DOCUMENTDATA2 WHERE DOCUMENTID = ?"
                cmdLookup.Parameters.AddWithValue("@DocumentID", strDocID)
                byData = CType(cmdLookup.ExecuteScalar(), Byte())
                ' Clearing the parameters is needed because cmdLookup is reused for the next
                ' document's UNION query, which has no placeholders.
                cmdLookup.Parameters.Clear()
            End If
            ' Each child of a system or user group becomes one anonymous record. Its element name
            ' is the field type, its n attribute is the field name, and its v children are the
            ' values.
            Dim docXml As New XmlConverter(byData)
            Dim systemFields = From e In docXml.Elements.Elements(xe_system).Elements _
                          Select New With { _
                        .fieldtype = e.Name.LocalName, _
                        .fieldname = e.Attribute(xe_n).Value, _
                        .fieldvalues = From q In e.Elements(xe_v) Select q _
                    }
            Dim userFields = From e In docXml.Elements.Elements(xe_user).Elements _
                          Select New With { _
                        .fieldtype = e.Name.LocalName, _
                        .fieldname = e.Attribute(xe_n).Value, _
                        .fieldvalues = From q In e.Elements(xe_v) Select q _
                    }

            ' mRelatedBookPage, read further down, is a class-level field rather than a local one.
            ' ClearVariables runs here, once per document, before that document's fields are
            ' built.
            ClearVariables()

            'build document fields
            Dim fieldList As New List(Of DirtyDocumentField)
            ' System fields and user fields are merged into one list. Each field's type text is
            ' converted by ConvertDataType, and all of its v elements are kept in order.
            For Each oneField In systemFields.Union(userFields)
                Dim newField As New DirtyDocumentField
                newField.DataType = newField.ConvertDataType(oneField.fieldtype)
                newField.FieldName = oneField.fieldname
                For Each oneValue In oneField.fieldvalues
                    newField.Values.Add(oneValue)
                Next
                fieldList.Add(newField)
            Next 'end parsing fields for current doc

            'perform document-level document translation
            Dim eleDoc As DirtyDocument = DocumentXmlCleaner.Clean(fieldList)

            ' bookval and pagval start empty for each document, so a document without book data
            ' stores empty book and page values.
            Dim bookval As String = String.Empty
            Dim pagval As String = String.Empty
            Dim strBook As String
            'fill in Doc level data
            If Not String.IsNullOrEmpty(eleDoc.Book) Or Not String.IsNullOrEmpty(eleDoc.BookPage) Then
                strBook = String.Empty
                If Not String.IsNullOrEmpty(eleDoc.Book) Then
                    strBook = eleDoc.Book
                Else
                    strBook = eleDoc.BookPage
                End If
                'assume char(254) delimits vol and page
                If strBook.Contains(Chr(254)) Then
                    ' The else branch runs only when the text both starts and ends with the
                    ' delimiter. For example, "12" & Chr(254) & "345" gives book "12" and page
                    ' "345", while Chr(254) & "12" & Chr(254) gives book "12" and an empty page.
                    If Not strBook.StartsWith(Chr(254)) Or Not strBook.EndsWith(Chr(254)) Then
                        'split on delimiter
                        pagval = strBook.Substring(strBook.LastIndexOf(Chr(254)) + 1, strBook.Length - (strBook.LastIndexOf(Chr(254)) + 1))
                        bookval = strBook.Substring(0, strBook.LastIndexOf(Chr(254)))
                    Else
                        'one value remains, it must be the book
                        pagval = String.Empty
                        bookval = strBook.Replace(Chr(254), String.Empty)
                    End If
                End If
            End If

            'fill in Related doc data
            If Not String.IsNullOrEmpty(mRelatedBookPage) Then
                ' The related book and page are split at the last Chr(254) in the same way as the
                ' document's own book and page.
                If mRelatedBookPage.Contains(Chr(254)) Then
                    strRelatedPage = mRelatedBookPage.Substring(mRelatedBookPage.LastIndexOf(Chr(254)) + 1, mRelatedBookPage.Length - (mRelatedBookPage.LastIndexOf(Chr(254)) + 1))
                    strRelBook = mRelatedBookPage.Substring(0, mRelatedBookPage.LastIndexOf(Chr(254)))
                End If
            End If

            'get record date or populate with default value
            strDocNumber = eleDoc.ExternalId
            strRecDateTime = eleDoc.RecordDateTime
            ' A missing record date becomes 1/1/1900 and is logged when chkDocs is checked.
            If strRecDateTime Is Nothing Then
                strRecDateTime = CStr(DateValue("1/1/1900"))
                If chkDocs.Checked Then
                    WriteLogEntry(strDocNumber & "> Invalid record date. Defaulted to 1/1/1900.")
                End If
            ElseIf strRecDateTime.Substring(0, 10) <> "12/30/1899" Then
                If IsDate(strRecDateTime) Then
                    If CDate(strRecDateTime) < DateValue("1/1/1800") Or CDate(strRecDateTime) > DateValue("12/31/2100") Then
                        strRecDateTime = CStr(DateValue("1/1/1900"))
                    End If
                Else
                    If chkDocs.Checked Then
                        WriteLogEntry(strDocNumber & "> Invalid record date. Defaulting to 1/1/1900.")
                    End If
                    strRecDateTime = CStr(DateValue("1/1/1900"))
                End If
            Else
                strRecDateTime = "12/30/1899 " & TimeValue(eleDoc.RecordDateTime)
            End If

            'get document date or leave empty
            strDocDate = If(eleDoc.DocDate.HasValue, CStr(eleDoc.DocDate.Value), Nothing)
            If strDocDate Is Nothing Then
                strDocDate = ""
            Else
                strDocDate = CStr(eleDoc.DocDate)
                If IsDate(strDocDate) Then
                    If IsDate(strDocDate) Then
                        If CDate(strDocDate) < DateValue("1/1/1800") Or CDate(strDocDate) > DateValue("12/31/2100") Then
                            strDocDate = ""
                        End If
                    End If
                Else
                    strDocDate = ""
                End If
            End If

            'get scan date
            strScanDate = eleDoc.ScanDate
            ' A scan date that is not a valid date is kept as it is. Any non-empty value still
            ' produces a Scanned event log row further down.
            If IsDate(strScanDate) Then
                strScanDate = DateValue(eleDoc.ScanDate) & " " & TimeValue(eleDoc.ScanDate)
            End If

            'get return date
            dtmReturned = If(eleDoc.ReturnDate.HasValue, CStr(eleDoc.ReturnDate.Value), Nothing)
            dtmReturnDate = If(eleDoc.ReturnDate.HasValue, CStr(eleDoc.ReturnDate.Value), Nothing)
            If dtmReturned Is Nothing Then
                dtmReturned = String.Empty
                dtmReturnDate = String.Empty
            Else
                dtmReturned = DateValue(CStr(eleDoc.ReturnDate)) & " " & TimeValue(CStr(eleDoc.ReturnDate))
                dtmReturnDate = DateValue(CStr(eleDoc.ReturnDate)) & " 12:00:00 AM"
                If IsDate(dtmReturned) Then
                    ' A return date outside 1800 to 2100 clears both values, so neither the column
                    ' value nor the Returned event is written.
                    If CDate(dtmReturned) < DateValue("1/1/1800") Or CDate(dtmReturned) > DateValue("12/31/2100") Then
                        dtmReturned = String.Empty
                        dtmReturnDate = String.Empty
                    End If
                Else
                    dtmReturned = String.Empty
                    dtmReturnDate = String.Empty
                End If
            End If

            intpages = eleDoc.Pages

            'return address lines
            strReturn = CStr(IIf(String.IsNullOrEmpty(eleDoc.Return1), eleDoc.ReturnAdd1 & String.Empty, eleDoc.Return1))
            strReturnAddress1 = CStr(IIf(String.IsNullOrEmpty(eleDoc.Return2), eleDoc.ReturnAdd2 & String.Empty, eleDoc.Return2))
            strReturnAddress2 = CStr(IIf(String.IsNullOrEmpty(eleDoc.Return3), eleDoc.ReturnAdd3 & String.Empty, eleDoc.Return3))
            strReturnAddress3 = CStr(IIf(String.IsNullOrEmpty(eleDoc.Return4), eleDoc.ReturnAdd4 & String.Empty, eleDoc.Return4))
            Dim strAttorneyZip As String = String.Empty
            Dim strAttorneyState As String = String.Empty
            Dim strAttorneyCity As String = String.Empty
            Dim tempAddress As String = String.Empty
            Dim strZipPart As String = String.Empty
            Dim strStatePart As String = String.Empty
            Dim strCityStateZip As String = String.Empty

            'notes
            strNotes = eleDoc.Notes & String.Empty
            ' Legal notes are appended to the notes. They go on a new line when notes already
            ' exist, and become the whole notes text otherwise.
            legalValue = eleDoc.LegalNotes & String.Empty
            If Not String.IsNullOrEmpty(legalValue) Then
                If Not String.IsNullOrEmpty(strNotes) Then
                    strNotes = strNotes & Environment.NewLine
                    strNotes = strNotes & legalValue
                Else
                    strNotes = strNotes & legalValue
                End If
            End If

            'parse city, state and zip from the last return address line
            If Not String.IsNullOrEmpty(strReturnAddress3) Then
                strCityStateZip = strReturnAddress3
                tempAddress = strCityStateZip
                ' The text after the last space is taken as the zip candidate. When the line has
                ' no space, LastIndexOf returns -1 and the whole line is taken.
                strZipPart = Strings.Right(tempAddress, tempAddress.Length - (tempAddress.LastIndexOf(" ") + 1))
                ' A zip is accepted only as five digits, or as text longer than five characters
                ' that contains "-" and ends in four digits, such as "62704-1234". Anything else
                ' leaves the zip empty.
                If strZipPart.Length = 5 And IsNumeric(strZipPart) Then
                    strAttorneyZip = Trim(strZipPart)
                ElseIf strZipPart.Length > 5 And strZipPart.Contains("-") And IsNumeric(Strings.Right(strZipPart, 4)) Then
                    strAttorneyZip = Trim(strZipPart)
                Else
                    strAttorneyZip = String.Empty
                End If
                If strAttorneyZip.Length > 10 Then
                    If chkDocs.Checked Then
                        WriteLogEntry(strDocNumber & "> invalid zip code: " & strAttorneyZip)
                        strAttorneyZip = String.Empty
                    End If
                End If
                If Not String.IsNullOrEmpty(tempAddress) Then
                    ' Only the length of the accepted zip is removed from the end. When no zip was
                    ' accepted, the last word stays in place and is tried as the state next.
                    tempAddress = Trim(tempAddress.Substring(0, tempAddress.Length - strAttorneyZip.Length))
                End If
                If tempAddress.Length >= 2 Then
                    strStatePart = Strings.Right(tempAddress, tempAddress.Length - (tempAddress.LastIndexOf(" ") + 1))
                End If
                ' A two-letter word is looked up as a state abbreviation and a longer word as a
                ' full state name. A non-empty result is trimmed and uppercased, and a result
                ' longer than two characters is logged as invalid.
                If strStatePart.Length = 2 Then
                    strAttorneyState = GetStateFromAbbreviation(conDest, strStatePart)
                ElseIf strStatePart.Length > 2 Then
                    strAttorneyState = GetStateFromName(conDest, strStatePart)
                End If
                If Not String.IsNullOrEmpty(strAttorneyState) Then
                    strAttorneyState = Trim(strAttorneyState).ToUpper
                Else
                    strAttorneyState = String.Empty
                End If
                If strAttorneyState.Length > 2 Then
                    If chkDocs.Checked Then
                        WriteLogEntry(strDocNumber & "> invalid state: " & strAttorneyState)
                        strAttorneyState = String.Empty
                    End If
                End If
                If Not String.IsNullOrEmpty(tempAddress) Then
                    ' The state word is removed by length. What remains, less a trailing comma,
                    ' becomes the city, which is cut to 50 characters.
                    tempAddress = Trim(tempAddress.Substring(0, tempAddress.Length - strStatePart.Length))
                End If
                If Not String.IsNullOrEmpty(tempAddress) Then
                    strAttorneyCity = Trim(tempAddress)
                End If
                If strAttorneyCity.EndsWith(",") Then
                    strAttorneyCity = strAttorneyCity.Substring(0, strAttorneyCity.Length - 1)
                End If
                If strAttorneyCity.Length > 50 Then
                    If chkDocs.Checked Then
                        WriteLogEntry(strDocNumber & "> truncating city" & strAttorneyCity)
                    End If
                    strAttorneyCity = strAttorneyCity.Substring(0, 50)
                End If

                'no state or zip found, try the previous line
                If String.IsNullOrEmpty(strAttorneyState) And String.IsNullOrEmpty(strAttorneyZip) Then
                    strCityStateZip = strReturnAddress2
                    strReturnAddress2 = strReturnAddress3
                    tempAddress = strCityStateZip
                    strStatePart = String.Empty
                    ' This repeats the zip, state and city steps used for the third line, with
                    ' strStatePart reset first so a word left over from the earlier pass is not
                    ' reused.
                    strZipPart = Strings.Right(tempAddress, tempAddress.Length - (tempAddress.LastIndexOf(" ") + 1))
                    If strZipPart.Length = 5 And IsNumeric(strZipPart) Then
                        strAttorneyZip = Trim(strZipPart)
                    ElseIf strZipPart.Length > 5 And strZipPart.Contains("-") And IsNumeric(Strings.Right(strZipPart, 4)) Then
                        strAttorneyZip = Trim(strZipPart)
                    Else
                        strAttorneyZip = String.Empty
                    End If
                    If strAttorneyZip.Length > 10 Then
                        If chkDocs.Checked Then
                            WriteLogEntry(strDocNumber & "> invalid zip code: " & strAttorneyZip)
                            strAttorneyZip = String.Empty
                        End If
                    End If
                    If Not String.IsNullOrEmpty(tempAddress) Then
                        tempAddress = Trim(tempAddress.Substring(0, tempAddress.Length - strAttorneyZip.Length))
                    End If
                    If tempAddress.Length >= 2 Then
                        strStatePart = Strings.Right(tempAddress, tempAddress.Length - (tempAddress.LastIndexOf(" ") + 1))
                    End If
                    If strStatePart.Length = 2 Then
                        strAttorneyState = GetStateFromAbbreviation(conDest, strStatePart)
                    ElseIf strStatePart.Length > 2 Then
                        strAttorneyState = GetStateFromName(conDest, strStatePart)
                    End If
                    If Not String.IsNullOrEmpty(strAttorneyState) Then
                        strAttorneyState = Trim(strAttorneyState).ToUpper
                    Else
                        strAttorneyState = String.Empty
                    End If
                    If strAttorneyState.Length > 2 Then
                        If chkDocs.Checked Then
                            WriteLogEntry(strDocNumber & "> invalid state: " & strAttorneyState)
                            strAttorneyState = String.Empty
                        End If
                    End If
                    If Not String.IsNullOrEmpty(tempAddress) Then
                        tempAddress = Trim(tempAddress.Substring(0, tempAddress.Length - strStatePart.Length))
                    End If
                    If Not String.IsNullOrEmpty(tempAddress) Then
                        strAttorneyCity = Trim(tempAddress)
                    End If
                    If strAttorneyCity.EndsWith(",") Then
                        strAttorneyCity = strAttorneyCity.Substring(0, strAttorneyCity.Length - 1)
                    End If
                    If strAttorneyCity.Length > 50 Then
                        If chkDocs.Checked Then
                            WriteLogEntry(strDocNumber & "> truncating city" & strAttorneyCity)
                        End If
                        strAttorneyCity = strAttorneyCity.Substring(0, 50)
                    End If
                End If
            Else
                ' With no third line, the second line is taken as city, state and zip, and
                ' strReturnAddress2 takes the empty third line.
                strCityStateZip = strReturnAddress2
                strReturnAddress2 = strReturnAddress3
                tempAddress = strCityStateZip
                strZipPart = Strings.Right(tempAddress, tempAddress.Length - (tempAddress.LastIndexOf(" ") + 1))
                If strZipPart.Length = 5 And IsNumeric(strZipPart) Then
                    strAttorneyZip = Trim(strZipPart)
                ElseIf strZipPart.Length > 5 And strZipPart.Contains("-") And IsNumeric(Strings.Right(strZipPart, 4)) Then
                    strAttorneyZip = Trim(strZipPart)
                Else
                    strAttorneyZip = String.Empty
                End If
                If strAttorneyZip.Length > 10 Then
                    If chkDocs.Checked Then
                        WriteLogEntry(strDocNumber & "> invalid zip code: " & strAttorneyZip)
                        strAttorneyZip = String.Empty
                    End If
                End If
                If Not String.IsNullOrEmpty(tempAddress) Then
                    tempAddress = Trim(tempAddress.Substring(0, tempAddress.Length - strAttorneyZip.Length))
                End If
                If tempAddress.Length >= 2 Then
                    strStatePart = Strings.Right(tempAddress, tempAddress.Length - (tempAddress.LastIndexOf(" ") + 1))
                End If
                If strStatePart.Length = 2 Then
                    strAttorneyState = GetStateFromAbbreviation(conDest, strStatePart)
                ElseIf strStatePart.Length > 2 Then
                    strAttorneyState = GetStateFromName(conDest, strStatePart)
                End If
                If Not String.IsNullOrEmpty(strAttorneyState) Then
                    strAttorneyState = Trim(strAttorneyState).ToUpper
                Else
                    strAttorneyState = String.Empty
                End If
                If strAttorneyState.Length > 2 Then
                    If chkDocs.Checked Then
                        WriteLogEntry(strDocNumber & "> invalid state: " & strAttorneyState)
                        strAttorneyState = String.Empty
                    End If
                End If
                If Not String.IsNullOrEmpty(tempAddress) Then
                    tempAddress = Trim(tempAddress.Substring(0, tempAddress.Length - strStatePart.Length))
                End If
                If Not String.IsNullOrEmpty(tempAddress) Then
                    strAttorneyCity = Trim(tempAddress)
                End If
                If strAttorneyCity.EndsWith(",") Then
                    strAttorneyCity = strAttorneyCity.Substring(0, strAttorneyCity.Length - 1)
                End If
                If strAttorneyCity.Length > 50 Then
                    If chkDocs.Checked Then
                        WriteLogEntry(strDocNumber & "> truncating city" & strAttorneyCity)
                    End If
                    strAttorneyCity = strAttorneyCity.Substring(0, 50)
                End If
            End If

            'truncate return address fields
            If strReturn.Length > 50 Then
                If chkDocs.Checked Then
                    WriteLogEntry(strDocNumber & "> truncating return to: " & strReturn)
                End If
                strReturn = strReturn.Substring(0, 50)
            End If
            If strReturnAddress1.Length > 50 Then
                If chkDocs.Checked Then
                    WriteLogEntry(strDocNumber & "> truncating return address 1: " & strReturnAddress1)
                End If
                strReturnAddress1 = strReturnAddress1.Substring(0, 50)
            End If
            If strReturnAddress2.Length > 50 Then
                If chkDocs.Checked Then
                    WriteLogEntry(strDocNumber & "> truncating return address 2: " & strReturnAddress2)
                End If
                strReturnAddress2 = strReturnAddress2.Substring(0, 50)
            End If

            'file number
            strFileNumber = eleDoc.ML & String.Empty
            ' The file number comes from the ML property of the cleaned document.
            If strFileNumber.Length > 20 Then
                If chkDocs.Checked Then
                    WriteLogEntry(strDocNumber & "> truncating File Number " & strFileNumber)
                    strFileNumber = strFileNumber.Substring(0, 20)
                End If
            End If

            'get error log
            If Not String.IsNullOrEmpty(eleDoc.ErrorLog) Then
                WriteLogEntry(strDocNumber & "> " & eleDoc.ErrorLog)
            End If

            'get receipt number and fees
            strReceiptNum = eleDoc.ReceiptNumber & String.Empty
            decRecFee = 0
            ' A TotalFees of 0 means no total was given, so the total is rebuilt from its parts.
            ' For example, recording 10, surcharge 2 and documentary 5 give 17.
            decTotal = eleDoc.TotalFees
            If decTotal = 0 Then
                decTotal = eleDoc.RecFee + eleDoc.RecordingFee + eleDoc.SurchargeFee + eleDoc.DocumentaryFee
            End If
            dblconsideration = eleDoc.Consideration

            ' Document, receipt, instrument, event log, transaction and image-key rows are written
            ' only when chkDocs is checked.
            If chkDocs.Checked Then
                'update document status
                UpdateStatus("Converting document " & strDocNumber, False)
                'convert document record
                Dim newReceipt As New ConversionStorage.Domain.Receipt
                ' The temporary receipt document number comes from the current receipt count. For
                ' example, 41 existing receipts give "CO000042".
                intReceiptCount = GetReceiptCount(conDest) + 1
                strTempDocNum = "CO" & intReceiptCount.ToString.PadLeft(6, "0"c)

                'get receipt record
                Dim receiptList As New List(Of ConversionStorage.Domain.Receipt)
                ' decRecFee is taken from the receipt's Amount, and Val turns empty or non-numeric
                ' text into 0. If no receipt comes back, the fee stays 0.
                newReceipt = GetReceipt(conSrc, conDest, strReceiptNum, strTempDocNum, strReturn, strRecDateTime, decTotal)
                If newReceipt IsNot Nothing Then
                    decRecFee = CDec(Val(newReceipt.Amount & String.Empty))
                    receiptList.Add(newReceipt)
                    ConversionStorage.DataController.receipt.StoreReceipts(receiptList)
                End If
                ' The receipt ID is found by the same temporary number passed to GetReceipt. It
                ' links the Documents row, the receipt item and the transactions to that receipt.
                lngReceiptID = GetReceiptID(conDest, strTempDocNum)

                ' Empty optional text and dates are written as NULL instead of '', and
                ' consideration is written only when it is above 0. DepartmentID, CustomerID,
                ' LastModID, PrintReturnLabel and eRecorded are fixed values.
                strSQL = "INSERT INTO Documents ([DocNumber], [DepartmentID], [Pages], [DocumentDate], " & _
                        "[RecordDateTime], [CustomerID], [Notes], [Consideration], [UCCDesc], [ReturnTo], [ReturnAdd1], [ReturnAdd2], " & _
                        "[ReturnCity], [ReturnState], [ReturnZip], [DateReturned], [FileNumber], [CreateDateTime], " & _
                        "[CreatorID], [LastModDateTime], [LastModID], [PrintReturnLabel], [eRecorded], [ReceiptID]) " & _
                        "VALUES (" & _
                        "'" & SqlSafe(strDocNumber) & "', " & _
                        "" & 1 & ", " & _
                        "" & intpages & ", " & _
                        "" & IIf(strDocDate.ToString = "", "NULL", "'" & strDocDate & "'") & ", " & _
                        "'" & strRecDateTime & "', " & _
                        "" & 0 & ", " & _
                        "'" & SqlSafe(strNotes) & "', " & _
                        "" & IIf(dblconsideration > 0, dblconsideration, "NULL") & ", " & _
                        "'', " & _
                        "'" & SqlSafe(strReturn) & "', " & _
                        "" & IIf(SqlSafe(strReturnAddress1) = "", "NULL", "'" & SqlSafe(strReturnAddress1) & "'") & ", " & _
                        "" & IIf(SqlSafe(strReturnAddress2) = "", "NULL", "'" & SqlSafe(strReturnAddress2) & "'") & ", " & _
                        "" & IIf(SqlSafe(strAttorneyCity) = "", "NULL", "'" & SqlSafe(strAttorneyCity) & "'") & ", " & _
                        "" & IIf(SqlSafe(strAttorneyState) = "", "NULL", "'" & SqlSafe(strAttorneyState) & "'") & ", " & _
                        "" & IIf(SqlSafe(strAttorneyZip) = "", "NULL", "'" & SqlSafe(strAttorneyZip) & "'") & ", " & _
                        "" & IIf(dtmReturnDate.ToString = "", "NULL", "'" & dtmReturnDate & "'") & ", " & _
                        "'" & SqlSafe(strFileNumber) & "', " & _
                        "'" & dtmCreateDate & "', " & _
                        "" & intCreatedBy & ", " & _
                        "'" & dtmModDate & "', " & _
                        "" & 1 & ", " & _
                        "" & 1 & ", " & _
                        "" & 0 & ", " & _
                        "" & lngReceiptID & "" & ")"

                cmdDest.CommandText = strSQL
                ' A failed insert is logged and the run goes on. The DocID lookup further down
                ' then decides whether receipt items and transactions can be written.
                Try
                    cmdDest.ExecuteNonQuery()
                Catch ex As Exception
                    WriteLogEntry(strDocNumber & "> could not write doc record. Exception: " & ex.Message)
                End Try

                'get instrumentID from document
                lngInstrumentID = CInt(GetInstrumentID(conDest, eleDoc.DocumentType))

                'look up instrumentID from InstrumentType descriptions if not found by code
                If lngInstrumentID = 0 Then
                    lngInstrumentID = CInt(GetInstrumentIDFromName(conDest, eleDoc.DocumentType))

                    'check for new code
                    If lngInstrumentID = 0 Then

                        'create instrument code from eleDoc.DocumentType
                        intDocTypeCount += 1
                        If eleDoc.DocumentType.Length >= 6 Then
                            ' New codes take the first six characters of the type, uppercased,
                            ' plus a counter that rises across the whole run. For example,
                            ' "WARRANTY DEED" with counter 3 gives "WARRAN3". Shorter types are
                            ' used as they are, with the counter appended.
                            strInstrumentCode = eleDoc.DocumentType.Substring(0, 6).ToUpper & intDocTypeCount.ToString
                        Else
                            strInstrumentCode = eleDoc.DocumentType & intDocTypeCount.ToString
                        End If

                        'crop name to 50 chars
                        Dim instrumentName As String = eleDoc.DocumentType
                        If instrumentName.Length > 50 Then
                            instrumentName = instrumentName.Substring(0, 50)
                        End If

                        'create and store instrumentType object
                        Dim newInstruments As New List(Of ConversionStorage.Domain.Instrument)
                        newInstruments.Add(New ConversionStorage.Domain.Instrument With {
                                                .Code = strInstrumentCode,
                                                .Name = instrumentName
                                                })
                        ConversionStorage.DataController.Instruments.StoreInstruments(newInstruments)

                        'get InstrumentTypeID
                        lngInstrumentID = CInt(GetInstrumentIDFromName(conDest, instrumentName))
                    End If
                End If

                'get document id
                lngDocID = GetDocID(conDest, strDocNumber)

                'store instrument data
                Dim docinstRecord As New ConversionStorage.Domain.DocumentInstrument With
                        {.DocumentId = lngDocID, .InstrumentId = lngInstrumentID, .Book = bookval, .Page = pagval}
                ConversionStorage.DataController.DocumentInstruments.StoreDocumentInstrument(docinstRecord)

                'store record for document conversion in event log
                strSQL = "INSERT INTO EventLog ([Title], [UserID], [EventDateTime], [Details], [ItemType], [ItemID], [Workstation]) " & _
                    "VALUES ('Document Converted', " & 1 & ", '" & Now.ToLongTimeString & " " & Now.ToShortDateString & "', 'Document was converted into Document Pro.', " & _
                    2 & ", " & lngDocID & ", '" & GetMachineName() & "')"
                cmdDest.CommandText = strSQL
                Try
                    cmdDest.ExecuteNonQuery()
                Catch ex As Exception
                    If chkDocs.Checked Then
                        WriteLogEntry(strDocNumber & "> exception occurred attempting to write Document converted record.")
                    End If
                End Try

                'CREATED
                'store event log record for document creation
                strSQL = "INSERT INTO EventLog ([Title], [UserID], [EventDateTime], [Details], [ItemType], [ItemID], [WorkflowTaskID]) " & _
                    "VALUES ('Created', " & intCreatedBy & ", '" & strRecDateTime & "', 'Document created.', " & 2 & ", " & lngDocID & ", " & 1 & ")"
                cmdDest.CommandText = strSQL
                Try
                    cmdDest.ExecuteNonQuery()
                Catch ex As Exception
                    If chkDocs.Checked Then
                        WriteLogEntry(strDocNumber & "> exception occurred attempting to write Document created record.")
                    End If
                End Try

                'SCANNED
                'store event log record for document scanned
                If Not String.IsNullOrEmpty(strScanDate) Then
                    strSQL = "INSERT INTO EventLog ([Title], [UserID], [EventDateTime], [Details], [ItemType], [ItemID], [WorkflowTaskID]) " & _
                        "VALUES ('Scanned', " & 1 & ", '" & SqlSafe(strScanDate) & "', 'Images processed through batch scanning.', " & 2 & ", " & lngDocID & ", " & 2 & ")"
                    cmdDest.CommandText = strSQL
                    Try
                        cmdDest.ExecuteNonQuery()
                    Catch ex As Exception
                        If chkDocs.Checked Then
                            WriteLogEntry(strDocNumber & "> exception occurred attempting to write Document scanned record.")
                        End If
                    End Try
                End If

                'MODIFIED
                'store event log record for document modified
                If Not String.IsNullOrEmpty(strModifiedBy) Then
                    ' The Modified event is written only when the source row names a modifier, and
                    ' it uses the rebuilt modification date.
                    strSQL = "INSERT INTO EventLog ([Title], [UserID], [EventDateTime], [Details], [ItemType], [ItemID], [WorkflowTaskID]) " & _
                        "VALUES ('Modified', " & intModUserID & ", '" & dtmModDate & "', 'Document " & SqlSafe(strDocNumber) & " was modified by user.', " & 2 & ", " & lngDocID & ", " & 0 & ")"
                    cmdDest.CommandText = strSQL
                    Try
                        cmdDest.ExecuteNonQuery()
                    Catch ex As Exception
                        If chkDocs.Checked Then
                            WriteLogEntry(strDocNumber & "> exception occurred attempting to write Document modified record.")
                        End If
                    End Try
                End If

                'RETURNED
                'store EventLog record for returned document
                If Not String.IsNullOrEmpty(dtmReturned) Then
                    strSQL = "INSERT INTO EventLog ([Title], [UserID], [EventDateTime], [Details], [ItemType], [ItemID], [WorkflowTaskID]) " & _
                        "VALUES ('Returned', " & 1 & ", '" & dtmReturned & "', 'Return date set to " & dtmReturned & ".', " & 2 & ", " & lngDocID & ", " & 5 & ")"
                    cmdDest.CommandText = strSQL
                    Try
                        cmdDest.ExecuteNonQuery()
                    Catch ex As Exception
                        If chkDocs.Checked Then
                            WriteLogEntry(strDocNumber & "> exception occurred attempting to write Document created record.")
                        End If
                    End Try
                End If

                'create receiptitems and transactions
                If lngDocID > 0 Then
                    Dim newReceiptItems As New List(Of ConversionStorage.Domain.ReceiptItem)
                    newReceiptItems.Add(New ConversionStorage.Domain.ReceiptItem With
                                            {.ReceiptID = lngReceiptID, .DocID = lngDocID, .InstrumentID = lngInstrumentID, .ChargeTotal = decRecFee})
                    ConversionStorage.DataController.receiptitem.StoreReceiptItems(newReceiptItems)

                    'retrieve ID for lookups
                    Dim lngReceiptItemID As Integer = GetReceiptItemId(conDest, lngReceiptID)
                    'add charge and cash transactions
                    Dim newTransactions As New List(Of ConversionStorage.Domain.Transaction)
                    ' The charge and the cash payment carry the same fee with opposite signs. For
                    ' example, a 25 fee is stored as -25 "Charge" and 25 "Cash", which balance to
                    ' zero.
                    newTransactions.Add(New ConversionStorage.Domain.Transaction With
                                        {.ReceiptID = lngReceiptID, .ReceiptItemID = lngReceiptItemID, .DocID = lngDocID,
                                         .Amount = decRecFee * -1, .PaymentType = "Charge"})
                    newTransactions.Add(New ConversionStorage.Domain.Transaction With
                                        {.ReceiptID = lngReceiptID, .ReceiptItemID = lngReceiptItemID, .DocID = lngDocID,
                                         .Amount = decRecFee, .PaymentType = "Cash"})
                    ConversionStorage.DataController.transaction.StoreTransactions(newTransactions)
                Else
                    WriteLogEntry(strDocNumber & "> no document found. Skipping ReceiptItem and Transaction records.")
                End If

                'store image key values
                Dim strAllImageIDs As New List(Of String)
                ' One ConversionKey row is written for each image ID. These inserts have no Try,
                ' so an exception here is not caught inside the loop.
                strAllImageIDs = eleDoc.ImageID
                For Each strImageID As String In strAllImageIDs
                    strSQL = "INSERT INTO ConversionKey ([DocID], [DocumentID], [AttachmentID]) " & _
                            "VALUES (" & lngDocID & ", '" & SqlSafe(strDocID) & "', '" & SqlSafe(strImageID) & "')"
                    cmdDest.CommandText = strSQL
                    cmdDest.ExecuteNonQuery()
                Next
            End If

            'get document ID
            lngDocID = GetDocID(conDest, strDocNumber)

            'handle parties if checked
            If chkParties.Checked = True Then

                'add grantors
                If chkDocs.Checked = False Then
                    UpdateStatus("Converting parties for doc " & strDocNumber, False)
                End If
                Dim newGrantors As New List(Of ConversionStorage.Domain.Party)
                For Each party As ConversionStorage.Domain.Party In eleDoc.Grantors
                    Dim partyName As String = party.PartyName
                    ' Grantor and grantee names are cut to 70 characters and logged, and their
                    ' type and sort order are copied unchanged.
                    If partyName.Length > 70 Then
                        WriteLogEntry(strDocNumber & "> truncating grantor name " & partyName)
                        partyName = partyName.Substring(0, 70)
                    End If
                    newGrantors.Add(New ConversionStorage.Domain.Party With
                        {.DocumentID = lngDocID, .PartyName = partyName, .PartyType = party.PartyType, .SortOrder = party.SortOrder})
                Next
                ConversionStorage.DataController.Parties.StoreParties(newGrantors)

                'add grantees
                Dim newGrantees As New List(Of ConversionStorage.Domain.Party)
                For Each party As ConversionStorage.Domain.Party In eleDoc.Grantees
                    Dim partyName As String = party.PartyName
                    If partyName.Length > 70 Then
                        WriteLogEntry(strDocNumber & "> truncating grantee name " & partyName)
                        partyName = partyName.Substring(0, 70)
                    End If
                    newGrantees.Add(New ConversionStorage.Domain.Party With
                        {.DocumentID = lngDocID, .PartyName = partyName, .PartyType = party.PartyType, .SortOrder = party.SortOrder})
                Next
                ConversionStorage.DataController.Parties.StoreParties(newGrantees)
            End If

            'handle legals if checked
            If chkLegals.Checked Then

                If chkDocs.Checked = False Then
                    UpdateStatus("Converting legals for doc " & strDocNumber, False)
                End If
                Dim legalEntries As New List(Of ConversionStorage.Domain.Legal)
                For Each leg As ConversionStorage.Domain.Legal In eleDoc.Legal
                    'remove invalid TRS codes
                    If leg.Sec.EndsWith("N") Or leg.Sec.EndsWith("W") Or
                            leg.Sec.EndsWith("S") Or leg.Sec.EndsWith("E") Or
                            leg.Sec.Length > 2 Then
                        WriteLogEntry(strDocNumber & "> invalid TRS data: Twp = " & leg.Twp & "; Rge = " & leg.Rge & "; Sec = " & leg.Sec)
                        leg.Sec = String.Empty
                        leg.Twp = String.Empty
                        leg.Rge = String.Empty
                    End If

                    'truncate fields as necessary
                    If leg.Block.Length > 3 Then
                        WriteLogEntry(strDocNumber & "> truncating Block " & leg.Block)
                        leg.Block = leg.Block.Substring(0, 3)
                    End If
                    If leg.Lot.Length > 10 Then
                        WriteLogEntry(strDocNumber & "> truncating Lot " & leg.Lot)
                        leg.Lot = leg.Lot.Substring(0, 10)
                    End If
                    If leg.Legal.Length > 80 Then
                        WriteLogEntry(strDocNumber & "> truncating Legal " & leg.Legal)
                        leg.Legal = leg.Legal.Substring(0, 80)
                    End If

                    'add fixed legal to list for storage
                    legalEntries.Add(New ConversionStorage.Domain.Legal With
                        {.DocID = lngDocID,
                        .Legal = leg.Legal,
                        .Lot = leg.Lot,
                        .Block = leg.Block,
                        .LegalSort = leg.LegalSort,
                        .Twp = leg.Twp,
                        .Rge = leg.Rge,
                        .Sec = leg.Sec,
                        .SubdivisionID = leg.SubdivisionID,
                        .Notes = leg.Notes
                        })
                Next
                ConversionStorage.DataController.legals.StoreLegals(legalEntries)

            End If

            'convert additional parcel numbers if checked
            If chkAssessorNumbers.Checked Then

                'convert assessor numbers
                If chkDocs.Checked = False Then
                    UpdateStatus("Converting assessor numbers for doc " & strDocNumber, False)
                End If
                Dim newParcelNumbers As New List(Of ConversionStorage.Domain.AssessorNumber)
                For Each assessor As ConversionStorage.Domain.AssessorNumber In eleDoc.ParcelNumber
                    Dim element As String = assessor.AssessorNumber
                    ' Assessor numbers longer than 30 characters are logged and cut to 30 before
                    ' being stored against the DocID.
                    If element.Length > 30 Then
                        WriteLogEntry(strDocNumber & "> truncating assessor number " & element)
                        element = element.Substring(0, 30)
                    End If
                    newParcelNumbers.Add(New ConversionStorage.Domain.AssessorNumber With
                        {.DocID = lngDocID,
                         .AssessorNumber = element
                         })
                Next
                ConversionStorage.DataController.assessorNumber.StoreAssessorNumbers(newParcelNumbers)

            End If

        End While
        ' Only the reader, the commands and the method's own SqlConnection are released here.
        ' conSrc and conDest stay open for the caller to close.
        dataReader.Close()

        cmdLookup.Dispose()
        cmdSrc.Dispose()
        cmdSource.Dispose()
        cmdDest.Dispose()
        conSource.Close()
    End Sub

#End Region

End Class
