-- The destination database: the tables and columns that GlobalMethods and ConversionStorage read and write.
CREATE TABLE Documents (DocID INT IDENTITY(1,1), DocNumber NVARCHAR(20), RecordDateTime DATETIME, DocumentDate DATETIME,
    DepartmentID INT, CustomerID INT, ReceiptID INT, ReceivedFrom NVARCHAR(50), ReturnTo NVARCHAR(50), ReturnAdd1 NVARCHAR(50),
    ReturnAdd2 NVARCHAR(50), ReturnCity NVARCHAR(50), ReturnState NVARCHAR(2), ReturnZip NVARCHAR(10), DateReturned DATETIME,
    Pages INT, Paid DECIMAL(18,2), Notes NVARCHAR(MAX), Consideration DECIMAL(18,2), UCCDesc NVARCHAR(40), ReleasedBy NVARCHAR(20),
    FileNumber NVARCHAR(20), TitleNumber NVARCHAR(10), oldDocNumber NVARCHAR(20), CreateDateTime DATETIME, CreatorID INT,
    LastModDateTime DATETIME, LastModID INT, ValidatedDate DATETIME, eVendorID INT);
CREATE TABLE Instruments (InstrumentID INT IDENTITY(1,1), Name NVARCHAR(50), Code NVARCHAR(15), Party1 NVARCHAR(50),
    Party2 NVARCHAR(50), BookTypeID INT, FeeStructureID INT, DocLabel NVARCHAR(50), DocLabel2 NVARCHAR(50), FieldGroupID INT,
    WorkflowSchemaID INT, FileNumberGroupID INT, eRecordingSchemaID INT, eRecord BIT, ExportToiDoc BIT, HasLabelsDefined BIT,
    LienSearch BIT, MortgageReg BIT, PT55 BIT, SalesReport BIT, ShowAssessorTab BIT, ShowCollateralTab BIT, ShowExtendedTab BIT);
CREATE TABLE DocInstruments (DocID INT, InstrumentID INT, Book NVARCHAR(30), Page NVARCHAR(10), VolCert NVARCHAR(50));
CREATE TABLE DeptInstruments (DeptID INT, InstrumentID INT);
CREATE TABLE Departments (DeptID INT IDENTITY(1,1), DeptName NVARCHAR(50));
CREATE TABLE Receipts (ReceiptID INT IDENTITY(1,1), ReceiptNumber NVARCHAR(20));
CREATE TABLE ReceiptItems (ReceiptItemID INT IDENTITY(1,1), ReceiptID INT, DocID INT, InstrumentID INT, ChargeTotal DECIMAL(18,2));
CREATE TABLE Transactions (TransactionID INT IDENTITY(1,1), ReceiptID INT, ReceiptItemID INT, DocID INT, AccountID INT,
    Amount DECIMAL(18,2), PaymentType NVARCHAR(20));
CREATE TABLE Parties (PartyID INT IDENTITY(1,1), DocID INT, PartyName NVARCHAR(100), PartyType INT, SortOrder INT);
CREATE TABLE Legals (LegalID INT IDENTITY(1,1), Block NVARCHAR(50), Lot NVARCHAR(50), Twp NVARCHAR(50), Rge NVARCHAR(50),
    Sec NVARCHAR(50), Legal NVARCHAR(MAX), LegalCompare NVARCHAR(MAX), Notes NVARCHAR(MAX), Custom1 NVARCHAR(50),
    Custom2 NVARCHAR(50), Custom3 NVARCHAR(50), Page NVARCHAR(10), Sort INT, AbstractNumber NVARCHAR(50), SurveyName NVARCHAR(100),
    CityID INT, SubdivisionID INT, DocID INT);
CREATE TABLE RelatedDocs (RelatedDocID INT IDENTITY(1,1));
CREATE TABLE Images (ImageID INT IDENTITY(1,1), DocID INT, PageNumber INT);
CREATE TABLE ConversionLog (ConversionLogID INT IDENTITY(1,1), DocID INT, DocNumber NVARCHAR(20), OriginalValue NVARCHAR(MAX),
    NewValue NVARCHAR(MAX), Exception NVARCHAR(MAX), InnerException NVARCHAR(MAX), Comment NVARCHAR(MAX),
    ConversionSection NVARCHAR(50), Type NVARCHAR(50));
CREATE TABLE ConversionKey (DocID INT, DocumentID NVARCHAR(50));
CREATE TABLE Options (OptionID INT IDENTITY(1,1), OptionKey NVARCHAR(100), OptionValue NVARCHAR(MAX));
CREATE TABLE Customers (CustomerID INT IDENTITY(1,1), Name NVARCHAR(100), ExternalID NVARCHAR(50));
CREATE TABLE Cities (CityID INT IDENTITY(1,1), CityName NVARCHAR(50), CityCode NVARCHAR(20));
CREATE TABLE Subdivisions (SubdivisionID INT IDENTITY(1,1), SubdivisionName NVARCHAR(100), SubCode NVARCHAR(20));
CREATE TABLE States (StateID INT IDENTITY(1,1), Name NVARCHAR(50), Abbreviation NVARCHAR(2));
CREATE TABLE ZipCodes (Zip NVARCHAR(10), City NVARCHAR(50), State NVARCHAR(2));
CREATE TABLE Users (UserID INT IDENTITY(1,1), UserName NVARCHAR(50));
CREATE TABLE BookTypes (BookTypeID INT IDENTITY(1,1), TypeName NVARCHAR(50));
CREATE TABLE FeeStructures (FeeStructureID INT IDENTITY(1,1), Name NVARCHAR(50));
CREATE TABLE MarriageLicenses (LicenseID INT IDENTITY(1,1), LicenseNumber NVARCHAR(20), DocID INT);
CREATE TABLE MarriageParties (PartyID INT IDENTITY(1,1), LicenseID INT, Type INT);
CREATE TABLE MarriageRaces (RaceID INT IDENTITY(1,1), Race NVARCHAR(50));
CREATE TABLE MarriageEndReasons (ReasonID INT IDENTITY(1,1), Reason NVARCHAR(50));
CREATE TABLE HistoricalIndexListings (HistoricalIndexListingID INT IDENTITY(1,1), Name NVARCHAR(100), ParentID INT);
CREATE TABLE Titles (TitleID INT IDENTITY(1,1), IssueDate DATETIME, Cancelled BIT);
CREATE TABLE TitleLiens (TitleLienID INT IDENTITY(1,1));
CREATE TABLE EventLogs (EventLogID INT IDENTITY(1,1), Title NVARCHAR(50), Details NVARCHAR(MAX), ItemType INT, ItemID INT,
    EventDateTime DATETIME, UserID INT, WorkStation NVARCHAR(50));
