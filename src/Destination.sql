-- Destination records database: the tables and columns that the conversion routines,
-- GlobalMethods and the ConversionStorage data layer write and read.
-- Reference rows (Departments, Instruments, the resource_path option) belong to the destination
-- system and are not created here.

CREATE TABLE Options (
    OptionID INT IDENTITY(1,1) PRIMARY KEY,
    OptionKey NVARCHAR(100) NOT NULL,
    OptionValue NVARCHAR(500) NULL
)
GO
CREATE TABLE Departments (
    DepartmentID INT IDENTITY(1,1) PRIMARY KEY,
    Name NVARCHAR(100) NOT NULL
)
GO
CREATE TABLE Instruments (
    InstrumentID INT IDENTITY(1,1) PRIMARY KEY,
    Code NVARCHAR(20) NULL,
    Name NVARCHAR(100) NOT NULL,
    DepartmentID INT NULL,
    IsRestricted BIT NOT NULL DEFAULT 0
)
GO
CREATE TABLE Subdivisions (
    SubdivisionID INT IDENTITY(1,1) PRIMARY KEY,
    Code NVARCHAR(50) NULL,
    Name NVARCHAR(255) NOT NULL
)
GO
CREATE TABLE Customers (
    CustomerID INT IDENTITY(1,1) PRIMARY KEY,
    Name NVARCHAR(255) NOT NULL,
    Address1 NVARCHAR(255) NULL,
    Address2 NVARCHAR(255) NULL,
    City NVARCHAR(100) NULL,
    State NVARCHAR(50) NULL,
    Zip NVARCHAR(20) NULL,
    Phone NVARCHAR(30) NULL,
    Fax NVARCHAR(30) NULL,
    Email NVARCHAR(255) NULL,
    Contact NVARCHAR(255) NULL,
    Credit BIT NOT NULL DEFAULT 0,
    Debit BIT NOT NULL DEFAULT 0,
    ExternalID NVARCHAR(100) NULL
)
GO
CREATE TABLE Receipts (
    ReceiptID INT IDENTITY(1,1) PRIMARY KEY,
    ReceiptNumber NVARCHAR(20) NOT NULL,
    ReceiptDateTime DATETIME NULL,
    Amount MONEY NOT NULL DEFAULT 0
)
GO
CREATE TABLE Documents (
    DocID INT IDENTITY(1,1) PRIMARY KEY,
    DocNumber NVARCHAR(50) NOT NULL,
    DocumentDate DATETIME NULL,
    DepartmentID INT NULL,
    RecordDateTime DATETIME NULL,
    CustomerID INT NULL,
    ReceiptID INT NULL,
    ReceivedFrom NVARCHAR(255) NULL,
    ReturnTo NVARCHAR(255) NULL,
    ReturnAdd1 NVARCHAR(255) NULL,
    ReturnAdd2 NVARCHAR(255) NULL,
    ReturnCity NVARCHAR(100) NULL,
    ReturnState NVARCHAR(50) NULL,
    ReturnZip NVARCHAR(20) NULL,
    Pages INT NULL,
    Notes NVARCHAR(MAX) NULL,
    UCCDesc NVARCHAR(MAX) NULL,
    ReleasedBy NVARCHAR(255) NULL,
    FileNumber NVARCHAR(100) NULL,
    Exempt BIT NOT NULL DEFAULT 0,
    Charged BIT NOT NULL DEFAULT 0,
    TitleNumber NVARCHAR(100) NULL,
    CreateDateTime DATETIME NULL,
    CreatorID INT NULL,
    Consideration MONEY NULL,
    DateReturned DATETIME NULL,
    LastModDateTime DATETIME NULL,
    LastModID INT NULL,
    ValidatedDate DATETIME NULL,
    ExpirationDate DATETIME NULL,
    MortgageAmount MONEY NULL,
    Paid MONEY NULL,
    eVendorID INT NULL,
    OldDocNumber NVARCHAR(50) NULL
)
GO
CREATE TABLE DocInstruments (
    DocInstrumentID INT IDENTITY(1,1) PRIMARY KEY,
    DocID INT NOT NULL,
    InstrumentID INT NOT NULL,
    Book NVARCHAR(20) NULL,
    Page NVARCHAR(20) NULL,
    Volume NVARCHAR(20) NULL,
    IsPrimary BIT NOT NULL DEFAULT 0
)
GO
CREATE TABLE Images (
    ImageID INT IDENTITY(1,1) PRIMARY KEY,
    DocID INT NOT NULL,
    PageNumber INT NOT NULL,
    FileName NVARCHAR(255) NOT NULL,
    RelativePath NVARCHAR(500) NULL,
    IsRestricted BIT NOT NULL DEFAULT 0
)
GO
CREATE TABLE Parties (
    PartyID INT IDENTITY(1,1) PRIMARY KEY,
    DocID INT NOT NULL,
    PartyType INT NOT NULL,
    Name NVARCHAR(500) NOT NULL,
    SortOrder INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE Legals (
    LegalID INT IDENTITY(1,1) PRIMARY KEY,
    DocID INT NOT NULL,
    SubdivisionID INT NULL,
    Block NVARCHAR(20) NULL,
    Lot NVARCHAR(20) NULL,
    Sec NVARCHAR(20) NULL,
    Twp NVARCHAR(20) NULL,
    Rge NVARCHAR(20) NULL,
    Legal NVARCHAR(MAX) NULL,
    LegalCompare BIGINT NULL,
    Custom1 NVARCHAR(255) NULL,
    Custom2 NVARCHAR(255) NULL,
    Custom3 NVARCHAR(255) NULL,
    Notes NVARCHAR(MAX) NULL,
    LegalSort INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE RelatedDocs (
    RelatedDocsID INT IDENTITY(1,1) PRIMARY KEY,
    DocID INT NOT NULL,
    RelatedDocID INT NULL,
    RelatedDocNumber NVARCHAR(50) NULL
)
GO
CREATE TABLE Fees (
    FeeID INT IDENTITY(1,1) PRIMARY KEY,
    ReceiptID INT NOT NULL,
    DocID INT NOT NULL,
    Quantity INT NOT NULL DEFAULT 1,
    Amount MONEY NOT NULL DEFAULT 0
)
GO
CREATE TABLE EventLogs (
    EventLogID INT IDENTITY(1,1) PRIMARY KEY,
    DocID INT NOT NULL,
    DocNumber NVARCHAR(50) NULL,
    EventType INT NOT NULL,
    UserID INT NOT NULL DEFAULT 0,
    EventDateTime DATETIME NULL
)
GO
CREATE TABLE ConversionKey (
    ConversionKeyID INT IDENTITY(1,1) PRIMARY KEY,
    DocID INT NOT NULL,
    DocumentID NVARCHAR(50) NOT NULL,
    Department NVARCHAR(100) NULL,
    AttachmentID NVARCHAR(50) NULL
)
GO
CREATE TABLE ConversionLog (
    ConversionLogID INT IDENTITY(1,1) PRIMARY KEY,
    DocID INT NULL,
    DocNumber NVARCHAR(50) NULL,
    OriginalValue NVARCHAR(MAX) NULL,
    NewValue NVARCHAR(MAX) NULL,
    Exception NVARCHAR(MAX) NULL,
    InnerException NVARCHAR(MAX) NULL,
    Comment NVARCHAR(MAX) NULL,
    ConversionSection NVARCHAR(50) NULL,
    Type NVARCHAR(50) NULL,
    LogDateTime DATETIME NULL
)
GO
CREATE TABLE CorrectingRejects (
    CorrectingRejectsID INT IDENTITY(1,1) PRIMARY KEY,
    DocumentID NVARCHAR(50) NOT NULL,
    CorrectedDocID INT NOT NULL
)
GO
CREATE TABLE HistoricalIndexListings (
    IndexListingID INT IDENTITY(1,1) PRIMARY KEY,
    Name NVARCHAR(255) NOT NULL,
    ParentID INT NULL
)
GO
CREATE TABLE HistoricalIndexImages (
    IndexImageID INT IDENTITY(1,1) PRIMARY KEY,
    IndexListingID INT NOT NULL,
    FileName NVARCHAR(255) NOT NULL,
    RelativePath NVARCHAR(500) NULL,
    PageNumber INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE BirthAndDeath (
    BirthAndDeathID INT IDENTITY(1,1) PRIMARY KEY,
    DocID INT NOT NULL,
    RecordType NVARCHAR(10) NOT NULL,
    LastName NVARCHAR(100) NULL,
    FirstName NVARCHAR(100) NULL,
    MiddleName NVARCHAR(100) NULL,
    FatherName NVARCHAR(255) NULL,
    MotherName NVARCHAR(255) NULL,
    Gender NVARCHAR(10) NULL,
    SSN NVARCHAR(11) NULL,
    BirthDate DATETIME NULL,
    DeathDate DATETIME NULL,
    City NVARCHAR(100) NULL,
    County NVARCHAR(100) NULL,
    PlaceOfDeath NVARCHAR(255) NULL,
    Cemetery NVARCHAR(255) NULL,
    Plot NVARCHAR(100) NULL,
    Informant NVARCHAR(255) NULL
)
GO
CREATE TABLE MarriageLicenses (
    LicenseID INT IDENTITY(1,1) PRIMARY KEY,
    DocID INT NOT NULL,
    RecordedDocID INT NULL,
    LicenseNumber NVARCHAR(50) NULL,
    RecordedDate DATETIME NULL,
    RecordedBy NVARCHAR(255) NULL,
    RecordedByTitle NVARCHAR(100) NULL,
    ApplicationDate DATETIME NULL,
    MarriageDate DATETIME NULL,
    CeremonyPerformedBy NVARCHAR(255) NULL,
    CeremonyType NVARCHAR(50) NULL,
    CeremonyCounty NVARCHAR(100) NULL,
    CeremonyCity NVARCHAR(100) NULL,
    CeremonyState NVARCHAR(50) NULL,
    MarriageType NVARCHAR(50) NULL,
    MarriageLocation NVARCHAR(255) NULL,
    IssueDate DATETIME NULL,
    IssuedBy NVARCHAR(255) NULL,
    IssuedByCounty NVARCHAR(100) NULL,
    IssuedByTitle NVARCHAR(100) NULL,
    ResidenceStreet NVARCHAR(255) NULL,
    ResidenceCity NVARCHAR(100) NULL,
    ResidenceState NVARCHAR(50) NULL,
    ResidenceZip NVARCHAR(20) NULL,
    MailToStreet NVARCHAR(255) NULL,
    MailToCity NVARCHAR(100) NULL,
    MailToState NVARCHAR(50) NULL,
    MailToZip NVARCHAR(20) NULL,
    ReturnedDate DATETIME NULL,
    ReturnedBy NVARCHAR(255) NULL,
    ReturnedByTitle NVARCHAR(100) NULL,
    MaritalStatus NVARCHAR(50) NULL,
    FiveDayWaiver BIT NOT NULL DEFAULT 0,
    HadCounceling BIT NOT NULL DEFAULT 0,
    AreApplicantsRelated BIT NOT NULL DEFAULT 0,
    HowRelated NVARCHAR(255) NULL
)
GO
CREATE TABLE MarriageParties (
    PartyID INT IDENTITY(1,1) PRIMARY KEY,
    LicenseID INT NULL,
    PartyType INT NOT NULL,
    FirstName NVARCHAR(100) NULL,
    MiddleName NVARCHAR(100) NULL,
    LastName NVARCHAR(100) NULL,
    Suffix NVARCHAR(20) NULL,
    AltFirstName NVARCHAR(100) NULL,
    AltMiddleName NVARCHAR(100) NULL,
    AltLastName NVARCHAR(100) NULL,
    SSN NVARCHAR(11) NULL,
    BirthName NVARCHAR(255) NULL,
    MaidenName NVARCHAR(100) NULL,
    POB NVARCHAR(255) NULL,
    Birthplace NVARCHAR(255) NULL,
    Street NVARCHAR(255) NULL,
    City NVARCHAR(100) NULL,
    State NVARCHAR(50) NULL,
    Zip NVARCHAR(20) NULL,
    ResidenceCounty NVARCHAR(100) NULL,
    PrevMarriageLocation NVARCHAR(255) NULL,
    ApproximateEndDate NVARCHAR(50) NULL,
    FelonyLocation NVARCHAR(255) NULL,
    CourtType NVARCHAR(100) NULL,
    ProofDescription NVARCHAR(255) NULL,
    BirthCounty NVARCHAR(100) NULL,
    BirthCity NVARCHAR(100) NULL,
    TelephoneNumber NVARCHAR(30) NULL,
    EmailAddress NVARCHAR(255) NULL,
    PreviousPartner NVARCHAR(255) NULL,
    ProofTypeID INT NULL,
    RaceID INT NULL,
    EndReasonID INT NULL,
    MarriageCount INT NULL,
    College INT NULL,
    Education INT NULL,
    Gender NVARCHAR(10) NULL,
    ProofAge NVARCHAR(100) NULL,
    Classification NVARCHAR(100) NULL,
    DOB DATETIME NULL,
    DateEnded DATETIME NULL,
    HasFelonyConviction BIT NOT NULL DEFAULT 0,
    IsFirstMarriage BIT NOT NULL DEFAULT 0,
    OtherNotMarried BIT NOT NULL DEFAULT 0,
    VoluntaryContribution BIT NOT NULL DEFAULT 0,
    EitherMarried BIT NOT NULL DEFAULT 0,
    RelatedToApplicant BIT NOT NULL DEFAULT 0,
    DelinquentSupport BIT NOT NULL DEFAULT 0,
    DivorcedLast30 BIT NOT NULL DEFAULT 0
)
GO
CREATE TABLE MarriagePartyParents (
    ParentID INT IDENTITY(1,1) PRIMARY KEY,
    PartyID INT NOT NULL,
    ParentType INT NOT NULL,
    FullName NVARCHAR(255) NULL,
    FirstName NVARCHAR(100) NULL,
    MiddleName NVARCHAR(100) NULL,
    LastName NVARCHAR(100) NULL,
    MaidenName NVARCHAR(100) NULL,
    POB NVARCHAR(255) NULL,
    Location NVARCHAR(255) NULL,
    Address NVARCHAR(255) NULL,
    City NVARCHAR(100) NULL,
    State NVARCHAR(50) NULL,
    Zip NVARCHAR(20) NULL
)
GO
CREATE TABLE MarriageWitnesses (
    WitnessID INT IDENTITY(1,1) PRIMARY KEY,
    LicenseID INT NULL,
    WitnessType INT NOT NULL,
    FullName NVARCHAR(255) NULL,
    Street NVARCHAR(255) NULL,
    City NVARCHAR(100) NULL,
    State NVARCHAR(50) NULL,
    Zip NVARCHAR(20) NULL,
    Title NVARCHAR(100) NULL
)
GO
