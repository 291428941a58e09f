-- Destination system (recording application) tables, stand-in for the SQL Server
-- destination database RecoDest. Loaded by stubs/sqlserver.sh into MariaDB (sql_mode MSSQL).
-- Text column lengths match the real destination: the converter truncates to them.
-- ConversionKey is deliberately absent: the converter creates it itself.

CREATE TABLE Customers (
    CustomerID int NOT NULL AUTO_INCREMENT PRIMARY KEY,
    Name varchar(50) NULL,
    Address1 varchar(50) NULL,
    Address2 varchar(50) NULL,
    City varchar(50) NULL,
    State varchar(2) NULL,
    Zip varchar(10) NULL,
    Phone varchar(50) NULL,
    Fax varchar(50) NULL,
    Email varchar(50) NULL,
    Credit int NULL,
    Debit int NULL,
    PrintReturnLabels int NULL,
    ExternalID varchar(20) NULL
);

CREATE TABLE PartyLookup (
    PartyLookupID int NOT NULL AUTO_INCREMENT PRIMARY KEY,
    PartyName varchar(70) NULL,
    Address1 varchar(50) NULL,
    Address2 varchar(50) NULL,
    City varchar(50) NULL,
    State varchar(2) NULL,
    Zip varchar(10) NULL,
    PartyCode varchar(6) NULL
);

CREATE TABLE Users (
    UserID int NOT NULL AUTO_INCREMENT PRIMARY KEY,
    UserName varchar(20) NULL,
    FullName varchar(50) NULL,
    Password varchar(50) NULL,
    CashdrawerID int NULL,
    Active int NULL
);

CREATE TABLE Subdivisions (
    SubdivisionID int NOT NULL AUTO_INCREMENT PRIMARY KEY,
    SubdivisionName varchar(70) NULL,
    SubCode varchar(10) NULL,
    Condo int NULL,
    JurisdictionID int NULL
);

CREATE TABLE Instruments (
    InstrumentID int NOT NULL AUTO_INCREMENT PRIMARY KEY,
    Code varchar(15) NULL,
    Name varchar(50) NULL,
    BookTypeID int NULL
);

CREATE TABLE Documents (
    DocID int NOT NULL AUTO_INCREMENT PRIMARY KEY,
    DocNumber varchar(20) NULL,
    DepartmentID int NULL,
    Pages int NULL,
    DocumentDate datetime NULL,
    RecordDateTime datetime NULL,
    CustomerID int NULL,
    Notes text NULL,
    Consideration decimal(18,2) NULL,
    UCCDesc varchar(255) NULL,
    ReturnTo varchar(50) NULL,
    ReturnAdd1 varchar(50) NULL,
    ReturnAdd2 varchar(50) NULL,
    ReturnCity varchar(50) NULL,
    ReturnState varchar(2) NULL,
    ReturnZip varchar(10) NULL,
    DateReturned datetime NULL,
    FileNumber varchar(20) NULL,
    CreateDateTime datetime NULL,
    CreatorID int NULL,
    LastModDateTime datetime NULL,
    LastModID int NULL,
    Paid decimal(18,2) NULL,
    DateValidated datetime NULL,
    OldDocNumber varchar(50) NULL,
    ReceivedFrom varchar(50) NULL,
    TitleNumber varchar(50) NULL,
    ReleasedBy varchar(50) NULL,
    eVendorID int NULL,
    ReceiptID int NULL,
    PrintReturnLabel int NULL,
    eRecorded int NULL
);

CREATE TABLE DocInstruments (
    DocInstrumentID int NOT NULL AUTO_INCREMENT PRIMARY KEY,
    DocID int NULL,
    InstrumentID int NULL,
    Book varchar(30) NULL,
    Page varchar(10) NULL
);

CREATE TABLE Receipts (
    ReceiptID int NOT NULL AUTO_INCREMENT PRIMARY KEY,
    ReceiptNumber varchar(20) NULL,
    ReceiptDateTime datetime NULL,
    Memo varchar(255) NULL,
    CustomerID int NULL,
    CustomerName varchar(50) NULL,
    Amount decimal(18,2) NULL
);

