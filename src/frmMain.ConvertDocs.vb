' Copies recorded documents from an ODBC source into the destination database, one source DOCUMENT
' row at a time. For each row the field XML is read from DOCUMENTDATA or DOCUMENTDATA2, turned
' into a list of DirtyDocumentField values and passed to DocumentXmlCleaner.Clean, whose result
' feeds everything after it. The return address lines are then split into street, city, state and
' zip. The form's check boxes choose the stages: chkDocs writes the receipt, document, instrument
' link, event log rows, receipt item, transactions and ConversionKey rows, while chkParties,
' chkLegals and chkAssessorNumbers write related rows keyed by the destination document ID. Both
' connections must already be open, and this method never closes them.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports ConversionStorage
Imports ConversionStorage.Domain

Partial Public Class frmMain
    Inherits Form

    ''' <summary>
    ''' Each document's ID comes from a lookup by external ID after it is stored, so a stage that
    ''' needs that ID must run after StoreDocument.
    ''' </summary>
    Public Overloads Sub ConvertDocs(ByVal conSrc As System.Data.Odbc.OdbcConnection, conDest As OleDbConnection)

        ' With an empty namespace, the XNames below match elements written without a namespace,
        ' such as the system and user sections and each field's c value elements.
        Dim ns As XNamespace = ""
        Dim xnSystem As XName = ns.GetName("system")
        Dim n As XName = ns.GetName("n")
        Dim c As XName = ns.GetName("c")
        Dim v As XName = ns.GetName("v")
        Dim xnUser As XName = ns.GetName("user")

        Dim conSQLSource As New SqlConnection
        Dim cmdDocTitles As New Data.Odbc.OdbcCommand
        Dim cmdSQLSource As New SqlCommand
        Dim cmdSource As New Data.Odbc.OdbcCommand
        Dim cmdDest As New OleDbCommand

        Dim strModBy As String
        Dim strCreatedBy As String
        Dim strOldDocNumber As String
        Dim intOriginalUserID As Integer
        Dim intChangedByUserID As Integer
        Dim dtOriginalDate As Date
        Dim dtModifiedDate As Date
        Dim strImagePath As String = String.Empty
        Dim strStartID As String = String.Empty
        Dim strDocFilter As String = String.Empty
        Dim intDocTypeCount As Integer = 0
        Dim strInstrumentCode As String = String.Empty
        Dim intInstrumentID As Integer
        Dim lngDocID As Integer
        Dim strQty As String = String.Empty
        Dim strTop As String = String.Empty
        Dim strReceiptNo As String = String.Empty
        Dim intReceiptCount As Integer = 0
        Dim intReceiptID As Integer
        Dim strReceiptNumber As String
        Dim dblRecFee As Decimal
        Dim dblTotalFees As Decimal
        Dim dbConsideration As Decimal
        Dim strBook As String
        Dim strPageNum As String

        Dim doc As XmlConverter
        Dim strSQL As String
        Dim rst As Data.Odbc.OdbcDataReader
        Dim strSrcConnection As String
        Dim strDataTable As String
        Dim blobCheck As Byte()
        Dim blob As Byte()
        Dim strExtID As String
        Dim strRecDateTime As String
        Dim strScanDate As String
        Dim strDateReturned As String
        Dim strModDate As String
        Dim intPages As Integer
        Dim strReturn1 As String
        Dim strReturnAddr1 As String
        Dim strReturnAddr2 As String
        Dim strReturn4 As String
        Dim strReturnCity As String
        Dim strState As String
        Dim strZip As String
        Dim strCityState As String
        Dim strAddressTemp As String
        Dim strStateTemp As String
        Dim strZipTemp As String
        Dim strNotes As String
        Dim strLegalNotes As String
        Dim strFileNumber As String

        'This part of the code imports documents into the document table.
        '******************************************************************

        Try

            ' Replaces every case-sensitive occurrence of the [server] and [database] placeholders
            ' in SQL_CLIENT with the form's text. The resulting SQL Server connection is opened
            ' here and closed only in the Finally block.
            strSrcConnection = Replace(Replace(SQL_CLIENT, "[server]", txtSrcServer.Text, 1, -1, CompareMethod.Binary), "[database]", txtSrcDatabase.Text, 1, -1, CompareMethod.Binary)

            cmdDocTitles.Connection = conSrc

            conSQLSource.ConnectionString = strSrcConnection
            conSQLSource.Open()
            cmdSQLSource.Connection = conSQLSource
            cmdSource.Connection = conSrc
            cmdDest.Connection = conDest

            ' ConversionKey links each new DocID to the source DOCUMENTID and to each attachment
            ' ID, and is filled at the end of the chkDocs stage. It is created only once, together
            ' with an index on DocID and DocumentID.
            If Not HasKeyTable() Then
                strSQL = "CREATE TABLE ConversionKey ([DocID] int, [DocumentID] varchar(50), [AttachmentID] varchar(50))"
                cmdDest.CommandText = strSQL
                cmdDest.ExecuteNonQuery()
                strSQL = "CREATE INDEX idxID ON ConversionKey (DocID, DocumentID)"
                cmdDest.CommandText = strSQL
                cmdDest.ExecuteNonQuery()
            End If

            strSQL = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"
            cmdDest.CommandText = strSQL
            strImagePath = (cmdDest.ExecuteScalar) & "\Images\"

            ' Concatenating String.Empty turns a Nothing value into an empty string, so
            ' IsNullOrEmpty only has to handle the empty case.
            strStartID = String.Concat(txtStartID.Text, String.Empty)
            If Not String.IsNullOrEmpty(strStartID) Then
                ' The filter compares DOCUMENTID as text. Together with the ORDER BY, this lets a
                ' run start at a given ID: for example, 1000 gives "AND DOCUMENTID >= '1000' ".
                strDocFilter = String.Concat("AND DOCUMENTID >= '", SqlSafe(strStartID), "' ")
            Else
                strDocFilter = String.Empty
            End If

            strQty = String.Concat(txtQty.Text, String.Empty)
            ' Only these three exact spellings mean no limit. Any other value goes to CLng, so
            ' text such as "All" or "ten" throws there, the outer Catch logs it, and no document
            ' is converted.
            If strQty = "ALL" Or strQty = "all" Or strQty = "*" Then
                strQty = String.Empty
            End If

            If Not String.IsNullOrEmpty(strQty) Then
                ' For example, a quantity of 250 gives " Top 250", which limits the query to the
                ' first 250 matching rows in DOCUMENTID order.
                strTop = String.Concat(" Top ", CLng(strQty).ToString)
            End If

            ' Selects only rows whose DOCUMENTFORMAT starts with application/idoc and does not end
            ' in MA, and whose DOCUMENTTITLE does not start with TN, plus the optional start-ID
            ' filter.
            strSQL = "SELECT" & strTop & " * FROM DOCUMENT WHERE DOCUMENTFORMAT LIKE 'application/idoc%' AND DOCUMENTTITLE NOT LIKE 'TN%' AND DOCUMENTFORMAT NOT LIKE '%MA' " & strDocFilter & "ORDER BY DOCUMENTID"
            cmdDocTitles.CommandText = strSQL

            rst = cmdDocTitles.ExecuteReader

            Do While rst.Read
                strOldDocNumber = rst.Item("DOCUMENTID") & String.Empty
                strModBy = rst.Item("MODIFIEDBY") & String.Empty

                ' Source user names are resolved to destination user IDs through GetUserID. The
                ' modifier and creator are looked up separately because each one goes into a
                ' different document field and event row.
                intChangedByUserID = GetUserID(conDest, strModBy)
                strCreatedBy = rst.Item("CREATEDBY") & String.Empty

                intOriginalUserID = GetUserID(conDest, strCreatedBy)

                ' Joins the date part and the time part as text, and VB converts that text back to
                ' a Date using the current culture's date format.
                dtOriginalDate = DateValue(rst.Item("CREATEDATE")) & " " & TimeValue(rst.Item("CREATEDATE"))

                dtModifiedDate = DateValue(rst.Item("MODIFICATIONDATE")) & " " & TimeValue(rst.Item("MODIFICATIONDATE"))

                strDataTable = String.Empty

                ' Document XML is in DOCUMENTDATA, or in DOCUMENTDATA2 when DOCUMENTDATA has no
                ' row with data for this ID. ExecuteScalar returns Nothing when no row matches.
                strSQL = "SELECT DOCUMENTDATA FROM DOCUMENTDATA WHERE DOCUMENTID = '" & SqlSafe(strOldDocNumber) & "'"
                cmdSource.CommandText = strSQL
                ' TryCast also yields Nothing when the column holds DBNull, so a row whose data is
                ' NULL also sends the lookup to DOCUMENTDATA2.
                blobCheck = TryCast(cmdSource.ExecuteScalar, Byte())
                If Not blobCheck Is Nothing Then
                    strDataTable = "DOCUMENTDATA"
                Else
                    strDataTable = "DOCUMENTDATA2"
                End If

                strSQL = "SELECT DOCUMENTDATA FROM " & strDataTable & " WHERE DOCUMENTID = '" & SqlSafe(strOldDocNumber) & "'"
                cmdSource.CommandText = strSQL
                ' The data is read again from whichever table was chosen. When DOCUMENTDATA was
                ' chosen, this fetches the same value as the check above.
                blob = cmdSource.ExecuteScalar

                doc = New XmlConverter(blob)

                ' Each grandchild of the root under a system element becomes one field: its
                ' fieldname and fieldtype attributes, plus its c children as the values.
                Dim systemFields = From e In doc.Elements.Elements(xnSystem).Elements Select fieldname = e.@fieldname, fieldtype = e.@fieldtype, fieldvalues = e.Elements(c)

                Dim userFields = From e In doc.Elements.Elements(xnUser).Elements Select fieldname = e.@fieldname, fieldtype = e.@fieldtype, fieldvalues = e.Elements(c)

                ClearVariables()

                Dim Dirty As New List(Of DirtyDocumentField)

                ' Union lists the system fields before the user fields. Each field's type text is
                ' converted by DirtyDocumentField.ConvertDataType.
                For Each xmlField In systemFields.Union(userFields)

                    Dim field As New DirtyDocumentField

                    field.DataType = field.ConvertDataType(xmlField.fieldtype)
                    field.FieldName = xmlField.fieldname

                    For Each xmlValue In xmlField.fieldvalues
                        ' CStr on an XElement returns the element's text value, so each c element
                        ' adds one string to the field's Values.
                        field.Values.Add(CStr(xmlValue))
                    Next

                    Dirty.Add(field)
                Next

                ' From here on, the loop reads document data only from clean, and the raw field
                ' list is not used again.
                Dim clean As DirtyDocument = DocumentXmlCleaner.Clean(Dirty)

                strBook = clean.Book

                strPageNum = clean.Page

                strExtID = clean.ExternalId

                strRecDateTime = clean.RecordDateTime

                strScanDate = clean.ScanDate
                ' A scan date that parses is rebuilt as date plus time text. Otherwise the text is
                ' kept as it is, and an empty value later suppresses the Scanned event.
                If IsDate(strScanDate) Then
                    strScanDate = DateValue(clean.ScanDate) & " " & TimeValue(clean.ScanDate)
                End If

                strDateReturned = clean.ReturnDate.ToString

                ' DateModified on the stored document is the date of this run in short format. The
                ' source modification date is used only by the Modified event row.
                strModDate = Now.ToShortDateString

                intPages = clean.Pages

                ' Each of the four return lines prefers the Return field and falls back to the
                ' matching ReturnAdd field when the Return field is empty. Appending String.Empty
                ' keeps the fallback a non-null string.
                strReturn1 = IIf(String.IsNullOrEmpty(clean.Return1), clean.ReturnAdd1 & String.Empty, clean.Return1)
                strReturnAddr1 = IIf(String.IsNullOrEmpty(clean.Return2), clean.ReturnAdd2 & String.Empty, clean.Return2)
                strReturnAddr2 = IIf(String.IsNullOrEmpty(clean.Return3), clean.ReturnAdd3 & String.Empty, clean.Return3)
                strReturn4 = IIf(String.IsNullOrEmpty(clean.Return4), clean.ReturnAdd4 & String.Empty, clean.Return4)

                strZip = String.Empty
                strState = String.Empty
                strReturnCity = String.Empty
                strCityState = String.Empty
                strZipTemp = String.Empty
                strStateTemp = String.Empty
                strAddressTemp = String.Empty

                ' When both kinds of notes are present, the legal notes go on a new line after the
                ' notes. For example, "A" and "B" give "A", a line break, then "B".
                strNotes = clean.Notes & String.Empty
                strLegalNotes = clean.LegalNotes & String.Empty
                If Not String.IsNullOrEmpty(strLegalNotes) Then
                    If Not String.IsNullOrEmpty(strNotes) Then
                        strNotes &= Environment.NewLine
                        strNotes &= strLegalNotes
                    Else
                        strNotes &= strLegalNotes
                    End If
                End If

                ' The last non-empty return line is expected to hold city, state and zip. When the
                ' fourth line has neither a state nor a zip, the third line is parsed instead and
                ' the fourth line takes its place as the second street line.
                If Not String.IsNullOrEmpty(strReturn4) Then
                    strAddressTemp = strReturn4
                    strCityState = strAddressTemp
                    ' The zip candidate is the text after the last space, or the whole line when
                    ' there is no space. For example, "Anytown, ST 12345" (length 17, last space
                    ' at 11) gives 17-12=5 characters, "12345".
                    strZipTemp = Strings.Right(strCityState, strCityState.Length - (strCityState.LastIndexOf(" ") + 1))
                    ' A zip is accepted when it is five digits, or longer than five with a hyphen
                    ' and four digits at the end, such as 12345-6789. Anything else leaves the zip
                    ' empty and keeps that token in the city text.
                    If strZipTemp.Length = 5 And IsNumeric(strZipTemp) Then
                        strZip = Trim(strZipTemp)
                    ElseIf strZipTemp.Length > 5 And strZipTemp.Contains("-") And IsNumeric(Strings.Right(strZipTemp, 4)) Then
                        strZip = Trim(strZipTemp)
                    Else
                        strZip = String.Empty
                    End If
                    ' Only the hyphenated form can be longer than ten characters, for example
                    ' 12345-67890. It is logged and dropped only when chkDocs is checked.
                    If strZip.Length > 10 AndAlso chkDocs.Checked Then
                        WriteLogEntry(strExtID & "> invalid zip code: " & strZip)
                        strZip = String.Empty
                    End If
                    If Not String.IsNullOrEmpty(strCityState) Then
                        ' Cuts the accepted zip off the end. In the example, Substring(0, 12)
                        ' trimmed gives "Anytown, ST". With an empty zip, the whole line is kept.
                        strCityState = Trim(strCityState.Substring(0, strCityState.Length - strZip.Length))
                    End If
                    If strCityState.Length >= 2 Then
                        ' The state candidate is the last word that remains: in "Anytown, ST" the
                        ' last space is at 8, so 11-9=2 characters give "ST". Text shorter than
                        ' two characters leaves the candidate empty.
                        strStateTemp = Strings.Right(strCityState, strCityState.Length - (strCityState.LastIndexOf(" ") + 1))
                    End If
                    ' A two-letter word is looked up as an abbreviation and a longer one as a full
                    ' name. A shorter one causes no lookup and leaves the state empty.
                    If strStateTemp.Length = 2 Then
                        strState = GetStateFromAbbreviation(conDest, strStateTemp)
                    ElseIf strStateTemp.Length > 2 Then
                        strState = GetStateFromName(conDest, strStateTemp)
                    End If
                    If Not String.IsNullOrEmpty(strState) Then
                        strState = Trim(strState).ToUpper
                    Else
                        strState = String.Empty
                    End If
                    ' A lookup result longer than two characters is logged and discarded only when
                    ' chkDocs is checked.
                    If strState.Length > 2 AndAlso chkDocs.Checked Then
                        WriteLogEntry(strExtID & "> invalid state: " & strState)
                        strState = String.Empty
                    End If
                    If Not String.IsNullOrEmpty(strCityState) Then
                        ' Removes the state word by the candidate's length, even when the lookup
                        ' found nothing. In the example this leaves "Anytown,", and the trailing
                        ' comma is stripped below to give "Anytown".
                        strCityState = Trim(strCityState.Substring(0, strCityState.Length - strStateTemp.Length))
                    End If
                    If Not String.IsNullOrEmpty(strCityState) Then
                        strReturnCity = Trim(strCityState)
                    End If
                    If strReturnCity.EndsWith(",") Then
                        strReturnCity = strReturnCity.Substring(0, strReturnCity.Length - 1)
                    End If
                    ' Cities are cut to 50 characters. The log entry depends on chkDocs, but the
                    ' cut always happens.
                    If strReturnCity.Length > 50 Then
                        If chkDocs.Checked Then
                            WriteLogEntry(strExtID & "> truncating city" & strReturnCity)
                        End If
                        strReturnCity = strReturnCity.Substring(0, 50)
                    End If

                    ' The same parse is repeated on the third line. If that line leaves no city
                    ' text, the city already taken from the fourth line is kept.
                    If String.IsNullOrEmpty(strState) And String.IsNullOrEmpty(strZip) Then
                        strAddressTemp = strReturnAddr2
                        strReturnAddr2 = strReturn4
                        strCityState = strAddressTemp
                        strStateTemp = String.Empty
                        strZipTemp = Strings.Right(strCityState, strCityState.Length - (strCityState.LastIndexOf(" ") + 1))
                        If strZipTemp.Length = 5 And IsNumeric(strZipTemp) Then
                            strZip = Trim(strZipTemp)
                        ElseIf strZipTemp.Length > 5 And strZipTemp.Contains("-") And IsNumeric(Strings.Right(strZipTemp, 4)) Then
                            strZip = Trim(strZipTemp)
                        Else
                            strZip = String.Empty
                        End If
                        If strZip.Length > 10 AndAlso chkDocs.Checked Then
                            WriteLogEntry(strExtID & "> invalid zip code: " & strZip)
                            strZip = String.Empty
                        End If
                        If Not String.IsNullOrEmpty(strCityState) Then
                            strCityState = Trim(strCityState.Substring(0, strCityState.Length - strZip.Length))
                        End If
                        If strCityState.Length >= 2 Then
                            strStateTemp = Strings.Right(strCityState, strCityState.Length - (strCityState.LastIndexOf(" ") + 1))
                        End If
                        If strStateTemp.Length = 2 Then
                            strState = GetStateFromAbbreviation(conDest, strStateTemp)
                        ElseIf strStateTemp.Length > 2 Then
                            strState = GetStateFromName(conDest, strStateTemp)
                        End If
                        If Not String.IsNullOrEmpty(strState) Then
                            strState = Trim(strState).ToUpper
                        Else
                            strState = String.Empty
                        End If
                        If strState.Length > 2 AndAlso chkDocs.Checked Then
                            WriteLogEntry(strExtID & "> invalid state: " & strState)
                            strState = String.Empty
                        End If
                        If Not String.IsNullOrEmpty(strCityState) Then
                            strCityState = Trim(strCityState.Substring(0, strCityState.Length - strStateTemp.Length))
                        End If
                        If Not String.IsNullOrEmpty(strCityState) Then
                            strReturnCity = Trim(strCityState)
                        End If
                        If strReturnCity.EndsWith(",") Then
                            strReturnCity = strReturnCity.Substring(0, strReturnCity.Length - 1)
                        End If
                        If strReturnCity.Length > 50 Then
                            If chkDocs.Checked Then
                                WriteLogEntry(strExtID & "> truncating city" & strReturnCity)
                            End If
                            strReturnCity = strReturnCity.Substring(0, 50)
                        End If
                    End If
                Else
                    ' With no fourth line, the third line is parsed as city, state and zip, and
                    ' the second street line becomes the empty fourth line.
                    strAddressTemp = strReturnAddr2
                    strReturnAddr2 = strReturn4
                    strCityState = strAddressTemp
                    strZipTemp = Strings.Right(strCityState, strCityState.Length - (strCityState.LastIndexOf(" ") + 1))
                    If strZipTemp.Length = 5 And IsNumeric(strZipTemp) Then
                        strZip = Trim(strZipTemp)
                    ElseIf strZipTemp.Length > 5 And strZipTemp.Contains("-") And IsNumeric(Strings.Right(strZipTemp, 4)) Then
                        strZip = Trim(strZipTemp)
                    Else
                        strZip = String.Empty
                    End If
                    If strZip.Length > 10 AndAlso chkDocs.Checked Then
                        WriteLogEntry(strExtID & "> invalid zip code: " & strZip)
                        strZip = String.Empty
                    End If
                    If Not String.IsNullOrEmpty(strCityState) Then
                        strCityState = Trim(strCityState.Substring(0, strCityState.Length - strZip.Length))
                    End If
                    If strCityState.Length >= 2 Then
                        strStateTemp = Strings.Right(strCityState, strCityState.Length - (strCityState.LastIndexOf(" ") + 1))
                    End If
                    If strStateTemp.Length = 2 Then
                        strState = GetStateFromAbbreviation(conDest, strStateTemp)
                    ElseIf strStateTemp.Length > 2 Then
                        strState = GetStateFromName(conDest, strStateTemp)
                    End If
                    If Not String.IsNullOrEmpty(strState) Then
                        strState = Trim(strState).ToUpper
                    Else
                        strState = String.Empty
                    End If
                    If strState.Length > 2 AndAlso chkDocs.Checked Then
                        WriteLogEntry(strExtID & "> invalid state: " & strState)
                        strState = String.Empty
                    End If
                    If Not String.IsNullOrEmpty(strCityState) Then
                        strCityState = Trim(strCityState.Substring(0, strCityState.Length - strStateTemp.Length))
                    End If
                    If Not String.IsNullOrEmpty(strCityState) Then
                        strReturnCity = Trim(strCityState)
                    End If
                    If strReturnCity.EndsWith(",") Then
                        strReturnCity = strReturnCity.Substring(0, strReturnCity.Length - 1)
                    End If
                    If strReturnCity.Length > 50 Then
                        If chkDocs.Checked Then
                            WriteLogEntry(strExtID & "> truncating city" & strReturnCity)
                        End If
                        strReturnCity = strReturnCity.Substring(0, 50)
                    End If
                End If

                ' The return name and the two street lines are cut to 50 characters whether or not
                ' chkDocs is checked. Only the log entry depends on it.
                If strReturn1.Length > 50 Then
                    If chkDocs.Checked Then
                        WriteLogEntry(strExtID & "> truncating return to: " & strReturn1)
                    End If
                    strReturn1 = strReturn1.Substring(0, 50)
                End If
                If strReturnAddr1.Length > 50 Then
                    If chkDocs.Checked Then
                        WriteLogEntry(strExtID & "> truncating return address 1: " & strReturnAddr1)
                    End If
                    strReturnAddr1 = strReturnAddr1.Substring(0, 50)
                End If
                If strReturnAddr2.Length > 50 Then
                    If chkDocs.Checked Then
                        WriteLogEntry(strExtID & "> truncating return address 2: " & strReturnAddr2)
                    End If
                    strReturnAddr2 = strReturnAddr2.Substring(0, 50)
                End If

                strFileNumber = clean.ML & String.Empty
                ' The log entry and the cut to 20 characters both happen only when chkDocs is
                ' checked.
                If strFileNumber.Length > 20 AndAlso chkDocs.Checked Then
                    WriteLogEntry(clean.ExternalId & "> truncating File Number " & strFileNumber)
                    strFileNumber = strFileNumber.Substring(0, 20)
                End If

                ' Any problems the cleaner recorded are always logged, prefixed with the
                ' document's external ID.
                If Not String.IsNullOrEmpty(clean.ErrorLog) Then
                    Call WriteLogEntry(clean.ExternalId & "> " & clean.ErrorLog)
                End If

                strReceiptNumber = clean.ReceiptNumber & String.Empty

                dblRecFee = 0
                ' When the source gives no total, the total is the sum of the four separate fees.
                ' For example, RecFee 10, RecordingFee 5, SurchargeFee 1 and DocumentaryFee 0 give
                ' 16.
                dblTotalFees = clean.TotalFees
                If dblTotalFees = 0 Then
                    dblTotalFees = clean.RecFee + clean.RecordingFee + clean.SurchargeFee + clean.DocumentaryFee
                End If
                dbConsideration = clean.Consideration

                ' Everything in this block writes the document itself and the rows tied to it. The
                ' party, legal and assessor stages below run whether or not this block runs.
                If chkDocs.Checked Then
                    UpdateStatus("Converting document " & strExtID, False)

                    Dim objReceipt As New Domain.Receipt
                    intReceiptCount = GetReceiptCount(conDest) + 1
                    ' The new receipt number is "CO" followed by one more than the value
                    ' GetReceiptCount returns, padded to six digits. For example, 41 gives
                    ' CO000042.
                    strReceiptNo = String.Concat("CO", intReceiptCount.ToString.PadLeft(6, "0"c))
                    Dim colReceipt As New List(Of Domain.Receipt)

                    ' When GetReceipt returns Nothing, no receipt is stored and the fee stays 0.
                    ' The receipt ID is still looked up by the generated number.
                    objReceipt = GetReceipt(conSrc, conDest, strReceiptNumber, strReceiptNo, strReturn1, strRecDateTime, dblTotalFees)

                    If Not objReceipt Is Nothing Then
                        ' Val reads the leading numeric part of the amount text, and text with no
                        ' leading number gives 0.
                        dblRecFee = Val(objReceipt.Amount & String.Empty)
                        colReceipt.Add(objReceipt)
                        ConversionStorage.DataController.receipt.StoreReceipts(colReceipt)
                    End If

                    intReceiptID = GetReceiptID(conDest, strReceiptNo)

                    ' The document is filled from the cleaned values and the parsed address.
                    ' Customer, department, paid flag and vendor get fixed values, and the source
                    ' DOCUMENTID is kept as OldDocNumber.
                    Dim objDocument As Domain.Document = New Document
                    objDocument.DocNum = clean.ExternalId
                    objDocument.DeptID = 1
                    objDocument.Pages = intPages
                    objDocument.DocDate = clean.DocDate
                    objDocument.RecDateTime = strRecDateTime
                    objDocument.CustID = 0
                    objDocument.Notes = strNotes
                    objDocument.Consideration = dbConsideration
                    objDocument.UCCDesc = String.Empty
                    objDocument.ReturnTo = strReturn1
                    objDocument.ReturnAddress1 = strReturnAddr1
                    objDocument.ReturnAddress2 = strReturnAddr2
                    objDocument.ReturnCity = strReturnCity
                    objDocument.ReturnState = strState
                    objDocument.ReturnZip = strZip
                    objDocument.DateReturned = clean.ReturnDate
                    objDocument.FileNumber = strFileNumber
                    objDocument.DateCreated = dtOriginalDate
                    objDocument.CreatorID = intOriginalUserID
                    objDocument.DateModified = strModDate
                    objDocument.LastModID = intChangedByUserID
                    objDocument.Paid = 0
                    objDocument.DateValidated = Nothing
                    objDocument.OldDocNumber = strOldDocNumber
                    objDocument.ReceivedFrom = String.Empty
                    objDocument.TitleNumber = String.Empty
                    objDocument.ReleasedBy = String.Empty
                    objDocument.eVendorID = 0
                    objDocument.ReceiptID = intReceiptID

                    ConversionStorage.DataController.Documents.StoreDocument(objDocument)

                    ' The instrument is first looked up with GetInstrumentID and then with
                    ' GetInstrumentIDFromName. A new instrument is created only when both return
                    ' 0.
                    intInstrumentID = GetInstrumentID(conDest, clean.DocumentType)

                    If intInstrumentID = 0 Then
                        intInstrumentID = GetInstrumentIDFromName(conDest, clean.DocumentType)

                        If intInstrumentID = 0 Then

                            ' The new code is the first six characters in upper case plus a
                            ' counter that starts at 0 on each call of this method. For example,
                            ' "WARRANTY DEED" as the third new type gives WARRAN3, and a short
                            ' type such as "Lien" gives Lien1, with no change of case.
                            intDocTypeCount = intDocTypeCount + 1
                            If clean.DocumentType.Length >= 6 Then
                                strInstrumentCode = clean.DocumentType.Substring(0, 6).ToUpper & intDocTypeCount.ToString
                            Else
                                strInstrumentCode = clean.DocumentType & intDocTypeCount.ToString
                            End If
                            Dim strInstr As String = clean.DocumentType
                            ' The name is cut to 50 characters before it is stored. The lookup
                            ' after storing uses the same cut name, so it finds the row just
                            ' written.
                            If strInstr.Length > 50 Then strInstr = strInstr.Substring(0, 50)

                            Dim newInstrument As New List(Of Domain.Instrument)
                            newInstrument.Add(New Domain.Instrument With {.Code = strInstrumentCode, .Name = strInstr})
                            ConversionStorage.DataController.Instruments.StoreInstruments(newInstrument)

                            intInstrumentID = GetInstrumentIDFromName(conDest, strInstr)
                        End If

                    End If
                    ' The new document's ID is found again by external ID, which requires
                    ' StoreDocument to have run first.
                    lngDocID = GetDocID(conDest, strExtID)

                    Dim objDocumentInstrument As Domain.DocumentInstrument = New Domain.DocumentInstrument
                    objDocumentInstrument.DocumentId = lngDocID
                    objDocumentInstrument.InstrumentId = intInstrumentID
                    objDocumentInstrument.Book = strBook
                    objDocumentInstrument.Page = strPageNum

                    ConversionStorage.DataController.DocumentInstruments.StoreDocumentInstrument(objDocumentInstrument)

                    ' Each event row has its own Try, so a failed insert is only logged and the
                    ' remaining events and records are still written.
                    strSQL = "INSERT INTO EventLog ([Title], [UserID], [EventDateTime], [Details], [ItemType], [ItemID], [Workstation]) VALUES ('Document Converted', " & 1 & ", '" & Now.ToLongTimeString & " " & Now.ToShortDateString & "', 'Document was converted into Document Pro.', " & 2 & ", " & lngDocID & ", '" & GetMachineName() & "')"
                    cmdDest.CommandText = strSQL
                    Try
                        cmdDest.ExecuteNonQuery()
                    Catch ex As Exception
                        If chkDocs.Checked Then WriteLogEntry(clean.ExternalId & "> exception occurred attempting to write Document converted record.")
                    End Try

                    ' The Created event is attributed to the original creator and dated with the
                    ' document's recording date and time.
                    strSQL = "INSERT INTO EventLog ([Title], [UserID], [EventDateTime], [Details], [ItemType], [ItemID], [WorkflowTaskID]) VALUES ('Created', " & intOriginalUserID & ", '" & SqlSafe(strRecDateTime) & "', 'Document created.', " & 2 & ", " & lngDocID & ", " & 1 & ")"
                    cmdDest.CommandText = strSQL
                    Try
                        cmdDest.ExecuteNonQuery()
                    Catch ex As Exception
                        If chkDocs.Checked Then WriteLogEntry(clean.ExternalId & "> exception occurred attempting to write Document created record.")
                    End Try

                    If Not String.IsNullOrEmpty(strScanDate) Then

                        strSQL = "INSERT INTO EventLog ([Title], [UserID], [EventDateTime], [Details], [ItemType], [ItemID], [WorkflowTaskID]) VALUES ('Scanned', " & 1 & ", '" & SqlSafe(strScanDate) & "', 'Images processed through batch scanning.', " & 2 & ", " & lngDocID & ", " & 2 & ")"
                        cmdDest.CommandText = strSQL
                        Try
                            cmdDest.ExecuteNonQuery()
                        Catch ex As Exception
                            If chkDocs.Checked Then WriteLogEntry(clean.ExternalId & "> exception occurred attempting to write Document scanned record.")
                        End Try
                    End If

                    If Not String.IsNullOrEmpty(strModBy) Then
                        ' This event is written only when the source row names a modifier. It uses
                        ' the source modification date, not the date of this run.
                        strSQL = "INSERT INTO EventLog ([Title], [UserID], [EventDateTime], [Details], [ItemType], [ItemID], [WorkflowTaskID]) VALUES ('Modified', " & intChangedByUserID & ", '" & dtModifiedDate & "', 'Document " & SqlSafe(strExtID) & " was modified by user.', " & 2 & ", " & lngDocID & ", " & 0 & ")"
                        cmdDest.CommandText = strSQL
                        Try
                            cmdDest.ExecuteNonQuery()
                        Catch ex As Exception
                            If chkDocs.Checked Then WriteLogEntry(clean.ExternalId & "> exception occurred attempting to write Document modified record.")
                        End Try
                    End If

                    If Not String.IsNullOrEmpty(strDateReturned) Then

                        strSQL = "INSERT INTO EventLog ([Title], [UserID], [EventDateTime], [Details], [ItemType], [ItemID], [WorkflowTaskID]) VALUES ('Returned', " & 1 & ", '" & strDateReturned & "', 'Return date set to " & strDateReturned & ".', " & 2 & ", " & lngDocID & ", " & 5 & ")"
                        cmdDest.CommandText = strSQL
                        Try
                            cmdDest.ExecuteNonQuery()
                        Catch ex As Exception
                            If chkDocs.Checked Then WriteLogEntry(clean.ExternalId & "> exception occurred attempting to write Document created record.")
                        End Try
                    End If

                    ' A document ID of 0 or less means the lookup found no stored document, so the
                    ' receipt item and transactions are skipped.
                    If lngDocID > 0 Then

                        Dim colReceiptItem As New List(Of Domain.ReceiptItem)

                        Dim objReceiptItem As New Domain.ReceiptItem

                        objReceiptItem.ReceiptID = intReceiptID
                        objReceiptItem.DocID = lngDocID
                        objReceiptItem.InstrumentID = intInstrumentID
                        objReceiptItem.ChargeTotal = dblRecFee

                        colReceiptItem.Add(objReceiptItem)
                        ConversionStorage.DataController.receiptitem.StoreReceiptItems(colReceiptItem)

                        ' The receipt item ID is found by receipt ID after the item is stored, so
                        ' both transactions point at that item.
                        Dim lngReceiptItemID As Integer = GetReceiptItemId(conDest, intReceiptID)

                        Dim colTransaction As New List(Of Domain.Transaction)
                        Dim objTransaction As New Domain.Transaction
                        objTransaction.ReceiptID = intReceiptID
                        objTransaction.ReceiptItemID = lngReceiptItemID
                        objTransaction.DocID = lngDocID
                        ' The Charge and Cash transactions use opposite signs of the same fee, so
                        ' they net to zero. For example, a fee of 16 gives -16 and +16.
                        objTransaction.Amount = dblRecFee * -1
                        objTransaction.PaymentType = "Charge"
                        colTransaction.Add(objTransaction)

                        objTransaction = New Domain.Transaction
                        objTransaction.ReceiptID = intReceiptID
                        objTransaction.ReceiptItemID = lngReceiptItemID
                        objTransaction.DocID = lngDocID
                        objTransaction.Amount = dblRecFee
                        objTransaction.PaymentType = "Cash"
                        colTransaction.Add(objTransaction)
                        ConversionStorage.DataController.transaction.StoreTransactions(colTransaction)

                    Else
                        WriteLogEntry(clean.ExternalId & "> no document found. Skipping ReceiptItem and Transaction records.")
                    End If
                    Dim colImages As New List(Of String)
                    colImages = clean.ImageID
                    ' One ConversionKey row is written for each image ID. These inserts have no
                    ' Try of their own, so a failure here goes to the outer Catch and ends the
                    ' whole run.
                    For Each imageid In colImages
                        strSQL = "INSERT INTO ConversionKey ([DocID], [DocumentID], [AttachmentID]) VALUES (" & lngDocID & ", '" & SqlSafe(strOldDocNumber) & "', '" & SqlSafe(imageid) & "')"
                        cmdDest.CommandText = strSQL
                        cmdDest.ExecuteNonQuery()
                    Next
                End If
                ' The ID is looked up again here so that the party, legal and assessor stages also
                ' work when chkDocs is off and the document was stored by an earlier run.
                lngDocID = GetDocID(conDest, strExtID)

                If chkParties.Checked Then
                    If Not chkDocs.Checked Then
                        UpdateStatus("Converting parties for doc " & strExtID, False)
                    End If

                    Dim colParty As New List(Of Domain.Party)
                    ' Party names longer than 70 characters are always logged and cut. Grantors
                    ' and grantees are stored in two separate calls, grantors first.
                    For Each grantor In clean.Grantors
                        Dim name As String = grantor.PartyName
                        If name.Length > 70 Then
                            WriteLogEntry(clean.ExternalId & "> truncating grantor name " & name)
                            name = name.Substring(0, 70)
                        End If
                        colParty.Add(New Domain.Party With {.DocumentID = lngDocID, .PartyName = name, .PartyType = grantor.PartyType, .SortOrder = grantor.SortOrder})

                    Next
                    ConversionStorage.DataController.Parties.StoreParties(colParty)

                    colParty = New List(Of Domain.Party)
                    For Each grantee In clean.Grantees
                        Dim name As String = grantee.PartyName
                        If name.Length > 70 Then
                            WriteLogEntry(clean.ExternalId & "> truncating grantee name " & name)
                            name = name.Substring(0, 70)
                        End If
                        colParty.Add(New Domain.Party With {.DocumentID = lngDocID, .PartyName = name, .PartyType = grantee.PartyType, .SortOrder = grantee.SortOrder})
                    Next
                    ConversionStorage.DataController.Parties.StoreParties(colParty)

                End If

                If chkLegals.Checked Then
                    If Not chkDocs.Checked Then
                        UpdateStatus("Converting legals for doc " & strExtID, False)
                    End If

                    Dim colLegal As New List(Of Domain.Legal)
                    For Each legal In clean.Legal
                        ' A section ending in N, W, S or E, or longer than two characters, is
                        ' treated as bad data. For example, "12N" clears section, township and
                        ' range together.
                        If legal.Sec.EndsWith("N") Or legal.Sec.EndsWith("W") Or legal.Sec.EndsWith("S") Or legal.Sec.EndsWith("E") Or legal.Sec.Length > 2 Then
                            WriteLogEntry(clean.ExternalId & "> invalid TRS data: Twp = " & legal.Twp & "; Rge = " & legal.Rge & "; Sec = " & legal.Sec)
                            legal.Sec = String.Empty
                            legal.Twp = String.Empty
                            legal.Rge = String.Empty
                        End If
                        ' Block, lot and legal text are cut to 3, 10 and 80 characters on the
                        ' cleaned legal object itself before its values are copied.
                        If legal.Block.Length > 3 Then
                            WriteLogEntry(clean.ExternalId & "> truncating Block " & legal.Block)
                            legal.Block = legal.Block.Substring(0, 3)
                        End If
                        If legal.Lot.Length > 10 Then
                            WriteLogEntry(clean.ExternalId & "> truncating Lot " & legal.Lot)
                            legal.Lot = legal.Lot.Substring(0, 10)
                        End If
                        If legal.Legal.Length > 80 Then
                            WriteLogEntry(clean.ExternalId & "> truncating Legal " & legal.Legal)
                            legal.Legal = legal.Legal.Substring(0, 80)
                        End If

                        ' Page, AbstractNumber and LegalCompare are always stored as 0, and the
                        ' other fields come from the cleaned legal.
                        colLegal.Add(New Domain.Legal With {.DocID = lngDocID, _
                        .Legal = legal.Legal, _
                        .Lot = legal.Lot, _
                        .Block = legal.Block, _
                        .LegalSort = legal.LegalSort, _
                        .Twp = legal.Twp, _
                        .Rge = legal.Rge, _
                        .Sec = legal.Sec, _
                        .SubdivisionID = legal.SubdivisionID, _
                        .Notes = legal.Notes, _
                        .Page = 0, _
                        .AbstractNumber = 0, _
                        .LegalCompare = 0})
                    Next
                    ConversionStorage.DataController.legals.StoreLegals(colLegal)

                End If

                If chkAssessorNumbers.Checked Then
                    If Not chkDocs.Checked Then
                        UpdateStatus("Converting assessor numbers for doc " & strExtID, False)
                    End If

                    Dim colParcels As New List(Of Domain.AssessorNumber)
                    ' Each assessor number is cut to 30 characters, with a log entry, and stored
                    ' against the same document ID.
                    For Each parcel In clean.ParcelNumber
                        Dim num As String = parcel.AssessorNumber
                        If num.Length > 30 Then
                            WriteLogEntry(clean.ExternalId & "> truncating assessor number " & num)
                            num = num.Substring(0, 30)
                        End If
                        colParcels.Add(New Domain.AssessorNumber With {.DocID = lngDocID, .AssessorNumber = num})
                    Next
                    ConversionStorage.DataController.assessorNumber.StoreAssessorNumbers(colParcels)

                End If

            Loop
            ' This close and dispose happen only when every row finished without an exception.
            rst.Close()
            cmdSource.Dispose()
            cmdDocTitles.Dispose()
            cmdSQLSource.Dispose()
            cmdDest.Dispose()

        Catch ex As Exception
            ' Any exception not caught inside the loop ends the whole run after being logged. Rows
            ' already stored for earlier documents remain in place.
            WriteLogEntry(ex.ToString)
        Finally
            ' The reader and the SQL Server connection opened in this method are closed whether or
            ' not the run failed.
            If rst IsNot Nothing Then rst.Close()
            conSQLSource.Close()
        End Try
    End Sub

End Class
