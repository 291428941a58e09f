Imports System.Data.OleDb
Imports ConversionStorage
Imports RenleMex.modConversion
''' <summary>
''' Builds one DirtyDocument from the field list of a single scanned record. Single-value fields are
''' overwritten by any later field of the same name, so field order decides the result.
''' </summary>
Public Class DocumentXmlCleaner
    ''' <summary>
    ''' Template only: Clean substitutes both bracketed names before opening it. Integrated
    ''' Security=SSPI means no user name or password travels in this text. The SQLOLEDB provider
    ''' ties the destination to SQL Server through OLE DB.
    ''' </summary>
    Private Const SQL_CONSTR As String = "Provider=SQLOLEDB.1;Persist Security Info=False;Integrated Security=SSPI;Initial Catalog=[database];Data Source=[server];"


    ''' <summary>
    ''' A database connection is opened only after every field has been read. It is used for the
    ''' state lookups in the return-address parsing and is closed before returning.
    ''' </summary>
    Public Shared Function Clean(dirtyDocumentFields As List(Of DirtyDocumentField)) As DirtyDocument
        ' The result object. Its list members ImageID, Grantors, Grantees, ParcelNumber,
        ' RelatedDoc and Legal are only used through Add here and are never assigned. Each must
        ' therefore already exist once a DirtyDocument is constructed.
        Dim dirtyDocument As New DirtyDocument
        ' Staging tables collect multi-valued fields during the loop. The fields that fill one row
        ' can arrive in any order, so rows are turned into domain objects only after every field
        ' has been read.
        Dim relatedDocNumberTable As DataTable
        Dim relatedBookTable, relatedPageTable, sixtyFourthTable, legalTable, subTable, subCondo2Table As DataTable
        ' Shared row variables. Several cases also reuse them as For Each loop variables. After
        ' such a loop they point at whichever row was visited last, so nothing should rely on
        ' their value between cases.
        Dim nRow As DataRow
        Dim relatedRow As DataRow
        Dim rdnRow As DataRow
        ' _externalId is only a prefix for log lines. Truncations logged before System_ExternalId
        ' is reached in the field list carry an empty prefix.
        Dim _externalId As String = String.Empty
        ' Shared by Sub and SubCondo2, so Sort numbers run on across both fields in the order
        ' their kept rows are added.
        Dim subCount As Integer = 0

        ' Each column below is added by name only, which makes it a String column. Integers such
        ' as Sort, RowCount and SubdivisionID are therefore stored as text. The later comparisons
        ' with Integer counters rely on late-bound conversion.
        relatedDocNumberTable = New DataTable
        relatedBookTable = New DataTable
        relatedPageTable = New DataTable
        subTable = New DataTable
        subCondo2Table = New DataTable
        sixtyFourthTable = New DataTable
        legalTable = New DataTable


        ' Return lines are buffered in locals rather than written to dirtyDocument.
        ' ReturnAddress1-4 and Return1-4 can arrive in any order, and the choice between them is
        ' made only after the loop.
        Dim returnTo As String = String.Empty
        Dim returnTo2 As String = String.Empty
        Dim returnTo3 As String = String.Empty
        Dim returnTo4 As String = String.Empty
        Dim returnAddress1 As String = String.Empty
        Dim returnAddress2 As String = String.Empty
        Dim returnAddress3 As String = String.Empty
        Dim returnAddress4 As String = String.Empty
        Dim cityZip As String = String.Empty
        Dim city As String = String.Empty
        Dim stateString As String = String.Empty
        Dim fullString As String = String.Empty
        Dim zip As String = String.Empty
        Dim stateWord As String = String.Empty
        Dim tempString As String = String.Empty


        ' All three related-document tables share one column layout so their rows convert the same
        ' way at the end.
        With relatedDocNumberTable.Columns
            .Add("RelatedDocNumber")
            .Add("RelatedBook")
            .Add("RelatedPage")
            .Add("RowCount")
        End With

        With relatedBookTable.Columns
            .Add("RelatedDocNumber")
            .Add("RelatedBook")
            .Add("RelatedPage")
            .Add("RowCount")
        End With

        With relatedPageTable.Columns
            .Add("RelatedDocNumber")
            .Add("RelatedBook")
            .Add("RelatedPage")
            ' RowCount is the 1-based position of the value within its field. It is what pairs the
            ' k-th RelatedBook value with the k-th RelatedPage value in the same row.
            .Add("RowCount")
        End With

        ' Rows come only from Sub values. Sort carries the running subCount shared with SubCondo2.
        ' RowCount is the position among this field's kept rows and is the key the
        ' SixtyFourthSection values are joined on.
        With subTable.Columns
            .Add("Range")
            .Add("Township")
            .Add("Section")
            .Add("Quarter")
            .Add("Sixteen")
            .Add("SixtyFour")
            .Add("Legal")
            .Add("Remarks")
            .Add("Sort")
            .Add("RowCount")
        End With

        ' Rows come from PlattedLegal, PLSSLegal and LegalRemarks. There is no RowCount because
        ' Sort doubles as the position. Every case adds a row only when Rows.Count is below its
        ' counter and gives it Sort = counter, so row k always has Sort k.
        With legalTable.Columns
            .Add("Block")
            .Add("Lot")
            .Add("SubdivisionID")
            .Add("CityID")
            .Add("Legal")
            .Add("Range")
            .Add("Township")
            .Add("Section")
            .Add("Quarter")
            .Add("Sixteen")
            .Add("SixtyFour")
            .Add("Remarks")
            .Add("Sort")
        End With

        ' One row per SixtyFourthSection value, blanks included. RowCount is the key used to join
        ' these rows to subTable or subCondo2Table after the loop.
        With sixtyFourthTable.Columns
            .Add("SixtyFourth")
            .Add("RowCount")
        End With

        ' Same layout as subTable plus Lot, the extra trailing subfield of SubCondo2 values. Lot
        ' is carried through to the Legal objects built from these rows.
        With subCondo2Table.Columns
            .Add("Range")
            .Add("Township")
            .Add("Section")
            .Add("Quarter")
            .Add("Sixteen")
            .Add("SixtyFour")
            .Add("Legal")
            .Add("Remarks")
            .Add("Lot")
            .Add("Sort")
            .Add("RowCount")
        End With

        ' Each field is handled once, in list order. There is no Case Else, so a field whose name
        ' matches no Case is ignored without a log entry.
        For Each dirtyDocumentField As DirtyDocumentField In dirtyDocumentFields
            Select Case dirtyDocumentField.FieldName
                Case "System_DocumentType"
                    ' A document type is taken when none is set or when it is still
                    ' "GeneralRecordings". A later specific type therefore replaces the general
                    ' one, but a specific type is never replaced.
                    If String.IsNullOrEmpty(dirtyDocument.DocumentType) Or dirtyDocument.DocumentType = "GeneralRecordings" Then _
                       dirtyDocument.DocumentType = dirtyDocumentField.SingleValue
                Case "IdocSysProp_ReceiptNumber"
                    ' Plain single-value fields like this one are copied as they are, and a later
                    ' field of the same name replaces the earlier value.
                    dirtyDocument.ReceiptNumber = dirtyDocumentField.SingleValue
                Case "System_IDoc_AttachmentId"
                    ' Every value of every attachment field is appended. Ids from repeated fields
                    ' accumulate rather than replace each other, and duplicates are kept.
                    For Each imageId As String In dirtyDocumentField.Values
                        dirtyDocument.ImageID.Add(imageId)
                    Next
                Case "System_ExternalId"
                    ' Kept in the local as well as on the document, so the log lines written later
                    ' in this method can be prefixed with it.
                    _externalId = dirtyDocumentField.SingleValue
                    dirtyDocument.ExternalId = _externalId
                Case "version"
                    dirtyDocument.Version = dirtyDocumentField.SingleValue
                Case "Workflow_Event_Id"
                    dirtyDocument.WorkflowEventId = dirtyDocumentField.SingleValue
                Case "wfStatus"
                    dirtyDocument.WorkflowStatus = dirtyDocumentField.SingleValue
                Case "wfStatusDate"
                    dirtyDocument.WfStatusDate = dirtyDocumentField.SingleValue
                Case "ReturnAddress"
                    'skip sending to eDocs
                Case "ReturnAddress1"
                    returnAddress1 = dirtyDocumentField.SingleValue
                Case "ReturnAddress2"
                    returnAddress2 = dirtyDocumentField.SingleValue
                Case "ReturnAddress3"
                    returnAddress3 = dirtyDocumentField.SingleValue
                Case "ReturnAddress4"
                    returnAddress4 = dirtyDocumentField.SingleValue
                Case "Return1"
                    returnTo = dirtyDocumentField.SingleValue
                Case "Return2"
                    returnTo2 = dirtyDocumentField.SingleValue
                Case "Return3"
                    returnTo3 = dirtyDocumentField.SingleValue
                Case "Return4"
                    returnTo4 = dirtyDocumentField.SingleValue
                Case "MarriageLic"
                    ' Stored as raw text, unlike the fee and page fields below, which go through
                    ' Val.
                    dirtyDocument.ML = dirtyDocumentField.SingleValue
                Case "TotalFees"
                    ' Appending String.Empty turns Nothing into "", and Val reads the leading
                    ' number. "12.50" gives 12.5; empty or non-numeric text gives 0.
                    dirtyDocument.TotalFees = Val(dirtyDocumentField.SingleValue & String.Empty)
                Case "DocumentaryFee"
                    ' Same Val conversion as TotalFees, which reads only leading numeric text. "25
                    ' USD" gives 25, while "$25" and blank text give 0.
                    dirtyDocument.DocumentaryFee = Val(dirtyDocumentField.SingleValue & String.Empty)
                Case "RecFee"
                    dirtyDocument.RecFee = Val(dirtyDocumentField.SingleValue & String.Empty)
                Case "RecordingFee"
                    dirtyDocument.RecordingFee = Val(dirtyDocumentField.SingleValue & String.Empty)
                Case "SurchargeFee"
                    dirtyDocument.SurchargeFee = Val(dirtyDocumentField.SingleValue & String.Empty)
                Case "QDxConsideration"
                    dirtyDocument.Consideration = Val(dirtyDocumentField.SingleValue & String.Empty)
                Case "NumberPages"
                    ' Pages uses the same conversion, so "3 pages" gives 3 and a blank value gives
                    ' 0.
                    dirtyDocument.Pages = Val(dirtyDocumentField.SingleValue & String.Empty)
                Case "RecordingDate"
                    ' The value must not be Nothing, because ToString, EndsWith and Substring are
                    ' called on it without a check.
                    Dim recDateString As String = dirtyDocumentField.SingleValue.ToString()
                    ' A value ending in "T" loses its last three characters before parsing. The
                    ' same trim is applied to every date field below.
                    If recDateString.EndsWith("T") Then _
                        recDateString = Trim(recDateString.Substring(0, recDateString.Length - 3)).ToString()
                    ' Empty or unparseable text and any year outside 1801 through 2099 are logged and
                    ' replaced by 1/1/1900.
                    If IsDate(recDateString) AndAlso (Year(DateValue(recDateString)) > 1800 And Year(DateValue(recDateString)) < 2100) Then
                    Else
                        ' Example: "2/30/2014" fails IsDate and "12/31/1800" fails the year test,
                        ' so both are logged and defaulted, while "6/1/1801" passes. Unlike the
                        ' truncation messages, this log entry carries no external id.
                        frmMain.WriteLogEntry("Invalid record date. Defaulting to 1/1/1900")
                        recDateString = "1/1/1900 12:00:00 AM"
                    End If

                    ' A valid recording date is stored as the original text, not reformatted.
                    dirtyDocument.RecordDateTime = recDateString
                Case "DocumentDate"
                    ' DocumentDate is optional. Empty, unparseable and out-of-range values all end
                    ' as Nothing on the document rather than as a default date.
                    Dim docDate2 As String = dirtyDocumentField.SingleValue
                    If docDate2.EndsWith("T") Then _
                         docDate2 = Trim(docDate2.Substring(0, docDate2.Length - 3)).ToString()
                    If Not String.IsNullOrEmpty(docDate2) Then
                        ' IsDate is checked first, so unparseable text is cleared rather than
                        ' raising. Accepted dates are reformatted to the current culture's short
                        ' date, and DocDate is Nothing for anything outside 1801-2099.
                        If IsDate(docDate2) AndAlso (Year(docDate2) > 1800 And Year(docDate2) < 2100) Then
                            ' Example under US settings: "2014-03-05" becomes "3/5/2014". Any time
                            ' of day in the input is dropped by ToShortDateString.
                            docDate2 = DateValue(docDate2).ToShortDateString()
                        Else
                            docDate2 = String.Empty
                        End If
                    Else
                        docDate2 = String.Empty
                    End If

                    ' An empty string here means the date was missing or rejected, and both give
                    ' DocDate = Nothing. A later DocumentDate field therefore always replaces an
                    ' earlier one, even when its value is bad.
                    If Not String.IsNullOrEmpty(docDate2) Then
                        dirtyDocument.DocDate = docDate2
                    Else
                        dirtyDocument.DocDate = Nothing
                    End If
                ' Each value holds lot, block, addition and subdivision name, separated by
                ' Chr(254). An empty subfield is shown by the separator coming first. Values are
                ' matched to legalTable rows by position, so PlattedLegal, PLSSLegal and
                ' LegalRemarks entries at the same position merge into one row in any field order.
                Case "PlattedLegal"
                    ' counter is the 1-based position of the value within this field and selects
                    ' the legalTable row to create or update. It restarts at 1 for every
                    ' PlattedLegal field, so a repeated field updates the same rows again.
                    Dim counter As Integer = 0
                    For Each _legal As String In dirtyDocumentField.Values
                        counter += 1
                        Dim lot As String = String.Empty
                        Dim blk As String = String.Empty
                        Dim addit As String = String.Empty
                        Dim sd As String = String.Empty
                        Dim lastRec As String = String.Empty

                        ' Each of the four blocks peels one subfield off the front of _legal. Text
                        ' up to the first Chr(254) is the subfield, and the remainder starts just
                        ' after that separator. A leading separator means the subfield is empty,
                        ' and only the separator is dropped. Once the remainder is empty, all
                        ' later blocks are skipped and their subfields stay empty.
                        If Not String.IsNullOrEmpty(_legal) Then
                            If Not _legal.StartsWith(Chr(254)) Then
                                ' A non-empty lot needs a following Chr(254). Without one, IndexOf
                                ' returns -1 and Substring raises.
                                lot = _legal.Substring(0, _legal.IndexOf(Chr(254)))
                                ' The remainder is cut using the lot length before truncation.
                                ' Truncating lot afterwards therefore does not shift the point
                                ' where block begins.
                                _legal = _legal.Substring(lot.Length + 1, _legal.Length - (lot.Length + 1))
                            Else : _legal = _legal.Substring(1, _legal.Length - 1)
                            End If
                            ' Lot is cut to 10 characters and block to 3, each with a log entry
                            ' that carries the external id if it has been read by now.
                            If lot.Length > 10 Then
                                frmMain.WriteLogEntry(_externalId + "> truncating Lot " + lot)
                                ' Example: a 12-character lot keeps its first 10 characters. The
                                ' log line records the full original text.
                                lot = lot.Substring(0, 10)
                            End If
                        End If
                        If Not String.IsNullOrEmpty(_legal) Then
                            If Not _legal.StartsWith(Chr(254)) Then
                                blk = _legal.Substring(0, _legal.IndexOf(Chr(254)))
                                _legal = _legal.Substring(blk.Length + 1, _legal.Length - (blk.Length + 1))
                            Else : _legal = _legal.Substring(1, _legal.Length - 1)
                            End If
                            ' Block has a 3-character limit, so "1234" is stored as "123" after
                            ' the original is logged.
                            If blk.Length > 3 Then
                                frmMain.WriteLogEntry(_externalId + "> truncating Block " + blk)
                                blk = blk.Substring(0, 3)
                            End If
                        End If
                        If Not String.IsNullOrEmpty(_legal) Then
                            If Not _legal.StartsWith(Chr(254)) Then
                                ' The addition subfield is neither trimmed nor length-checked.
                                addit = _legal.Substring(0, _legal.IndexOf(Chr(254)))
                                _legal = _legal.Substring(addit.Length + 1, _legal.Length - (addit.Length + 1))
                            Else : _legal = _legal.Substring(1, _legal.Length - 1)
                            End If
                        End If
                        ' Text after the subdivision slot is kept as Legal only when that slot is
                        ' empty. "12<254>3<254>A<254><254>NOTE" gives Legal "NOTE".
                        ' "12<254>3<254>A<254>OAK<254>NOTE" gives subdivision "OAK" and drops
                        ' "NOTE".
                        If Not String.IsNullOrEmpty(_legal) Then
                            If Not _legal.StartsWith(Chr(254)) Then
                                sd = _legal.Substring(0, _legal.IndexOf(Chr(254)))
                                _legal = _legal.Substring(sd.Length + 1, _legal.Length - (sd.Length + 1))
                            Else
                                ' A remainder of a single Chr(254) means nothing follows the empty
                                ' subdivision slot, so Legal stays empty.
                                ' "12<254>3<254>A<254><254>" gives lot "12", block "3", addition
                                ' "A" and no Legal text.
                                If _legal.Length > 1 Then
                                    _legal = _legal.Substring(1, _legal.Length - 1)
                                    lastRec = _legal
                                End If
                            End If
                        End If
                        ' Rows are numbered 1..n by Sort in the order they are created. A position
                        ' not reached yet adds a row; an existing one is updated in place, leaving
                        ' the other field group's values intact.
                        If legalTable.Rows.Count < counter Then
                            ' This position has not been seen yet by any of the three legal
                            ' fields. The row starts with empty PLSS columns, which a later
                            ' PLSSLegal field can fill by Sort.
                            nRow = legalTable.NewRow
                            ' The addition subfield is stored in the CityID column.
                            nRow("CityID") = addit
                            nRow("Block") = blk
                            nRow("Lot") = lot
                            ' An empty subdivision name gives 0 without calling the lookup.
                            nRow("SubdivisionID") = If(String.IsNullOrEmpty(sd) = True, 0, frmMain.GetSubdivisionID(sd))
                            nRow("Range") = String.Empty
                            nRow("Township") = String.Empty
                            nRow("Section") = String.Empty
                            nRow("Legal") = lastRec
                            nRow("Remarks") = String.Empty
                            ' Sort is set to counter, so it equals the row's position. The update
                            ' branches in all three legal cases rely on this.
                            nRow("Sort") = counter
                            legalTable.Rows.Add(nRow)
                        Else
                            ' loop through the other entries
                            For Each nRow In legalTable.Rows
                                ' The matching row may have been created by PLSSLegal,
                                ' LegalRemarks or an earlier PlattedLegal field, and the scan
                                ' stops at the first match. Sort is stored as text, so a string
                                ' such as "2" is compared with the Integer counter through
                                ' late-bound conversion.
                                If nRow("Sort") = counter Then
                                    ' When a second PlattedLegal field reaches this position, it
                                    ' replaces every platted column, including clearing Legal when
                                    ' its value has no trailing text.
                                    nRow("CityID") = addit
                                    nRow("Block") = blk
                                    nRow("Lot") = lot
                                    nRow("SubdivisionID") = If(String.IsNullOrEmpty(sd) = True, 0, frmMain.GetSubdivisionID(sd))
                                    nRow("Legal") = lastRec
                                    Exit For
                                End If
                            Next
                        End If
                    Next
                ' Each value holds range, township, section, quarter and quarter-quarter,
                ' separated by Chr(254). Range, township and section are trimmed and cut to 7, 7
                ' and 2 characters, each cut logged.
                Case "PLSSLegal"
                    ' Same positional scheme as PlattedLegal. The PLSS value at position k lands
                    ' on the same legalTable row as the platted value and the remark at position
                    ' k.
                    Dim counter As Integer = 0
                    For Each plssLegal As String In dirtyDocumentField.Values
                        counter += 1
                        Dim rge As String = String.Empty
                        Dim twp As String = String.Empty
                        Dim sec As String = String.Empty
                        Dim qtr As String = String.Empty
                        Dim qtrqtr As String = String.Empty
                        Dim sixtyFour As String = String.Empty

                        If Not String.IsNullOrEmpty(plssLegal) Then
                            If Not plssLegal.StartsWith(Chr(254)) Then
                                ' Range, township and section are trimmed as they are read.
                                ' Quarter and quarter-quarter are kept exactly as read.
                                rge = Trim(plssLegal.Substring(0, plssLegal.IndexOf(Chr(254))))
                                plssLegal = plssLegal.Substring(rge.Length + 1, plssLegal.Length - (rge.Length + 1))
                            Else
                                plssLegal = plssLegal.Substring(1, plssLegal.Length - 1)
                            End If
                            If rge.Length > 7 Then
                                frmMain.WriteLogEntry(_externalId + "> truncating Rge " + rge)
                                ' Example: "123456789W" has 10 characters and is stored as
                                ' "1234567". Township uses the same 7-character limit.
                                rge = rge.Substring(0, 7)
                            End If
                        End If
                        If Not String.IsNullOrEmpty(plssLegal) Then
                            If Not plssLegal.StartsWith(Chr(254)) Then
                                twp = Trim(plssLegal.Substring(0, plssLegal.IndexOf(Chr(254))))
                                plssLegal = plssLegal.Substring(twp.Length + 1, plssLegal.Length - (twp.Length + 1))
                            Else
                                plssLegal = plssLegal.Substring(1, plssLegal.Length - 1)
                            End If
                            If twp.Length > 7 Then
                                frmMain.WriteLogEntry(_externalId + "> truncating Twp " + twp)
                                twp = twp.Substring(0, 7)
                            End If
                        End If
                        If Not String.IsNullOrEmpty(plssLegal) Then
                            If Not plssLegal.StartsWith(Chr(254)) Then
                                sec = Trim(plssLegal.Substring(0, plssLegal.IndexOf(Chr(254))))
                                plssLegal = plssLegal.Substring(sec.Length + 1, plssLegal.Length - (sec.Length + 1))
                            Else
                                plssLegal = plssLegal.Substring(1, plssLegal.Length - 1)
                            End If
                            If sec.Length > 2 Then
                                frmMain.WriteLogEntry(_externalId + "> truncating section " + sec)
                                ' Example: section "123" is stored as "12" after logging. A
                                ' one-digit section is not padded here, unlike in the Sub case.
                                sec = sec.Substring(0, 2)
                            End If
                        End If
                        If Not String.IsNullOrEmpty(plssLegal) Then
                            If Not plssLegal.StartsWith(Chr(254)) Then
                                ' Quarter is not trimmed and has no length limit.
                                qtr = plssLegal.Substring(0, plssLegal.IndexOf(Chr(254)))
                                plssLegal = plssLegal.Substring(qtr.Length + 1, plssLegal.Length - (qtr.Length + 1))
                            Else
                                plssLegal = plssLegal.Substring(1, plssLegal.Length - 1)
                            End If
                        End If
                        If Not String.IsNullOrEmpty(plssLegal) Then
                            If Not plssLegal.StartsWith(Chr(254)) Then
                                ' A non-empty quarter-quarter consumes its separator, and anything
                                ' after it is dropped. "12W<254>34N<254>5<254>N<254>NE<254>SE"
                                ' gives Sixteen "NE" and no SixtyFour.
                                ' "12W<254>34N<254>5<254>N<254><254>SE" gives an empty Sixteen and
                                ' SixtyFour "SE".
                                qtrqtr = plssLegal.Substring(0, plssLegal.IndexOf(Chr(254)))
                                plssLegal = plssLegal.Substring(qtrqtr.Length + 1, plssLegal.Length - (qtrqtr.Length + 1))
                            Else
                                ' As with platted legals, the remainder is kept as SixtyFour only
                                ' when the quarter-quarter slot is empty.
                                If plssLegal.Length > 1 Then
                                    plssLegal = plssLegal.Substring(1, plssLegal.Length - 1)
                                    sixtyFour = plssLegal
                                End If
                            End If
                        End If
                        ' A PLSS value beyond the existing rows creates a row with empty platted
                        ' columns. CityID and SubdivisionID start as 0 here rather than as empty
                        ' text.
                        If legalTable.Rows.Count < counter Then
                            nRow = legalTable.NewRow
                            nRow("Lot") = String.Empty
                            nRow("Block") = String.Empty
                            nRow("SubdivisionID") = 0
                            nRow("CityID") = 0
                            nRow("Legal") = String.Empty
                            nRow("Range") = rge
                            nRow("Township") = twp
                            nRow("Section") = sec
                            nRow("Quarter") = qtr
                            nRow("Sixteen") = qtrqtr
                            nRow("SixtyFour") = sixtyFour
                            nRow("Remarks") = String.Empty
                            nRow("Sort") = counter
                            legalTable.Rows.Add(nRow)
                        Else
                            ' loop through the other entries
                            For Each nRow In legalTable.Rows
                                ' Only the six PLSS columns are written. Lot, block, subdivision,
                                ' Legal and Remarks already on the row are kept.
                                If nRow("Sort") = counter Then
                                    nRow("Range") = rge
                                    nRow("Township") = twp
                                    nRow("Section") = sec
                                    nRow("Quarter") = qtr
                                    nRow("Sixteen") = qtrqtr
                                    nRow("SixtyFour") = sixtyFour
                                    Exit For
                                End If
                            Next
                        End If
                    Next
                ' Remarks attach to the legalTable row at the same position and become that
                ' legal's Notes. A remark beyond the existing rows adds a row with empty lot,
                ' block and PLSS fields.
                Case "LegalRemarks"
                    ' A remark is stored exactly as given, with no trimming or length limit. An
                    ' empty value still creates a row or overwrites a row's Remarks.
                    Dim remark As String = String.Empty
                    Dim counter As Integer = 0
                    For Each lrem As String In dirtyDocumentField.Values
                        counter += 1
                        remark = lrem
                        ' Example: after two PlattedLegal values, three remarks update rows 1 and
                        ' 2 and add row 3 with Sort 3. Row 3 has empty lot, block and PLSS
                        ' columns.
                        If legalTable.Rows.Count < counter Then
                            nRow = legalTable.NewRow
                            nRow("Lot") = String.Empty
                            nRow("Block") = String.Empty
                            nRow("SubdivisionID") = 0
                            nRow("CityID") = 0
                            nRow("Legal") = String.Empty
                            nRow("Township") = String.Empty
                            nRow("Range") = String.Empty
                            nRow("Section") = String.Empty
                            nRow("Remarks") = remark
                            nRow("Sort") = counter
                            legalTable.Rows.Add(nRow)
                        Else
                            ' loop through the other entries
                            For Each nRow In legalTable.Rows
                                If nRow("Sort") = counter Then
                                    nRow("Remarks") = remark
                                    Exit For
                                End If
                            Next
                        End If
                    Next
                Case "Legal"
                    For Each legal As String In dirtyDocumentField.Values
                        Dim legalText As String = legal
                        Dim lot As String = String.Empty
                        Dim addit2 As String = String.Empty
                        Dim sd As String = String.Empty
                        Dim sub2 As String = String.Empty
                        If legalText.EndsWith(Chr(254)) Then legalText = legalText.Substring(0, legalText.Length - 1)
                        If Not legalText.EndsWith(Chr(254)) Then lot = Right(legalText, legalText.Length - (legalText.LastIndexOf(Chr(254)) + 1))
                        legalText = legalText.Substring(0, legalText.Length - (lot.Length + 1))
                        If Not legalText.EndsWith(Chr(254)) Then addit2 = Right(legalText, legalText.Length - (legalText.LastIndexOf(Chr(254)) + 1))
                        legalText = legalText.Substring(0, legalText.Length - (addit2.Length + 1))
                        If Not legalText.EndsWith(Chr(254)) Then sd = Right(legalText, legalText.Length - (legalText.LastIndexOf(Chr(254)) + 1))
                        legalText = legalText.Substring(0, legalText.Length - (sd.Length + 1))
                        If Not legalText.EndsWith(Chr(254)) Then sub2 = legalText
                        Dim legalSubdivisionID As Integer = frmMain.GetSubdivisionID(lot)
                    Next
                ' Sixty-fourth values are numbered from 1 over every value, blanks included. At
                ' the end they are matched by RowCount to Sub or SubCondo2 rows.
                Case "SixtyFourthSection"
                    ' counter is local to this field. A second SixtyFourthSection field numbers
                    ' from 1 again, so its rows repeat RowCount values. In the join after the
                    ' loop, the later row then overwrites the same Sub or SubCondo2 row.
                    Dim counter As Integer = 1
                    For Each sixtyforth As String In dirtyDocumentField.Values
                        Dim sf As String = sixtyforth
                        Dim sfNew As DataRow
                        sfNew = sixtyFourthTable.NewRow
                        ' Appending String.Empty turns a Nothing value into an empty string. The
                        ' join after the loop treats that as no sixty-fourth.
                        sfNew("SixtyFourth") = sf & String.Empty
                        sfNew("RowCount") = counter
                        ' The row is added whatever its content, so this table's row count is the
                        ' total number of values across all SixtyFourthSection fields. That count
                        ' decides whether the join after the loop runs.
                        sixtyFourthTable.Rows.Add(sfNew)
                        counter += 1
                    Next
                ' Each value is read from the right: sixteenth, quarter, section, township, and
                ' whatever remains is the range. "12W<254>34N<254>5<254>N<254>NE" gives sixteenth
                ' "NE", quarter "N2", section "05", township "34N" and range "12W".
                Case "Sub"
                    ' counter numbers only the kept rows and restarts for each Sub field. subCount
                    ' is not reset, so Sort keeps growing across all Sub and SubCondo2 fields.
                    Dim counter As Integer = 1
                    For Each sub_ As String In dirtyDocumentField.Values
                        Dim su As String = sub_
                        Dim range2 As String = String.Empty
                        Dim twp As String = String.Empty
                        Dim sec As String = String.Empty
                        Dim qtr As String = String.Empty
                        Dim sixteenth As String = String.Empty
                        ' A single trailing Chr(254) is dropped first, so a value ending in an
                        ' empty sixteenth slot parses the same as one without it.
                        If su.EndsWith(Chr(254)) Then su = su.Substring(0, su.Length - 1)
                        ' If the value still ends in Chr(254) after the first trim, the sixteenth
                        ' slot is empty. Only that separator is then removed by the next line.
                        If Not su.EndsWith(Chr(254)) Then sixteenth = Right(su, su.Length - (su.LastIndexOf(Chr(254)) + 1))
                        ' Each peel removes the field plus one character, which assumes a Chr(254)
                        ' precedes every field. A value with fewer separators makes Substring
                        ' raise.
                        su = su.Substring(0, su.Length - (sixteenth.Length + 1))
                        If Not su.EndsWith(Chr(254)) Then qtr = Right(su, su.Length - (su.LastIndexOf(Chr(254)) + 1))
                        su = su.Substring(0, su.Length - (qtr.Length + 1))
                        ' Quarter is normalised. "N/2" becomes "N2", one character gets "2" ("N"
                        ' to "N2"), and two characters with no 2 get "4" ("NE" to "NE4"). Anything
                        ' else is kept as is.
                        If qtr.Contains("/2") Then
                            qtr = qtr.Replace("/2", "2")
                        ElseIf qtr.Length = 1 Then
                            qtr = qtr + "2"
                        ElseIf qtr.Length = 2 And Not qtr.Contains("2") Then
                            qtr = qtr & "4"
                        End If
                        ' Example: a remainder of "12W<254>34N<254>5" gives section "5", which is
                        ' padded below to "05". That leaves "12W<254>34N" for township and range.
                        If Not su.EndsWith(Chr(254)) Then sec = Right(su, su.Length - (su.LastIndexOf(Chr(254)) + 1))
                        su = su.Substring(0, su.Length - (sec.Length + 1))
                        ' A non-empty section is left-padded to two digits, so "5" becomes "05".
                        ' An empty section stays empty.
                        If Not String.IsNullOrEmpty(sec) Then _
                            sec = sec.PadLeft(2, "0")
                        If Not su.EndsWith(Chr(254)) Then twp = Right(su, su.Length - (su.LastIndexOf(Chr(254)) + 1))
                        su = su.Substring(0, su.Length - (twp.Length + 1))
                        ' range2 is whatever is left, separators included.
                        ' "X<254>12W<254>34N<254>5<254>N<254>NE" therefore gives range
                        ' "X<254>12W", with township "34N" and section "05".
                        If Not su.EndsWith(Chr(254)) Then range2 = su
                        ' All-blank entries add no row and do not advance counter, so RowCount
                        ' numbers only the kept rows. SixtyFourthSection rows are numbered over
                        ' all values.
                        If Not String.IsNullOrEmpty(range2) Or _
                            Not String.IsNullOrEmpty(twp) Or _
                            Not String.IsNullOrEmpty(sec) Or _
                            Not String.IsNullOrEmpty(qtr) Or _
                            Not String.IsNullOrEmpty(sixteenth) Then
                            ' subCount advances only for kept rows, so the Sort numbers of Sub and
                            ' SubCondo2 rows together have no gaps.
                            subCount += 1

                            Dim lRow As DataRow

                            lRow = subTable.NewRow
                            lRow("Range") = range2 & String.Empty
                            lRow("Township") = twp & String.Empty
                            lRow("Section") = sec & String.Empty
                            lRow("Quarter") = qtr & String.Empty
                            lRow("Sixteen") = sixteenth & String.Empty
                            ' SixtyFour starts empty. Only the join with SixtyFourthSection values
                            ' after the loop fills it.
                            lRow("SixtyFour") = String.Empty
                            ' Legal is the sixteenth followed by the quarter, for example "NE" and
                            ' "N2" give "NEN2".
                            lRow("Legal") = sixteenth & String.Empty & qtr & String.Empty
                            ' Remarks also starts empty. It is set only by that join and becomes
                            ' Notes on the Legal object, so a Sub row with no joined sixty-fourth
                            ' keeps empty Notes.
                            lRow("Remarks") = String.Empty
                            lRow("Sort") = subCount
                            lRow("RowCount") = counter
                            subTable.Rows.Add(lRow)

                            counter += 1

                        End If
                    Next

                ' Read from the right like Sub, but with a lot as the last subfield and no
                ' trailing-separator trim. The sixteenth and the quarter are both normalised with
                ' the same /2, 2 and 4 rules.
                Case "SubCondo2"
                    ' Same counter and subCount scheme as Sub. RowCount restarts for each field,
                    ' and Sort runs on from whatever numbers Sub and earlier SubCondo2 rows used.
                    Dim counter As Integer = 1
                    For Each sub_ As String In dirtyDocumentField.Values
                        Dim su As String = sub_
                        Dim range2 As String = String.Empty
                        Dim twp As String = String.Empty
                        Dim sec As String = String.Empty
                        Dim qtr As String = String.Empty
                        Dim sixteenth As String = String.Empty
                        Dim lot As String = String.Empty
                        Dim legal As String = String.Empty

                        ' Example: "12W<254>34N<254>5<254>N<254>NE<254>7" gives lot "7", sixteenth
                        ' "NE4", quarter "N2", section "05", township "34N" and range "12W". A
                        ' value ending in Chr(254) has an empty lot, and only that separator is
                        ' removed.
                        If Not su.EndsWith(Chr(254)) Then lot = Right(su, su.Length - (su.LastIndexOf(Chr(254)) + 1))
                        su = su.Substring(0, su.Length - (lot.Length + 1))

                        If Not su.EndsWith(Chr(254)) Then sixteenth = Right(su, su.Length - (su.LastIndexOf(Chr(254)) + 1))
                        su = su.Substring(0, su.Length - (sixteenth.Length + 1))

                        ' Example: "S/2" becomes "S2", "E" becomes "E2" and "SW" becomes "SW4".
                        ' "NE4" and empty text are left unchanged.
                        If sixteenth.Contains("/2") Then
                            sixteenth = sixteenth.Replace("/2", "2")
                        ElseIf sixteenth.Length = 1 Then
                            sixteenth = sixteenth + "2"
                        ElseIf sixteenth.Length = 2 And Not sixteenth.Contains("2") Then
                            sixteenth = sixteenth & "4"
                        End If

                        If Not su.EndsWith(Chr(254)) Then qtr = Right(su, su.Length - (su.LastIndexOf(Chr(254)) + 1))
                        su = su.Substring(0, su.Length - (qtr.Length + 1))

                        If qtr.Contains("/2") Then
                            qtr = qtr.Replace("/2", "2")
                        ElseIf qtr.Length = 1 Then
                            qtr = qtr + "2"
                        ElseIf qtr.Length = 2 And Not qtr.Contains("2") Then
                            qtr = qtr & "4"
                        End If
                        ' Built after both normalisations, so "NE" and "N" give "NE4N2".
                        legal = sixteenth + qtr

                        If Not su.EndsWith(Chr(254)) Then sec = Right(su, su.Length - (su.LastIndexOf(Chr(254)) + 1))
                        su = su.Substring(0, su.Length - (sec.Length + 1))
                        ' Unlike Sub, an empty section is padded too and becomes "00".
                        sec = sec.PadLeft(2, "0")
                        If Not su.EndsWith(Chr(254)) Then twp = Right(su, su.Length - (su.LastIndexOf(Chr(254)) + 1))
                        su = su.Substring(0, su.Length - (twp.Length + 1))
                        If Not su.EndsWith(Chr(254)) Then range2 = su

                        ' sec was padded to at least "00" above, so it is never empty here. This
                        ' test therefore always passes, and every SubCondo2 value that parses adds
                        ' a row and advances subCount.
                        If Not String.IsNullOrEmpty(range2) Or _
                            Not String.IsNullOrEmpty(twp) Or _
                            Not String.IsNullOrEmpty(sec) Or _
                            Not String.IsNullOrEmpty(sixteenth) Or _
                            Not String.IsNullOrEmpty(qtr) Or _
                            Not String.IsNullOrEmpty(lot) Then

                            ' subCount continues from the rows already added. With three Sub rows
                            ' read earlier, the first SubCondo2 row gets Sort 4.
                            subCount += 1

                            Dim lRow As DataRow

                            lRow = subCondo2Table.NewRow
                            lRow("Range") = range2 & String.Empty
                            lRow("Township") = twp & String.Empty
                            lRow("Section") = sec & String.Empty
                            lRow("Quarter") = qtr & String.Empty
                            lRow("Sixteen") = sixteenth & String.Empty
                            lRow("SixtyFour") = String.Empty
                            ' Legal already holds the normalised sixteenth and quarter. Unlike in
                            ' Sub, the join after the loop can rewrite this column when the
                            ' matching sixty-fourth is blank.
                            lRow("Legal") = legal & String.Empty
                            lRow("Remarks") = String.Empty
                            lRow("Lot") = lot & String.Empty
                            lRow("Sort") = subCount
                            lRow("RowCount") = counter

                            subCondo2Table.Rows.Add(lRow)
                            counter += 1

                        End If
                    Next

                ' Names over 70 characters are cut and logged. PartyType 1 marks grantors and 2
                ' grantees; SortOrder counts from 1 in value order.
                Case "Grantor"
                    Dim counter As Integer = 1

                    For Each gtor As String In dirtyDocumentField.Values
                        ' Example: a 75-character name keeps its first 70 characters. A name of
                        ' exactly 70 characters is untouched.
                        If gtor.Length > 70 Then
                            frmMain.WriteLogEntry(_externalId & ". truncating Grantor " & counter & ": " & gtor)
                            gtor = gtor.Substring(0, 70)
                        End If

                        dirtyDocument.Grantors.Add(New Domain.Party With {.PartyName = gtor, .PartyType = 1, .SortOrder = counter})
                        ' counter restarts at 1 for each Grantor field. A repeated field adds
                        ' parties whose SortOrder values repeat those already in the list.
                        counter += 1
                    Next
                Case "Grantee"
                    Dim counter As Integer = 1

                    For Each gtee As String In dirtyDocumentField.Values
                        If gtee.Length > 70 Then
                            frmMain.WriteLogEntry(_externalId & "> truncating Grantee " & counter & ": " & gtee)
                            gtee = gtee.Substring(0, 70)
                        End If

                        ' Grantees mirror grantors, with PartyType 2 and their own SortOrder
                        ' sequence starting at 1.
                        dirtyDocument.Grantees.Add(New Domain.Party With {.PartyName = gtee, .PartyType = 2, .SortOrder = counter})
                        counter += 1
                    Next
                Case "GroomName"
                    ' The name has no length check, unlike Grantor values. Like BrideName, it
                    ' appends a party rather than replacing parties already in the list.
                    Dim groomname As String = dirtyDocumentField.SingleValue
                    ' The groom is added with SortOrder 1 whatever grantors are already in the
                    ' list; the bride is added to Grantees the same way.
                    dirtyDocument.Grantors.Add(New Domain.Party With {.PartyName = groomname, .PartyType = 1, .SortOrder = 1})
                Case "BrideName"
                    Dim bridename As String = dirtyDocumentField.SingleValue
                    ' BrideName is likewise not truncated. A bride added after Grantee values
                    ' shares SortOrder 1 with the first grantee.
                    dirtyDocument.Grantees.Add(New Domain.Party With {.PartyName = bridename, _
                                                                      .PartyType = 2, _
                                                                      .SortOrder = 1})
                Case "ParcelNumber"
                    ' Every value becomes its own AssessorNumber, empty values included. Repeated
                    ' ParcelNumber fields accumulate.
                    For Each pn As String In dirtyDocumentField.Values
                        dirtyDocument.ParcelNumber.Add(New Domain.AssessorNumber With {.AssessorNumber = pn})
                    Next
                ' Book is everything before the last Chr(254) and page everything after, so
                ' "12<254>345" gives book "12" and page "345". Values with no separator are
                ' skipped and do not advance the count.
                Case "RelatedBookPage"
                    Dim rblCount As Integer = 1
                    ' rblCount numbers only the values that contain a separator. These rows go
                    ' into relatedBookTable, so they never merge with RelatedBook or RelatedPage
                    ' values.
                    For Each rbp As String In dirtyDocumentField.Values
                        Dim RelatedBook2 As String
                        Dim _relatedPage2 As String

                        If rbp.Contains(Chr(254)) Then
                            ' Only the last separator splits the value. "A<254>12<254>345" gives
                            ' book "A<254>12" and page "345".
                            _relatedPage2 = Right(rbp, rbp.Length - (rbp.LastIndexOf(Chr(254)) + 1))
                            RelatedBook2 = rbp.Substring(0, rbp.LastIndexOf(Chr(254)))
                            Dim rblRow As DataRow = relatedBookTable.NewRow
                            rblRow("RelatedDocNumber") = String.Empty
                            rblRow("RelatedBook") = RelatedBook2 & String.Empty
                            rblRow("RelatedPage") = _relatedPage2 & String.Empty
                            rblRow("RowCount") = rblCount
                            relatedBookTable.Rows.Add(rblRow)
                            rblCount += 1
                        End If

                    Next
                ' RelatedBook and RelatedPage share relatedPageTable. Whichever field arrives
                ' first creates the rows, and the other fills its column by RowCount. Values
                ' beyond the existing rows find no match and are dropped.
                Case "RelatedBook"
                    ' rbCount is the position of the next row to create. In the update path it is
                    ' the RowCount to match.
                    Dim rb As String
                    Dim rbCount As Integer = 1

                    ' An empty table means no RelatedPage field has been read yet. This field then
                    ' creates one row per value, each with an empty page.
                    If relatedPageTable.Rows.Count = 0 Then
                        For Each relatedBook2 As String In dirtyDocumentField.Values
                            rb = relatedBook2
                            relatedRow = relatedPageTable.NewRow
                            relatedRow("RelatedDocNumber") = String.Empty
                            relatedRow("RelatedBook") = rb & String.Empty
                            relatedRow("RelatedPage") = String.Empty
                            relatedRow("RowCount") = rbCount
                            relatedPageTable.Rows.Add(relatedRow)
                            rbCount += 1
                        Next
                    Else
                        ' RelatedPage came first, so the k-th book fills the row with RowCount k.
                        ' rbCount advances only on a match, so once one value finds no row, none
                        ' of the values after it can match either.
                        For Each relatedBook2 As String In dirtyDocumentField.Values
                            rb = relatedBook2
                            For Each relatedRow In relatedPageTable.Rows
                                If relatedRow("RowCount") = rbCount Then
                                    relatedRow("RelatedBook") = rb & String.Empty
                                    rbCount += 1
                                    Exit For
                                End If
                            Next
                        Next
                    End If

                Case "RelatedPage"
                    Dim rp As String
                    Dim rpCount As Integer = 1

                    ' Mirror of RelatedBook with the roles swapped. Pages create rows when none
                    ' exist, and otherwise fill RelatedPage by RowCount.
                    If relatedPageTable.Rows.Count = 0 Then
                        For Each relPage As String In dirtyDocumentField.Values
                            rp = relPage
                            relatedRow = relatedPageTable.NewRow
                            relatedRow("RelatedDocNumber") = String.Empty
                            relatedRow("RelatedBook") = String.Empty
                            relatedRow("RelatedPage") = rp & String.Empty
                            relatedRow("RowCount") = rpCount
                            relatedPageTable.Rows.Add(relatedRow)
                            rpCount += 1
                        Next
                    Else
                        For Each relatedPage As String In dirtyDocumentField.Values
                            rp = relatedPage
                            For Each relatedRow In relatedPageTable.Rows
                                If relatedRow("RowCount") = rpCount Then
                                    relatedRow("RelatedPage") = rp & String.Empty
                                    rpCount += 1
                                    Exit For
                                End If
                            Next
                        Next
                    End If

                Case "RelatedDocumentNumber"
                    Dim rdn As String
                    Dim rdnCount As Integer = 1
                    Dim pad As String

                    ' The Else path runs only when this field appears again. It overwrites the
                    ' numbers by position.
                    If relatedDocNumberTable.Rows.Count = 0 Then
                        ' Each number becomes its own row with empty book and page. These rows are
                        ' never paired with RelatedBook or RelatedPage values.
                        For Each reldocnum As String In dirtyDocumentField.Values
                            rdn = reldocnum
                            ' Numbers shorter than eight characters are zero-padded on the left,
                            ' so "1234" becomes "00001234". Longer ones are left unchanged.
                            pad = rdn.PadLeft(8, "0")
                            rdnRow = relatedDocNumberTable.NewRow
                            ' Only the padded number is stored. The original text is not kept.
                            rdnRow("RelatedDocNumber") = pad & String.Empty
                            rdnRow("RelatedBook") = String.Empty
                            rdnRow("RelatedPage") = String.Empty
                            rdnRow("RowCount") = rdnCount
                            relatedDocNumberTable.Rows.Add(rdnRow)
                            rdnCount += 1
                        Next
                    Else
                        ' When the field repeats, the k-th number replaces row k. Numbers beyond
                        ' the existing rows are dropped, as with RelatedBook.
                        For Each reldocnum As String In dirtyDocumentField.Values
                            rdn = reldocnum
                            pad = rdn.PadLeft(8, "0")
                            For Each rdnRow In relatedDocNumberTable.Rows
                                If rdnRow("RowCount") = rdnCount Then
                                    rdnRow("RelatedDocNumber") = pad & String.Empty
                                    rdnCount += 1
                                    Exit For
                                End If
                            Next
                        Next
                    End If
                Case "MailBackDate"
                    ' The same trailing-"T" trim as the other date fields is applied before
                    ' parsing.
                    Dim returnDateString As String = dirtyDocumentField.SingleValue
                    If returnDateString.EndsWith("T") Then _
                        returnDateString = Trim(returnDateString.Substring(0, returnDateString.Length - 3)).ToString()

                    ' IsDate guards DateValue and TimeValue, which would raise on text that cannot
                    ' be parsed.
                    If IsDate(returnDateString) Then
                        ' Rebuilt as short date plus long time in the current culture. A date
                        ' without a time gets midnight, so "3/5/2014" gives "3/5/2014 12:00:00 AM"
                        ' under US settings. Unparseable text is cleared.
                        returnDateString = DateValue(returnDateString).ToShortDateString() & " " & TimeValue(returnDateString).ToLongTimeString()
                        ' The year window is checked on the rebuilt text. "1/1/1799" parses but is
                        ' cleared here, so ReturnDate becomes Nothing.
                        If IsDate(DateValue(returnDateString)) AndAlso (Year(DateValue(returnDateString)) > 1800 And Year(DateValue(returnDateString)) < 2100) Then
                        Else
                            returnDateString = String.Empty
                        End If
                    Else
                        returnDateString = String.Empty
                    End If

                    ' A missing or rejected mail-back date is marked by Nothing, not by an empty
                    ' string.
                    If Not String.IsNullOrEmpty(returnDateString) Then
                        dirtyDocument.ReturnDate = returnDateString
                    Else
                        dirtyDocument.ReturnDate = Nothing
                    End If

                Case "ScanDate"
                    Dim scanDate As String = dirtyDocumentField.SingleValue
                    If scanDate.EndsWith("T") Then _
                        scanDate = Trim(scanDate.Substring(0, scanDate.Length - 3)).ToString()
                    ' Scan dates get the same reformatting as mail-back dates but no year window,
                    ' and empty or unparseable text stays as it is.
                    If IsDate(scanDate) Then _
                        scanDate = DateValue(scanDate).ToShortDateString() & " " & TimeValue(scanDate).ToLongTimeString()

                    ' Assigned even when empty or unparseable, so a later ScanDate field always
                    ' replaces an earlier one.
                    dirtyDocument.ScanDate = scanDate

                Case "Book"
                    Dim book As String = dirtyDocumentField.SingleValue
                    ' Stored raw, with no split. Only BookPage sets Page.
                    dirtyDocument.Book = book

                ' "123<254>45" gives book "123" and page "45". Without a separator both are empty
                ' while BookPage keeps the raw text. This always overwrites Book, so a Book field
                ' read earlier is replaced.
                Case "BookPage"
                    Dim bkpage As String = dirtyDocumentField.SingleValue
                    Dim ipage As String = String.Empty
                    Dim ibook As String = String.Empty

                    If Not String.IsNullOrEmpty(bkpage) Then
                        If bkpage.Contains(Chr(254)) Then
                            ipage = bkpage.Substring(bkpage.LastIndexOf(Chr(254)) + 1, bkpage.Length - (bkpage.LastIndexOf(Chr(254)) + 1))
                            ibook = bkpage.Substring(0, bkpage.LastIndexOf(Chr(254)))
                        End If
                    Else
                        ibook = String.Empty
                        ipage = String.Empty
                    End If
                    ' BookPage keeps the raw value, separator included, while Book and Page hold
                    ' the split parts.
                    dirtyDocument.BookPage = bkpage
                    dirtyDocument.Book = ibook
                    dirtyDocument.Page = ipage
                Case "ScanPages"
                    ' Same Val conversion as the fees, so blank or non-numeric text gives 0.
                    dirtyDocument.ScanPages = Val(dirtyDocumentField.SingleValue & String.Empty)
                Case "Remarks"
                    ' Document-level Remarks go to LegalNotes. They are kept apart from the
                    ' per-legal LegalRemarks values, which become Notes on each Legal.
                    dirtyDocument.LegalNotes = dirtyDocumentField.SingleValue
                ' A Notes field is matched and discarded; document Notes come only from Comments.
                Case "Notes"
                Case "Comments"
                    ' Comments is the only source of Notes. A repeated Comments field replaces the
                    ' earlier text.
                    dirtyDocument.Notes = dirtyDocumentField.SingleValue
                Case "RecordingCountyFileNo"
                    dirtyDocument.RecordingCountyFileNumber = dirtyDocumentField.SingleValue
                Case "RecordingCountyName"
                    dirtyDocument.RecordingCountyName = dirtyDocumentField.SingleValue
                Case "CeremonyReligious"
                    ' Marriage flags are read only when chkMarriage is checked. Only the exact
                    ' lowercase text "true" or "false" is accepted, and anything else is appended
                    ' to ErrorLog. The first entry has no prefix; later ones start on a new line
                    ' with a tab.
                    If frmMain.chkMarriage.Checked = True Then
                        ' A value such as "yes" or "1" is logged as invalid rather than converted,
                        ' even though CBool would accept "1". When chkMarriage is unchecked, the
                        ' value is not examined at all.
                        If dirtyDocumentField.SingleValue.ToString() = "true" Or _
                      dirtyDocumentField.SingleValue.ToString() = "false" Then
                            ' Several ceremony flags can be true; the last one in field order sets
                            ' CeremonyType. A "false" value changes nothing.
                            If CBool(dirtyDocumentField.SingleValue) = True Then
                                dirtyDocument.CeremonyType = "Religious"
                            End If
                        Else
                            ' ErrorLog gathers every invalid-flag message for the document.
                            ' Messages are only ever appended, never overwritten.
                            If String.IsNullOrEmpty(dirtyDocument.ErrorLog) Then
                                dirtyDocument.ErrorLog += "Invalid entry for CeremonyReligious: " & dirtyDocumentField.SingleValue.ToString()
                            Else
                                dirtyDocument.ErrorLog += Environment.NewLine & vbTab & "Invalid entry for CeremonyReligious: " & dirtyDocumentField.SingleValue.ToString()
                            End If

                        End If
                    End If

                Case "CeremonyCivil"
                    If frmMain.chkMarriage.Checked = True Then
                        If dirtyDocumentField.SingleValue.ToString() = "true" Or _
                      dirtyDocumentField.SingleValue.ToString() = "false" Then
                            If CBool(dirtyDocumentField.SingleValue) = True Then
                                dirtyDocument.CeremonyType = "Civil"
                            End If
                        Else
                            If String.IsNullOrEmpty(dirtyDocument.ErrorLog) Then
                                dirtyDocument.ErrorLog += "Invalid entry for CeremonyCivil: " & dirtyDocumentField.SingleValue.ToString()
                            Else
                                dirtyDocument.ErrorLog += Environment.NewLine & vbTab & "Invalid entry for CeremonyCivil: " & dirtyDocumentField.SingleValue.ToString()
                            End If
                        End If
                    End If

                Case "CeremonySelf"
                    If frmMain.chkMarriage.Checked = True Then
                        If dirtyDocumentField.SingleValue.ToString() = "true" Or _
                      dirtyDocumentField.SingleValue.ToString() = "false" Then
                            If CBool(dirtyDocumentField.SingleValue) = True Then
                                dirtyDocument.CeremonyType = "Self"
                            End If
                        Else
                            If String.IsNullOrEmpty(dirtyDocument.ErrorLog) Then
                                dirtyDocument.ErrorLog += "Invalid entry for CeremonySelf: " & dirtyDocumentField.SingleValue.ToString()
                            Else
                                dirtyDocument.ErrorLog += Environment.NewLine & vbTab & "Invalid entry for CeremonySelf: " & dirtyDocumentField.SingleValue.ToString()
                            End If
                        End If
                    End If

                Case "GroomDriversLicense"
                    If frmMain.chkMarriage.Checked = True Then
                        If dirtyDocumentField.SingleValue.ToString() = "true" Or _
                      dirtyDocumentField.SingleValue.ToString() = "false" Then
                            If CBool(dirtyDocumentField.SingleValue) = True Then
                                ' The last true proof flag in field order decides GroomProofType.
                                ' The bride proof flags and the end-reason flags work the same
                                ' way.
                                dirtyDocument.GroomProofType = 1
                            End If
                        Else
                            If String.IsNullOrEmpty(dirtyDocument.ErrorLog) Then
                                dirtyDocument.ErrorLog += "Invalid entry for GroomDriversLicense: " & dirtyDocumentField.SingleValue.ToString()
                            Else
                                dirtyDocument.ErrorLog += Environment.NewLine & vbTab & "Invalid entry for GroomDriversLicense: " & dirtyDocumentField.SingleValue.ToString()
                            End If
                        End If
                    End If
                Case "GroomBirthCertificate"
                    If frmMain.chkMarriage.Checked = True Then
                        If dirtyDocumentField.SingleValue.ToString() = "true" Or _
                        dirtyDocumentField.SingleValue.ToString() = "false" Then
                            If CBool(dirtyDocumentField.SingleValue) = True Then
                                ' Each groom proof flag writes its own fixed code:
                                ' GroomDriversLicense 1, GroomBirthCertificate 3, GroomMilitaryID
                                ' 4 and GroomOther 5.
                                dirtyDocument.GroomProofType = 3
                            End If
                        Else
                            If String.IsNullOrEmpty(dirtyDocument.ErrorLog) Then
                                dirtyDocument.ErrorLog += "Invalid entry for GroomBirthCertificate: " & dirtyDocumentField.SingleValue.ToString()
                            Else
                                dirtyDocument.ErrorLog += Environment.NewLine & vbTab & "Invalid entry for GroomBirthCertificate: " & dirtyDocumentField.SingleValue.ToString()
                            End If
                        End If
                    End If

                Case "GroomMilitaryID"
                    If frmMain.chkMarriage.Checked = True Then
                        If dirtyDocumentField.SingleValue.ToString() = "true" Or _
                        dirtyDocumentField.SingleValue.ToString() = "false" Then
                            If CBool(dirtyDocumentField.SingleValue) = True Then
                                dirtyDocument.GroomProofType = 4
                            End If
                        Else
                            If String.IsNullOrEmpty(dirtyDocument.ErrorLog) Then
                                dirtyDocument.ErrorLog += "Invalid entry for GroomMilitaryID: " & dirtyDocumentField.SingleValue.ToString()
                            Else
                                dirtyDocument.ErrorLog += Environment.NewLine & vbTab & "Invalid entry for GroomMilitaryID." & dirtyDocumentField.SingleValue.ToString()
                            End If
                        End If
                    End If
                Case "GroomOther"
                    If frmMain.chkMarriage.Checked = True Then
                        If dirtyDocumentField.SingleValue.ToString() = "true" Or _
                        dirtyDocumentField.SingleValue.ToString() = "false" Then
                            If CBool(dirtyDocumentField.SingleValue) = True Then
                                dirtyDocument.GroomProofType = 5
                            End If
                        Else
                            If String.IsNullOrEmpty(dirtyDocument.ErrorLog) Then
                                dirtyDocument.ErrorLog += "Invalid entry for GroomOther: " & dirtyDocumentField.SingleValue.ToString()
                            Else
                                dirtyDocument.ErrorLog += Environment.NewLine & vbTab & "Invalid entry for GroomOther." & dirtyDocumentField.SingleValue.ToString()
                            End If
                        End If
                    End If
                Case "BrideDriversLicense"
                    If frmMain.chkMarriage.Checked = True Then
                        If dirtyDocumentField.SingleValue.ToString() = "true" Or _
                        dirtyDocumentField.SingleValue.ToString() = "false" Then
                            If CBool(dirtyDocumentField.SingleValue) = True Then
                                ' The bride proof flags write the same codes as the groom's, into
                                ' BrideProofType.
                                dirtyDocument.BrideProofType = 1
                            End If
                        Else
                            If String.IsNullOrEmpty(dirtyDocument.ErrorLog) Then
                                dirtyDocument.ErrorLog += "Invalid entry for BrideDriversLicense: " & dirtyDocumentField.SingleValue.ToString()
                            Else
                                dirtyDocument.ErrorLog += Environment.NewLine & vbTab & "Invalid entry for BrideDriversLicense: " & dirtyDocumentField.SingleValue.ToString()
                            End If
                        End If
                    End If
                Case "BrideBirthCertificate"
                    If frmMain.chkMarriage.Checked = True Then
                        If dirtyDocumentField.SingleValue.ToString() = "true" Or _
                        dirtyDocumentField.SingleValue.ToString() = "false" Then
                            If CBool(dirtyDocumentField.SingleValue) = True Then
                                dirtyDocument.BrideProofType = 3
                            End If
                        Else
                            If String.IsNullOrEmpty(dirtyDocument.ErrorLog) Then
                                dirtyDocument.ErrorLog += "Invalid entry for BrideBirthCertificate: " & dirtyDocumentField.SingleValue.ToString()
                            Else
                                dirtyDocument.ErrorLog += Environment.NewLine & vbTab & "Invalid entry for BrideBirthCertificate." & dirtyDocumentField.SingleValue.ToString()
                            End If
                        End If
                    End If

                Case "BrideMilitaryID"
                    If frmMain.chkMarriage.Checked = True Then
                        If dirtyDocumentField.SingleValue.ToString() = "true" Or _
                        dirtyDocumentField.SingleValue.ToString() = "false" Then
                            If CBool(dirtyDocumentField.SingleValue) = True Then
                                dirtyDocument.BrideProofType = 4
                            End If
                        Else
                            If String.IsNullOrEmpty(dirtyDocument.ErrorLog) Then
                                dirtyDocument.ErrorLog += "Invalid entry for BrideMilitaryID: " & dirtyDocumentField.SingleValue.ToString()
                            Else
                                dirtyDocument.ErrorLog += Environment.NewLine & vbTab & "Invalid entry for BrideMilitaryID: " & dirtyDocumentField.SingleValue.ToString()
                            End If
                        End If
                    End If
                Case "BrideOther"
                    If frmMain.chkMarriage.Checked = True Then
                        If dirtyDocumentField.SingleValue.ToString() = "true" Or _
                        dirtyDocumentField.SingleValue.ToString() = "false" Then
                            If CBool(dirtyDocumentField.SingleValue) = True Then
                                dirtyDocument.BrideProofType = 5
                            End If
                        Else
                            If String.IsNullOrEmpty(dirtyDocument.ErrorLog) Then
                                dirtyDocument.ErrorLog += "Invalid entry for BrideOther: " & dirtyDocumentField.SingleValue.ToString()
                            Else
                                dirtyDocument.ErrorLog += Environment.NewLine & vbTab & "Invalid entry for BrideOther." & dirtyDocumentField.SingleValue.ToString()
                            End If
                        End If
                    End If
                Case "GroomDivorced"
                    If frmMain.chkMarriage.Checked = True Then
                        If dirtyDocumentField.SingleValue.ToString() = "true" Or _
                            dirtyDocumentField.SingleValue.ToString() = "false" Then
                            If CBool(dirtyDocumentField.SingleValue) = True Then
                                ' The groom end-reason flags write fixed codes: Divorced 3, Single
                                ' 6 and Widowed 2.
                                dirtyDocument.GroomEndReasonID = 3
                            End If
                        Else
                            If String.IsNullOrEmpty(dirtyDocument.ErrorLog) Then
                                dirtyDocument.ErrorLog += "Invalid entry for GroomDivorced: " & dirtyDocumentField.SingleValue.ToString()
                            Else
                                dirtyDocument.ErrorLog += Environment.NewLine & vbTab & "Invalid entry for GroomDivorced: " & dirtyDocumentField.SingleValue.ToString()
                            End If
                        End If
                    End If
                Case "GroomSingle"
                    If frmMain.chkMarriage.Checked = True Then
                        If dirtyDocumentField.SingleValue.ToString() = "true" Or _
                        dirtyDocumentField.SingleValue.ToString() = "false" Then
                            If CBool(dirtyDocumentField.SingleValue) = True Then
                                dirtyDocument.GroomEndReasonID = 6
                            End If
                        Else
                            If String.IsNullOrEmpty(dirtyDocument.ErrorLog) Then
                                dirtyDocument.ErrorLog += "Invalid entry for GroomSingle: " & dirtyDocumentField.SingleValue.ToString()
                            Else
                                dirtyDocument.ErrorLog += Environment.NewLine & vbTab & "Invalid entry for GroomSingle: " & dirtyDocumentField.SingleValue.ToString()
                            End If
                        End If
                    End If

                Case "GroomWidowed"
                    If frmMain.chkMarriage.Checked = True Then
                        If dirtyDocumentField.SingleValue.ToString() = "true" Or _
                        dirtyDocumentField.SingleValue.ToString() = "false" Then
                            If CBool(dirtyDocumentField.SingleValue) = True Then
                                dirtyDocument.GroomEndReasonID = 2
                            End If
                        Else
                            If String.IsNullOrEmpty(dirtyDocument.ErrorLog) Then
                                dirtyDocument.ErrorLog += "Invalid entry for GroomWidowed: " & dirtyDocumentField.SingleValue.ToString()
                            Else
                                dirtyDocument.ErrorLog += Environment.NewLine & vbTab & "Invalid entry for GroomWidowed: " & dirtyDocumentField.SingleValue.ToString()
                            End If
                        End If
                    End If


                Case "BrideDivorced"
                    If frmMain.chkMarriage.Checked = True Then
                        If dirtyDocumentField.SingleValue.ToString() = "true" Or _
                        dirtyDocumentField.SingleValue.ToString() = "false" Then
                            If CBool(dirtyDocumentField.SingleValue) = True Then
                                ' The bride end-reason flags use the same codes as the groom's,
                                ' written to BrideEndReasonID.
                                dirtyDocument.BrideEndReasonID = 3
                            End If
                        Else
                            If String.IsNullOrEmpty(dirtyDocument.ErrorLog) Then
                                dirtyDocument.ErrorLog += "Invalid entry for BrideDivorced: " & dirtyDocumentField.SingleValue.ToString()
                            Else
                                dirtyDocument.ErrorLog += Environment.NewLine & vbTab & "Invalid entry for BrideDivorced: " & dirtyDocumentField.SingleValue.ToString()
                            End If
                        End If
                    End If
                Case "BrideSingle"
                    If frmMain.chkMarriage.Checked = True Then
                        If dirtyDocumentField.SingleValue.ToString() = "true" Or _
                        dirtyDocumentField.SingleValue.ToString() = "false" Then
                            If CBool(dirtyDocumentField.SingleValue) = True Then
                                dirtyDocument.BrideEndReasonID = 6
                            End If
                        Else
                            If String.IsNullOrEmpty(dirtyDocument.ErrorLog) Then
                                dirtyDocument.ErrorLog += "Invalid entry for BrideSingle: " & dirtyDocumentField.SingleValue.ToString()
                            Else
                                dirtyDocument.ErrorLog += Environment.NewLine & vbTab & "Invalid entry for BrideSingle: " & dirtyDocumentField.SingleValue.ToString()
                            End If
                        End If
                    End If
                Case "BrideWidowed"
                    If frmMain.chkMarriage.Checked = True Then
                        If dirtyDocumentField.SingleValue.ToString() = "true" Or _
                        dirtyDocumentField.SingleValue.ToString() = "false" Then
                            If CBool(dirtyDocumentField.SingleValue) = True Then
                                dirtyDocument.BrideEndReasonID = 2
                            End If
                        Else
                            If String.IsNullOrEmpty(dirtyDocument.ErrorLog) Then
                                dirtyDocument.ErrorLog += "Invalid entry for BrideWidowed: " & dirtyDocumentField.SingleValue.ToString()
                            Else
                                dirtyDocument.ErrorLog += Environment.NewLine & vbTab & "Invalid entry for BrideWidowed: " & dirtyDocumentField.SingleValue.ToString()
                            End If

                        End If
                    End If
                Case "MiscBloodRelated"
                    ' Stored as raw text with no true/false check, unlike the ceremony and proof
                    ' flags. The flag and its explanation are independent fields.
                    dirtyDocument.AreApplicantsRelated = dirtyDocumentField.SingleValue
                Case "MiscBloodRelatedHow"
                    dirtyDocument.HowRelated = dirtyDocumentField.SingleValue
                Case "GroomFirstName"
                    ' The name parts, social security numbers, street, city and state fields that
                    ' follow are copied unchanged, with no trimming or length limit.
                    dirtyDocument.GroomFirstName = dirtyDocumentField.SingleValue
                Case "GroomMiddleName"
                    dirtyDocument.GroomMiddleName = dirtyDocumentField.SingleValue
                Case "GroomLastName"
                    dirtyDocument.GroomLastName = dirtyDocumentField.SingleValue
                Case "BrideFirstName"
                    dirtyDocument.BrideFirstName = dirtyDocumentField.SingleValue
                Case "BrideMiddleName"
                    dirtyDocument.BrideMiddleName = dirtyDocumentField.SingleValue
                Case "BrideLastName"
                    dirtyDocument.BrideLastName = dirtyDocumentField.SingleValue
                Case "BrideLastNameAtBirth"
                    dirtyDocument.BrideLastNameAtBirth = dirtyDocumentField.SingleValue
                Case "GroomSocialSecurityNumber"
                    dirtyDocument.GroomSSN = dirtyDocumentField.SingleValue
                Case "BrideSocialSecurityNumber"
                    dirtyDocument.BrideSSN = dirtyDocumentField.SingleValue
                Case "GroomStreetAddress"
                    dirtyDocument.GroomStreetAddress = dirtyDocumentField.SingleValue
                Case "BrideStreetAddress"
                    dirtyDocument.BrideStreetAddress = dirtyDocumentField.SingleValue
                Case "GroomCity"
                    dirtyDocument.GroomCity = dirtyDocumentField.SingleValue
                Case "BrideCity"
                    dirtyDocument.BrideCity = dirtyDocumentField.SingleValue
                Case "GroomState"
                    dirtyDocument.GroomState = dirtyDocumentField.SingleValue
                Case "BrideState"
                    dirtyDocument.BrideState = dirtyDocumentField.SingleValue
                ' For non-numeric text the part after the last space is kept. "USA 12345-6789"
                ' gives "12345-6789" and "NE 68508" gives "68508". Results over 10 characters keep
                ' their last 10, so "123456789012" gives "3456789012".
                Case "GroomCountryZip"
                    Dim countryzipcode As String = dirtyDocumentField.SingleValue
                    Dim newzipcode As String = String.Empty

                    ' Purely numeric text such as "68508" or "685081234" skips the split and is
                    ' only length-checked below.
                    If Not IsNumeric(countryzipcode) Then
                        If countryzipcode.Contains("-") Then
                            If countryzipcode.Contains(" ") Then
                                ' Substring starts at the space itself, so the result keeps a
                                ' leading space that Trim then removes. "NE 68508-1234" gives
                                ' "68508-1234", and a hyphenated value with no space is only
                                ' trimmed.
                                countryzipcode = countryzipcode.Substring(countryzipcode.LastIndexOf(" "), countryzipcode.Length - countryzipcode.LastIndexOf(" "))
                            End If
                            countryzipcode = Trim(countryzipcode)
                        ElseIf countryzipcode.Contains(" ") Then
                            ' Right with Length minus LastIndexOf also keeps the space before the
                            ' last word. The Trim that follows removes it.
                            countryzipcode = Right(countryzipcode, countryzipcode.Length - countryzipcode.LastIndexOf(" "))
                            countryzipcode = Trim(countryzipcode)
                        End If
                    End If

                    If countryzipcode.Length > 10 Then
                        countryzipcode = Right(countryzipcode, 10)
                    End If
                    newzipcode = Trim(countryzipcode)
                    dirtyDocument.GroomZip = newzipcode
                Case "BrideCountryZip"
                    Dim countryzipcode As String = dirtyDocumentField.SingleValue
                    Dim newzipcode As String = String.Empty

                    If Not IsNumeric(countryzipcode) Then
                        ' Same extraction and 10-character limit as GroomCountryZip, written to
                        ' BrideZip.
                        If countryzipcode.Contains("-") Then
                            If countryzipcode.Contains(" ") Then
                                countryzipcode = countryzipcode.Substring(countryzipcode.LastIndexOf(" "), countryzipcode.Length - countryzipcode.LastIndexOf(" "))
                            End If
                            countryzipcode = Trim(countryzipcode)
                        ElseIf countryzipcode.Contains(" ") Then
                            countryzipcode = Right(countryzipcode, countryzipcode.Length - countryzipcode.LastIndexOf(" "))
                            countryzipcode = Trim(countryzipcode)
                        End If
                    End If

                    If countryzipcode.Length > 10 Then
                        countryzipcode = Right(countryzipcode, 10)
                    End If
                    newzipcode = Trim(countryzipcode)
                    dirtyDocument.BrideZip = newzipcode
                Case "GroomBirthState"
                    dirtyDocument.GroomBirthState = dirtyDocumentField.SingleValue
                Case "BrideBirthState"
                    dirtyDocument.BrideBirthState = dirtyDocumentField.SingleValue
                Case "CeremonyDate"
                    Dim ceremonyDate As String = dirtyDocumentField.SingleValue
                    If ceremonyDate.EndsWith("T") Then _
                        ceremonyDate = Trim(ceremonyDate.Substring(0, ceremonyDate.Length - 3)).ToString()
                    ' IsDate guards DateValue. An empty string fails IsDate, so a blank ceremony
                    ' date gives Nothing.
                    If IsDate(ceremonyDate) Then
                        ' The time is always set to midnight, so "6/1/2015 3:00 PM" is stored as
                        ' "6/1/2015 12:00:00 AM" under US settings. Unparseable text gives
                        ' Nothing.
                        ceremonyDate = DateValue(ceremonyDate).ToShortDateString() & " " & TimeValue("12:00:00 AM").ToLongTimeString()
                        dirtyDocument.CeremonyDate = ceremonyDate
                    Else
                        dirtyDocument.CeremonyDate = Nothing
                    End If
                Case "GroomDateOfBirth"
                    Dim groomDOB As String = dirtyDocumentField.SingleValue
                    If groomDOB.EndsWith("T") Then _
                        groomDOB = Trim(groomDOB.Substring(0, groomDOB.Length - 3)).ToString()
                    ' Empty or unparseable text gives Nothing. There is no year window.
                    If IsDate(groomDOB) Then
                        'convert this datetime to scanner date format

                        groomDOB = DateValue(groomDOB).ToShortDateString()
                        dirtyDocument.GroomDOB = groomDOB
                    Else
                        dirtyDocument.GroomDOB = Nothing
                    End If
                Case "BrideDateOfBirth"
                    Dim brideDOB As String = dirtyDocumentField.SingleValue
                    If brideDOB.EndsWith("T") Then _
                        brideDOB = Trim(brideDOB.Substring(0, brideDOB.Length - 3)).ToString()
                    If IsDate(brideDOB) Then
                        'convert this datetime to scanner date format

                        brideDOB = DateValue(brideDOB).ToShortDateString()
                        ' Same handling as the groom's date. Under US settings "1985-07-04"
                        ' becomes "7/4/1985", and blank or unparseable text gives Nothing.
                        dirtyDocument.BrideDOB = brideDOB
                    Else
                        dirtyDocument.BrideDOB = Nothing
                    End If
                Case "GroomDivorcedDate"
                    Dim groomDivorcedDate As String = dirtyDocumentField.SingleValue

                    ' A value starting "009/" loses its first character, so "009/12/2001" becomes
                    ' "09/12/2001".
                    If Left(groomDivorcedDate, 4) = "009/" Then _
                        groomDivorcedDate = Right(groomDivorcedDate, groomDivorcedDate.Length - 1)
                    If groomDivorcedDate.EndsWith("T") Then _
                        groomDivorcedDate = Trim(groomDivorcedDate.Substring(0, groomDivorcedDate.Length - 3)).ToString()
                    If Not String.IsNullOrEmpty(groomDivorcedDate) Then
                        ' An unparseable groom divorce date is added to ErrorLog; the bride's is
                        ' only cleared.
                        If IsDate(groomDivorcedDate) Then
                            ' A parsed divorce date is reduced to the short date, so any time of
                            ' day is dropped.
                            groomDivorcedDate = DateValue(groomDivorcedDate).ToShortDateString()
                            dirtyDocument.GroomDivorceDate = groomDivorcedDate
                        Else
                            If String.IsNullOrEmpty(dirtyDocument.ErrorLog) Then
                                dirtyDocument.ErrorLog += "Invalid groom divorce date: " & groomDivorcedDate
                            Else
                                ' Unlike the ceremony and proof flag messages, this new line has
                                ' no tab after it.
                                dirtyDocument.ErrorLog += Environment.NewLine
                                dirtyDocument.ErrorLog += "Invalid groom divorce date: " & groomDivorcedDate
                            End If
                            dirtyDocument.GroomDivorceDate = Nothing
                        End If
                    Else
                        ' Empty text gives Nothing without an ErrorLog entry. Only non-empty text
                        ' that fails to parse is logged.
                        dirtyDocument.GroomDivorceDate = Nothing
                    End If
                Case "BrideDivorcedDate"
                    Dim brideDivorcedDate As String = dirtyDocumentField.SingleValue
                    If brideDivorcedDate.EndsWith("T") Then _
                        brideDivorcedDate = Trim(brideDivorcedDate.Substring(0, brideDivorcedDate.Length - 3)).ToString()
                    If Not String.IsNullOrEmpty(brideDivorcedDate) Then
                        If IsDate(brideDivorcedDate) Then
                            brideDivorcedDate = DateValue(brideDivorcedDate).ToShortDateString()
                            dirtyDocument.BrideDivorceDate = brideDivorcedDate
                        Else
                            dirtyDocument.BrideDivorceDate = Nothing
                        End If
                    Else
                        dirtyDocument.BrideDivorceDate = Nothing
                    End If
                Case "GroomBirthCity"
                    ' Birth places, court types, divorce places and parent or guardian details
                    ' from here to the end of the Select are copied unchanged.
                    dirtyDocument.GroomBirthCity = dirtyDocumentField.SingleValue
                Case "BrideBirthCity"
                    dirtyDocument.BrideBirthCity = dirtyDocumentField.SingleValue
                Case "GroomDivorcedCourt"
                    dirtyDocument.GroomCourtType = dirtyDocumentField.SingleValue
                Case "BrideDivorcedCourt"
                    dirtyDocument.BrideCourtType = dirtyDocumentField.SingleValue
                Case "GroomDivorcedPlace"
                    dirtyDocument.GroomDivorcePlace = dirtyDocumentField.SingleValue
                Case "BrideDivorcedPlace"
                    dirtyDocument.BrideDivorcePlace = dirtyDocumentField.SingleValue
                Case "GroomOtherSpecify"
                    dirtyDocument.GroomOtherSpecify = dirtyDocumentField.SingleValue
                Case "BrideOtherSpecify"
                    dirtyDocument.BrideOtherSpecify = dirtyDocumentField.SingleValue
                Case "GroomFatherFirstName"
                    ' GroomFatherFirstName fills GroomFatherName. The other parent and guardian
                    ' fields map to properties of matching names.
                    dirtyDocument.GroomFatherName = dirtyDocumentField.SingleValue
                Case "GroomMothersName"
                    dirtyDocument.GroomMotherName = dirtyDocumentField.SingleValue
                Case "GroomGuardianName"
                    dirtyDocument.GroomGuardianName = dirtyDocumentField.SingleValue
                Case "BrideFathersName"
                    dirtyDocument.BrideFatherName = dirtyDocumentField.SingleValue
                Case "BrideMothersName"
                    dirtyDocument.BrideMotherName = dirtyDocumentField.SingleValue
                Case "BrideGuardianName"
                    dirtyDocument.BrideGuardianName = dirtyDocumentField.SingleValue
                Case "GroomFathersCity"
                    dirtyDocument.GroomFatherCity = dirtyDocumentField.SingleValue
                Case "GroomFathersState"
                    dirtyDocument.GroomFatherState = dirtyDocumentField.SingleValue
                Case "GroomMothersCity"
                    dirtyDocument.GroomMotherCity = dirtyDocumentField.SingleValue
                Case "GroomMothersState"
                    dirtyDocument.GroomMotherState = dirtyDocumentField.SingleValue
                Case "GroomGuardianCity"
                    dirtyDocument.GroomGuardianCity = dirtyDocumentField.SingleValue
                Case "GroomGuardianState"
                    dirtyDocument.GroomGuardianState = dirtyDocumentField.SingleValue

                Case "BrideFathersCity"
                    dirtyDocument.BrideFatherCity = dirtyDocumentField.SingleValue
                Case "BrideFathersState"
                    dirtyDocument.BrideFatherState = dirtyDocumentField.SingleValue
                Case "BrideMothersCity"
                    dirtyDocument.BrideMotherCity = dirtyDocumentField.SingleValue
                Case "BrideMothersState"
                    dirtyDocument.BrideMotherState = dirtyDocumentField.SingleValue
                Case "BrideGuardianCity"
                    dirtyDocument.BrideGuardianCity = dirtyDocumentField.SingleValue
                Case "BrideGuardianState"
                    dirtyDocument.BrideGuardianState = dirtyDocumentField.SingleValue

            End Select
        Next dirtyDocumentField

        Dim oCn As New OleDbConnection()
        ' The destination server and database are read from the main form's text boxes at call
        ' time. Clean therefore depends on that form's current state.
        Dim dataServer As String = frmMain.txtDestServer.Text
        Dim database As String = frmMain.txtDestDatabase.Text
        Dim oCmd As New OleDbCommand()

        ' The [database] and [server] placeholders are replaced with the form's destination text
        ' boxes. The connection uses the Windows account of the running process.
        oCn.ConnectionString = Replace(Replace(SQL_CONSTR, "[database]", database), "[server]", dataServer)
        ' Opened before address parsing because both state lookups take this connection.
        oCn.Open()
        oCmd.Connection = oCn

        ' ReturnAddress1-4 take priority. Return1-4 fill only the slots left empty, position by
        ' position.
        If String.IsNullOrEmpty(returnAddress1) Then
            returnAddress1 = returnTo
        End If
        If String.IsNullOrEmpty(returnAddress2) Then
            returnAddress2 = returnTo2
        End If
        If String.IsNullOrEmpty(returnAddress3) Then
            returnAddress3 = returnTo3
        End If
        If String.IsNullOrEmpty(returnAddress4) Then
            returnAddress4 = returnTo4
        End If

        ' Example: "SPRINGFIELD, IL 62704" gives zip "62704". Removing it leaves "SPRINGFIELD,
        ' IL", whose last word "IL" goes to the abbreviation lookup. Removing that leaves
        ' "SPRINGFIELD,", and dropping the trailing comma gives city "SPRINGFIELD".
        If Not String.IsNullOrEmpty(returnAddress4) Then
            tempString = returnAddress4
            fullString = tempString

            ' With no space, LastIndexOf gives -1 and the whole line is taken as the candidate
            ' zip.
            zip = (Right(fullString, fullString.Length - (fullString.LastIndexOf(" ") + 1)))

            ' Only five digits, or a longer value with a hyphen whose last four characters are
            ' numeric such as "62704-1234", counts as a zip. Anything else leaves cityZip empty,
            ' so nothing is cut from the end and the last word is read as the state.
            If zip.Length = 5 And IsNumeric(zip) Then
                ' Examples: "62704" and "62704-1234" are kept as zips. "62704-ABCD" and "6270" are
                ' not zips.
                cityZip = Trim(zip)
            ElseIf zip.Length > 5 And zip.Contains("-") And IsNumeric(Right(zip, 4)) Then
                cityZip = Trim(zip)
            Else
                cityZip = String.Empty
            End If

            ' The ten-character limit is enforced, and logged, only when chkDocs is checked.
            ' Otherwise a longer zip is kept.
            If cityZip.Length > 10 AndAlso frmMain.chkDocs.Checked = True Then
                ' Example: "627041-12345" passes the hyphen test with 12 characters. It is cleared
                ' here only when chkDocs is checked; otherwise it is kept as ReturnZip.
                frmMain.WriteLogEntry(_externalId + "> invalid zip code: " + cityZip)
                cityZip = String.Empty
            End If

            If Not String.IsNullOrEmpty(fullString) Then
                ' Exactly cityZip's length is removed from the end. When no zip was found, nothing
                ' is removed.
                fullString = Trim(fullString.Substring(0, fullString.Length - cityZip.Length))
            End If

            ' When fewer than two characters remain after the zip is removed, stateWord stays
            ' empty and no lookup is made.
            If fullString.Length >= 2 Then
                ' Only the last word is taken as the state, so "New York" gives "York" for the
                ' name lookup.
                stateWord = (Right(fullString, fullString.Length - (fullString.LastIndexOf(" ") + 1)))
            End If

            ' Two letters go to the abbreviation lookup and longer words to the name lookup. A
            ' one-letter or empty word leaves the state empty.
            If stateWord.Length = 2 Then
                stateString = frmMain.GetStateFromAbbreviation(oCn, stateWord)
            ElseIf stateWord.Length > 2 Then
                stateString = frmMain.GetStateFromName(oCn, stateWord)
            End If

            If Not String.IsNullOrEmpty(stateString) Then
                ' A lookup result such as " il " is stored as "IL".
                stateString = Trim(stateString).ToUpper
            Else
                ' A Nothing result from a lookup becomes an empty string, so the Length checks
                ' that follow can run.
                stateString = String.Empty
            End If

            ' A lookup result longer than two characters is cleared, and logged, only when chkDocs
            ' is checked.
            If stateString.Length > 2 AndAlso frmMain.chkDocs.Checked = True Then
                frmMain.WriteLogEntry(_externalId + "> invalid state: " + stateString)
                stateString = String.Empty
            End If

            If Not String.IsNullOrEmpty(fullString) Then
                ' stateWord is cut from the end even when the lookup found no state, so an unmatched
                ' last word never reaches city.
                fullString = Trim(fullString.Substring(0, fullString.Length - stateWord.Length))
            End If

            If Not String.IsNullOrEmpty(fullString) Then
                ' city is assigned only when text remains. With nothing left it keeps its earlier
                ' value, which is empty on this first pass.
                city = Trim(fullString)
            End If

            ' Only one trailing comma is removed.
            If city.EndsWith(",") Then
                city = city.Substring(0, city.Length - 1)
            End If
            ' City is cut to 50 characters in every case; chkDocs only controls whether the cut is
            ' logged.
            If city.Length > 50 Then
                If frmMain.chkDocs.Checked = True Then
                    frmMain.WriteLogEntry(_externalId + "> truncating city" + city)
                End If
                ' Example: a 60-character city keeps its first 50 characters.
                city = city.Substring(0, 50)
            End If

            If String.IsNullOrEmpty(stateString) And String.IsNullOrEmpty(cityZip) Then

                ' cityZip and stateWord are set afresh for this pass. stateString is already empty
                ' because of the condition above.
                tempString = returnAddress3
                returnAddress3 = returnAddress4
                fullString = tempString
                stateWord = String.Empty

                zip = (Right(fullString, fullString.Length - (fullString.LastIndexOf(" ") + 1)))

                If zip.Length = 5 And IsNumeric(zip) Then
                    cityZip = Trim(zip)
                ElseIf zip.Length > 5 And zip.Contains("-") And IsNumeric(Right(zip, 4)) Then
                    cityZip = Trim(zip)
                Else
                    cityZip = String.Empty
                End If

                If cityZip.Length > 10 AndAlso frmMain.chkDocs.Checked = True Then
                    frmMain.WriteLogEntry(_externalId + "> invalid zip code: " + cityZip)
                    cityZip = String.Empty
                End If

                If Not String.IsNullOrEmpty(fullString) Then
                    fullString = Trim(fullString.Substring(0, fullString.Length - cityZip.Length))
                End If

                If fullString.Length >= 2 Then
                    stateWord = (Right(fullString, fullString.Length - (fullString.LastIndexOf(" ") + 1)))
                End If

                If stateWord.Length = 2 Then
                    stateString = frmMain.GetStateFromAbbreviation(oCn, stateWord)
                ElseIf stateWord.Length > 2 Then
                    stateString = frmMain.GetStateFromName(oCn, stateWord)
                End If

                If Not String.IsNullOrEmpty(stateString) Then
                    stateString = Trim(stateString).ToUpper
                Else
                    stateString = String.Empty
                End If

                If stateString.Length > 2 AndAlso frmMain.chkDocs.Checked = True Then
                    frmMain.WriteLogEntry(_externalId + "> invalid state: " + stateString)
                    stateString = String.Empty
                End If

                If Not String.IsNullOrEmpty(fullString) Then
                    fullString = Trim(fullString.Substring(0, fullString.Length - stateWord.Length))
                End If

                If Not String.IsNullOrEmpty(fullString) Then
                    city = Trim(fullString)
                End If

                If city.EndsWith(",") Then
                    city = city.Substring(0, city.Length - 1)
                End If
                If city.Length > 50 Then
                    If frmMain.chkDocs.Checked = True Then
                        frmMain.WriteLogEntry(_externalId + "> truncating city" + city)
                    End If
                    city = city.Substring(0, 50)
                End If

            End If

        Else

            tempString = returnAddress3
            returnAddress3 = returnAddress4
            fullString = tempString

            zip = (Right(fullString, fullString.Length - (fullString.LastIndexOf(" ") + 1)))

            If zip.Length = 5 And IsNumeric(zip) Then
                cityZip = Trim(zip)
            ElseIf zip.Length > 5 And zip.Contains("-") And IsNumeric(Right(zip, 4)) Then
                cityZip = Trim(zip)
            Else
                cityZip = String.Empty
            End If

            If cityZip.Length > 10 AndAlso frmMain.chkDocs.Checked = True Then
                frmMain.WriteLogEntry(_externalId + "> invalid zip code: " + cityZip)
                cityZip = String.Empty
            End If

            If Not String.IsNullOrEmpty(fullString) Then
                fullString = Trim(fullString.Substring(0, fullString.Length - cityZip.Length))
            End If

            If fullString.Length >= 2 Then
                stateWord = (Right(fullString, fullString.Length - (fullString.LastIndexOf(" ") + 1)))
            End If

            If stateWord.Length = 2 Then
                stateString = frmMain.GetStateFromAbbreviation(oCn, stateWord)
            ElseIf stateWord.Length > 2 Then
                stateString = frmMain.GetStateFromName(oCn, stateWord)
            End If

            If Not String.IsNullOrEmpty(stateString) Then
                stateString = Trim(stateString).ToUpper
            Else
                stateString = String.Empty
            End If

            If stateString.Length > 2 AndAlso frmMain.chkDocs.Checked = True Then
                frmMain.WriteLogEntry(_externalId + "> invalid state: " + stateString)
                stateString = String.Empty
            End If

            If Not String.IsNullOrEmpty(fullString) Then
                fullString = Trim(fullString.Substring(0, fullString.Length - stateWord.Length))
            End If

            If Not String.IsNullOrEmpty(fullString) Then
                city = Trim(fullString)
            End If

            If city.EndsWith(",") Then
                city = city.Substring(0, city.Length - 1)
            End If
            If city.Length > 50 Then
                If frmMain.chkDocs.Checked = True Then
                    frmMain.WriteLogEntry(_externalId + "> truncating city" + city)
                End If
                city = city.Substring(0, 50)
            End If

        End If


        If returnAddress1.Length > 50 Then
            If frmMain.chkDocs.Checked = True Then
                frmMain.WriteLogEntry(_externalId + "> truncating return to: " + returnAddress1)
            End If
            returnAddress1 = returnAddress1.Substring(0, 50)
        End If
        If returnAddress2.Length > 50 Then
            If frmMain.chkDocs.Checked = True Then
                frmMain.WriteLogEntry(_externalId + "> truncating return address 1: " + returnAddress2)
            End If
            returnAddress2 = returnAddress2.Substring(0, 50)
        End If
        If returnAddress3.Length > 50 Then
            If frmMain.chkDocs.Checked = True Then
                frmMain.WriteLogEntry(_externalId + "> truncating return address 2: " + returnAddress3)
            End If
            returnAddress3 = returnAddress3.Substring(0, 50)
        End If

        dirtyDocument.ReturnTo = returnAddress1
        dirtyDocument.ReturnAdd1 = returnAddress2
        dirtyDocument.ReturnAdd2 = returnAddress3
        ' City, state and zip come from whichever line was parsed as the city line, and any of
        ' them can be empty.
        dirtyDocument.ReturnCity = city
        dirtyDocument.ReturnState = stateString
        dirtyDocument.ReturnZip = cityZip


        ' Related documents are appended in the order document numbers, book/page pairs, then
        ' separate book and page rows, with no merging of duplicates.
        If relatedDocNumberTable.Rows.Count > 0 Then
            For Each RelDocRow In relatedDocNumberTable.Rows
                ' RelDocRow has no declared type, so the column reads are late-bound. The stored
                ' text goes straight into the RelatedDocument properties.
                dirtyDocument.RelatedDoc.Add(New Domain.RelatedDocument With {.RelatedDocNumber = RelDocRow("RelatedDocNumber"), _
                                                                              .RelatedBook = RelDocRow("RelatedBook"), _
                                                                              .RelatedPage = RelDocRow("RelatedPage")})
            Next : End If
        If relatedBookTable.Rows.Count > 0 Then
            For Each relBookRow In relatedBookTable.Rows
                ' RelatedBookPage rows follow, each with an empty document number.
                dirtyDocument.RelatedDoc.Add(New Domain.RelatedDocument With {.RelatedDocNumber = relBookRow("RelatedDocNumber"), _
                                                                              .RelatedBook = relBookRow("RelatedBook"), _
                                                                              .RelatedPage = relBookRow("RelatedPage")})
            Next : End If
        If relatedPageTable.Rows.Count > 0 Then
            For Each relPageRow In relatedPageTable.Rows
                ' RelatedBook and RelatedPage rows come last. A row filled by only one of the two
                ' fields carries an empty value for the other.
                dirtyDocument.RelatedDoc.Add(New Domain.RelatedDocument With {.RelatedDocNumber = relPageRow("RelatedDocNumber"), _
                                                                              .RelatedBook = relPageRow("RelatedBook"), _
                                                                              .RelatedPage = relPageRow("RelatedPage")})
            Next : End If

        ' Sixty-fourth values go to Sub rows when both counts match, or else to SubCondo2 rows
        ' when those counts match. Otherwise they are ignored. With sixty-fourth "SE", sixteenth
        ' "NE" and quarter "N2", Remarks becomes "SENEN2".
        If sixtyFourthTable.Rows.Count > 0 Then
            ' Example: two sixty-fourth values and two Sub rows are joined by RowCount. With three
            ' values and two Sub rows, the Sub join is skipped and SubCondo2 is tried. Sub is
            ' chosen when both tables match the count. Without a join, Remarks stays empty.
            If subTable.Rows.Count > 0 And subTable.Rows.Count = sixtyFourthTable.Rows.Count Then
                For Each sxtyRow In sixtyFourthTable.Rows
                    For Each leg In subTable.Rows
                        ' Both RowCount values are text, so the match is a late-bound comparison
                        ' of equal strings such as "2" and "2".
                        If leg("RowCount") = sxtyRow("RowCount") Then
                            leg("SixtyFour") = sxtyRow("SixtyFourth")
                            ' A blank sixty-fourth still reaches the Else path, so Remarks gets
                            ' the sixteenth and quarter alone, for example "NEN2".
                            If Not String.IsNullOrEmpty(leg("SixtyFour")) Then
                                leg("Remarks") = leg("SixtyFour") & leg("Sixteen") & leg("Quarter")
                            Else
                                leg("Remarks") = leg("Sixteen") & leg("Quarter")
                            End If
                            ' Each sixty-fourth row updates at most one row, the first with its
                            ' RowCount.
                            Exit For
                        End If
                    Next
                Next
            ElseIf subCondo2Table.Rows.Count > 0 And subCondo2Table.Rows.Count = sixtyFourthTable.Rows.Count Then
                For Each sxtyRow In sixtyFourthTable.Rows
                    For Each leg In subCondo2Table.Rows
                        If leg("RowCount") = sxtyRow("RowCount") Then
                            leg("SixtyFour") = sxtyRow("SixtyFourth")
                            If Not String.IsNullOrEmpty(leg("SixtyFour")) Then
                                ' Legal keeps the sixteenth and quarter built in the loop, and
                                ' Remarks gets the sixty-fourth in front of them.
                                leg("Remarks") = leg("SixtyFour") & leg("Sixteen") & leg("Quarter")
                            Else
                                ' In this branch an empty sixty-fourth rewrites Legal, whereas the
                                ' Sub branch rewrites Remarks.
                                leg("Legal") = leg("Sixteen") & leg("Quarter")
                            End If
                            Exit For
                        End If
                    Next
                Next
            End If
        End If

        ' Each legalTable row becomes one Legal object in creation order, which is also Sort
        ' order.
        If legalTable.Rows.Count > 0 Then
            For Each nRow In legalTable.Rows
                ' SubdivisionID goes through Val because the column holds text: "0" for none, or
                ' whatever GetSubdivisionID returned. Remarks becomes Notes and Sort becomes
                ' LegalSort.
                dirtyDocument.Legal.Add(New Domain.Legal With {.Lot = nRow("Lot"), _
                                                               .Block = nRow("Block"), _
                                                               .Notes = nRow("Remarks"), _
                                                               .SubdivisionID = Val(nRow("SubdivisionID") & String.Empty), _
                                                               .LegalSort = nRow("Sort"), _
                                                               .Twp = nRow("Township"), _
                                                               .Rge = nRow("Range"), _
                                                               .Sec = nRow("Section"), _
                                                               .Legal = nRow("Legal")})
            Next : End If
        ' Sub and SubCondo2 rows are handed on as legals of the document, with no block or
        ' subdivision.
        For Each leg In subTable.Rows
            ' LegalSort here is the subCount number, counted separately from the legalTable Sort
            ' values. The same LegalSort can therefore appear on a legalTable Legal and a Sub
            ' Legal.
            dirtyDocument.Legal.Add(New Domain.Legal With {.Rge = leg("Range"), .Twp = leg("Township"), .Sec = leg("Section"), .Block = String.Empty, _
                                                           .Legal = leg("Legal"), .Notes = leg("Remarks"), .Lot = String.Empty, .LegalSort = leg("Sort")})
        Next
        For Each leg In subCondo2Table.Rows
            ' Same mapping as for Sub rows, except that Lot comes from the SubCondo2 value instead
            ' of being empty.
            dirtyDocument.Legal.Add(New Domain.Legal With {.Rge = leg("Range"), .Twp = leg("Township"), .Sec = leg("Section"), .Block = String.Empty, _
                                                           .Legal = leg("Legal"), .Notes = leg("Remarks"), .Lot = leg("Lot"), .LegalSort = leg("Sort")})
        Next
        ' The connection is released only after all Legal objects are built, although its last use
        ' is the state lookup in the address parsing.
        oCmd.Dispose()
        oCn.Close()
        oCn.Dispose()

        ' Fields that never appeared in the list keep whatever values a new DirtyDocument starts
        ' with.
        Return dirtyDocument

    End Function

End Class