CREATE TABLE ReceiptItems (
    ReceiptItemID int NOT NULL AUTO_INCREMENT PRIMARY KEY,
    ReceiptID int NULL,
    DocID int NULL,
    InstrumentID int NULL,
    ChargeTotal decimal(18,2) NULL
);

CREATE TABLE Transactions (
    TransactionID int NOT NULL AUTO_INCREMENT PRIMARY KEY,
    ReceiptID int NULL,
    ReceiptItemID int NULL,
    DocID int NULL,
    Amount decimal(18,2) NULL,
    PaymentType varchar(20) NULL
);

CREATE TABLE EventLog (
    EventID int NOT NULL AUTO_INCREMENT PRIMARY KEY,
    Title varchar(50) NULL,
    UserID int NULL,
    EventDateTime datetime NULL,
    Details varchar(255) NULL,
    ItemType int NULL,
    ItemID int NULL,
    Workstation varchar(50) NULL,
    WorkflowTaskID int NULL
);

CREATE TABLE Parties (
    PartyID int NOT NULL AUTO_INCREMENT PRIMARY KEY,
    DocID int NULL,
    PartyName varchar(70) NULL,
    PartyType int NULL,
    SortOrder int NULL
);

CREATE TABLE Legals (
    LegalID int NOT NULL AUTO_INCREMENT PRIMARY KEY,
    DocID int NULL,
    Legal varchar(80) NULL,
    Lot varchar(10) NULL,
    Block varchar(3) NULL,
    LegalSort int NULL,
    Twp varchar(7) NULL,
    Rge varchar(7) NULL,
    Sec varchar(2) NULL,
    SubdivisionID int NULL,
    Notes varchar(255) NULL,
    Page int NULL,
    AbstractNumber int NULL,
    LegalCompare int NULL
);

CREATE TABLE AssessorNumbers (
    AssessorNumberID int NOT NULL AUTO_INCREMENT PRIMARY KEY,
    DocID int NULL,
    AssessorNumber varchar(30) NULL
);

CREATE TABLE RelatedDocuments (
    RelatedDocumentID int NOT NULL AUTO_INCREMENT PRIMARY KEY,
    DocID int NULL,
    RelatedDocID int NULL,
    RelatedDocNumber varchar(20) NULL,
    RelatedBook varchar(30) NULL,
    RelatedPage varchar(10) NULL
);

CREATE TABLE Images (
    ImageID int NOT NULL AUTO_INCREMENT PRIMARY KEY,
    DocID int NULL,
    RelativePath varchar(255) NULL,
    FileName varchar(100) NULL,
    PageNumber int NULL
);

CREATE TABLE MarriageLicenses (
    LicenseID int NOT NULL AUTO_INCREMENT PRIMARY KEY,
    LicenseNumber varchar(20) NULL,
    DocID int NULL,
    CeremonyDate datetime NULL,
    CeremonyType varchar(20) NULL,
    RecordingCountyName varchar(50) NULL,
    RecordingCountyFileNumber varchar(20) NULL,
    AreApplicantsRelated varchar(10) NULL,
    HowRelated varchar(50) NULL
);

CREATE TABLE MarriageParties (
    PartyID int NOT NULL AUTO_INCREMENT PRIMARY KEY,
    LicenseID int NULL,
    Type int NULL,
    FirstName varchar(50) NULL,
    MiddleName varchar(50) NULL,
    LastName varchar(50) NULL,
    LastNameAtBirth varchar(50) NULL,
    SSN varchar(11) NULL,
    StreetAddress varchar(100) NULL,
    City varchar(50) NULL,
    StateID int NULL,
    Zip varchar(10) NULL,
    DOB datetime NULL,
    BirthCity varchar(50) NULL,
    BirthState varchar(50) NULL,
    ProofType int NULL,
    EndReasonID int NULL,
    DivorceDate datetime NULL,
    DivorcePlace varchar(50) NULL,
    CourtType varchar(50) NULL,
    OtherSpecify varchar(100) NULL,
    FatherName varchar(100) NULL,
    FatherCity varchar(50) NULL,
    FatherState varchar(50) NULL,
    MotherName varchar(100) NULL,
    MotherCity varchar(50) NULL,
    MotherState varchar(50) NULL,
    GuardianName varchar(100) NULL,
    GuardianCity varchar(50) NULL,
    GuardianState varchar(50) NULL
);

