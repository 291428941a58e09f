Imports System.Data.Odbc
Imports ConversionStorage.Domain

''' <summary>
''' Stores the converted objects in the destination database, one row per object, every value
''' passed as a parameter. CreateConnectionString must run before the first store.
''' </summary>
Public Class DataController

    ''' <summary>
    ''' Shared by every store, so all inserts go to whichever server and database the latest
    ''' CreateConnectionString call named; it stays Nothing until that first call.
    ''' </summary>
    Private Shared mConnectionString As String

    ''' <summary>
    ''' Each store is created once, when the class is first used, and keeps no state of its own; its
    ''' method maps the properties of its items to an ordered value array and hands that to Store.
    ''' </summary>
    Public Shared ReadOnly Instruments As New InstrumentStore
    Public Shared ReadOnly Documents As New DocumentStore
    Public Shared ReadOnly DocumentInstruments As New DocumentInstrumentStore
    Public Shared ReadOnly receipt As New ReceiptStore
    Public Shared ReadOnly receiptitem As New ReceiptItemStore
    Public Shared ReadOnly transaction As New TransactionStore
    Public Shared ReadOnly EventLogProvider As New EventLogStore
    Public Shared ReadOnly Parties As New PartyStore
    Public Shared ReadOnly legals As New LegalStore
    Public Shared ReadOnly assessorNumber As New AssessorNumberStore
    Public Shared ReadOnly relatedDocs As New RelatedDocumentStore

    ''' <summary>
    ''' The "SQL Server" ODBC driver with the Windows account of the running process.
    ''' </summary>
    Public Shared Sub CreateConnectionString(ByVal server As String, ByVal database As String)
        ' Each call replaces the previous string, so only stores run after it use the new server
        ' and database.
        mConnectionString = "Driver={SQL Server};Server=" & server & ";Database=" & database & ";Trusted_Connection=Yes;"
    End Sub

    ''' <summary>
    ''' Inserts one row per value array into the table, in the order of its column list.
    ''' </summary>
    Friend Shared Sub Store(ByVal tableColumns As String, ByVal rows As IEnumerable(Of Object()))
        ' One connection serves all rows of a call, and the Using block closes it even when an
        ' insert throws; no transaction is opened, so rows inserted before a failure stay in the
        ' table.
        Using con As New OdbcConnection(mConnectionString)
            con.Open()
            For Each values As Object() In rows
                ' The marker count follows each row's own array, so three values give VALUES (?,
                ' ?, ?); tableColumns must name as many columns, in the same order, or the insert
                ' fails.
                Using cmd As New OdbcCommand("INSERT INTO " & tableColumns & " VALUES (" & String.Join(", ", values.Select(Function(v) "?")) & ")", con)
                    For Each value As Object In values
                        ' ODBC binds the markers by position, so the name "?" does not matter and
                        ' the values must follow the column order; Nothing is sent as
                        ' DBNull.Value, which is written as NULL.
                        cmd.Parameters.AddWithValue("?", If(value, DBNull.Value))
                    Next
                    ' Rows are inserted one statement at a time; when rows comes from a deferred
                    ' Select, each item is mapped only as this loop reaches it.
                    cmd.ExecuteNonQuery()
                End Using
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Text such as "10:15:00 AM 12/15/2026" becomes the date-time it names; anything else is NULL.
    ''' </summary>
    Friend Shared Function ToDate(ByVal text As String) As Object
        ' IsDate and CDate read the text by the current culture's rules; Nothing, empty or
        ' unreadable text fails IsDate and gives DBNull. The result is Object so that both
        ' outcomes can go straight into a value array.
        If IsDate(text) Then Return CDate(text)
        Return DBNull.Value
    End Function

End Class

''' <summary>
''' Instruments are inserted in list order; an empty list still opens a connection and inserts
''' nothing.
''' </summary>
Public Class InstrumentStore
    Public Sub StoreInstruments(ByVal items As List(Of Instrument))
        DataController.Store("Instruments (Code, Name, BookTypeID)", items.Select(Function(i) New Object() {i.Code, i.Name, i.BookTypeID}))
    End Sub
End Class

Public Class DocumentStore
    Public Sub StoreDocument(ByVal d As Document)
        ' The 29 columns and 29 values pair up by position. RecDateTime and DateModified are text
        ' and go through ToDate, while the Nullable date properties pass as they are: an empty
        ' Nullable boxes to Nothing, which Store writes as NULL.
        DataController.Store("Documents (DocNumber, DepartmentID, Pages, DocumentDate, RecordDateTime, CustomerID, Notes, Consideration, UCCDesc, " &
            "ReturnTo, ReturnAdd1, ReturnAdd2, ReturnCity, ReturnState, ReturnZip, DateReturned, FileNumber, CreateDateTime, CreatorID, " &
            "LastModDateTime, LastModID, Paid, DateValidated, OldDocNumber, ReceivedFrom, TitleNumber, ReleasedBy, eVendorID, ReceiptID)",
            {New Object() {d.DocNum, d.DeptID, d.Pages, d.DocDate, DataController.ToDate(d.RecDateTime), d.CustID, d.Notes, d.Consideration, d.UCCDesc,
            d.ReturnTo, d.ReturnAddress1, d.ReturnAddress2, d.ReturnCity, d.ReturnState, d.ReturnZip, d.DateReturned, d.FileNumber, d.DateCreated, d.CreatorID,
            DataController.ToDate(d.DateModified), d.LastModID, d.Paid, d.DateValidated, d.OldDocNumber, d.ReceivedFrom, d.TitleNumber, d.ReleasedBy, d.eVendorID, d.ReceiptID}})
    End Sub
End Class

Public Class DocumentInstrumentStore
    Public Sub StoreDocumentInstrument(ByVal i As DocumentInstrument)
        ' A single-row array, so each call opens its own connection for one insert.
        DataController.Store("DocInstruments (DocID, InstrumentID, Book, Page)", {New Object() {i.DocumentId, i.InstrumentId, i.Book, i.Page}})
    End Sub
End Class

Public Class ReceiptStore
    Public Sub StoreReceipts(ByVal items As List(Of Receipt))
        ' The CustomeriD property feeds the CustomerID column.
        DataController.Store("Receipts (ReceiptNumber, ReceiptDateTime, Memo, CustomerID, CustomerName, Amount)",
            items.Select(Function(r) New Object() {r.ReceiptNumber, r.ReceiptDateTime, r.Memo, r.CustomeriD, r.CustomerName, r.Amount}))
    End Sub
End Class

Public Class ReceiptItemStore
    Public Sub StoreReceiptItems(ByVal items As List(Of ReceiptItem))
        DataController.Store("ReceiptItems (ReceiptID, DocID, InstrumentID, ChargeTotal)", items.Select(Function(r) New Object() {r.ReceiptID, r.DocID, r.InstrumentID, r.ChargeTotal}))
    End Sub
End Class

Public Class TransactionStore
    Public Sub StoreTransactions(ByVal items As List(Of Transaction))
        DataController.Store("Transactions (ReceiptID, ReceiptItemID, DocID, Amount, PaymentType)",
            items.Select(Function(t) New Object() {t.ReceiptID, t.ReceiptItemID, t.DocID, t.Amount, t.PaymentType}))
    End Sub
End Class

Public Class EventLogStore
    Public Sub StoreEventLogs(ByVal items As List(Of EventLog))
        ' EventDateTime is text, so ToDate turns it into a date or NULL; the value order follows
        ' the column list, not the property order of EventLog.
        DataController.Store("EventLog (Title, UserID, EventDateTime, Details, ItemType, ItemID, Workstation)",
            items.Select(Function(e) New Object() {e.Title, e.UserID, DataController.ToDate(e.EventDateTime), e.Details, e.ItemType, e.ItemID, e.WorkStation}))
    End Sub
End Class

Public Class PartyStore
    Public Sub StoreParties(ByVal items As List(Of Party))
        DataController.Store("Parties (DocID, PartyName, PartyType, SortOrder)", items.Select(Function(p) New Object() {p.DocumentID, p.PartyName, p.PartyType, p.SortOrder}))
    End Sub
End Class

Public Class LegalStore
    Public Sub StoreLegals(ByVal items As List(Of Legal))
        ' Thirteen columns are matched by position to thirteen values.
        DataController.Store("Legals (DocID, Legal, Lot, Block, LegalSort, Twp, Rge, Sec, SubdivisionID, Notes, Page, AbstractNumber, LegalCompare)",
            items.Select(Function(l) New Object() {l.DocID, l.Legal, l.Lot, l.Block, l.LegalSort, l.Twp, l.Rge, l.Sec, l.SubdivisionID, l.Notes, l.Page, l.AbstractNumber, l.LegalCompare}))
    End Sub
End Class

Public Class AssessorNumberStore
    Public Sub StoreAssessorNumbers(ByVal items As List(Of AssessorNumber))
        DataController.Store("AssessorNumbers (DocID, AssessorNumber)", items.Select(Function(a) New Object() {a.DocID, a.AssessorNumber}))
    End Sub
End Class

Public Class RelatedDocumentStore
    Public Sub StoreRelatedDocs(ByVal items As List(Of RelatedDocument))
        DataController.Store("RelatedDocuments (DocID, RelatedDocID, RelatedDocNumber, RelatedBook, RelatedPage)",
            items.Select(Function(r) New Object() {r.DocID, r.RelatedDocID, r.RelatedDocNumber, r.RelatedBook, r.RelatedPage}))
    End Sub
End Class
