Namespace Domain

    ''' <summary>
    ''' ConvertInstruments fills these: Code is cut to 15 or 10 characters, Name to 50, and
    ''' BookTypeID is 1 to 7 for the settings group the subtype came from.
    ''' </summary>
    Public Class Instrument
        Public Property Code As String
        Public Property Name As String
        Public Property BookTypeID As Integer
    End Class

    ''' <summary>
    ''' Stored as one DocInstruments row per call; Book and Page are text, so their values are kept
    ''' as given, with no number conversion.
    ''' </summary>
    Public Class DocumentInstrument
        Public Property DocumentId As Integer
        Public Property InstrumentId As Integer
        Public Property Book As String
        Public Property Page As String
    End Class

    ''' <summary>
    ''' RecDateTime and DateModified arrive as text and are stored as the date-times they name.
    ''' </summary>
    Public Class Document
        Public Property DocNum As String
        Public Property DeptID As Integer
        Public Property Pages As Integer
        ''' <summary>
        ''' Nothing here is written as NULL, whereas the Integer and Decimal properties default to 0
        ''' and are written as 0 when unset.
        ''' </summary>
        Public Property DocDate As Nullable(Of Date)
        Public Property RecDateTime As String
        Public Property CustID As Integer
        Public Property Notes As String
        Public Property Consideration As Decimal
        Public Property UCCDesc As String
        Public Property ReturnTo As String
        Public Property ReturnAddress1 As String
        Public Property ReturnAddress2 As String
        Public Property ReturnCity As String
        Public Property ReturnState As String
        Public Property ReturnZip As String
        Public Property DateReturned As Nullable(Of Date)
        Public Property FileNumber As String
        ''' <summary>
        ''' Unlike the other dates this is not Nullable, so an unset value is written as the Date
        ''' type's default value rather than NULL.
        ''' </summary>
        Public Property DateCreated As Date
        Public Property CreatorID As Integer
        Public Property DateModified As String
        Public Property LastModID As Integer
        Public Property Paid As Decimal
        Public Property DateValidated As Nullable(Of Date)
        Public Property OldDocNumber As String
        Public Property ReceivedFrom As String
        Public Property TitleNumber As String
        Public Property ReleasedBy As String
        Public Property eVendorID As Integer
        Public Property ReceiptID As Integer
    End Class

    Public Class Receipt
        Public Property ReceiptNumber As String
        Public Property ReceiptDateTime As Date
        Public Property Memo As String
        ''' <summary>
        ''' ReceiptStore writes this oddly cased property to the CustomerID column.
        ''' </summary>
        Public Property CustomeriD As Integer
        Public Property CustomerName As String
        Public Property Amount As Decimal
    End Class

    Public Class ReceiptItem
        Public Property ReceiptID As Integer
        Public Property DocID As Integer
        Public Property InstrumentID As Integer
        Public Property ChargeTotal As Decimal
    End Class

    Public Class Transaction
        Public Property ReceiptID As Integer
        Public Property ReceiptItemID As Integer
        Public Property DocID As Integer
        Public Property Amount As Decimal
        Public Property PaymentType As String
    End Class

    Public Class EventLog
        Public Property Title As String
        Public Property Details As String
        Public Property ItemType As Integer
        ''' <summary>
        ''' Text like RecDateTime; EventLogStore passes it through ToDate, so unreadable text
        ''' becomes NULL.
        ''' </summary>
        Public Property EventDateTime As String
        Public Property UserID As Integer
        Public Property ItemID As Integer
        Public Property WorkStation As String
    End Class

    Public Class Party
        ''' <summary>
        ''' Written to the DocID column of Parties.
        ''' </summary>
        Public Property DocumentID As Integer
        Public Property PartyName As String
        Public Property PartyType As Integer
        Public Property SortOrder As Integer
    End Class

    Public Class Legal
        Public Property DocID As Integer
        ''' <summary>
        ''' Fills the Legal column; LegalStore writes all thirteen properties in its own column
        ''' order.
        ''' </summary>
        Public Property Legal As String
        Public Property Lot As String
        Public Property Block As String
        Public Property LegalSort As Integer
        Public Property Twp As String
        Public Property Rge As String
        Public Property Sec As String
        Public Property SubdivisionID As Integer
        Public Property Notes As String
        Public Property Page As Integer
        Public Property AbstractNumber As Integer
        Public Property LegalCompare As Integer
    End Class

    Public Class AssessorNumber
        Public Property DocID As Integer
        ''' <summary>
        ''' Free text, stored in the AssessorNumber column next to its DocID; a Nothing value
        ''' becomes NULL.
        ''' </summary>
        Public Property AssessorNumber As String
    End Class

    Public Class RelatedDocument
        ''' <summary>
        ''' Declared before DocID, but RelatedDocumentStore writes DocID first; its column list, not
        ''' this declaration order, decides where each value goes.
        ''' </summary>
        Public Property RelatedDocID As Integer
        Public Property DocID As Integer
        Public Property RelatedDocNumber As String
        Public Property RelatedBook As String
        Public Property RelatedPage As String
    End Class

    Public Class Subdivision
    End Class

End Namespace