CREATE TABLE Departments (
    DeptID int NOT NULL PRIMARY KEY,
    DeptName varchar(50) NULL
);

INSERT INTO Departments (DeptID, DeptName) VALUES (1, 'Recording');

CREATE TABLE Options (
    OptionKey varchar(50) NOT NULL PRIMARY KEY,
    OptionValue varchar(255) NULL
);

INSERT INTO Options (OptionKey, OptionValue) VALUES ('resource_path', '/tmp/RenleMex');

-- StateID 1..52: the 50 states, DC and PR (alphabetical by name); territories above 52.
CREATE TABLE States (
    StateID int NOT NULL PRIMARY KEY,
    Abbreviation varchar(2) NULL,
    Name varchar(50) NULL
);

INSERT INTO States (StateID, Abbreviation, Name) VALUES
    (1, 'AL', 'Alabama'),
    (2, 'AK', 'Alaska'),
    (3, 'AZ', 'Arizona'),
    (4, 'AR', 'Arkansas'),
    (5, 'CA', 'California'),
    (6, 'CO', 'Colorado'),
    (7, 'CT', 'Connecticut'),
    (8, 'DE', 'Delaware'),
    (9, 'DC', 'District of Columbia'),
    (10, 'FL', 'Florida'),
    (11, 'GA', 'Georgia'),
    (12, 'HI', 'Hawaii'),
    (13, 'ID', 'Idaho'),
    (14, 'IL', 'Illinois'),
    (15, 'IN', 'Indiana'),
    (16, 'IA', 'Iowa'),
    (17, 'KS', 'Kansas'),
    (18, 'KY', 'Kentucky'),
    (19, 'LA', 'Louisiana'),
    (20, 'ME', 'Maine'),
    (21, 'MD', 'Maryland'),
    (22, 'MA', 'Massachusetts'),
    (23, 'MI', 'Michigan'),
    (24, 'MN', 'Minnesota'),
    (25, 'MS', 'Mississippi'),
    (26, 'MO', 'Missouri'),
    (27, 'MT', 'Montana'),
    (28, 'NE', 'Nebraska'),
    (29, 'NV', 'Nevada'),
    (30, 'NH', 'New Hampshire'),
    (31, 'NJ', 'New Jersey'),
    (32, 'NM', 'New Mexico'),
    (33, 'NY', 'New York'),
    (34, 'NC', 'North Carolina'),
    (35, 'ND', 'North Dakota'),
    (36, 'OH', 'Ohio'),
    (37, 'OK', 'Oklahoma'),
    (38, 'OR', 'Oregon'),
    (39, 'PA', 'Pennsylvania'),
    (40, 'PR', 'Puerto Rico'),
    (41, 'RI', 'Rhode Island'),
    (42, 'SC', 'South Carolina'),
    (43, 'SD', 'South Dakota'),
    (44, 'TN', 'Tennessee'),
    (45, 'TX', 'Texas'),
    (46, 'UT', 'Utah'),
    (47, 'VT', 'Vermont'),
    (48, 'VA', 'Virginia'),
    (49, 'WA', 'Washington'),
    (50, 'WV', 'West Virginia'),
    (51, 'WI', 'Wisconsin'),
    (52, 'WY', 'Wyoming'),
    (53, 'GU', 'Guam'),
    (54, 'VI', 'Virgin Islands'),
    (55, 'AS', 'American Samoa');
