' Converts each selected source document into the destination records, reading rows and their XML
' data payloads over ODBC and writing to the destination through OLE DB and the DataController
' storage providers. For every source row the XML is flattened into DirtyDocumentField objects and
' passed to DocumentXmlCleaner.Clean, and the resulting DirtyDocument feeds every later step. The
' form's check boxes choose which groups run for each row: the document, receipt, instrument, log,
' receipt item, transaction and key records, then parties, legals and assessor numbers. The
' destination document ID is looked up by document number after the document is stored, and that
' ID links every child record.
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Data.Odbc
Imports ConversionStorage
Imports ConversionStorage.Domain

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region " Constants "
    ' Source SQL connection string
#End Region
#Region " Member Variables "
#End Region
#Region " Controls "
#End Region
#Region " Custom Methods "

    ''' <summary>
    ''' Both connections must already be open, because commands run on them at once. txtStartID,
    ''' txtQty and the chkDocs, chkParties, chkLegals and chkAssessorNumbers boxes control the range
    ''' and the record groups, and progress and data problems are reported through UpdateStatus and
    ''' WriteLogEntry.
    ''' </summary>
    Public Sub ConvertXMLDocs(ByVal conSrc As OdbcConnection, ByVal conDest As OleDbConnection)

        Dim cmdSrc As OdbcCommand
        Dim cmdSrc2 As OdbcCommand
        Dim cmdDest As OleDbCommand
        Dim sSQL As String
        Dim sCreatedBy As String
        Dim iCreatedBy As Integer
        Dim sModifiedBy As String
        Dim iModifiedBy As Integer
        Dim dtCreateDate As Date
        Dim dtModDate As Date
        Dim sCurImgID As String
        Dim r As OdbcDataReader
        Dim iImageID As Integer
        Dim sDocID As String
        Dim iPageNum As Integer
        Dim sDestPath As String
        Dim cmdDest2 As SqlCommand
        Dim conSQLStor As SqlClient.SqlConnection
        Dim dAmt As Decimal
        Dim iDocID As Integer
        Dim iInstrumentID As Integer
        Dim iInstrCount As Integer
        Dim sInstrumentCode As String
        Dim sSrcPath As String
        Dim sAttachID As String
        Dim sSrcImgType As String
        Dim sSQLConn As String
        Dim [sTop] As String
        Dim sQualifier As String
        Dim sDocCount As String
        Dim sDocStart As String
        Dim sLegal As String
        Dim iReceiptID As Integer
        Dim sReceiptNum As String
        Dim sRetDate As String
        Dim sTRS As String
        Dim sBook As String
        Dim sPage As String
        Dim dTotalFees As Decimal
        Dim dConsideration As Decimal
        Dim sConsid As String
        Dim sRecDateTime As String
        Dim sCurDate As String
        Dim sScanDate As String
        Dim sFileNum As String
        Dim sReturnTo As String
        Dim sAbbrLgl As String
        Dim sNotes As String
        Dim iPages As Integer
        Dim sRelBook As String
        Dim sRelPage As String
        Dim dPaid As Decimal
        Dim sDocNum As String
        Dim b As Byte()
        Dim dirtyDoc As DirtyDocument
        Dim sSigned As String
        Dim sCurrDt As String
        Dim sNewName As String
        Dim doc As Document
        Dim instr3 As DocumentInstrument
        Dim lstLog As List(Of ConversionStorage.Domain.EventLog)
        Dim lstReceipts As List(Of Receipt)
        Dim rcpt As Receipt
        Dim sRcptNum As String
        Dim lstInstr As List(Of Instrument)
        Dim lo As ConversionStorage.Domain.EventLog
        Dim lo2 As ConversionStorage.Domain.EventLog
        Dim lo3 As ConversionStorage.Domain.EventLog
        Dim lo4 As ConversionStorage.Domain.EventLog
        Dim lstRcptItems As List(Of ReceiptItem)
        Dim rcptItem As ReceiptItem
        Dim iRcptItemID As Integer
        Dim lstTransaction As List(Of Transaction)
        Dim trans1 As Transaction
        Dim trans2 As Transaction
        Dim lstParties As List(Of Party)
        Dim partyItem As Party
        Dim sPartyName As String
        Dim lstLegals As List(Of Legal)
        Dim legalItem As Legal
        Dim sParcelNum As String
        Dim sLegalNotes As String
        Dim lstAssessor As List(Of AssessorNumber)
        Dim assessor As AssessorNumber
        Dim sTableName As String

        conSQLStor = New SqlConnection

        cmdSrc = New OdbcCommand
        cmdDest2 = New SqlCommand
        cmdSrc2 = New OdbcCommand
        cmdDest = New OleDbCommand

        sAttachID = String.Empty
        sDocID = String.Empty
        sSrcImgType = String.Empty
        sDestPath = String.Empty
        iImageID = 0
        sDocStart = String.Empty
        sDocCount = String.Empty
        iPageNum = 1
        iInstrCount = 0
        sInstrumentCode = String.Empty
        sSrcPath = String.Empty
        sTRS = String.Empty
        sConsid = String.Empty
        sLegal = String.Empty
        dPaid = 0
        [sTop] = String.Empty
        sQualifier = String.Empty
        sNewName = String.Empty
        iReceiptID = 0

        sSQLConn = Replace(Replace(SQL_CLIENT, "[server]", txtSrcServer.Text), "[database]", txtSrcDatabase.Text)

        ' cmdSrc and cmdSrc2 share the source connection. cmdSrc keeps the main document reader
        ' open while cmdSrc2 runs per-row scalar queries for the XML payload.
        cmdSrc.Connection = conSrc
        cmdDest2.Connection = conSQLStor
        cmdSrc2.Connection = conSrc
        cmdDest.Connection = conDest

        ' Add custom keys to ConversionKey table in DocumentPro

        If Not HasKeyTable() Then

            ' ConversionKey maps each destination DocID to the source DOCUMENTID and to each
            ' attachment ID, one row per attachment. It is created and indexed only when
            ' HasKeyTable reports it is absent, so repeated runs keep adding to the same table.
            sSQL = _
                "CREATE TABLE ConversionKey ([DocID] int, [DocumentID] varchar(50), [AttachmentID] varchar(50))"

            cmdDest.CommandText = sSQL
            cmdDest.ExecuteNonQuery()

            sSQL = "CREATE INDEX idxID ON ConversionKey (DocID, DocumentID)"

            cmdDest.CommandText = sSQL
            cmdDest.ExecuteNonQuery()

        End If

        ' Get the path to the DocumentPro Enterprise images folder...

        sSQL = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"

        cmdDest.CommandText = sSQL
        ' The Images subfolder of the destination's resource_path option, for example a value of
        ' C:\Res gives C:\Res\Images\.
        sDestPath = cmdDest.ExecuteScalar & "\Images\"

        sDocStart = String.Concat(Me.txtStartID.Text, String.Empty)
        ' Concatenating String.Empty turns a Nothing Text into an empty string. A start ID adds a
        ' lower bound on DOCUMENTID, and because the query orders by DOCUMENTID, a run can resume
        ' from a known document.
        If Not String.IsNullOrEmpty(sDocStart) Then
            sDocCount = "AND DOCUMENTID >= '" & SqlSafe(sDocStart) & "' "
        Else
            sDocCount = String.Empty
        End If

        [sTop] = String.Concat(txtQty.Text, String.Empty)

        ' ALL, all or * means no limit. Any other text goes through Val, so 25 gives " Top 25",
        ' while non-numeric text such as abc gives " Top 0".
        If [sTop] = "ALL" Or [sTop] = "all" Or [sTop] = "*" Then
            [sTop] = String.Empty
        End If
        If Not String.IsNullOrEmpty([sTop]) Then sQualifier = " Top " & CLng(Val([sTop]))

        ' Only documents whose format starts with application/idoc are selected, excluding titles
        ' starting with TN and formats ending in MA.
        sSQL = _
                    "SELECT" & sQualifier & " * FROM DOCUMENT WHERE DOCUMENTFORMAT LIKE 'application/idoc%' AND DOCUMENTTITLE NOT LIKE 'TN%' AND DOCUMENTFORMAT NOT LIKE '%MA' " & sDocCount & _
                    "ORDER BY DOCUMENTID"
        cmdSrc.CommandText = sSQL
        r = cmdSrc.ExecuteReader

        ' Each pass handles one source document completely before the next row is read.
        While r.Read

            sCurImgID = r.Item("DOCUMENTID") & String.Empty
            sModifiedBy = r.Item("MODIFIEDBY") & String.Empty
            iModifiedBy = GetUserID(conDest, sModifiedBy)

            sCreatedBy = r.Item("CREATEDBY") & String.Empty
            iCreatedBy = GetUserID(conDest, sCreatedBy)

            ' The stored value is rebuilt from its separate date and time parts as text, then
            ' converted back to a Date.
            dtCreateDate = CDate(DateValue(CStr(r.Item("CREATEDATE"))) & " " & TimeValue(CStr(r.Item("CREATEDATE"))))
            dtModDate = CDate(DateValue(CStr(r.Item("MODIFICATIONDATE"))) & " " & TimeValue(CStr(r.Item("MODIFICATIONDATE"))))

            ' Get XML variable data...

            sTableName = String.Empty

            sSQL = "SELECT DOCUMENTDATA FROM DOCUMENTDATA WHERE DOCUMENTID = '" & SqlSafe(sCurImgID) & "'"
            cmdSrc2.CommandText = sSQL

            ' TryCast yields Nothing when DOCUMENTDATA has no row or a non-binary value for this
            ' ID, and then the payload is read from DOCUMENTDATA2 instead.
            b = TryCast(cmdSrc2.ExecuteScalar, Byte())

            If Not b Is Nothing Then
                sTableName = "DOCUMENTDATA"
            Else
                sTableName = "DOCUMENTDATA2"
            End If


            sSQL = "SELECT DOCUMENTDATA FROM " & sTableName & " WHERE DOCUMENTID = '" & SqlSafe(sCurImgID) & "'"
            cmdSrc2.CommandText = sSQL

            b = CType(cmdSrc2.ExecuteScalar, Byte())

            ' XmlConverter wraps the raw payload bytes so that the XML axis queries below can read
            ' its system and user sections.
            Dim stream As New XmlConverter(b)

            ' query1 reads the children of the system section and query2 those of the user
            ' section. Union then joins them, with system fields first.
            Dim query1 = From n In stream.Elements.<system>.Elements() _
               Select fieldname = n.@n, fieldtype = n.@c, fieldvalues = n.<v>
            Dim query2 = From n In stream.Elements.<user>.Elements() _
               Select fieldname = n.@n, fieldtype = n.@c, fieldvalues = n.<v>

            ClearVariables()

            Dim fields As New List(Of DirtyDocumentField)

            ' Put the field data together. The attribute n = the field name, c = the data type, and
            ' the <v> child elements hold the individual values for each field...

            For Each query In query1.Union(query2)
                ' ConvertDataType maps the c attribute text to the field's DataType before the
                ' values are attached.
                Dim f As New DirtyDocumentField
                f.DataType = f.ConvertDataType(query.fieldtype)
                f.FieldName = query.fieldname

                For Each v As XElement In query.fieldvalues
                    f.Values.Add(v)
                Next

                fields.Add(f)

            Next

            ' Pass the XML to the general DocumentXMLCleaner...

            dirtyDoc = DocumentXmlCleaner.Clean(fields)

            ' Book and page come straight from the cleaner. A related book and page is split only
            ' when mRelatedBookPage is non-empty and contains Chr(254).
            sBook = dirtyDoc.Book
            sPage = dirtyDoc.Page
            If Not String.IsNullOrEmpty(mRelatedBookPage) Then
                If mRelatedBookPage.Contains(Chr(254)) Then

                    ' The split uses the last Chr(254). For example, 12 & Chr(254) & 345 gives
                    ' sRelPage 345 here and sRelBook 12 on the next statement.
                    sRelPage = mRelatedBookPage.Substring(mRelatedBookPage.LastIndexOf(Chr(254)) + 1, _
                        (mRelatedBookPage.Length - (mRelatedBookPage.LastIndexOf(Chr(254)) + 1)))

                    sRelBook = mRelatedBookPage.Substring(0, mRelatedBookPage.LastIndexOf(Chr(254)))

                End If
            End If

            sDocNum = dirtyDoc.ExternalId

            sRecDateTime = dirtyDoc.RecordDateTime

            sScanDate = dirtyDoc.ScanDate
            ' A scan date that parses is rewritten as its date part, a space and its time part. A
            ' value that does not parse is kept as read.
            If IsDate(sScanDate) Then
                sScanDate = CStr(DateValue(dirtyDoc.ScanDate)) & " " & CStr(TimeValue(dirtyDoc.ScanDate))
            End If

            sRetDate = dirtyDoc.ReturnDate.ToString
            sCurrDt = Now.ToShortDateString
            sCurDate = Now.ToShortDateString

            iPages = dirtyDoc.Pages
            ' Return1 is used when present. Otherwise the first return address line is used, with
            ' Nothing turned into an empty string.
            sReturnTo = IIf(String.IsNullOrEmpty(dirtyDoc.Return1), dirtyDoc.ReturnAdd1 & String.Empty, dirtyDoc.Return1)

            sNotes = dirtyDoc.Notes & String.Empty
            sAbbrLgl = dirtyDoc.LegalNotes & String.Empty
            sReceiptNum = dirtyDoc.ReceiptNumber & String.Empty
            sFileNum = dirtyDoc.ML & String.Empty
            ' File numbers longer than 20 characters are logged and cut to 20, but only when
            ' documents are being converted.
            If sFileNum.Length > 20 AndAlso chkDocs.Checked Then
                WriteLogEntry(sDocNum & "> truncating File Number " & sFileNum)
                sFileNum = sFileNum.Substring(0, 20)
            End If
            sLegalNotes = dirtyDoc.LegalNotes & String.Empty
            If Not String.IsNullOrEmpty(dirtyDoc.ErrorLog) Then
                WriteLogEntry(sDocNum & "> " & dirtyDoc.ErrorLog)
            End If
            sRcptNum = dirtyDoc.ReceiptNumber & String.Empty
            dAmt = 0
            dTotalFees = dirtyDoc.TotalFees

            ' A zero total is rebuilt from the separate fees. For example, a RecFee of 10,
            ' RecordingFee of 5, SurchargeFee of 1 and DocumentaryFee of 0 give 16.
            If dTotalFees = 0 Then
                dTotalFees = dirtyDoc.RecFee + dirtyDoc.RecordingFee + dirtyDoc.SurchargeFee + dirtyDoc.DocumentaryFee
            End If

            dConsideration = dirtyDoc.Consideration
            sSigned = dirtyDoc.DocDate.ToString

            If Me.chkDocs.Checked Then

                UpdateStatus(("Converting document " & sDocNum), False)

                ' Get a receipt ID for the associated document

                rcpt = New Receipt
                ' The new receipt name comes from the current receipt count. A count of 41 gives
                ' ID 42 and the name CO000042, zero-padded to six digits.
                iReceiptID = GetReceiptCount(conDest) + 1
                sNewName = "CO" & iReceiptID.ToString.PadLeft(6, "0"c)
                lstReceipts = New List(Of Receipt)

                ' GetReceipt builds the receipt from the source receipt number, the return-to
                ' name, the recording time and the total fees. When it returns Nothing, nothing is
                ' stored and dAmt stays 0.
                rcpt = GetReceipt(conSrc, conDest, sRcptNum, sNewName, sReturnTo, sRecDateTime, dTotalFees)

                If Not rcpt Is Nothing Then
                    dAmt = CType(Val(rcpt.Amount & String.Empty), Decimal)
                    lstReceipts.Add(rcpt)
                    DataController.receipt.StoreReceipts(lstReceipts)
                End If

                ' The stored receipt's real ID is read back by name. This must happen before
                ' sNewName is reused below for the instrument name.
                iReceiptID = GetReceiptID(conDest, sNewName)

                doc = New Document

                ' The new document carries the source DOCUMENTID as OldDocNumber, starts unpaid
                ' with no customer, and uses today's date as its modification date.
                With doc
                    .DocNum = dirtyDoc.ExternalId
                    .DeptID = 1
                    .Pages = iPages
                    .DocDate = dirtyDoc.DocDate
                    .RecDateTime = sRecDateTime
                    .CustID = 0
                    .Notes = sNotes
                    .Consideration = dConsideration
                    .UCCDesc = String.Empty
                    .ReturnTo = dirtyDoc.ReturnTo
                    .ReturnAddress1 = dirtyDoc.ReturnAdd1
                    .ReturnAddress2 = dirtyDoc.ReturnAdd2
                    .ReturnCity = dirtyDoc.ReturnCity
                    .ReturnState = dirtyDoc.ReturnState
                    .ReturnZip = dirtyDoc.ReturnZip
                    .DateReturned = dirtyDoc.ReturnDate
                    .FileNumber = sFileNum
                    .DateCreated = dtCreateDate
                    .CreatorID = iCreatedBy
                    .DateModified = sCurDate
                    .LastModID = iModifiedBy
                    .Paid = 0
                    .DateValidated = Nothing
                    .OldDocNumber = sCurImgID
                    .ReceivedFrom = String.Empty
                    .TitleNumber = String.Empty
                    .ReleasedBy = String.Empty
                    .eVendorID = 0
                    .ReceiptID = iReceiptID
                End With

                ' The storage call does not return the new ID, so the ID is later fetched by
                ' document number through GetDocID.
                DataController.Documents.StoreDocument(doc)

                ' Get the ID of the document type that was assigned. This gets the standardized
                ' doc type name (if found).

                iInstrumentID = GetInstrumentID(conDest, dirtyDoc.DocumentType)

                ' If the document type is not found, then assign a custom name to it and add it
                ' to the database...

                If iInstrumentID = 0 Then

                    ' The first lookup uses the standardized type, and this one uses the raw type
                    ' name. Only when both return 0 is a new instrument created.
                    iInstrumentID = GetInstrumentIDFromName(conDest, dirtyDoc.DocumentType)

                    If iInstrumentID = 0 Then

                        ' iInstrCount starts at 0 on each call, so new codes are numbered in
                        ' creation order. Warranty Deed gives WARRAN1, while a short type such as
                        ' Lien gives Lien2, which is not upper-cased.
                        iInstrCount = iInstrCount + 1

                        If dirtyDoc.DocumentType.Length >= 6 Then
                            sInstrumentCode = _
                            dirtyDoc.DocumentType.Substring(0, 6).ToUpper & iInstrCount.ToString
                        Else
                            sInstrumentCode = _
                                dirtyDoc.DocumentType & iInstrCount.ToString
                        End If

                        sNewName = dirtyDoc.DocumentType

                        ' The name is capped at 50 characters, and the later lookup uses this
                        ' truncated name so it finds the row just stored.
                        If sNewName.Length > 50 Then
                            sNewName = sNewName.Substring(0, 50)
                        End If

                        ' Add the unique name and code to the database...

                        lstInstr = New List(Of Instrument)
                        lstInstr.Add(New Instrument With {.Code = sInstrumentCode, .Name = sNewName})
                        DataController.Instruments.StoreInstruments(lstInstr)

                        ' Get the ID of the new document type and store that for the association to
                        ' the document...

                        iInstrumentID = GetInstrumentIDFromName(conDest, sNewName)

                    End If

                End If

                ' Get the document ID for the current document so that we can map its
                ' associated instrument...

                iDocID = GetDocID(conDest, sDocNum)

                ' Links the document to its instrument along with the book and page from the
                ' cleaner.
                instr3 = New DocumentInstrument

                With instr3
                    .DocumentId = iDocID
                    .InstrumentId = iInstrumentID
                    .Book = sBook
                    .Page = sPage
                End With

                DataController.DocumentInstruments.StoreDocumentInstrument(instr3)

                ' Log the conversion

                lstLog = New List(Of ConversionStorage.Domain.EventLog)

                ' The Converted entry is stamped with the current time and date under user 1 and
                ' this workstation.
                lo = New ConversionStorage.Domain.EventLog
                lo.Title = "Converted"
                lo.Details = "Document " & sDocNum & " was converted into Document Pro."
                lo.ItemType = 2
                lo.EventDateTime = Now.ToLongTimeString & " " & Now.ToShortDateString
                lo.UserID = 1
                lo.ItemID = iDocID
                lo.WorkStation = GetMachineName()
                lstLog.Add(lo)

                ' Log the created event

                lo2 = New ConversionStorage.Domain.EventLog
                lo2.Title = "Created"
                lo2.Details = "Document " & sDocNum & " created."
                lo2.ItemType = 2
                ' The Created and Modified entries use today's short date only and the source
                ' creator or modifier IDs, not the source create or modify dates.
                lo2.EventDateTime = sCurrDt
                lo2.ItemID = iDocID
                lo2.UserID = iCreatedBy
                lo2.WorkStation = GetMachineName()
                lstLog.Add(lo2)

                ' The Returned entry is added only when the return date text is non-empty.
                If Not String.IsNullOrEmpty(sRetDate) Then

                    ' Log the returned event

                    lo3 = New ConversionStorage.Domain.EventLog
                    lo3.Title = "Returned"
                    lo3.Details = "Return date set to " & sRetDate & "."
                    lo3.ItemType = 2
                    lo3.EventDateTime = Now.ToLongTimeString & " " & Now.ToShortDateString
                    lo3.UserID = 1
                    lo3.ItemID = iDocID
                    lo3.WorkStation = GetMachineName()
                    lstLog.Add(lo3)

                End If

                ' Log the modified event

                If iModifiedBy > 0 Then

                    ' The Modified entry is added only when the source modifier maps to a positive
                    ' user ID, and it has an empty workstation.
                    lo4 = New ConversionStorage.Domain.EventLog
                    lo4.Title = "Modified"
                    lo4.Details = "Document " & sDocNum & " was modified."
                    lo4.ItemType = 2
                    lo4.EventDateTime = sCurrDt
                    lo4.ItemID = iDocID
                    lo4.UserID = iModifiedBy
                    lo4.WorkStation = String.Empty
                    lstLog.Add(lo4)

                End If

                ' All entries for this document are stored in one call.
                DataController.EventLogProvider.StoreEventLogs(lstLog)

                ' The receipt item and transactions need a positive document ID. Otherwise they
                ' are skipped and only a log entry is written.
                If iDocID > 0 Then

                    lstRcptItems = New List(Of ReceiptItem)

                    rcptItem = New ReceiptItem
                    rcptItem.ReceiptID = iReceiptID
                    rcptItem.DocID = iDocID
                    rcptItem.InstrumentID = iInstrumentID
                    rcptItem.ChargeTotal = dAmt
                    lstRcptItems.Add(rcptItem)
                    DataController.receiptitem.StoreReceiptItems(lstRcptItems)

                    ' The receipt item ID is read back by receipt ID so both transactions can
                    ' point at it.
                    iRcptItemID = GetReceiptItemId(conDest, iReceiptID)

                    lstTransaction = New List(Of Transaction)
                    trans1 = New Transaction
                    trans1.ReceiptID = iReceiptID
                    trans1.ReceiptItemID = iRcptItemID
                    trans1.DocID = iDocID
                    ' The charge and cash rows cancel out. A receipt amount of 16 gives a Charge
                    ' of -16 and a Cash of 16.
                    trans1.Amount = dAmt * -1
                    trans1.PaymentType = "Charge"

                    lstTransaction.Add(trans1)

                    trans2 = New Transaction
                    trans2.ReceiptID = iReceiptID
                    trans2.ReceiptItemID = iRcptItemID
                    trans2.DocID = iDocID
                    trans2.Amount = dAmt
                    trans2.PaymentType = "Cash"
                    lstTransaction.Add(trans2)

                    DataController.transaction.StoreTransactions(lstTransaction)

                Else

                    WriteLogEntry(sDocNum & "> no document found. Skipping ReceiptItem and Transaction records.")

                End If

                ' The cleaner supplies the attachment IDs, and each gets its own ConversionKey row
                ' under the same DocID and source DOCUMENTID.
                Dim sAttachIDs As New List(Of String)

                sAttachIDs = dirtyDoc.ImageID

                For Each attachID As String In sAttachIDs

                    sSQL = "INSERT INTO ConversionKey ([DocID], [DocumentID], [AttachmentID]) VALUES (" & iDocID & ", '" & SqlSafe(sCurImgID) & "', '" & SqlSafe(attachID) & "')"
                    cmdDest.CommandText = sSQL
                    cmdDest.ExecuteNonQuery()

                Next

            End If

            ' The ID is looked up again here, outside the document step, so parties, legals and
            ' assessor numbers can attach to a document converted in an earlier run when chkDocs
            ' is unchecked.
            iDocID = GetDocID(conDest, sDocNum)

            If chkParties.Checked Then

                If Not chkDocs.Checked Then
                    UpdateStatus("Converting parties for doc " & sDocNum, False)
                End If

                ' Store grantors

                lstParties = New List(Of Party)

                ' Grantor and grantee names over 70 characters are logged and cut to 70. Their
                ' type and sort order are kept as supplied.
                For Each partyItem In dirtyDoc.Grantors

                    sPartyName = partyItem.PartyName

                    If sPartyName.Length > 70 Then
                        WriteLogEntry(sDocNum & "> truncating grantor name " & sPartyName)
                        sPartyName = sPartyName.Substring(0, 70)
                    End If

                    lstParties.Add(New Party With {.DocumentID = iDocID, .PartyName = sPartyName, _
                        .PartyType = partyItem.PartyType, .SortOrder = partyItem.SortOrder})

                Next

                ' Grantors and grantees are stored as two separate batches, each built in a fresh
                ' list.
                DataController.Parties.StoreParties(lstParties)

                ' Store grantees

                lstParties = New List(Of Party)

                For Each partyItem In dirtyDoc.Grantees

                    sPartyName = partyItem.PartyName

                    If sPartyName.Length > 70 Then
                        WriteLogEntry(sDocNum & "> truncating grantee name " & sPartyName)
                        sPartyName = sPartyName.Substring(0, 70)
                    End If

                    lstParties.Add(New Party With {.DocumentID = iDocID, .PartyName = sPartyName, _
                        .PartyType = partyItem.PartyType, .SortOrder = partyItem.SortOrder})

                Next

                DataController.Parties.StoreParties(lstParties)

            End If

            If chkLegals.Checked Then

                If Not chkDocs.Checked Then
                    UpdateStatus("Converting legals for doc " & sDocNum, False)
                End If

                ' Store legals

                lstLegals = New List(Of Legal)

                For Each legalItem In dirtyDoc.Legal

                    ' A section ending in N, W, S or E, or longer than two characters, counts as
                    ' bad TRS data. For example, 12N clears section, township and range together
                    ' after being logged.
                    If legalItem.Sec.EndsWith("N") Or legalItem.Sec.EndsWith("W") Or legalItem.Sec.EndsWith("S") Or legalItem.Sec.EndsWith("E") Or legalItem.Sec.Length > 2 Then
                        WriteLogEntry(sDocNum & "> invalid TRS data: Twp = " & legalItem.Twp & "; Rge = " & legalItem.Rge & "; Sec = " & legalItem.Sec)
                        legalItem.Sec = String.Empty
                        legalItem.Twp = String.Empty
                        legalItem.Rge = String.Empty
                    End If

                    ' Block, lot and legal text are cut to 3, 10 and 80 characters, with each cut
                    ' logged first.
                    If legalItem.Block.Length > 3 Then
                        WriteLogEntry(sDocNum & "> truncating Block " & legalItem.Block)
                        legalItem.Block = legalItem.Block.Substring(0, 3)
                    End If

                    If legalItem.Lot.Length > 10 Then
                        WriteLogEntry(sDocNum & "> truncating Lot " & legalItem.Lot)
                        legalItem.Lot = legalItem.Lot.Substring(0, 10)
                    End If

                    If legalItem.Legal.Length > 80 Then
                        WriteLogEntry(sDocNum & "> truncating Legal " & legalItem.Legal)
                        legalItem.Legal = legalItem.Legal.Substring(0, 80)
                    End If

                    ' Page, AbstractNumber and LegalCompare are always set to 0 for converted
                    ' legals.
                    lstLegals.Add(New Legal With {.DocID = iDocID, .Legal = legalItem.Legal, .Lot = legalItem.Lot, .Block = legalItem.Block, _
                        .LegalSort = legalItem.LegalSort, .Twp = legalItem.Twp, .Rge = legalItem.Rge, .Sec = legalItem.Sec, _
                        .SubdivisionID = legalItem.SubdivisionID, .Notes = legalItem.Notes, .Page = 0, .AbstractNumber = 0, .LegalCompare = 0})

                Next

                DataController.legals.StoreLegals(lstLegals)

            End If

            If chkAssessorNumbers.Checked Then

                If Not chkDocs.Checked Then
                    UpdateStatus("Converting assessor numbers for doc " & sDocNum, False)
                End If

                ' Store parcel numbers

                lstAssessor = New List(Of AssessorNumber)

                For Each assessor In dirtyDoc.ParcelNumber

                    sParcelNum = assessor.AssessorNumber

                    ' Parcel numbers over 30 characters are logged and cut to 30 before being
                    ' stored against the document.
                    If sParcelNum.Length > 30 Then
                        WriteLogEntry(sDocNum & "> truncating assessor number " & sParcelNum)
                        sParcelNum = sParcelNum.Substring(0, 30)
                    End If

                    lstAssessor.Add(New AssessorNumber With {.DocID = iDocID, .AssessorNumber = sParcelNum})

                Next

                DataController.assessorNumber.StoreAssessorNumbers(lstAssessor)

            End If

        End While

        ' The reader is closed once every row is processed, and the four commands are then
        ' disposed. The connections passed in are not closed here.
        r.Close()

        cmdSrc2.Dispose()
        cmdSrc.Dispose()
        cmdDest2.Dispose()
        cmdDest.Dispose()

    End Sub

#End Region

End Class
