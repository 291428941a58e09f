Imports ConversionStorage

''' <summary>
''' Raw, unchecked values for one recorded document, including marriage-license details. Most fields
''' keep the text as read. Only the nullable date fields hold parsed values, and GetNullableDate is
''' the helper that turns text into them.
''' </summary>
Public Class DirtyDocument

    ''' <summary>
    ''' DocumentType is free text. Nothing here compares it against a list of known types, so two
    ''' documents of the same kind can carry values that differ in spelling, spacing or letter case,
    ''' and each is kept exactly as read.
    ''' </summary>
    Private _documentType As String
    ''' <summary>
    ''' The receipt number is a String rather than a number. Leading zeros and any letters in it
    ''' survive, and nothing here makes it unique across documents.
    ''' </summary>
    Private _receiptNumber As String
    ''' <summary>
    ''' Version is text, so any ordering of versions done on this value compares characters rather
    ''' than numbers. Under that comparison "10" sorts before "9".
    ''' </summary>
    Private _version As String
    ''' <summary>
    ''' ExternalId, WorkflowEventId and WorkflowStatus sit side by side, but nothing here ties a
    ''' status to an event id or an event to an external id. Each is set and read on its own, with
    ''' no check that the others are present.
    ''' </summary>
    Private _externalId As String
    Private _workflowEventId As String
    Private _workflowStatus As String
    ''' <summary>
    ''' Like RecordDateTime and ScanDate, this date stays as text. Nothing in this class parses it,
    ''' so callers needing a Date must pass it through GetNullableDate.
    ''' </summary>
    Private _wfStatusDate As String
    ''' <summary>
    ''' ReturnTo, the four ReturnAdd lines, and the city, state and zip fields together hold a
    ''' return address in pieces. Nothing joins them into one block, and nothing checks that a city
    ''' comes with a state or that the lines are filled in order.
    ''' </summary>
    Private _returnTo As String
    Private _returnAdd1 As String
    Private _returnAdd2 As String
    Private _returnAdd3 As String
    Private _returnAdd4 As String
    Private _returnCity As String
    Private _returnState As String
    ''' <summary>
    ''' ReturnZip is text, so a hyphenated ZIP+4 value and leading zeros are kept as read. For
    ''' example, "02134" stays five characters rather than becoming the number 2134.
    ''' </summary>
    Private _returnZip As String
    ''' <summary>
    ''' RecordDateTime holds a date and a time in one string. When a caller passes it through
    ''' GetNullableDate, the time of day survives into the resulting Date rather than being cut off.
    ''' </summary>
    Private _recordDateTime As String
    ''' <summary>
    ''' These two dates share a rule with the ceremony, birth and divorce dates below: a setter
    ''' given Nothing does nothing. Once a date is stored it cannot be cleared back to Nothing
    ''' through the property.
    ''' </summary>
    Private _docDate As Nullable(Of Date)
    Private _returnDate As Nullable(Of Date)
    ''' <summary>
    ''' Return1 to Return4 are a second set of return lines, held apart from ReturnAdd1 to
    ''' ReturnAdd4. Setting one set leaves the other as it was, so the two can hold different text
    ''' for the same document.
    ''' </summary>
    Private _return1 As String
    Private _return2 As String
    Private _return3 As String
    Private _return4 As String
    Private _ml As String
    ''' <summary>
    ''' ScanDate is held apart from RecordDateTime and DocDate, and nothing here puts the three in
    ''' order. A scan date earlier than the record date is accepted without complaint.
    ''' </summary>
    Private _scanDate As String
    ''' <summary>
    ''' Fees, consideration and page counts start at 0, so an unset amount reads the same as a real
    ''' zero. TotalFees is stored as given; nothing here adds up the separate fees or checks them
    ''' against it.
    ''' </summary>
    Private _totalFees As Decimal
    ''' <summary>
    ''' The fee fields are Decimal, so an amount such as 12.35 is held exactly with no binary
    ''' rounding. Nothing here rounds to cents or rejects a third decimal place.
    ''' </summary>
    Private _documentaryFee As Decimal
    ''' <summary>
    ''' RecFee and RecordingFee are two distinct fields. Writing one never changes the other, so a
    ''' caller that sets only RecFee leaves RecordingFee at 0, and a reader of RecordingFee then
    ''' sees zero.
    ''' </summary>
    Private _recFee As Decimal
    Private _recordingFee As Decimal
    Private _surchargeFee As Decimal
    ''' <summary>
    ''' Consideration accepts any Decimal, including negative values and values with many decimal
    ''' places. No sign or range check is made when it is set.
    ''' </summary>
    Private _consideration As Decimal
    ''' <summary>
    ''' Pages and ScanPages are Integer, so a negative count is stored as given. An unset count
    ''' reads 0, the same as a document recorded with no pages.
    ''' </summary>
    Private _pages As Integer
    Private _scanPages As Integer
    ''' <summary>
    ''' Notes is replaced whole by its setter, like ErrorLog. Setting it a second time drops the
    ''' first text.
    ''' </summary>
    Private _notes As String
    Private _image As String
    ''' <summary>
    ''' Book and Page start as String.Empty while every other string field starts as Nothing.
    ''' Reading these two before they are set gives an empty string, and reading the others gives
    ''' Nothing.
    ''' </summary>
    Private _book As String = String.Empty
    Private _page As String = String.Empty
    ''' <summary>
    ''' BookPage is held apart from Book and Page; setting one never updates the others.
    ''' </summary>
    Private _bookPage As String
    ''' <summary>
    ''' The county file number is kept as text, so dashes, spaces and leading zeros in it are
    ''' preserved exactly as read.
    ''' </summary>
    Private _recordingCountyFileNumber As String
    Private _ceremonyDate As Nullable(Of Date)
    ''' <summary>
    ''' RecordingCountyName is free text. Nothing here matches it to a known county or to
    ''' RecordingCountyFileNumber.
    ''' </summary>
    Private _recordingCountyName As String
    ''' <summary>
    ''' CeremonyType and AreApplicantsRelated are plain strings, not enums or Booleans.
    ''' AreApplicantsRelated can hold any text, and nothing here requires HowRelated to be filled
    ''' when it reads as a yes, or empty when it reads as a no.
    ''' </summary>
    Private _ceremonyType As String
    Private _areApplicantsRelated As String
    Private _howRelated As String
    ''' <summary>
    ''' Each name part has its own field for each party. Nothing here joins first, middle and last
    ''' into one name or trims spaces, so " Smith" and "Smith" stay different values.
    ''' </summary>
    Private _groomFirstName As String
    Private _groomMiddleName As String
    Private _groomLastName As String
    Private _brideFirstName As String
    Private _brideMiddleName As String
    Private _brideLastName As String
    ''' <summary>
    ''' BrideLastNameAtBirth is held apart from BrideLastName. Nothing copies one into the other
    ''' when one is empty, so a reader wanting a birth surname must handle the empty case itself.
    ''' </summary>
    Private _brideLastNameAtBirth As String
    Private _groomSSN As String
    Private _brideSSN As String
    ''' <summary>
    ''' The groom and bride each have a full set of street, city, state and zip fields. When both
    ''' share one address, the same text is simply stored twice, and nothing keeps the two copies in
    ''' step.
    ''' </summary>
    Private _groomStreetAddress As String
    Private _brideStreetAddress As String
    Private _groomCity As String
    Private _brideCity As String
    Private _groomState As String
    Private _brideState As String
    Private _groomZip As String
    Private _brideZip As String
    ''' <summary>
    ''' GroomPOB and BridePOB are free text held apart from the birth city and birth state fields
    ''' declared below. Nothing here reconciles them when both are set.
    ''' </summary>
    Private _groomPOB As String
    Private _bridePOB As String
    Private _groomDOB As Nullable(Of Date)
    Private _brideDOB As Nullable(Of Date)
    Private _groomDivorceDate As Nullable(Of Date)
    Private _brideDivorceDate As Nullable(Of Date)
    ''' <summary>
    ''' Proof types and end-reason ids are plain integers with no range check, and an unset one
    ''' reads 0.
    ''' </summary>
    Private _groomProofType As Integer
    Private _brideProofType As Integer
    ''' <summary>
    ''' Birth city and birth state are two strings for each party. A city given without a state, or
    ''' a state without a city, is stored as is.
    ''' </summary>
    Private _groomBirthCity As String
    Private _groomBirthState As String
    Private _brideBirthCity As String
    Private _brideBirthState As String
    ''' <summary>
    ''' Court type and divorce place are stored for each party whether or not that party's divorce
    ''' date is set. Nothing here requires the text and the date to appear together.
    ''' </summary>
    Private _groomCourtType As String
    Private _brideCourtType As String
    Private _groomDivorcePlace As String
    Private _brideDivorcePlace As String
    ''' <summary>
    ''' The OtherSpecify text is kept beside each party's end-reason id. No rule here links a
    ''' particular id to a need for this text, so either can be set without the other.
    ''' </summary>
    Private _groomOtherSpecify As String
    Private _brideOtherSpecify As String
    Private _groomEndReasonId As Integer
    Private _brideEndReasonId As Integer
    ''' <summary>
    ''' Father, mother and guardian names each have their own field for each party, and all six may
    ''' be set at once. Nothing makes a guardian exclude the parents.
    ''' </summary>
    Private _groomFatherName As String
    Private _groomMotherName As String
    Private _groomGuardianName As String
    Private _brideFatherName As String
    Private _brideMotherName As String
    Private _brideGuardianName As String
    ''' <summary>
    ''' Each parent and guardian has a city and a state of their own, six fields for each party and
    ''' twelve in all. None of them is checked against the matching name field above.
    ''' </summary>
    Private _groomFatherCity As String
    Private _groomFatherState As String
    Private _groomMotherCity As String
    Private _groomMotherState As String
    Private _groomGuardianCity As String
    Private _groomGuardianState As String
    Private _brideFatherCity As String
    Private _brideFatherState As String
    Private _brideMotherCity As String
    Private _brideMotherState As String
    Private _brideGuardianCity As String
    Private _brideGuardianState As String
    ''' <summary>
    ''' Every list is created with the document, so callers can Add at once without a null check.
    ''' That holds only until a setter replaces a list with Nothing.
    ''' </summary>
    Private _grantees As New List(Of Domain.Party)
    ''' <summary>
    ''' Grantees and grantors are separate lists of the same Party type, so one party can appear in
    ''' both lists. Nothing here removes duplicates within a list or across the two.
    ''' </summary>
    Private _grantors As New List(Of Domain.Party)
    ''' <summary>
    ''' Legal, Subdiv and SubCondo all hold Domain.Legal items in three separate lists. Which list
    ''' an item belongs in is decided by whoever adds it, not by this class.
    ''' </summary>
    Private _legal As New List(Of Domain.Legal)
    Private _subdiv As New List(Of Domain.Legal)
    Private _subCondo As New List(Of Domain.Legal)
    ''' <summary>
    ''' LegalNotes is one string covering the whole document, not one note per legal entry. Nothing
    ''' here ties a note to a particular item in Legal, Subdiv or SubCondo.
    ''' </summary>
    Private _legalNotes As String
    Private _relatedDoc As New List(Of Domain.RelatedDocument)
    ''' <summary>
    ''' The related-document lists are separate. An entry added to one never appears in another, and
    ''' nothing here merges them.
    ''' </summary>
    Private _relatedBookPage As New List(Of Domain.RelatedDocument)
    Private _relatedBook As New List(Of Domain.RelatedDocument)
    Private _relatedPage As New List(Of Domain.RelatedDocument)
    ''' <summary>
    ''' ParcelNumber holds a list of AssessorNumber items despite its singular name. A document can
    ''' carry none, one or many, and duplicates are not removed.
    ''' </summary>
    Private _parcelNumber As New List(Of Domain.AssessorNumber)
    ''' <summary>
    ''' ImageID is a list while Image is a single string; nothing here links the two.
    ''' </summary>
    Private _imageID As New List(Of String)
    ''' <summary>
    ''' ErrorLog starts as Nothing, so a document with no recorded error reads Nothing rather than
    ''' an empty string.
    ''' </summary>
    Private _errorLog As String


    ''' <summary>
    ''' A Property with no access keyword is Public in a VB class, so every value below can be read
    ''' and written by any caller. None of the String setters trims, checks length or rejects
    ''' Nothing; each stores the value exactly as given.
    ''' </summary>
    Property DocumentType() As String
        Get
            Return _documentType
        End Get
        Set(ByVal value As String)
            _documentType = value
        End Set
    End Property

    Property ReceiptNumber() As String
        Get
            Return _receiptNumber
        End Get
        Set(ByVal value As String)
            _receiptNumber = value
        End Set
    End Property

    Property Version() As String
        Get
            Return _version
        End Get
        Set(ByVal value As String)
            _version = value
        End Set
    End Property

    Property ExternalId() As String
        Get
            Return _externalId
        End Get
        Set(ByVal value As String)
            _externalId = value
        End Set
    End Property

    Property WorkflowEventId() As String
        Get
            Return _workflowEventId
        End Get
        Set(ByVal value As String)
            _workflowEventId = value
        End Set
    End Property

    Property WorkflowStatus() As String
        Get
            Return _workflowStatus
        End Get
        Set(ByVal value As String)
            _workflowStatus = value
        End Set
    End Property

    Property WfStatusDate() As String
        Get
            Return _wfStatusDate
        End Get
        Set(ByVal value As String)
            _wfStatusDate = value
        End Set
    End Property

    Property ReturnTo() As String
        Get
            Return _returnTo
        End Get
        Set(ByVal value As String)
            _returnTo = value
        End Set
    End Property

    Property ReturnAdd1() As String
        Get
            Return _returnAdd1
        End Get
        Set(ByVal value As String)
            _returnAdd1 = value
        End Set
    End Property

    Property ReturnAdd2() As String
        Get
            Return _returnAdd2
        End Get
        Set(ByVal value As String)
            _returnAdd2 = value
        End Set
    End Property

    Property ReturnAdd3() As String
        Get
            Return _returnAdd3
        End Get
        Set(ByVal value As String)
            _returnAdd3 = value
        End Set
    End Property

    Property ReturnAdd4() As String
        Get
            Return _returnAdd4
        End Get
        Set(ByVal value As String)
            _returnAdd4 = value
        End Set
    End Property

    Property ReturnCity() As String
        Get
            Return _returnCity
        End Get
        Set(ByVal value As String)
            _returnCity = value
        End Set
    End Property

    Property ReturnState() As String
        Get
            Return _returnState
        End Get
        Set(ByVal value As String)
            _returnState = value
        End Set
    End Property

    Property ReturnZip() As String
        Get
            Return _returnZip
        End Get
        Set(ByVal value As String)
            _returnZip = value
        End Set
    End Property

    Property RecordDateTime() As String
        Get
            Return _recordDateTime
        End Get
        Set(ByVal value As String)
            _recordDateTime = value
        End Set
    End Property

    Property DocDate() As Nullable(Of Date)
        Get
            ' Both branches give the same kind of result. When _docDate has a value it is
            ' returned; otherwise Return Nothing, in a function typed Nullable(Of Date), yields an
            ' empty Nullable rather than the default Date, so callers can test HasValue.
            If _docDate.HasValue Then
                Return _docDate
            End If
            Return Nothing
        End Get
        Set(ByVal value As Nullable(Of Date))
            ' A Nothing value is dropped. So if GetNullableDate fails on bad text and its result
            ' is passed in, the earlier date stays in place instead of being wiped.
            If value.HasValue Then
                ' The whole value is stored, time of day included. Nothing here strips the time,
                ' so two DocDates on the same day but at different times compare as unequal.
                _docDate = value
            End If
        End Set
    End Property

    Property ReturnDate() As Nullable(Of Date)
        Get
            If _returnDate.HasValue Then
                Return _returnDate
            End If
            Return Nothing
        End Get
        Set(ByVal value As Nullable(Of Date))
            ' Same rule as DocDate: Nothing is ignored, so a stored return date cannot be cleared.
            If value.HasValue Then
                ' As a trace, setting ReturnDate to 2 January 2020, then to Nothing, then to 5
                ' June 2021 leaves 5 June 2021. The Nothing step changes nothing along the way.
                _returnDate = value
            End If
        End Set
    End Property

    Property Return1() As String
        Get
            Return _return1
        End Get
        Set(ByVal value As String)
            _return1 = value
        End Set
    End Property

    Property Return2() As String
        Get
            Return _return2
        End Get
        Set(ByVal value As String)
            _return2 = value
        End Set
    End Property

    Property Return3() As String
        Get
            Return _return3
        End Get
        Set(ByVal value As String)
            _return3 = value
        End Set
    End Property

    Property Return4() As String
        Get
            Return _return4
        End Get
        Set(ByVal value As String)
            _return4 = value
        End Set
    End Property

    Property ML() As String
        Get
            Return _ml
        End Get
        Set(ByVal value As String)
            _ml = value
        End Set
    End Property

    Property ScanDate() As String
        Get
            Return _scanDate
        End Get
        Set(ByVal value As String)
            _scanDate = value
        End Set
    End Property

    ''' <summary>
    ''' TotalFees accepts any Decimal, including a negative amount. For example, setting fees of 10
    ''' and 5 and a TotalFees of 20 keeps all three as given.
    ''' </summary>
    Property TotalFees() As Decimal
        Get
            Return _totalFees
        End Get
        Set(ByVal value As Decimal)
            _totalFees = value
        End Set
    End Property

    Property DocumentaryFee() As Decimal
        Get
            Return _documentaryFee
        End Get
        Set(ByVal value As Decimal)
            _documentaryFee = value
        End Set
    End Property

    Property RecFee() As Decimal
        Get
            Return _recFee
        End Get
        Set(ByVal value As Decimal)
            _recFee = value
        End Set
    End Property

    Property RecordingFee() As Decimal
        Get
            Return _recordingFee
        End Get
        Set(ByVal value As Decimal)
            _recordingFee = value
        End Set
    End Property

    Property SurchargeFee() As Decimal
        Get
            Return _surchargeFee
        End Get
        Set(ByVal value As Decimal)
            _surchargeFee = value
        End Set
    End Property

    Property Consideration() As Decimal
        Get
            Return _consideration
        End Get
        Set(ByVal value As Decimal)
            _consideration = value
        End Set
    End Property

    ''' <summary>
    ''' Pages and ScanPages are set on their own; nothing here checks that they agree.
    ''' </summary>
    Property Pages() As Integer
        Get
            Return _pages
        End Get
        Set(ByVal value As Integer)
            _pages = value
        End Set
    End Property

    Property ScanPages() As Integer
        Get
            Return _scanPages
        End Get
        Set(ByVal value As Integer)
            _scanPages = value
        End Set
    End Property

    Property Notes() As String
        Get
            Return _notes
        End Get
        Set(ByVal value As String)
            _notes = value
        End Set
    End Property

    Property Image() As String
        Get
            Return _image
        End Get
        Set(ByVal value As String)
            _image = value
        End Set
    End Property


    ''' <summary>
    ''' Book reads String.Empty until it is first set. Once a caller sets it to Nothing, the getter
    ''' returns Nothing like the other string fields.
    ''' </summary>
    Property Book() As String
        Get
            Return _book
        End Get
        Set(ByVal value As String)
            ' This setter stores Nothing as readily as text. After that, code that relied on the
            ' empty-string start, such as calling Book.Length, throws a NullReferenceException.
            _book = value
        End Set
    End Property


    Property Page() As String
        Get
            Return _page
        End Get
        Set(ByVal value As String)
            ' Page follows the same rule as Book. It reads String.Empty until set, and reads
            ' Nothing afterward if Nothing is assigned.
            _page = value
        End Set
    End Property

    Property BookPage() As String
        Get
            Return _bookPage
        End Get
        Set(ByVal value As String)
            _bookPage = value
        End Set
    End Property

    Property RecordingCountyFileNumber() As String
        Get
            Return _recordingCountyFileNumber
        End Get
        Set(ByVal value As String)
            _recordingCountyFileNumber = value
        End Set
    End Property

    Property CeremonyDate() As Nullable(Of Date)
        Get
            If _ceremonyDate.HasValue Then
                ' Returning .Value widens back to Nullable(Of Date), so callers see the same
                ' result as with DocDate's getter.
                Return _ceremonyDate.Value
            End If

            Return Nothing
        End Get
        Set(ByVal value As Nullable(Of Date))
            ' Same rule as DocDate: Nothing is ignored, so a stored ceremony date cannot be
            ' cleared.
            If value.HasValue Then
                _ceremonyDate = value
            End If
        End Set
    End Property

    Property RecordingCountyName() As String
        Get
            Return _recordingCountyName
        End Get
        Set(ByVal value As String)
            _recordingCountyName = value
        End Set
    End Property

    Property CeremonyType() As String
        Get
            Return _ceremonyType
        End Get
        Set(ByVal value As String)
            _ceremonyType = value
        End Set
    End Property

    Property AreApplicantsRelated() As String
        Get
            Return _areApplicantsRelated
        End Get
        Set(ByVal value As String)
            _areApplicantsRelated = value
        End Set
    End Property

    Property HowRelated() As String
        Get
            Return _howRelated
        End Get
        Set(ByVal value As String)
            _howRelated = value
        End Set
    End Property

    Property GroomFirstName() As String
        Get
            Return _groomFirstName
        End Get
        Set(ByVal value As String)
            _groomFirstName = value
        End Set
    End Property

    Property GroomMiddleName() As String
        Get
            Return _groomMiddleName
        End Get
        Set(ByVal value As String)
            _groomMiddleName = value
        End Set
    End Property

    Property GroomLastName() As String
        Get
            Return _groomLastName
        End Get
        Set(ByVal value As String)
            _groomLastName = value
        End Set
    End Property

    Property BrideFirstName() As String
        Get
            Return _brideFirstName
        End Get
        Set(ByVal value As String)
            _brideFirstName = value
        End Set
    End Property

    Property BrideMiddleName() As String
        Get
            Return _brideMiddleName
        End Get
        Set(ByVal value As String)
            _brideMiddleName = value
        End Set
    End Property

    Property BrideLastName() As String
        Get
            Return _brideLastName
        End Get
        Set(ByVal value As String)
            _brideLastName = value
        End Set
    End Property

    Property BrideLastNameAtBirth() As String
        Get
            Return _brideLastNameAtBirth
        End Get
        Set(ByVal value As String)
            _brideLastNameAtBirth = value
        End Set
    End Property

    ''' <summary>
    ''' The SSN is kept as the raw text read; no format is applied or checked here.
    ''' </summary>
    Property GroomSSN() As String
        Get
            Return _groomSSN
        End Get
        Set(ByVal value As String)
            _groomSSN = value
        End Set
    End Property

    Property BrideSSN() As String
        Get
            Return _brideSSN
        End Get
        Set(ByVal value As String)
            _brideSSN = value
        End Set
    End Property

    Property GroomStreetAddress() As String
        Get
            Return _groomStreetAddress
        End Get
        Set(ByVal value As String)
            _groomStreetAddress = value
        End Set
    End Property

    Property BrideStreetAddress() As String
        Get
            Return _brideStreetAddress
        End Get
        Set(ByVal value As String)
            _brideStreetAddress = value
        End Set
    End Property

    Property GroomCity() As String
        Get
            Return _groomCity
        End Get
        Set(ByVal value As String)
            _groomCity = value
        End Set
    End Property

    Property BrideCity() As String
        Get
            Return _brideCity
        End Get
        Set(ByVal value As String)
            _brideCity = value
        End Set
    End Property

    Property GroomState() As String
        Get
            Return _groomState
        End Get
        Set(ByVal value As String)
            _groomState = value
        End Set
    End Property

    Property BrideState() As String
        Get
            Return _brideState
        End Get
        Set(ByVal value As String)
            _brideState = value
        End Set
    End Property

    Property GroomZip() As String
        Get
            Return _groomZip
        End Get
        Set(ByVal value As String)
            _groomZip = value
        End Set
    End Property

    Property BrideZip() As String
        Get
            Return _brideZip
        End Get
        Set(ByVal value As String)
            _brideZip = value
        End Set
    End Property

    Property GroomPOB() As String
        Get
            Return _groomPOB
        End Get
        Set(ByVal value As String)
            _groomPOB = value
        End Set
    End Property

    Property BridePOB() As String
        Get
            Return _bridePOB
        End Get
        Set(ByVal value As String)
            _bridePOB = value
        End Set
    End Property

    Property GroomDOB() As Nullable(Of Date)
        Get
            If _groomDOB.HasValue Then
                Return _groomDOB.Value
            End If

            Return Nothing
        End Get
        Set(ByVal value As Nullable(Of Date))
            ' Same rule as DocDate: Nothing is ignored, so a stored birth date cannot be cleared.
            If value.HasValue Then
                _groomDOB = value
            End If
        End Set
    End Property

    Property BrideDOB() As Nullable(Of Date)
        Get
            If _brideDOB.HasValue Then
                Return _brideDOB
            End If

            Return Nothing
        End Get
        Set(ByVal value As Nullable(Of Date))
            ' Same rule as DocDate: Nothing is ignored, so a stored birth date cannot be cleared.
            If value.HasValue Then
                _brideDOB = value
            End If
        End Set
    End Property

    Property GroomDivorceDate() As Nullable(Of Date)
        Get
            If _groomDivorceDate.HasValue Then
                Return _groomDivorceDate.Value
            End If

            Return Nothing
        End Get
        Set(ByVal value As Nullable(Of Date))
            ' Same rule as DocDate: Nothing is ignored, so a stored divorce date cannot be
            ' cleared.
            If value.HasValue Then
                _groomDivorceDate = value
            End If
        End Set
    End Property

    Property BrideDivorceDate() As Nullable(Of Date)
        Get
            If _brideDivorceDate.HasValue Then
                Return _brideDivorceDate.Value
            End If

            Return Nothing
        End Get
        Set(ByVal value As Nullable(Of Date))
            ' Same rule as DocDate: Nothing is ignored, so a stored divorce date cannot be
            ' cleared.
            If value.HasValue Then
                _brideDivorceDate = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' The proof type setter stores any Integer, negative values included. A value of 0 cannot be
    ''' told apart from one that was never set.
    ''' </summary>
    Property GroomProofType() As Integer
        Get
            Return _groomProofType
        End Get
        Set(ByVal value As Integer)
            _groomProofType = value
        End Set
    End Property

    Property BrideProofType() As Integer
        Get
            Return _brideProofType
        End Get
        Set(ByVal value As Integer)
            _brideProofType = value
        End Set
    End Property

    Property GroomBirthCity() As String
        Get
            Return _groomBirthCity
        End Get
        Set(ByVal value As String)
            _groomBirthCity = value
        End Set
    End Property

    Property GroomBirthState() As String
        Get
            Return _groomBirthState
        End Get
        Set(ByVal value As String)
            _groomBirthState = value
        End Set
    End Property

    Property BrideBirthCity() As String
        Get
            Return _brideBirthCity
        End Get
        Set(ByVal value As String)
            _brideBirthCity = value
        End Set
    End Property

    Property BrideBirthState() As String
        Get
            Return _brideBirthState
        End Get
        Set(ByVal value As String)
            _brideBirthState = value
        End Set
    End Property

    Property GroomCourtType() As String
        Get
            Return _groomCourtType
        End Get
        Set(ByVal value As String)
            _groomCourtType = value
        End Set
    End Property

    Property BrideCourtType() As String
        Get
            Return _brideCourtType
        End Get
        Set(ByVal value As String)
            _brideCourtType = value
        End Set
    End Property

    Property GroomDivorcePlace() As String
        Get
            Return _groomDivorcePlace
        End Get
        Set(ByVal value As String)
            _groomDivorcePlace = value
        End Set
    End Property

    Property BrideDivorcePlace() As String
        Get
            Return _brideDivorcePlace
        End Get
        Set(ByVal value As String)
            _brideDivorcePlace = value
        End Set
    End Property

    Property GroomOtherSpecify() As String
        Get
            Return _groomOtherSpecify
        End Get
        Set(ByVal value As String)
            _groomOtherSpecify = value
        End Set
    End Property

    Property BrideOtherSpecify() As String
        Get
            Return _brideOtherSpecify
        End Get
        Set(ByVal value As String)
            _brideOtherSpecify = value
        End Set
    End Property

    Property GroomEndReasonID() As Integer
        Get
            Return _groomEndReasonId
        End Get
        Set(ByVal value As Integer)
            ' As with the proof types, any Integer is stored here, and nothing checks it against
            ' GroomOtherSpecify or the divorce fields.
            _groomEndReasonId = value
        End Set
    End Property

    Property BrideEndReasonID() As Integer
        Get
            Return _brideEndReasonId
        End Get
        Set(ByVal value As Integer)
            _brideEndReasonId = value
        End Set
    End Property

    Property GroomFatherName() As String
        Get
            Return _groomFatherName
        End Get
        Set(ByVal value As String)
            _groomFatherName = value
        End Set
    End Property

    Property GroomMotherName() As String
        Get
            Return _groomMotherName
        End Get
        Set(ByVal value As String)
            _groomMotherName = value
        End Set
    End Property

    Property GroomGuardianName() As String
        Get
            Return _groomGuardianName
        End Get
        Set(ByVal value As String)
            _groomGuardianName = value
        End Set
    End Property

    Property BrideFatherName() As String
        Get
            Return _brideFatherName
        End Get
        Set(ByVal value As String)
            _brideFatherName = value
        End Set
    End Property

    Property BrideMotherName() As String
        Get
            Return _brideMotherName
        End Get
        Set(ByVal value As String)
            _brideMotherName = value
        End Set
    End Property

    Property BrideGuardianName() As String
        Get
            Return _brideGuardianName
        End Get
        Set(ByVal value As String)
            _brideGuardianName = value
        End Set
    End Property

    Property GroomFatherCity() As String
        Get
            Return _groomFatherCity
        End Get
        Set(ByVal value As String)
            _groomFatherCity = value
        End Set
    End Property

    Property GroomFatherState() As String
        Get
            Return _groomFatherState
        End Get
        Set(ByVal value As String)
            _groomFatherState = value
        End Set
    End Property

    Property GroomMotherCity() As String
        Get
            Return _groomMotherCity
        End Get
        Set(ByVal value As String)
            _groomMotherCity = value
        End Set
    End Property

    Property GroomMotherState() As String
        Get
            Return _groomMotherState
        End Get
        Set(ByVal value As String)
            _groomMotherState = value
        End Set
    End Property

    Property GroomGuardianCity() As String
        Get
            Return _groomGuardianCity
        End Get
        Set(ByVal value As String)
            _groomGuardianCity = value
        End Set
    End Property

    Property GroomGuardianState() As String
        Get
            Return _groomGuardianState
        End Get
        Set(ByVal value As String)
            _groomGuardianState = value
        End Set
    End Property

    Property BrideFatherCity() As String
        Get
            Return _brideFatherCity
        End Get
        Set(ByVal value As String)
            _brideFatherCity = value
        End Set
    End Property

    Property BrideFatherState() As String
        Get
            Return _brideFatherState
        End Get
        Set(ByVal value As String)
            _brideFatherState = value
        End Set
    End Property

    Property BrideMotherCity() As String
        Get
            Return _brideMotherCity
        End Get
        Set(ByVal value As String)
            _brideMotherCity = value
        End Set
    End Property

    Property BrideMotherState() As String
        Get
            Return _brideMotherState
        End Get
        Set(ByVal value As String)
            _brideMotherState = value
        End Set
    End Property

    Property BrideGuardianCity() As String
        Get
            Return _brideGuardianCity
        End Get
        Set(ByVal value As String)
            _brideGuardianCity = value
        End Set
    End Property

    Property BrideGuardianState() As String
        Get
            Return _brideGuardianState
        End Get
        Set(ByVal value As String)
            _brideGuardianState = value
        End Set
    End Property

    ''' <summary>
    ''' Each list getter hands out the stored list itself, not a copy. Adding to or removing from
    ''' the returned list changes this document directly.
    ''' </summary>
    Property Grantees() As List(Of Domain.Party)
        Get
            Return _grantees
        End Get
        Set(ByVal value As List(Of Domain.Party))
            ' The setter keeps the caller's list object itself, not a copy, so later Adds the
            ' caller makes on that list show up here too. Passing Nothing makes Grantees return
            ' Nothing, and a following Grantees.Add then throws a NullReferenceException.
            _grantees = value
        End Set
    End Property

    Property Grantors() As List(Of Domain.Party)
        Get
            Return _grantors
        End Get
        Set(ByVal value As List(Of Domain.Party))
            _grantors = value
        End Set
    End Property

    Property Legal() As List(Of Domain.Legal)
        Get
            Return _legal
        End Get
        Set(ByVal value As List(Of Domain.Legal))
            ' Setting Legal leaves Subdiv and SubCondo as they were, even though all three lists
            ' hold the same item type.
            _legal = value
        End Set
    End Property

    Property Subdiv() As List(Of Domain.Legal)
        Get
            Return _subdiv
        End Get
        Set(ByVal value As List(Of Domain.Legal))
            _subdiv = value
        End Set
    End Property

    Property SubCondo() As List(Of Domain.Legal)
        Get
            Return _subCondo
        End Get
        Set(ByVal value As List(Of Domain.Legal))
            _subCondo = value
        End Set
    End Property

    Property LegalNotes() As String
        Get
            Return _legalNotes
        End Get
        Set(ByVal value As String)
            _legalNotes = value
        End Set
    End Property

    Property RelatedDoc() As List(Of Domain.RelatedDocument)
        Get
            Return _relatedDoc
        End Get
        Set(ByVal value As List(Of Domain.RelatedDocument))
            ' Replacing RelatedDoc swaps in the new list. Entries in the old list can no longer be
            ' reached through this document, but any code still holding the old list keeps seeing
            ' them.
            _relatedDoc = value
        End Set
    End Property

    Property RelatedBookPage() As List(Of Domain.RelatedDocument)
        Get
            Return _relatedBookPage
        End Get
        Set(ByVal value As List(Of Domain.RelatedDocument))
            _relatedBookPage = value
        End Set
    End Property

    Property RelatedBook() As List(Of Domain.RelatedDocument)
        Get
            Return _relatedBook
        End Get
        Set(ByVal value As List(Of Domain.RelatedDocument))
            _relatedBook = value
        End Set
    End Property

    Property RelatedPage() As List(Of Domain.RelatedDocument)
        Get
            Return _relatedPage
        End Get
        Set(ByVal value As List(Of Domain.RelatedDocument))
            _relatedPage = value
        End Set
    End Property

    Property ParcelNumber() As List(Of Domain.AssessorNumber)
        Get
            Return _parcelNumber
        End Get
        Set(ByVal value As List(Of Domain.AssessorNumber))
            ' As with the other list setters, the passed list becomes the stored one. An empty
            ' list and Nothing are both accepted, and only Nothing breaks a later Add made through
            ' the getter.
            _parcelNumber = value
        End Set
    End Property

    Property ImageID() As List(Of String)
        Get
            Return _imageID
        End Get
        Set(ByVal value As List(Of String))
            ' The ImageID setter stores the given list without checking it against Image or
            ' ScanPages. Its count need not match any page count.
            _imageID = value
        End Set
    End Property

    Property ErrorLog() As String
        Get
            ' The log is returned as last assigned, or Nothing if it was never set.
            Return _errorLog
        End Get
        Set(ByVal value As String)
            ' Setting the log replaces any earlier text; nothing here appends to it.
            _errorLog = value
        End Set
    End Property

    ''' <summary>
    ''' Gives Nothing for Nothing, empty or unparsable text and never throws. Parsing follows the
    ''' current culture. For example, "03/04/2020" becomes 4 March under en-US but 3 April under
    ''' en-GB. Any time part is kept, so "1/2/2020 10:15" carries 10:15 into the result.
    ''' </summary>
    Public Function GetNullableDate(ByVal dateToConvert As String) As Nullable(Of Date)
        ' GetNullableDate reads and writes no field of this document. Its result reaches a date
        ' only when a caller hands it to one of the Nullable(Of Date) setters, and an empty result
        ' then leaves that date unchanged.
        Dim dte As Nullable(Of Date)
        ' Starting from Nothing means any input that fails the check below comes back as an empty
        ' Nullable, without the function needing a separate path for that case.
        dte = Nothing
        ' TryParse fills parsedDate as an out argument. It is declared before the If so the
        ' condition can write it and the branch can read it.
        Dim parsedDate As Date
        ' AndAlso skips TryParse for Nothing or empty text. Whitespace-only text passes the first
        ' check, but TryParse then fails and the result is still Nothing.
        If Not String.IsNullOrEmpty(dateToConvert) AndAlso Date.TryParse(dateToConvert, parsedDate) Then
            ' This is the only place dte gets a value. On a failed parse it stays Nothing, and the
            ' default Date that TryParse leaves in parsedDate is never returned.
            dte = parsedDate
        End If

        ' As a trace, given "2020-01-02", TryParse succeeds and dte holds 2 January 2020 at
        ' midnight. Given "", String.IsNullOrEmpty is true, TryParse is never called, and dte
        ' comes back still Nothing.
        Return dte
    End Function
End Class
