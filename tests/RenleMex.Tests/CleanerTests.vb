''' <summary>
''' The rules DocumentXmlCleaner applies to a document's fields before any step stores them.
''' </summary>
Public Class CleanerTests

    ''' <summary>
    ''' Checks the field rules of DocumentXmlCleaner.Clean directly, without databases, and asserts
    ''' on the DirtyDocument that comes back. Clean turns each string array into one
    ''' DirtyDocumentField, whose first element is the field name and the rest its values. Chr(254),
    ''' kept in s, separates the parts inside one value, such as book and page, or range, township
    ''' and section. The constructor opens the log on a form so the tests can read it back through
    ''' LogText.
    ''' </summary>
    Private Shared ReadOnly s As String = Chr(254)

    Public Sub New()
        OpenLog(Form())
    End Sub

    Private Shared Function Clean(ByVal ParamArray fields As String()()) As DirtyDocument
        Dim dirtyFields As New List(Of DirtyDocumentField)
        For Each field In fields
            Dim f As New DirtyDocumentField With {.FieldName = field(0)}
            f.Values.AddRange(field.Skip(1))
            dirtyFields.Add(f)
        Next
        Return DocumentXmlCleaner.Clean(dirtyFields)
    End Function

    <Fact>
    Public Sub BookPageSplitsAtTheLastSeparator()
        ' The split is at the last separator, so 'B', s, '12', s, '345' gives Book 'B' & s & '12'
        ' and Page '345', and the separate Book field 'OLD' is overwritten.
        Dim doc = Clean({"Book", "OLD"}, {"BookPage", "B" & s & "12" & s & "345"})
        Assert.Equal({"B" & s & "12", "345"}, {doc.Book, doc.Page})
        ' With no separator, OLD is still cleared, Page stays empty and the whole value is left in
        ' BookPage.
        doc = Clean({"Book", "OLD"}, {"BookPage", "12345"})
        Assert.Equal({"", "", "12345"}, {doc.Book, doc.Page, doc.BookPage})
    End Sub

    <Fact>
    Public Sub RecordAndMailBackDatesDropTheZoneAndOutOfRangeYears()
        ' The trailing EST is cut from both dates, and the impossible February 30 leaves DocDate
        ' without a value.
        Dim doc = Clean({"System_ExternalId", "2014000700"}, {"RecordingDate", "3/5/2014 10:15:00 AM EST"}, {"MailBackDate", "3/10/2014 EST"}, {"DocumentDate", "2/30/2014"})
        Assert.Equal("3/5/2014 10:15:00 AM", doc.RecordDateTime)
        Assert.Equal(New Date(2014, 3, 10), doc.ReturnDate.Value)
        Assert.False(doc.DocDate.HasValue)
        ' Years 1750 and 1700 are out of range: the record date falls back to 1/1/1900 and is
        ' logged, while the return date is left empty.
        doc = Clean({"RecordingDate", "3/5/1750"}, {"MailBackDate", "1/1/1700"})
        Assert.Equal("1/1/1900 12:00:00 AM", doc.RecordDateTime)
        Assert.False(doc.ReturnDate.HasValue)
        Assert.Contains("Invalid record date. Defaulting to 1/1/1900", LogText())
        doc = Clean({"RecordingDate", ""}, {"MailBackDate", "unknown"}, {"ScanDate", "unknown"})
        Assert.Equal({"1/1/1900 12:00:00 AM", "unknown"}, {doc.RecordDateTime, doc.ScanDate})
        Assert.False(doc.ReturnDate.HasValue)
    End Sub

    <Fact>
    Public Sub SubAndSubCondo2NormaliseTheQuartersAndShareOneSortOrder()
        ' Each Sub value is range, township, section and two quarters. The expected rows pad
        ' sections to two digits (5 to 05). They write the later quarter first and add 2 for a
        ' half or 4 for a quarter to the earlier one (N, NE gives NEN2; SW, NW gives NWSW4). Notes
        ' puts the SixtyFourthSection value of the same position in front of that.
        Dim doc = Clean({"Sub", "12W" & s & "34N" & s & "5" & s & "N" & s & "NE", "1W" & s & "2N" & s & "13" & s & "N/2" & s & "SE", "3E" & s & "4S" & s & "7" & s & "SW" & s & "NW"},
                        {"SubCondo2", "9W" & s & "8N" & s & s & "N" & s & "NE" & s & "U12"},
                        {"SixtyFourthSection", "SE", "", "NW"})
        ' For SubCondo2 the empty section becomes 00, the sixth part becomes Lot U12 and the later
        ' quarter also gets a 4 (NE4N2). Notes stay empty, and LegalSort goes on to 4 after the
        ' three Sub rows.
        Assert.Equal({"12W 34N 05 NEN2 SENEN2  1", "1W 2N 13 SEN2 SEN2  2", "3E 4S 07 NWSW4 NWNWSW4  3", "9W 8N 00 NE4N2  U12 4"},
                     doc.Legal.Select(Function(l) String.Join(" ", l.Rge, l.Twp, l.Sec, l.Legal, l.Notes, l.Lot, l.LegalSort)))
    End Sub

    <Fact>
    Public Sub ReturnAddressGivesCityStateAndZip()
        ' The last line holds city, state name and zip.
        Dim doc = Clean({"ReturnAddress1", "ACME TITLE"}, {"ReturnAddress2", "1 Main St"}, {"ReturnAddress3", "Suite 4"}, {"ReturnAddress4", "Springfield Ohio 45501-1234"})
        Assert.Equal({"ACME TITLE", "1 Main St", "Suite 4", "Springfield", "OH", "45501-1234"}, {doc.ReturnTo, doc.ReturnAdd1, doc.ReturnAdd2, doc.ReturnCity, doc.ReturnState, doc.ReturnZip})
        ' A fourth line with neither state nor zip sends the parsing to the third.
        doc = Clean({"ReturnAddress1", "ACME TITLE"}, {"ReturnAddress2", "1 Main St"}, {"ReturnAddress3", "Dayton OH 45402"}, {"ReturnAddress4", "ATTN RECORDS"})
        Assert.Equal({"ATTN RECORDS", "Dayton", "OH", "45402"}, {doc.ReturnAdd2, doc.ReturnCity, doc.ReturnState, doc.ReturnZip})
        ' A third line too short for a state word is parsed on its own.
        doc = Clean({"ReturnAddress1", "ACME TITLE"}, {"ReturnAddress2", "1 Main St"}, {"ReturnAddress3", "X"}, {"ReturnAddress4", "ATTN RECORDS"})
        Assert.Equal({"ATTN RECORDS", "X", "", ""}, {doc.ReturnAdd2, doc.ReturnCity, doc.ReturnState, doc.ReturnZip})
        ' Return1-3 fill the empty slots; a state above StateID 52 is not taken.
        doc = Clean({"Return1", "JOHN DOE"}, {"Return2", "PO Box 9"}, {"Return3", "Hagatna, GU 96910"})
        Assert.Equal({"JOHN DOE", "PO Box 9", "Hagatna", "", "96910"}, {doc.ReturnTo, doc.ReturnAdd1, doc.ReturnCity, doc.ReturnState, doc.ReturnZip})
    End Sub

End Class
