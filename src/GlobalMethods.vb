' Shared helpers for a data conversion into a records database: connection string templates,
' field-number enums, one-value lookups against SQL Server tables, date and text parsers, wrappers
' that store domain objects through ConversionStorage.DataController, and plain-text balancing
' reports. Almost every lookup builds a SELECT with SqlSafe-quoted text and runs ExecuteScalar on
' the caller's open SqlConnection. A missing row or NULL comes back as 0 or an empty string. The
' report routines share the module-level mReportFile and mReportWriter with WriteReportEntry.
' DoConversionReport also writes each figure to the conversion log through WriteConversionLog,
' after pointing DataController at the destination database. The status helpers, IsDateValid and
' the module's own field initialisers read controls on frmMain, so the main form's controls must
' exist before they run.
Imports ConversionStorage

Public Module GlobalMethods
    ''' <summary>
    ''' Connection string templates with bracketed placeholders such as [server], [database],
    ''' [FilePath] and [path], which callers fill in with Replace; the ones ending in dbq= or Dbq=
    ''' expect a folder path appended. Within this module only SQL_CONSTR is filled in, by
    ''' SharedConnection.
    ''' </summary>
    Public Const SQL_CONSTR As String = "Provider=SQLOLEDB.1;Persist Security Info=False;Integrated Security=SSPI;Initial Catalog=[database];Data Source=[server];"
    Public Const SQLCLIENT_CONSTR As String = "Data Source=[server];Initial Catalog=[database];Integrated Security=SSPI;"
    Public Const JET_CONSTR As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=[FilePath]\[Database];"
    Public Const ACE_CONSTR As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=[FilePath]\[Database];Persist Security Info=False;"
    Public Const TEXT_CONSTR As String = "Driver={Microsoft Text-Treiber (*.txt; *.csv)};dbq="
    Public Const TEXT_CONSTREX As String = "Driver={Microsoft Text Driver (*.txt; *.csv)};dbq=[path];" & "Extended properties='text;HDR=YES;IMEX=1'"
    Public Const VFP_CONSTR As String = "Driver={Microsoft dBASE Driver (*.dbf)};DriverID=277;Dbq="
    Public Const VFP_OLEDB_CONSTR As String = "Provider=vfpoledb;Data Source=C:\MyDataDirectory\;Collating Sequence=general;"
    Public Const ORCL_CONSTR As String = "Data Source=(DESCRIPTION=(ADDRESS_LIST=(ADDRESS=(PROTOCOL=TCP)(HOST=[server])(PORT=1521)))(CONNECT_DATA=(SERVER=DEDICATED)(SERVICE_NAME=[database])));User Id=RECORDER;Password=RECORDER;"
    Public Const DSN_CONSTR As String = "DSN=RECO;Uid=RECORDER;Pwd=RECORDER;"
    ''' <summary>
    ''' Holds the three parts of a combined city, state and zip line; ParseCSZ below returns the
    ''' same three parts through ByRef arguments instead of this structure.
    ''' </summary>
    Public Structure CityStateZip
        Dim City As String
        Dim State As String
        Dim Zip As String
    End Structure

#Region "Constants"
    ''' <summary>
    ''' Section names go into the conversion log as text through ToString:
    ''' ConversionSections.Legals.ToString() gives "Legals". Renaming a member therefore changes
    ''' what is stored in the log's section column.
    ''' </summary>
    Public Enum ConversionSections
        Conversion
        Customers
        Documents
        Images
        Instruments
        Lookups
        Legals
        Marriage
        Parties
        Related
        Titles
        HistoricalIndexListings
        HistoricalIndexImages
    End Enum

    ''' <summary>
    ''' Start_Conversion is pinned at 0 and the rest count up from it. Log writers turn a member
    ''' into its type text with ToString().Replace("_", " "), so Record_Balancing is stored as
    ''' "Record Balancing". That is the exact text DoConversionReport deletes before rebuilding its
    ''' rows, so renaming that member breaks the match.
    ''' </summary>
    Public Enum EventType
        Start_Conversion = 0
        Start_Section
        Exception
        Invalid_Entry
        Truncation
        No_Parent_Record
        File_Not_Found
        End_Section
        Record_Balancing
        End_Conversion
        Data_Correction
    End Enum

    ''' <summary>
    ''' Members have implicit values counting up from 0 in declaration order (DocNumber = 0,
    ''' RecordDateTime = 1 and so on). Inserting or reordering a member shifts the number of every
    ''' later one.
    ''' </summary>
    Public Enum DocumentFields
        DocNumber
        RecordDateTime
        DocumentDate
        ReceivedFrom
        ReturnTo
        ReturnAdd1
        ReturnAdd2
        ReturnCity
        ReturnState
        ReturnZip
        DateReturned
        Pages
        Paid
        Notes
        Consideration
        UCCDesc
        ReleasedBy
        FileNumber
        TitleNumber
        CreateDateTime
        LastModDateTime
        ValidatedDate
        oldDocNumber
    End Enum

    ''' <summary>
    ''' Block is 0 and each following member is one higher, ending with DocID at 17; any insertion
    ''' moves the values after it.
    ''' </summary>
    Public Enum LegalFields
        Block = 0
        Lot
        Twp
        Rge
        Sec
        Legal
        LegalCompare
        Notes
        Custom1
        Custom2
        Custom3
        Page
        Sort
        AbstractNumber
        SurveyName
        CityID
        SubdivisionID
        DocID
    End Enum

    ''' <summary>
    ''' PartyName through DocID are 0 to 3. The lookups in this module treat PartyType 1 and 2 as
    ''' the two sides of a document: GetPartyID filters on type 2, and DoConversionReport counts
    ''' type 1 as grantors and type 2 as grantees.
    ''' </summary>
    Public Enum PartyFields
        PartyName = 0
        PartyType
        SortOrder
        DocID
    End Enum

    ''' <summary>
    ''' Book is 0 and DocID is 4; the values come only from declaration order.
    ''' </summary>
    Public Enum DocInstFields
        Book = 0
        Page
        VolCert
        InstrumentID
        DocID
    End Enum

    ''' <summary>
    ''' Name is 0 and DocLabel2 is 7; inserting a member shifts every later value.
    ''' </summary>
    Public Enum InstrumentFields
        Name = 0
        Code
        Party1
        Party2
        BookTypeID
        FeeStructureID
        DocLabel
        DocLabel2
    End Enum

    ''' <summary>
    ''' RelativePath is 0 and DocID is 5, numbered in declaration order.
    ''' </summary>
    Public Enum ImageFields
        RelativePath = 0
        FileName
        PageNumber
        ImageTypeID
        LastModfied
        DocID
    End Enum

    ''' <summary>
    ''' Thirty-five members numbered from 0 (LicenseNumber) to 34 (FiveDayWaiver) in declaration
    ''' order. A new member belongs at the end unless every user of the numbers is updated with it.
    ''' </summary>
    Public Enum MarriageLicenseFields
        LicenseNumber
        ApplicationDate
        MarriageDate
        IssuedBy
        IssuedByTitle
        IssuedByCounty
        CeremonyType
        AreApplicantsRelated
        MarritalStatus
        HowRelated
        CeremonyCity
        CeremonyCounty
        CeremonyState
        RecordedDocID
        DocID
        ReturnedDate
        ReturnedBy
        ReturnedByTitle
        ResidenceStreet
        ResidenceCity
        ResidenceState
        ResidenceZip
        HadCounceling
        IssueDate
        MarriageLocation
        RecordedDate
        RecordedByTitle
        RecordedBy
        MailToStreet
        MailToCity
        MailToState
        MailToZip
        CeremonyPerformedBy
        MarriageType
        FiveDayWaiver
    End Enum

    ''' <summary>
    ''' Members run from LicenseID at 0 to PreviousPartner at 52 in declaration order, so the same
    ''' insertion rule applies.
    ''' </summary>
    Public Enum MarriagePartyFields
        LicenseID
        Type
        FirstName
        MiddleName
        LastName
        MaidenName
        SSN
        Street
        City
        State
        Zip
        POB
        DOB
        MarriageCount
        DateEnded
        Education
        College
        PrevEndReasonID
        RaceID
        ProofTypeID
        Birthplace
        CourtType
        ProofDescription
        BirthName
        InCityLimits
        AlternateStreet
        AlternateCity
        AlternateState
        AlternateZip
        AltInCityLimits
        AlternateCounty
        AltFirstName
        AltMiddleName
        AltLastName
        PrevFirstName
        PrevMiddleName
        PrevLastName
        HasFelonyConviction
        FelonyLocation
        ApproximateEndDate
        BirthCity
        BirthCounty
        TelephoneNumber
        EmailAddress
        DivorcedLast30
        EitherMarried
        DelinquentSupport
        RelatedToApplicant
        ProofAge
        Suffix
        Gender
        Classification
        PreviousPartner
    End Enum

    ''' <summary>
    ''' PartyID is 0 and MaidenName is 12; Type, Location and Address carry their own notes below.
    ''' </summary>
    Public Enum MarriagePartyParentsFields
        PartyID
        FirstName
        MiddleName
        LastName
        FullName
        City
        State
        POB
        Type   'Indictes birth, marriage, etc. so that application can behave appropriately
        Location 'Indicates if city or county
        Address 'Address can display County or City depending on "Location" value
        Zip
        MaidenName
    End Enum

#End Region

    ''' <summary>
    ''' Read by SharedConnection. While it is True, a closed shared connection is reopened on every
    ''' read of the property. While it is False (its default), the property hands back the
    ''' connection without opening it.
    ''' </summary>
    Public ConnectedToDB As Boolean

    Private sSvr As String = frmMain.txtSharedServer.Text
    Private sDb As String = frmMain.txtDestDatabase.Text
    Private sSharedConStr As String = String.Empty
    ''' <summary>
    ''' A single connection object is created when the module loads and reused for the whole run.
    ''' SharedConnection only changes its connection string while it is closed, and it never
    ''' disposes it.
    ''' </summary>
    Private _sharedConnection As OleDb.OleDbConnection = New OleDb.OleDbConnection

#Region "Public Properties"

    ''' <summary>
    ''' Gets the SharedConnection to the Destination Database
    ''' </summary>
    ''' <value>-</value>
    ''' <returns>OleDbConnection</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property SharedConnection As OleDb.OleDbConnection
        Get
            If Not String.IsNullOrEmpty(sSvr) AndAlso Not String.IsNullOrEmpty(sDb) AndAlso _sharedConnection.State = ConnectionState.Closed Then
                ' The connection string is rebuilt from SQL_CONSTR on every read while the connection
                ' is closed (an open one refuses a new string) by filling in the
                ' [database] and [server] placeholders. sSvr and sDb were read from the form once,
                ' when the module's fields were initialised, so later edits to those text boxes
                ' are not seen here.
                sSharedConStr = Replace(Replace(SQL_CONSTR, "[database]", sDb), "[server]", sSvr)
                _sharedConnection.ConnectionString = sSharedConStr
            End If

            ' Reopening happens only while ConnectedToDB is True. A caller that closes the
            ' connection therefore gets it opened again on its next read of the property, while
            ' with ConnectedToDB False a closed connection is returned closed.
            If ConnectedToDB AndAlso _sharedConnection IsNot Nothing AndAlso _
                 _sharedConnection.State = ConnectionState.Closed Then

                _sharedConnection.Open()
                Debug.WriteLine("Reopening connection!")
            End If

            Return _sharedConnection
        End Get
    End Property

#End Region

#Region "Get Property Values from SQL tables"

    ''' <summary>
    ''' Maps a source DocumentID to the DocID stored in ConversionKey. Val(ExecuteScalar &amp; "")
    ''' is the pattern the numeric lookups in this module use. No row gives Nothing and a NULL gives
    ''' DBNull, and both concatenate to an empty string. Val of that is 0, so 0 means not found.
    ''' When several rows match, ExecuteScalar takes the first column of the first row returned.
    ''' </summary>
    Public Function GetKeyId(con As SqlClient.SqlConnection, doc As String) As Integer
        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand
        cmd.Connection = con

        Dim sSql As String = "SELECT DocID FROM ConversionKey WHERE DocumentID = '" & SqlSafe(doc) & "'"
        cmd.CommandText = sSql
        GetKeyId = Val(cmd.ExecuteScalar & "")
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Matches on DocNumber alone. When the same number exists in more than one department, the
    ''' first row returned wins; the overload below narrows the match with DepartmentID.
    ''' </summary>
    Public Function GetDocID(con As SqlClient.SqlConnection, DocNum As String) As Integer
        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand
        cmd.Connection = con

        Dim sSql As String = "SELECT DocID FROM Documents WHERE DocNumber = '" & SqlSafe(DocNum) & "'"
        cmd.CommandText = sSql
        GetDocID = Val(cmd.ExecuteScalar & "")
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Same lookup restricted to one department. dept is an Integer, so it is appended to the SQL
    ''' without quotes or escaping.
    ''' </summary>
    Public Function GetDocID(con As SqlClient.SqlConnection, DocNum As String, dept As Integer) As Integer
        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand
        cmd.Connection = con

        Dim sSql As String = "SELECT DocID FROM Documents WHERE DocNumber = '" & SqlSafe(DocNum) & _
            "' AND DepartmentID = " & dept
        cmd.CommandText = sSql
        GetDocID = Val(cmd.ExecuteScalar & "")
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Finds a document by its book and page pair, both compared as text in DocInstruments; returns
    ''' 0 when no instrument row has that pair.
    ''' </summary>
    Public Function GetRelatedDocID(con As SqlClient.SqlConnection, bk As String, pg As String) As Integer
        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand
        cmd.Connection = con

        Dim sSql As String = "SELECT DocID FROM DocInstruments WHERE Book = '" & _
            SqlSafe(bk) & "' AND Page = '" & SqlSafe(pg) & "'"
        cmd.CommandText = sSql
        GetRelatedDocID = Val(cmd.ExecuteScalar & "")
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Adds the instrument to the book and page match, so two instruments filed at the same book
    ''' and page resolve to different documents.
    ''' </summary>
    Public Function GetRelatedDocID(con As SqlClient.SqlConnection, bk As String, pg As String, inst As Integer) As Integer
        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand
        cmd.Connection = con

        Dim sSql As String = "SELECT DocID FROM DocInstruments WHERE Book = '" & _
            SqlSafe(bk) & "' AND Page = '" & SqlSafe(pg) & "' AND InstrumentID = " & inst
        cmd.CommandText = sSql
        GetRelatedDocID = Val(cmd.ExecuteScalar & "")
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Returns the first department linked to the instrument in DeptInstruments, or 0 when it has
    ''' none.
    ''' </summary>
    Public Function GetDepartmentIDFromInstrument(con As SqlClient.SqlConnection, inst As Integer) As Integer
        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand
        cmd.Connection = con

        Dim sSql As String = "SELECT DeptID FROM DeptInstruments WHERE InstrumentID = " & inst
        cmd.CommandText = sSql
        GetDepartmentIDFromInstrument = Val(cmd.ExecuteScalar & "")
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Reads the DepartmentID of one document; a missing document or a NULL department both give 0.
    ''' </summary>
    Public Function GetDocDepartment(con As SqlClient.SqlConnection, id As Integer) As Integer
        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand
        cmd.Connection = con

        Dim sSql As String = "SELECT DepartmentID FROM Documents WHERE DocID = " & id
        cmd.CommandText = sSql
        GetDocDepartment = Val(cmd.ExecuteScalar & "")
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Returns the first ReceiptID carrying that receipt number, or 0 when none does.
    ''' </summary>
    Public Function GetReceiptID(con As SqlClient.SqlConnection, RecNum As String) As Integer
        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand
        cmd.Connection = con

        'Removed receipt date matching as I don't believe it's part of the primary key
        Dim sSql As String = "SELECT ReceiptID FROM Receipts WHERE ReceiptNumber = '" & _
            SqlSafe(RecNum) & "' "
        cmd.CommandText = sSql
        GetReceiptID = Val(cmd.ExecuteScalar & "")
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' GetLicenceID and GetMLDocID both look up a license by its number in MarriageLicenses. This
    ''' one returns the license's own key, and GetMLDocID returns the DocID of the document tied to
    ''' it. Each gives 0 when no license matches.
    ''' </summary>
    Public Function GetLicenceID(con As SqlClient.SqlConnection, num As String) As Integer
        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand
        cmd.Connection = con

        Dim sSql As String = "SELECT LicenseID FROM MarriageLicenses WHERE LicenseNumber = '" & _
            SqlSafe(num) & "' "
        cmd.CommandText = sSql
        GetLicenceID = Val(cmd.ExecuteScalar & "")
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Same LicenseNumber match as GetLicenceID, but reads the license's DocID column.
    ''' </summary>
    Public Function GetMLDocID(con As SqlClient.SqlConnection, num As String) As Integer
        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand
        cmd.Connection = con

        Dim sSql As String = "SELECT DocID FROM MarriageLicenses WHERE LicenseNumber = '" & _
            SqlSafe(num) & "'"
        cmd.CommandText = sSql
        GetMLDocID = Val(cmd.ExecuteScalar & "")
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Picks one party of a license by its Type value, so a license with one party of each type has
    ''' one answer per type; 0 when that party is missing.
    ''' </summary>
    Public Function GetMarrigePartyID(con As SqlClient.SqlConnection, lic As Integer, type As Integer) As Integer
        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand
        cmd.Connection = con

        Dim sSql As String = "SELECT PartyID FROM MarriageParties WHERE LicenseId = " & _
            lic & " AND Type = " & type
        cmd.CommandText = sSql
        GetMarrigePartyID = Val(cmd.ExecuteScalar & "")
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Reads the receipt attached to a document. A document without one returns 0, the same value
    ''' DoConversionReport counts as having no receipt.
    ''' </summary>
    Public Function GetReceiptIdFromDocument(con As SqlClient.SqlConnection, docid As Integer) As Integer
        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand
        cmd.Connection = con

        Dim sSql As String = "SELECT ReceiptID FROM Documents WHERE DocID = " & _
            docid
        cmd.CommandText = sSql
        GetReceiptIdFromDocument = Val(cmd.ExecuteScalar & "")
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Returns the first ReceiptItemID on the receipt; with several items, which one comes first
    ''' depends on the row order the server returns.
    ''' </summary>
    Public Function GetReceiptItemID(con As SqlClient.SqlConnection, rcpt As Integer) As Integer
        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand
        cmd.Connection = con

        Dim sSql As String = "SELECT ReceiptItemID FROM ReceiptItems WHERE ReceiptID = " & _
            rcpt
        cmd.CommandText = sSql
        GetReceiptItemID = Val(cmd.ExecuteScalar & "")
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Looks up a book type by its exact TypeName text; 0 when the name is unknown.
    ''' </summary>
    Public Function GetBookTypeID(con As SqlClient.SqlConnection, Book As String) As Integer
        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand
        cmd.Connection = con

        Dim sSql As String = "SELECT BookTypeID FROM BookTypes WHERE TypeName = '" & SqlSafe(Book) & "'"
        cmd.CommandText = sSql
        GetBookTypeID = Val(cmd.ExecuteScalar & "")
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' GetInstIDByCode matches Instruments.Code, while GetInstID below matches Instruments.Name;
    ''' both return 0 when nothing matches.
    ''' </summary>
    Public Function GetInstIDByCode(con As SqlClient.SqlConnection, Inst As String) As Integer
        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand
        cmd.Connection = con

        Dim sSql As String = "SELECT InstrumentID FROM Instruments WHERE Code = '" & SqlSafe(Inst) & "'"
        cmd.CommandText = sSql
        GetInstIDByCode = Val(cmd.ExecuteScalar & "")
        cmd.Dispose()
    End Function

    Public Function GetInstID(con As SqlClient.SqlConnection, Inst As String) As Integer
        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand
        cmd.Connection = con

        Dim sSql As String = "SELECT InstrumentID FROM Instruments WHERE Name = '" & SqlSafe(Inst) & "'"

        cmd.CommandText = sSql
        GetInstID = Val(cmd.ExecuteScalar & "")
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Returns the instrument of a document through DocInstruments; with several instruments on one
    ''' document, only the first row returned is used.
    ''' </summary>
    Public Function GetInstIDFromDoc(con As SqlClient.SqlConnection, doc As Integer) As Integer

        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand
        cmd.Connection = con

        Dim sSql As String = "SELECT InstrumentID FROM DocInstruments WHERE DocID = " & doc

        cmd.CommandText = sSql
        GetInstIDFromDoc = Val(cmd.ExecuteScalar & "")
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Root folders are stored with a NULL ParentID, so this overload only finds top-level
    ''' listings. The overload below finds a child by name under a given parent id. Calling this one
    ''' for the first folder and the other for each deeper one resolves a folder path level by
    ''' level.
    ''' </summary>
    Public Function GetHistoricalFolderID(con As SqlClient.SqlConnection, folder As String) As Integer

        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand
        cmd.Connection = con

        Dim sSql As String = "SELECT HistoricalIndexListingID FROM HistoricalIndexListings WHERE Name = '" & SqlSafe(folder) & "' AND ParentID IS NULL"

        cmd.CommandText = sSql
        GetHistoricalFolderID = Val(cmd.ExecuteScalar & "")
        cmd.Dispose()
    End Function

    Public Function GetHistoricalFolderID(con As SqlClient.SqlConnection, folder As String, parent As Integer) As Integer

        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand
        cmd.Connection = con

        Dim sSql As String = "SELECT HistoricalIndexListingID FROM HistoricalIndexListings WHERE " & _
            "Name = '" & SqlSafe(folder) & "' AND ParentID = " & parent

        cmd.CommandText = sSql
        GetHistoricalFolderID = Val(cmd.ExecuteScalar & "")
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Matches the bracketed [Name] column of FeeStructures; returns 0 for an unknown fee structure
    ''' name.
    ''' </summary>
    Public Function GetFeeStructureID(con As SqlClient.SqlConnection, fee As String) As Integer
        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand
        cmd.Connection = con

        Dim sSql As String = "SELECT FeeStructureID FROM FeeStructures WHERE [Name] = '" & SqlSafe(fee) & "'"
        cmd.CommandText = sSql
        GetFeeStructureID = Val(cmd.ExecuteScalar & "")
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Same query as the three-argument GetDocID but run through OleDb, so it works on an
    ''' OleDbConnection such as the one SharedConnection returns.
    ''' </summary>
    Public Function GetTitlesDocID(con As OleDb.OleDbConnection, DocNum As String, dept As Integer) As Integer
        Dim cmd As OleDb.OleDbCommand = New OleDb.OleDbCommand
        cmd.Connection = con

        Dim sSql As String = "SELECT DocID FROM Documents WHERE DocNumber = '" & SqlSafe(DocNum) & _
            "' AND DepartmentID = " & dept
        cmd.CommandText = sSql
        GetTitlesDocID = Val(cmd.ExecuteScalar & "")
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Tries the exact instrument name 'MAR LIC' first, then any name starting with 'MARR'. The
    ''' fallback runs only when the first query gives 0. If several names start with 'MARR',
    ''' ExecuteScalar returns the first row the server sends.
    ''' </summary>
    Public Function GetMarrigeLicInstrument(con As SqlClient.SqlConnection) As Integer
        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand
        cmd.Connection = con

        Dim sSql As String = "SELECT InstrumentID FROM Instruments WHERE Name = 'MAR LIC'"
        cmd.CommandText = sSql
        GetMarrigeLicInstrument = Val(cmd.ExecuteScalar & "")

        If GetMarrigeLicInstrument = 0 Then 'A few clients had name different
            sSql = "SELECT InstrumentID FROM Instruments WHERE Name LIKE 'MARR%'"
            cmd.CommandText = sSql
            GetMarrigeLicInstrument = Val(cmd.ExecuteScalar & String.Empty)
        End If

        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Department names are compared as exact text; 0 when no department has that name.
    ''' </summary>
    Public Function GetDepartmentID(con As SqlClient.SqlConnection, Dept As String) As Integer
        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand
        cmd.Connection = con

        Dim sSql As String = "SELECT DeptID FROM Departments WHERE DeptName = '" & SqlSafe(Dept) & "'"
        cmd.CommandText = sSql
        GetDepartmentID = Val(cmd.ExecuteScalar & "")
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Finds a user by exact UserName; 0 when the name is unknown.
    ''' </summary>
    Public Function GetUserID(con As SqlClient.SqlConnection, user As String) As Integer
        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand
        cmd.Connection = con

        Dim sSql As String = "SELECT UserID FROM Users WHERE UserName = '" & SqlSafe(user) & "'"
        cmd.CommandText = sSql
        GetUserID = Val(cmd.ExecuteScalar & "")
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Reads the CreatorID stored on a document; 0 for a missing document or a NULL creator.
    ''' </summary>
    Public Function GetCreatorID(con As SqlClient.SqlConnection, docid As Integer) As Integer
        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand
        cmd.Connection = con

        Dim sSql As String = "SELECT CreatorID FROM Documents WHERE DocID = " & docid

        cmd.CommandText = sSql
        GetCreatorID = Val(cmd.ExecuteScalar & "")
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' GetCustomerIDByCode matches the ExternalID column and GetCustomerID below matches the
    ''' customer's Name. Both give 0 on no match.
    ''' </summary>
    Public Function GetCustomerIDByCode(con As SqlClient.SqlConnection, cust As String) As Integer
        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand
        cmd.Connection = con

        Dim sSql As String = "SELECT CustomerID FROM Customers WHERE [ExternalID] = '" & SqlSafe(cust) & "'"
        cmd.CommandText = sSql
        GetCustomerIDByCode = Val(cmd.ExecuteScalar & "")
        cmd.Dispose()
    End Function

    Public Function GetCustomerID(con As SqlClient.SqlConnection, customer As String) As Integer
        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand
        cmd.Connection = con

        Dim sSql As String = "SELECT CustomerID FROM Customers WHERE [Name] = '" & SqlSafe(customer) & "'"
        cmd.CommandText = sSql
        GetCustomerID = Val(cmd.ExecuteScalar & "")
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' GetCityID matches the city's name and GetCityIDByCode its CityCode; both give 0 when nothing
    ''' matches.
    ''' </summary>
    Public Function GetCityID(con As SqlClient.SqlConnection, City As String) As Integer
        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand
        cmd.Connection = con

        Dim sSql As String = "SELECT CityID FROM Cities WHERE CityName = '" & SqlSafe(City) & "'"
        cmd.CommandText = sSql
        GetCityID = Val(cmd.ExecuteScalar & "")
        cmd.Dispose()
    End Function

    Public Function GetCityIDByCode(con As SqlClient.SqlConnection, code As String) As Integer
        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand
        cmd.Connection = con

        Dim sSql As String = "SELECT CityID FROM Cities WHERE CityCode = '" & SqlSafe(code) & "'"
        cmd.CommandText = sSql
        GetCityIDByCode = Val(cmd.ExecuteScalar & "")
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Subdivisions are found by SubdivisionName here and by SubCode in the next function, with 0
    ''' for no match in either.
    ''' </summary>
    Public Function GetSubID(con As SqlClient.SqlConnection, sSub As String) As Integer
        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand
        cmd.Connection = con

        Dim sSql As String = "SELECT SubdivisionID FROM Subdivisions WHERE SubdivisionName = '" & SqlSafe(sSub) & "'"
        cmd.CommandText = sSql
        GetSubID = Val(cmd.ExecuteScalar & "")
        cmd.Dispose()
    End Function

    Public Function GetSubIDByCode(con As SqlClient.SqlConnection, code As String) As Integer
        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand
        cmd.Connection = con

        Dim sSql As String = "SELECT SubdivisionID FROM Subdivisions WHERE SubCode = '" & SqlSafe(code) & "'"
        cmd.CommandText = sSql
        GetSubIDByCode = Val(cmd.ExecuteScalar & "")
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' PartyType is fixed at 2, so this finds only the type-2 party at the given SortOrder; a
    ''' type-1 party at the same position is never returned.
    ''' </summary>
    Public Function GetPartyID(con As SqlClient.SqlConnection, doc As Integer, sort As Integer) As Integer
        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand
        cmd.Connection = con

        Dim sSql As String = "SELECT PartyID FROM Parties WHERE DocID = " & doc & _
            " AND SortOrder = " & sort & " AND PartyType = 2"
        cmd.CommandText = sSql
        GetPartyID = Val(cmd.ExecuteScalar & "")
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' A two-character value is read as an abbreviation and anything else as a full state name. An
    ''' abbreviation with a trailing space has length 3, so it is looked up by name instead. A
    ''' Nothing argument throws on st.Length before any query runs.
    ''' </summary>
    Public Function GetStateID(con As SqlClient.SqlConnection, st As String) As Integer
        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand
        cmd.Connection = con

        Dim sSql As String
        If st.Length = 2 Then sSql = "SELECT StateID FROM States WHERE [Abbreviation] = '" & SqlSafe(st) & "'" Else sSql = "SELECT StateID FROM States WHERE [Name] = '" & SqlSafe(st) & "'"
        cmd.CommandText = sSql
        GetStateID = Val(cmd.ExecuteScalar & "")
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Race text is matched exactly against MarriageRaces; 0 when the text is not listed.
    ''' </summary>
    Public Function GetRaceID(con As SqlClient.SqlConnection, race As String) As Integer
        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand
        cmd.Connection = con

        Dim sSql As String = "SELECT RaceID FROM MarriageRaces WHERE [Race] = '" & SqlSafe(race) & "'"
        cmd.CommandText = sSql
        GetRaceID = Val(cmd.ExecuteScalar & "")
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' The status text is matched exactly against the Reason column of MarriageEndReasons; 0 when
    ''' it is not listed.
    ''' </summary>
    Public Function GetEndReasonID(con As SqlClient.SqlConnection, status As String) As Integer
        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand
        cmd.Connection = con

        Dim sSql As String = "SELECT ReasonID FROM MarriageEndReasons WHERE [Reason] = '" & SqlSafe(status) & "'"
        cmd.CommandText = sSql
        GetEndReasonID = Val(cmd.ExecuteScalar & "")
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' The string lookups turn a missing row or a NULL into an empty string by concatenating with
    ''' String.Empty, instead of passing Nothing or DBNull back.
    ''' </summary>
    Public Function GetDeptName(con As SqlClient.SqlConnection, id As Integer) As String
        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand
        cmd.Connection = con

        Dim sSql As String = "SELECT DeptName FROM Departments WHERE DeptID = " & id
        cmd.CommandText = sSql
        GetDeptName = cmd.ExecuteScalar & String.Empty
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Reads the document number by DocID alone; an unknown id gives an empty string.
    ''' </summary>
    Public Function GetDocNumber(con As SqlClient.SqlConnection, id As Integer, dept As Integer) As String
        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand
        cmd.Connection = con

        Dim sSql As String = "SELECT DocNumber FROM Documents WHERE DocID = " & id

        cmd.CommandText = sSql
        GetDocNumber = cmd.ExecuteScalar & String.Empty
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' COUNT always returns exactly one row, so the result is the plain total of receipts.
    ''' </summary>
    Public Function GetReceiptCount(con As SqlClient.SqlConnection) As Integer

        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand
        cmd.Connection = con

        Dim sSql As String = "SELECT COUNT(ReceiptID) FROM Receipts"
        cmd.CommandText = sSql
        GetReceiptCount = Val(cmd.ExecuteScalar & String.Empty)
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Returns the highest SortOrder among a document's parties of one type; sort orders 1, 2 and 3
    ''' give 3. MAX over no rows is NULL, which Val turns into 0, so 0 stands both for no parties of
    ''' that type and for a highest sort order of 0.
    ''' </summary>
    Public Function GetPartySort(con As SqlClient.SqlConnection, doc As Integer, typ As Integer) As Integer
        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand
        cmd.Connection = con

        Dim sSql As String = "SELECT MAX(SortOrder) FROM Parties WHERE DocID = " & doc & _
                    " AND PartyType = " & typ

        cmd.CommandText = sSql
        GetPartySort = Val(cmd.ExecuteScalar & String.Empty)
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' ExecuteScalar's Object result is converted to Date?. No matching document gives Nothing, so
    ''' the result has no value, while a stored date comes back as that date.
    ''' </summary>
    Public Function GetRecordDate(con As SqlClient.SqlConnection, docid As Integer) As Date?
        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand
        cmd.Connection = con

        Dim sSql As String = "SELECT RecordDateTime FROM Documents WHERE DocID = " & docid

        cmd.CommandText = sSql
        GetRecordDate = cmd.ExecuteScalar
        cmd.Dispose()
        Return GetRecordDate
    End Function

    ''' <summary>
    ''' Returns the document's FileNumber as text, or an empty string for a NULL value or an unknown
    ''' document.
    ''' </summary>
    Public Function GetFileNumber(con As SqlClient.SqlConnection, docID As Integer) As String
        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand
        cmd.Connection = con

        Dim sSql As String = "SELECT FileNumber FROM Documents WHERE DocID = " & docID

        cmd.CommandText = sSql
        GetFileNumber = cmd.ExecuteScalar & String.Empty
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' The scalar is turned into text before the command is disposed, and a NULL description
    ''' becomes an empty string.
    ''' </summary>
    Public Function GetUCCDesc(con As SqlClient.SqlConnection, docID As Integer) As String
        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand
        cmd.Connection = con

        Dim sSql As String = "SELECT UCCDesc FROM Documents WHERE DocID = " & docID

        cmd.CommandText = sSql

        Dim sReturn As String = cmd.ExecuteScalar & String.Empty

        cmd.Dispose()
        GetUCCDesc = sReturn
    End Function

    ''' <summary>
    ''' Val reads the scalar's text form and returns a Double, which is narrowed to Decimal on
    ''' return. A NULL or missing Consideration gives 0.
    ''' </summary>
    Public Function GetConsideration(con As SqlClient.SqlConnection, docID As Integer) As Decimal
        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand
        cmd.Connection = con

        Dim sSql As String = "SELECT Consideration FROM Documents WHERE DocID = " & docID

        cmd.CommandText = sSql

        GetConsideration = Val(cmd.ExecuteScalar & String.Empty)

        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Returns True only for text that IsDate accepts and whose year lies between 1801 and 2099. A
    ''' date outside that range is logged with the document number and field name. Text that IsDate
    ''' rejects skips both branches and returns the Boolean default, False, with no log entry.
    ''' </summary>
    Public Function IsDateValid(docNo As String, dt As String, fld As String) As Boolean
        If IsDate(dt) Then
            ' And, unlike AndAlso, evaluates both sides, so dt is parsed twice more. The bounds
            ' are exclusive, so a year of 1800 or 2100 fails.
            If Year(DateValue(dt)) > 1800 And Year(DateValue(dt)) < 2100 Then
                Return True
            Else
                frmMain.WriteLogEntry(docNo & "> Invalid " & fld & ": " & dt)
                Return False
            End If
        End If
    End Function

    '''<summary>Gets City Name by County Code</summary>
    Public Function GetCityName(con As SqlClient.SqlConnection, code As String) As String
        ' Loads every row of the CCAXREP.txt table through a data adapter and scans them in memory
        ' for a matching municipality code.
        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim da As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter
        Dim dt As DataTable = New DataTable
        cmd.Connection = con

        Dim sSql As String = "SELECT * FROM CCAXREP.txt"
        cmd.CommandText = SqlSafe(sSql)
        da.SelectCommand = cmd
        da.Fill(dt)

        For Each row As DataRow In dt.Rows
            ' The Else resets the result to an empty string on each non-matching row, and Exit For
            ' stops at the first match. The result is therefore the first match's description or
            ' an empty string. With no rows at all the loop never runs and the function returns
            ' Nothing.
            If row("Municipality Code") = code Then
                GetCityName = row("Municipality Description") & ""
                Exit For
            Else
                GetCityName = ""
            End If


        Next

        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Returns the Abbreviation for an exact state name, or an empty string when the name is not
    ''' found.
    ''' </summary>
    Public Function GetStateAbbrev(con As SqlClient.SqlConnection, st As String) As String
        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand
        cmd.Connection = con

        Dim sSql As String = "SELECT Abbreviation FROM States WHERE [Name] = '" & SqlSafe(st) & "'"
        cmd.CommandText = sSql
        GetStateAbbrev = cmd.ExecuteScalar & ""
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Zip is compared as text, so a value with extra characters or without its leading zeros
    ''' matches only if it is stored that way; no match gives an empty string.
    ''' </summary>
    Public Function GetStateFromZip(con As SqlClient.SqlConnection, zip As String) As String
        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand
        cmd.Connection = con

        Dim sSql As String = "SELECT State FROM ZipCodes WHERE Zip = '" & SqlSafe(zip) & "'"
        cmd.CommandText = sSql
        GetStateFromZip = cmd.ExecuteScalar & String.Empty
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Same text match on ZipCodes as GetStateFromZip, returning the City column instead.
    ''' </summary>
    Public Function GetCityFromZip(con As SqlClient.SqlConnection, zip As String) As String
        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand
        cmd.Connection = con

        Dim sSql As String = "SELECT City FROM ZipCodes WHERE Zip = '" & SqlSafe(zip) & "'"
        cmd.CommandText = sSql
        GetCityFromZip = cmd.ExecuteScalar & String.Empty
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Counts Images rows for the document, one row per page, as ImageExists also checks per
    ''' PageNumber. UpdateDocPages below can write the count back to Documents.Pages.
    ''' </summary>
    Public Function GetDocPages(con As SqlClient.SqlConnection, doc As Integer) As Integer
        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand
        cmd.Connection = con

        Dim sSql As String = "SELECT COUNT(ImageID) FROM Images WHERE DocID = " & doc

        cmd.CommandText = sSql
        GetDocPages = Val(cmd.ExecuteScalar & "")
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Overwrites Documents.Pages with the given number; both values are Integers and go into the
    ''' SQL unquoted.
    ''' </summary>
    Public Sub UpdateDocPages(con As SqlClient.SqlConnection, docID As Integer, pages As Integer)
        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand
        cmd.Connection = con

        Dim sSql As String = "UPDATE Documents SET Pages = " & pages & " WHERE DocID = " & docID

        cmd.CommandText = sSql
        cmd.ExecuteNonQuery()
        cmd.Dispose()
    End Sub

    ''' <summary>
    ''' Replaces the notes entirely rather than appending. A caller that wants to add text can read
    ''' GetDocNotes first and pass the combined string.
    ''' </summary>
    Public Sub UpdateDocNotes(con As SqlClient.SqlConnection, docID As Integer, notes As String)
        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand
        cmd.Connection = con

        Dim sSql As String = "UPDATE Documents SET Notes = '" & SqlSafe(notes) & "' WHERE DocID = " & docID

        cmd.CommandText = sSql
        cmd.ExecuteNonQuery()
        cmd.Dispose()
    End Sub

    Public Function GetDocNotes(con As SqlClient.SqlConnection, docID As Integer) As String
        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand
        cmd.Connection = con

        Dim sSql As String = "SELECT Notes FROM Documents WHERE DocID = " & docID

        cmd.CommandText = sSql
        GetDocNotes = cmd.ExecuteScalar & String.Empty
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Checks if a string starts with JR, SR, II (also III) or IV
    ''' </summary>
    ''' <param name="str">The string to check. Only the first two characters are used</param>
    ''' <returns>A boolean indicating if the input string starts with any of the designated suffixes.</returns>
    ''' <remarks></remarks>
    Public Function IsSuffix(str As String) As Boolean
        ' Substring(0, 2) throws ArgumentOutOfRangeException for text shorter than two characters,
        ' and a Nothing argument throws NullReferenceException. Only the first two letters count,
        ' so "III" matches through "II", and any longer word starting with one of the four pairs
        ' also returns True.
        IsSuffix = False
        Dim first2Chars As String = str.Substring(0, 2).ToUpper
        Select Case first2Chars
            Case "JR"
                IsSuffix = True
            Case "SR"
                IsSuffix = True
            Case "II"
                IsSuffix = True
            Case "IV"
                IsSuffix = True
            Case Else
                IsSuffix = False
        End Select
    End Function

    ''' <summary>
    ''' Turns loose date entry into MM/dd/yyyy text. Keywords are handled by the Select Case and
    ''' digit strings by the length checks after it. The final IsDate check then normalises the
    ''' result or empties it. Example: "0315" becomes "03/15/" followed by the current year, then
    ''' the fully formatted date; "abc" matches nothing and returns an empty string.
    ''' </summary>
    Public Function AutoFormatDate(ByVal sIn As String) As String
        Dim sTemp As Date
        AutoFormatDate = ""

        ' Empty input returns an empty string at once; a Nothing argument also equals "" in a VB
        ' string comparison and takes this exit.
        If sIn = "" Then Exit Function

        Select Case sIn.ToUpper
            Case "T", "TODAY"
                sTemp = Now
                AutoFormatDate = sTemp.ToShortDateString
            Case "Y", "YESTERDAY"
                sTemp = Now
                sTemp = sTemp.AddDays(-1)
                AutoFormatDate = sTemp.ToShortDateString
            ' Each weekday keyword adds (target day number minus today's DayOfWeek), with Sunday
            ' as 0, so the result always lies in the current Sunday-to-Saturday week. Example: MON
            ' typed on a Wednesday (3) adds 1 - 3 = -2 days, and SAT typed on a Sunday adds 6.
            Case "SUN"
                sTemp = Now
                sTemp = sTemp.AddDays(0 - Now.DayOfWeek)
                AutoFormatDate = sTemp.ToShortDateString
            Case "MON"
                sTemp = Now
                sTemp = sTemp.AddDays(1 - Now.DayOfWeek)
                AutoFormatDate = sTemp.ToShortDateString
            Case "TUE"
                sTemp = Now
                sTemp = sTemp.AddDays(2 - Now.DayOfWeek)
                AutoFormatDate = sTemp.ToShortDateString
            Case "WED"
                sTemp = Now
                sTemp = sTemp.AddDays(3 - Now.DayOfWeek)
                AutoFormatDate = sTemp.ToShortDateString
            Case "THU"
                sTemp = Now
                sTemp = sTemp.AddDays(4 - Now.DayOfWeek)
                AutoFormatDate = sTemp.ToShortDateString
            Case "FRI"
                sTemp = Now
                sTemp = sTemp.AddDays(5 - Now.DayOfWeek)
                AutoFormatDate = sTemp.ToShortDateString
            Case "SAT"
                sTemp = Now
                sTemp = sTemp.AddDays(6 - Now.DayOfWeek)
                AutoFormatDate = sTemp.ToShortDateString
        End Select

        ' The test looks at sIn, not at the keyword result, so a keyword's date survives to the
        ' final check untouched. A slashed entry is parsed by CDate and its result turned back
        ' into text. A parse failure is swallowed, and the result stays empty.
        If InStr(1, sIn, "/") > 0 Then
            Try
                AutoFormatDate = CDate(sIn)
            Catch ex As Exception

            End Try
        ElseIf Len(sIn) = 4 Then 'Assume MMDD
            ' Str returns the year with a leading space, so the built text has a space between the
            ' last slash and the year when it reaches the IsDate check.
            AutoFormatDate = Mid(sIn, 1, 2) & "/" & Mid(sIn, 3, 2) & "/" & Str(Year(Today))
        ElseIf Len(sIn) = 6 Then 'Assume MMDDYY
            AutoFormatDate = Mid(sIn, 1, 2) & "/" & Mid(sIn, 3, 2) & "/" & Mid(sIn, 5, 2)
        ElseIf Len(sIn) = 8 Then 'Assume MMDDYYYY
            AutoFormatDate = Mid(sIn, 1, 2) & "/" & Mid(sIn, 3, 2) & "/" & Mid(sIn, 5, 4)
        End If

        ' Whatever branch ran, the result is parsed once more. Valid text is rewritten with
        ' two-digit month and day and a four-digit year. Anything IsDate rejects, such as "1399"
        ' read as month 13, returns an empty string.
        If IsDate(AutoFormatDate) Then AutoFormatDate = Format(DateValue(AutoFormatDate), "MM/dd/yyyy") Else AutoFormatDate = String.Empty
    End Function

    ''' <summary>
    ''' Splits the input at a space into two parts and appends a digit to each: a one-letter part
    ''' gets 2 and any longer part gets 4. Without a space, one letter gets 2, two letters get 4,
    ''' and four letters are halved and each half gets 4. Examples: "NE SW" gives "NE4SW4", "N S"
    ''' gives "N2S2" and "NESW" gives "NE4SW4". Text of three or five-plus letters without a space
    ''' returns an empty string.
    ''' </summary>
    Public Function FormatQuarters(lglPart As String) As String
        FormatQuarters = String.Empty
        Dim q1 As String = String.Empty
        Dim q2 As String = String.Empty

        If Trim(lglPart).Contains(" ") Then
            q1 = lglPart.Substring(0, lglPart.IndexOf(" "))
            q2 = lglPart.Substring(lglPart.IndexOf(" ") + 1, lglPart.Length - (lglPart.IndexOf(" ") + 1))

            If q1.Length = 1 Then q1 += "2" Else q1 += "4"
            If q2.Length = 1 Then q2 += "2" Else q2 += "4"

            FormatQuarters = q1 + q2
        Else
            If lglPart.Length = 1 Then
                lglPart += "2"
                FormatQuarters = lglPart
            ElseIf lglPart.Length = 2 Then
                lglPart += "4"
                FormatQuarters = lglPart
            ElseIf lglPart.Length = 4 Then
                q1 = lglPart.Substring(0, 2) + "4"
                q2 = lglPart.Substring(2, 2) + "4"
                FormatQuarters = q1 + q2
            End If
        End If
    End Function

    ''' <summary>
    ''' Combines a date string, a time string and an AM/PM hint into a DateTime by rebuilding them
    ''' as text for CDate. Three digits are read as H MM ("930" gives 9:30) and four as HH MM
    ''' ("1415" gives 14:15). Five characters with a colon are split at the colon ("12:30"), and
    ''' anything else becomes 12:00:00. Seconds are always 00.
    ''' </summary>
    Public Function FormatDateTimeFromString(dt As String, tm As String, suffix As String) As DateTime
        Dim retVal As String = String.Empty
        Dim y, m, d, hr, mi, se As String, newDt As Date?
        y = String.Empty : m = String.Empty : d = String.Empty
        hr = String.Empty : mi = String.Empty : se = String.Empty

        newDt = Nothing : FormatDateTimeFromString = Nothing
        Dim sfx As String = String.Empty

        'Ex: 20181028
        If dt.Length = 8 AndAlso Not dt.Contains("/") Then
            ' Eight characters without a slash are read as YYYYMMDD, and ten characters with a
            ' slash as MM/DD/YYYY. Any other date text leaves the year empty, no date is built
            ' and Nothing (1/1/0001) is returned.
            y = dt.Substring(0, 4)
            m = dt.Substring(4, 2)
            d = dt.Substring(6, 2)
        ElseIf dt.Length = 10 AndAlso dt.Contains("/") Then ' Ex: 10/28/2018
            y = dt.Substring(6, 4)
            m = dt.Substring(0, 2)
            d = dt.Substring(3, 2)
        End If

        If tm.Length = 3 Then
            hr = tm.Substring(0, 1)
            mi = tm.Substring(1, 2)
            se = "00"
        ElseIf tm.Length = 4 Then
            hr = tm.Substring(0, 2)
            mi = tm.Substring(2, 2)
            se = "00"
        ElseIf tm.Length = 5 AndAlso tm.Contains(":") Then
            hr = tm.Substring(0, tm.IndexOf(":"))
            mi = tm.Substring(tm.IndexOf(":") + 1, tm.Length - (tm.IndexOf(":") + 1))
            se = "00"
        Else
            hr = "12" : mi = "00" : se = "00"
        End If

        ' Any A in the suffix wins over a P. With neither letter, no AM/PM is added and the hour
        ' is read on the 24-hour clock, so the 12:00:00 default then means noon.
        If suffix.Contains("A") Or suffix.Contains("a") Then
            sfx = "AM"
        ElseIf suffix.Contains("P") Or suffix.Contains("p") Then
            sfx = "PM"
        End If

        If Not String.IsNullOrEmpty(y) AndAlso Not String.IsNullOrEmpty(hr) Then
            ' Val drops leading zeros, so a month of "05" and a day of "07" become "5" and
            ' "7". CDate reads the text in the current culture and throws an InvalidCastException
            ' for an impossible date, such as month 13.
            retVal = Val(m).ToString & "/" & Val(d).ToString & "/" & y & " " & hr & ":" & mi & ":" & se & " " & sfx
            newDt = CDate(retVal)
        End If

        Return newDt.GetValueOrDefault()
    End Function

    ''' <summary>
    ''' Reads an eight-character value as YYYYMMDD. Other lengths are read from the right: the last
    ''' two characters are the day and the two before them the month. What remains sets the year:
    ''' two characters give 19 followed by them, and three give 20 followed by the last two. Any
    ''' other remainder leaves the year empty.
    ''' </summary>
    Public Function FormatDateFromString(d As String) As Date
        Dim retVal, yr, doy, moy As String
        retVal = String.Empty
        doy = String.Empty
        moy = String.Empty
        yr = String.Empty

        If d.Length = 8 Then
            Dim year, month, day As String
            year = String.Empty : month = String.Empty : day = String.Empty

            year = d.Substring(0, 4)
            month = d.Substring(4, 2)
            day = d.Substring(6, 2)

            retVal = Val(month).ToString & "/" & Val(day).ToString & "/" & year
        Else
            Dim sd As String = d

            doy = Right(sd, 2)
            sd = sd.Substring(0, sd.Length - doy.Length)

            moy = Right(sd, 2)
            sd = sd.Substring(0, sd.Length - moy.Length)

            If sd.Length = 2 Then
                yr = "19" & sd
            ElseIf sd.Length = 3 Then
                yr = "20" & Right(sd, 2)
            End If

            ' A day of "00" cannot be a calendar day, so the text is built as month-dash-year
            ' instead of month/day/year.
            If doy = "00" Then
                retVal = moy & "-" & yr
            Else
                retVal = Val(moy).ToString & "/" & Val(doy).ToString & "/" & yr
            End If
        End If

        Return CDate(retVal)
    End Function

    ''' <summary>
    ''' Rearranges YYYYMMDD text into MM/DD/YYYY without parsing it. Leading zeros stay, and an
    ''' impossible date passes through unchanged. Text shorter than eight characters throws from
    ''' Substring.
    ''' </summary>
    Public Function FormatDateString(d As String) As String
        Dim retVal, yr, doy, moy As String

        yr = d.Substring(0, 4)
        moy = d.Substring(4, 2)
        doy = d.Substring(6, 2)


        retVal = moy & "/" & doy & "/" & yr

        Return retVal
    End Function

    ''' <summary>
    ''' Case-sensitive: only "1", "Y" and "T" give True. Lower-case "y", "Yes", "TRUE", empty text
    ''' and Nothing all fall to Case Else and give False.
    ''' </summary>
    Public Function GetBool(value As String) As Boolean
        Select Case value
            Case "1"
                Return True
            Case "0"
                Return False
            Case "Y"
                Return True
            Case "N"
                Return False
            Case "T"
                Return True
            Case "F"
                Return False
            Case Else
                Return False
        End Select
    End Function

#End Region

    Public Enum CopyOrMoveImage
        CopyOverwrite
        CopySkip
        Move
    End Enum

    ''' <summary>
    ''' mReportFile and mReportWriter are shared by all the report methods. Each report replaces
    ''' them with its own file and closes them when it finishes; after one that throws, the main
    ''' window's RunReport closes them.
    ''' </summary>
    Friend mLogWriter As System.IO.StreamWriter
    Friend mLogFile As System.IO.FileStream
    Friend mReportFile As System.IO.FileStream
    Friend mReportWriter As System.IO.StreamWriter
    Friend mWarning As Boolean

    ''' <summary>
    ''' Checks information_schema for a table with exactly that name in any schema. The scalar is
    ''' the table name itself, so a non-empty result means the table exists.
    ''' </summary>
    Public Function HasConversionTable(con As SqlClient.SqlConnection, tbl As String) As Boolean

        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand
        cmd.Connection = con

        Dim sSql As String = "SELECT table_name 'TableName' FROM information_schema.tables WHERE" & _
                " table_name = '" & SqlSafe(tbl) & "'"
        cmd.CommandText = sSql

        Dim sReturn As String = cmd.ExecuteScalar & String.Empty

        If Not String.IsNullOrEmpty(sReturn) Then
            HasConversionTable = True
            cmd.Dispose()
            Exit Function
        End If

        HasConversionTable = False

        cmd.Dispose()
        Return HasConversionTable
    End Function

    ''' <summary>
    ''' Inserts or updates one row in Options keyed by OptionKey. A nonzero OptionID means the key
    ''' exists and its value is overwritten; otherwise a new row is added. The connection is
    ''' optional in the signature, but a command without one cannot execute, so callers must pass
    ''' it.
    ''' </summary>
    Public Sub SetOption(OptionKey As String, sValue As String, Optional con As SqlClient.SqlConnection = Nothing, _
                         Optional trans As SqlClient.SqlTransaction = Nothing)
        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim sSQL As String = "SELECT OptionID FROM Options WHERE OptionKey = '" & SqlSafe(OptionKey) & "'"

        cmd.Connection = con

        ' When the connection has an open local transaction, SqlClient requires each command on it
        ' to be enlisted through Transaction. Setting it here puts both the lookup and the write
        ' inside that transaction.
        If trans IsNot Nothing Then
            cmd.Transaction = trans
        End If

        cmd.CommandText = sSQL

        If Val(cmd.ExecuteScalar & "") <> 0 Then
            sSQL = "UPDATE Options SET OptionValue = '" & SqlSafe(sValue) & "' WHERE OptionKey = '" & SqlSafe(OptionKey) & "'"
        Else
            sSQL = "INSERT INTO Options (OptionKey, OptionValue) VALUES ('" & SqlSafe(OptionKey) & "', '" & SqlSafe(sValue) & "')"
        End If

        cmd.CommandText = sSQL
        cmd.ExecuteNonQuery()

        cmd.Dispose()
    End Sub

    ''' <summary>
    ''' Prefers the CLIENTNAME environment variable. When it is missing, empty or equal to
    ''' "Console", the function falls back to Environment.MachineName. A missing variable comes back
    ''' as Nothing, which VB's = treats as equal to "".
    ''' </summary>
    Public Function GetMachineName() As String
        Dim sTemp As String

        Try
            sTemp = Environment.GetEnvironmentVariable("CLIENTNAME")
            If sTemp = "Console" Then sTemp = ""
        Catch ex As Exception
            sTemp = ""
        End Try

        If sTemp = "" Then sTemp = Environment.MachineName

        GetMachineName = sTemp
    End Function

    ''' <summary>
    ''' True when the document already has an Images row for that page number, which lets a caller
    ''' skip a page that is already stored.
    ''' </summary>
    Public Function ImageExists(con As SqlClient.SqlConnection, doc As Integer, page As Integer) As Boolean

        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand
        cmd.Connection = con

        Dim sSql As String = "SELECT ImageID FROM Images WHERE DocID = " & doc & _
            " AND PageNumber = " & page

        cmd.CommandText = sSql
        Dim i As Integer = Val(cmd.ExecuteScalar & "")


        ImageExists = i > 0

        cmd.Dispose()

    End Function

    ''' <summary>
    ''' Writes one line to the current report. After a report has closed its writer, the underlying
    ''' file stream reports CanWrite False and the line goes only to debug output. Before any report
    ''' has opened a file, mReportFile is Nothing and the check throws NullReferenceException.
    ''' </summary>
    Public Sub WriteReportEntry(msg As String)
        If mReportFile.CanWrite Then
            mReportWriter.WriteLine(msg)
        Else
            Debug.WriteLine("Can't write to report")
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Last count shown by the count-taking UpdateStatus overloads. Both of them read and update
    ''' it, so the number in parentheses is the change since whichever of them last refreshed the
    ''' label. Example: a previous 380 and a new 500 show "(120)".
    ''' </summary>
    Private previousCount As Integer = 0

    ''' <summary>
    ''' Refreshes the status label at most once a second unless Force is True. Calls in between are
    ''' dropped, and their counts are never shown. Application.DoEvents lets the form repaint during
    ''' a long loop on the UI thread. The Static timer starts at Date's minimum value, so the first
    ''' call always updates.
    ''' </summary>
    Public Sub UpdateStatus(Message As String, Count As Integer, Optional Force As Boolean = False)
        Static lastUpdatedTime As Date

        If lastUpdatedTime.AddSeconds(1) <= Now() Or Force Then
            frmMain.lblStatus.Text = Message & " Count: " & Count & " (" & Count - previousCount & ")"
            previousCount = Count
            Application.DoEvents()
            lastUpdatedTime = Now()
        End If
    End Sub

    ''' <summary>
    ''' Message-only overload with its own Static timer, so its once-a-second limit runs
    ''' independently of the counted overloads.
    ''' </summary>
    Public Sub UpdateStatus(Message As String, Optional Force As Boolean = False)
        Static lastMessageTime As Date

        If lastMessageTime.AddSeconds(1) <= Now() Or Force Then
            frmMain.lblStatus.Text = Message
            Application.DoEvents()
            lastMessageTime = Now()
        End If
    End Sub

    Public Sub UpdateStatus(Message As String, Count As Integer, Total As Integer, Optional Force As Boolean = False)
        Static lastUpdatedTime As Date

        If lastUpdatedTime.AddSeconds(1) <= Now() Or Force Then
            ' Total must be nonzero. Count / Total is floating-point division, so a zero Total
            ' gives infinity or NaN and CInt throws OverflowException. Example: 250 of 1000 gives
            ' 25. CInt rounds halves to the even number, so 1 of 8 (12.5) shows 12.
            Dim Percent As Integer = CInt(100 * Count / Total)

            frmMain.lblStatus.Text = Message & " Percent: " & Percent & "% Count: " & Count & " (" & Count - previousCount & ")"
            previousCount = Count
            Application.DoEvents()
            lastUpdatedTime = Now()
        End If

    End Sub

    ''' <summary>
    ''' Writes a one-table marriage license summary to MarriageLicenseBalancingReport.txt in sPath;
    ''' FileMode.Create replaces any earlier file of that name.
    ''' </summary>
    Public Sub DoMarriageLicenseBalanceReport(con As SqlClient.SqlConnection, sPath As String)
        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand
        cmd.Connection = con
        mReportFile = New System.IO.FileStream(sPath & "\MarriageLicenseBalancingReport.txt", IO.FileMode.Create)
        mReportWriter = New System.IO.StreamWriter(mReportFile)

#Region "Marriage License Balancing"

        WriteReportEntry("------------------- MARRIAGE LICENSE COUNTS FOR " & My.Settings.ProjectCounty.ToUpper & "  ------------------")

        Dim sloppyData As DataTable = New DataTable
        Dim da As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter

        ' MarriageLicenses is joined twice to MarriageParties, and HAVING keeps only the group
        ' where one side is Type 1 and the other Type 2. Licenses lacking either party type drop
        ' out. Each count is a number of joined rows: a license with one party of each type adds 1
        ' to all three, but two Type 1 parties on one license add 2. The result has at most one
        ' row.
        Dim sSQL As String = "SELECT COUNT(MarriageLicenses.LicenseID) AS Licenses, COUNT(MarriageParties.PartyID) AS Party1, " & _
                "COUNT(MarriageParties_1.PartyID) AS Party2 FROM MarriageLicenses LEFT JOIN MarriageParties AS MarriageParties_1 " & _
                "ON MarriageLicenses.LicenseID = MarriageParties_1.LicenseID LEFT JOIN MarriageParties ON MarriageLicenses.LicenseID =" & _
                " MarriageParties.LicenseID GROUP BY MarriageParties.Type, MarriageParties_1.Type " & _
                "HAVING MarriageParties.Type = 1 AND MarriageParties_1.Type = 2"

        cmd.CommandText = sSQL
        da.SelectCommand = cmd
        da.Fill(sloppyData)
        If sloppyData.Rows.Count > 0 Then
            WriteReportEntry("Marriage License totals")
            WriteReportEntry("Licenses         Party 1 Count   Party 2 Count")
            WriteReportEntry("--------------   --------------- -------------")

            For Each row As Object In sloppyData.Rows
                ' Each count is padded to a fixed width of 14, 18 and 14 characters so the numbers
                ' sit under the column headings.
                Dim s1 As String = Val(row("Licenses") & "").ToString.PadLeft(14, " ")
                Dim s2 As String = Val(row("Party1") & "").ToString.PadLeft(18, " ")
                Dim s3 As String = Val(row("Party2") & "").ToString.PadLeft(14, " ")
                WriteReportEntry(s1 & s2 & s3)
            Next

            WriteReportEntry("")
            mReportWriter.Flush()
            sloppyData.Clear()
        End If

#End Region

        ' Closing the writer also closes mReportFile. A later WriteReportEntry therefore finds
        ' CanWrite False until the next report opens a new file.
        mReportWriter.Close()
        cmd.Dispose()
        MessageBox.Show("Marriage License Report Written")
    End Sub

    ''' <summary>
    ''' Writes title and lien totals, plus the earliest and latest non-null IssueDate, to
    ''' TitlesBalancingReport.txt, replacing any earlier file.
    ''' </summary>
    Public Sub DoTitlesBalancingReport(con As SqlClient.SqlConnection, sPath As String)
        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand
        cmd.Connection = con
        mReportFile = New System.IO.FileStream(sPath & "\TitlesBalancingReport.txt", IO.FileMode.Create)
        mReportWriter = New System.IO.StreamWriter(mReportFile)

#Region "Title and Lien balancing"

        WriteReportEntry("------------------- TITLES AND LIENS COUNTS FOR " & My.Settings.ProjectCounty.ToUpper & " ------------------")

        Dim sSQL As String
        Dim iCount As Integer = 0


        'All Titles
        sSQL = "SELECT COUNT(*) FROM Titles"
        cmd.CommandText = sSQL
        iCount = Val(cmd.ExecuteScalar & "")

        WriteReportEntry("Number of Titles: " & iCount & vbNewLine)

        'TITLE ISSUE DATES.
        Dim sEarliestIssueDate As String = String.Empty
        Dim sLatestIssueDate As String = String.Empty

        sSQL = "SELECT TOP 1 IssueDate FROM Titles WHERE IssueDate IS NOT NULL ORDER BY IssueDate"
        cmd.CommandText = sSQL
        ' ExecuteScalar returns Nothing when Titles has no dated rows. Assigned to a String it
        ' stays Nothing, so IsNullOrEmpty skips the line. A found value is turned into text and
        ' split back into date and time parts for the report.
        sEarliestIssueDate = cmd.ExecuteScalar

        If Not String.IsNullOrEmpty(sEarliestIssueDate) Then
            sEarliestIssueDate = DateValue(sEarliestIssueDate).ToShortDateString() & " " & TimeValue(sEarliestIssueDate).ToLongTimeString()
            WriteReportEntry("Earliest issued title date and time: " & sEarliestIssueDate & vbNewLine)
        End If

        sSQL = "SELECT TOP 1 IssueDate FROM Titles WHERE IssueDate IS NOT NULL ORDER BY IssueDate DESC"
        cmd.CommandText = sSQL
        sLatestIssueDate = cmd.ExecuteScalar

        If Not String.IsNullOrEmpty(sLatestIssueDate) Then
            sLatestIssueDate = DateValue(sLatestIssueDate).ToShortDateString() & " " & TimeValue(sLatestIssueDate).ToLongTimeString()
            WriteReportEntry("Latest issued title date and time: " & sLatestIssueDate & vbNewLine)
        End If

        mReportWriter.Flush()

        'Cancelled Titles
        iCount = 0
        ' Only rows whose Cancelled flag is exactly 1 are counted; NULL flags are not.
        sSQL = "SELECT COUNT(*) FROM Titles WHERE Cancelled = 1"
        cmd.CommandText = sSQL
        iCount = Val(cmd.ExecuteScalar & "")

        WriteReportEntry("Number of cancelled titles: " & iCount & vbNewLine)
        mReportWriter.Flush()

        'All Title Liens
        iCount = 0
        sSQL = "SELECT COUNT(*) FROM TitleLiens"
        cmd.CommandText = sSQL
        iCount = Val(cmd.ExecuteScalar & "")

        WriteReportEntry("Number of liens for titles: " & iCount & vbNewLine)


        mReportWriter.Flush()


#End Region

        mReportWriter.Close()
        cmd.Dispose()
        MessageBox.Show("Titles Balancing Report Written")
    End Sub

    ''' <summary>
    ''' Lists each instrument code with its name, first and last RecordDateTime and document count,
    ''' joined through DocInstruments, in DocCountsReport.txt.
    ''' </summary>
    Public Sub DoDocCountsReport(con As SqlClient.SqlConnection, sPath As String)

        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand
        cmd.Connection = con
        mReportFile = New System.IO.FileStream(sPath & "\DocCountsReport.txt", IO.FileMode.Create)
        mReportWriter = New System.IO.StreamWriter(mReportFile)
        WriteReportEntry("------------------- DOC COUNTS FOR " & My.Settings.ProjectCounty.ToUpper & " ------------------")

        Dim sloppyData As DataTable = New DataTable
        Dim da As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter

        ' The inner joins leave out instruments never used on a document and documents without an
        ' instrument, so only used instruments appear. Grouping by Code and Name gives one line
        ' per pair.
        Dim sSql As String = "SELECT Code AS Type, [Name] AS Instrument, MIN(RecordDateTime) AS MINRECDATE, MAX(RecordDateTime) AS MAXRECDATE, COUNT(Code) AS [Count] " & _
            "FROM Instruments INNER JOIN DocInstruments ON Instruments.InstrumentID = DocInstruments.InstrumentID " & _
            "INNER JOIN Documents ON Documents.DocID = DocInstruments.DocID GROUP BY Code, [Name] ORDER BY Code"

        cmd.CommandText = sSql
        da.SelectCommand = cmd
        da.Fill(sloppyData)

        If sloppyData.Rows.Count > 0 Then
            WriteReportEntry("Doc counts by instrument code:")
            WriteReportEntry("TYPE                      MINRECDATE               MAXRECDATE                     COUNT")
            WriteReportEntry("------------------------- ------------------------ ------------------------ -----------")

            For Each row As Object In sloppyData.Rows
                Dim sType As String = String.Empty
                Dim sMinRec As String = String.Empty
                Dim sMaxRec As String = String.Empty
                Dim sCount As String = String.Empty
                Dim sInstrument As String = String.Empty

                If Not IsDBNull(row("Instrument")) Then

                    sInstrument = row("Instrument")

                    ' The instrument name is cut and padded to 26 characters so it fills the TYPE
                    ' column when it replaces an empty code below.
                    If sInstrument.Length > 26 Then sInstrument = sInstrument.Substring(0, 26)
                    sInstrument = sInstrument.PadRight(26, " ")
                End If

                If Not IsDBNull(row("Type")) Then
                    sType = row("Type").ToString.PadRight(26, " ")
                End If

                ' A missing or blank code falls back to the padded instrument name. A row with
                ' neither a code nor a name leaves sType empty and is skipped by the check before
                ' writing.
                If String.IsNullOrWhiteSpace(sType) Or String.IsNullOrEmpty(sType) Then sType = sInstrument

                If Not IsDBNull(row("MINRECDATE")) Then
                    sMinRec = row("MINRECDATE").ToString.PadRight(26, " ")
                End If

                If Not IsDBNull(row("MAXRECDATE")) Then
                    sMaxRec = row("MAXRECDATE").ToString.PadRight(26, " ")
                End If

                ' The query's alias is [Count]; DataRow lookup by name falls back to a
                ' case-insensitive match, so "COUNT" finds it.
                If Not IsDBNull(row("COUNT")) Then
                    sCount = row("COUNT").ToString.PadLeft(10, " ")
                End If

                If Not String.IsNullOrEmpty(sType) Then WriteReportEntry(sType & sMinRec & sMaxRec & sCount)

            Next

            WriteReportEntry("")
            mReportWriter.Flush()
            sloppyData.Clear()
        End If

        mReportWriter.Close()
        cmd.Dispose()
        MessageBox.Show("Report Written")
    End Sub

    ''' <summary>
    ''' Builds BalancingReport.txt and mirrors each figure into the conversion log as a Record
    ''' Balancing entry. The DELETE runs first, so rerunning the report replaces the previous
    ''' balancing entries instead of adding a second set. Each section runs a COUNT or grouped
    ''' query, writes a padded report line, logs the value, and flushes. The flush means the file
    ''' holds everything written so far if a later query fails.
    ''' </summary>
    Public Sub DoConversionReport(con As SqlClient.SqlConnection, sPath As String)
        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim w As String = String.Empty '  variable for description of balancing count

        cmd.Connection = con


        Dim sSql As String = "DELETE FROM ConversionLog WHERE Type = 'Record Balancing'"
        cmd.CommandText = sSql
        cmd.ExecuteNonQuery()

        ' Points ConversionStorage's DataController at the destination server and database named
        ' on the main form. This runs before the first WriteConversionLog call, which stores
        ' through that controller.
        ConversionStorage.DataController.CreateConnectionString(frmMain.txtDestSql.Text, frmMain.txtDestDatabase.Text)

#Region "Record Balancing"

        mReportFile = New System.IO.FileStream(sPath & "\BalancingReport.txt", IO.FileMode.Create)
        mReportWriter = New System.IO.StreamWriter(mReportFile)
        WriteReportEntry("-------------- CONVERSION STATS FOR " & My.Settings.ProjectCounty.ToUpper & " ----------------")


        Dim DocCount As Integer = 0

#Region "Document records"

        DocCount = 0
        w = "Number of Index Records Converted"
        ' The label in w serves both as the report caption and as the log comment, and the count
        ' itself goes into the log's NewValue.
        sSql = "SELECT COUNT(*) FROM Documents"
        cmd.CommandText = sSql
        DocCount = Val(cmd.ExecuteScalar & "")
        WriteReportEntry(w & ": " & DocCount & vbNewLine)
        WriteConversionLog(0, String.Empty, String.Empty, DocCount.ToString(), String.Empty, String.Empty, w, GlobalMethods.ConversionSections.Documents.ToString(), GlobalMethods.EventType.Record_Balancing.ToString().Replace("_", " "))


        Dim sEarliestDocDate As String = String.Empty

        w = "First Recorded document date and time"
        sSql = "SELECT TOP 1 RecordDateTime FROM Documents ORDER BY RecordDateTime"
        cmd.CommandText = sSql
        ' TOP 1 with ascending ORDER BY gives the earliest record. SQL Server sorts NULL dates
        ' first in ascending order, so a NULL would be picked here, and its empty text skips the
        ' line.
        sEarliestDocDate = cmd.ExecuteScalar & ""

        If Not String.IsNullOrEmpty(sEarliestDocDate) Then
            sEarliestDocDate = DateValue(sEarliestDocDate).ToShortDateString() & " " & TimeValue(sEarliestDocDate).ToLongTimeString
            WriteReportEntry(w & ": " & sEarliestDocDate)
            WriteConversionLog(0, String.Empty, String.Empty, sEarliestDocDate, String.Empty, String.Empty, w, GlobalMethods.ConversionSections.Documents.ToString(), GlobalMethods.EventType.Record_Balancing.ToString().Replace("_", " "))
        End If

        mReportWriter.Flush()

        Dim sLatestDocDate As String = String.Empty

        w = "Last Recorded document date and time"
        ' Descending order puts NULL dates last, so this returns the latest actual date whenever
        ' one exists.
        sSql = "SELECT TOP 1 RecordDateTime FROM Documents ORDER BY RecordDateTime DESC"
        cmd.CommandText = sSql
        sLatestDocDate = cmd.ExecuteScalar & ""

        If Not String.IsNullOrEmpty(sLatestDocDate) Then
            sLatestDocDate = DateValue(sLatestDocDate).ToShortDateString() & " " & TimeValue(sLatestDocDate).ToLongTimeString
            WriteReportEntry(w & ":  " & sLatestDocDate & vbNewLine)
            WriteConversionLog(0, String.Empty, String.Empty, sLatestDocDate, String.Empty, String.Empty, w, GlobalMethods.ConversionSections.Documents.ToString(), GlobalMethods.EventType.Record_Balancing.ToString().Replace("_", " "))
        End If


        Dim InstrumentCount As Integer = 0

        InstrumentCount = 0
        w = "Instrument types converted"
        sSql = "SELECT COUNT(*) FROM Instruments"
        cmd.CommandText = sSql
        InstrumentCount = Val(cmd.ExecuteScalar & "")
        WriteReportEntry(w & ": " & InstrumentCount)
        WriteReportEntry("")
        WriteConversionLog(0, String.Empty, String.Empty, InstrumentCount.ToString(), String.Empty, String.Empty, w, GlobalMethods.ConversionSections.Instruments.ToString(), GlobalMethods.EventType.Record_Balancing.ToString().Replace("_", " "))
        mReportWriter.Flush()

#End Region

#Region "Receipts"

        Dim ReceiptTotals As Integer = 0

        ReceiptTotals = 0
        w = "Total Receipts"
        sSql = "SELECT COUNT(*) FROM Receipts"
        cmd.CommandText = sSql
        ReceiptTotals = Val(cmd.ExecuteScalar & "")
        WriteReportEntry(w & ": " & ReceiptTotals)
        WriteConversionLog(0, String.Empty, String.Empty, ReceiptTotals.ToString(), String.Empty, String.Empty, w, GlobalMethods.ConversionSections.Documents.ToString(), GlobalMethods.EventType.Record_Balancing.ToString().Replace("_", " "))


        Dim nullRcpts As Integer = 0

        nullRcpts = 0
        w = "Records with no receipts"
        ' Counts documents whose ReceiptID is 0. A NULL ReceiptID does not equal 0 in SQL, so it
        ' is not counted here.
        sSql = "SELECT COUNT(*) FROM Documents WHERE ReceiptID = 0"
        cmd.CommandText = sSql
        nullRcpts = Val(cmd.ExecuteScalar & "")
        WriteReportEntry(w & ": " & nullRcpts & vbNewLine)
        mReportWriter.Flush()
        WriteConversionLog(0, String.Empty, String.Empty, nullRcpts.ToString(), String.Empty, String.Empty, w, GlobalMethods.ConversionSections.Documents.ToString(), GlobalMethods.EventType.Record_Balancing.ToString().Replace("_", " "))
#End Region

#Region "Legals"

        Dim LegalTotals As Integer = 0

        LegalTotals = 0
        w = "Total Legals"
        sSql = "SELECT COUNT(*) FROM Legals"
        cmd.CommandText = sSql
        LegalTotals = Val(cmd.ExecuteScalar & "")
        WriteReportEntry(w & ": " & LegalTotals)
        WriteConversionLog(0, String.Empty, String.Empty, LegalTotals.ToString(), String.Empty, String.Empty, w, GlobalMethods.ConversionSections.Legals.ToString(), GlobalMethods.EventType.Record_Balancing.ToString().Replace("_", " "))

        Dim lglDocs As Integer = 0

        lglDocs = 0
        w = "Records with no Legals"
        ' NOT IN against the Legals DocIDs counts documents that have no legal row at all.
        sSql = "SELECT COUNT(*) FROM Documents WHERE DocID NOT IN(SELECT DocID FROM Legals)"
        cmd.CommandText = sSql
        lglDocs = Val(cmd.ExecuteScalar & "")
        WriteReportEntry(w & ": " & lglDocs)
        WriteConversionLog(0, String.Empty, String.Empty, lglDocs.ToString(), String.Empty, String.Empty, w, GlobalMethods.ConversionSections.Documents.ToString(), GlobalMethods.EventType.Record_Balancing.ToString().Replace("_", " "))


#End Region

#Region "Lookups"

        Dim SubTotals As Integer = 0


        SubTotals = 0
        w = "Number of Subdivisions converted"
        sSql = "SELECT COUNT(*) FROM Subdivisions"
        cmd.CommandText = sSql
        SubTotals = Val(cmd.ExecuteScalar & "")
        WriteReportEntry(w & ": " & SubTotals)
        WriteConversionLog(0, String.Empty, String.Empty, SubTotals.ToString(), String.Empty, String.Empty, w, GlobalMethods.ConversionSections.Lookups.ToString(), GlobalMethods.EventType.Record_Balancing.ToString().Replace("_", " "))


        Dim CityTotals As Integer = 0

        CityTotals = 0
        w = "Number of Cities converted"
        sSql = "SELECT COUNT(*) FROM Cities"
        cmd.CommandText = sSql
        CityTotals = Val(cmd.ExecuteScalar & "")
        WriteReportEntry(w & ": " & CityTotals & vbNewLine)
        WriteConversionLog(0, String.Empty, String.Empty, CityTotals.ToString(), String.Empty, String.Empty, w, GlobalMethods.ConversionSections.Lookups.ToString(), GlobalMethods.EventType.Record_Balancing.ToString().Replace("_", " "))

        mReportWriter.Flush()

#End Region

        WriteReportEntry("")
        mReportWriter.Flush()


#Region "Related Docs"

        Dim RelatedDocsTotal As Integer = 0

        RelatedDocsTotal = 0
        w = "Total Related Docs"
        sSql = "SELECT COUNT(*) FROM RelatedDocs"
        cmd.CommandText = sSql
        RelatedDocsTotal = Val(cmd.ExecuteScalar & "")
        WriteConversionLog(0, String.Empty, String.Empty, RelatedDocsTotal.ToString(), String.Empty, String.Empty, w, GlobalMethods.ConversionSections.Related.ToString(), GlobalMethods.EventType.Record_Balancing.ToString().Replace("_", " "))
        WriteReportEntry(w & ": " & RelatedDocsTotal)
        WriteReportEntry("")
        mReportWriter.Flush()

#End Region

#Region "Parties"
        Dim grantors As Integer = 0

        Dim grantees As Integer = 0

        grantors = 0
        sSql = "SELECT COUNT(*) FROM Parties WHERE PartyType = 1"
        cmd.CommandText = sSql
        grantors = Val(cmd.ExecuteScalar & "")
        w = "Total Grantors"
        WriteConversionLog(0, String.Empty, String.Empty, grantors.ToString(), String.Empty, String.Empty, w, GlobalMethods.ConversionSections.Parties.ToString(), GlobalMethods.EventType.Record_Balancing.ToString().Replace("_", " "))
        WriteReportEntry(w & ": " & grantors)

        grantees = 0
        sSql = "SELECT COUNT(*) FROM Parties WHERE PartyType = 2"
        cmd.CommandText = sSql
        grantees = Val(cmd.ExecuteScalar & "")
        w = "Total Grantees"
        WriteConversionLog(0, String.Empty, String.Empty, grantees.ToString(), String.Empty, String.Empty, w, GlobalMethods.ConversionSections.Parties.ToString(), GlobalMethods.EventType.Record_Balancing.ToString().Replace("_", " "))
        WriteReportEntry(w & ": " & grantees & vbNewLine)
        mReportWriter.Flush()


        Dim nullParty As Integer = 0

        Dim nullGrantors As Integer = 0

        Dim nullGrantees As Integer = 0

        nullParty = 0
        nullGrantors = 0
        nullGrantees = 0
        ' The three counts use the same NOT IN pattern: all parties, then type 1 only, then type 2
        ' only. A document with only grantees is therefore counted under no grantors but not under
        ' no parties.
        sSql = "SELECT COUNT(*) FROM Documents WHERE DocID NOT IN (SELECT DocID FROM Parties)"
        cmd.CommandText = sSql
        nullParty = Val(cmd.ExecuteScalar & "")
        w = "Records with no parties"
        WriteConversionLog(0, String.Empty, String.Empty, nullParty.ToString(), String.Empty, String.Empty, w, GlobalMethods.ConversionSections.Documents.ToString(), GlobalMethods.EventType.Record_Balancing.ToString().Replace("_", " "))
        WriteReportEntry(w & ": " & nullParty)

        sSql = "SELECT COUNT(*) FROM Documents WHERE DocID NOT IN (SELECT DocID FROM Parties WHERE PartyType = 1)"
        cmd.CommandText = sSql
        nullGrantors = Val(cmd.ExecuteScalar & "")
        w = "Records with no grantors"
        WriteConversionLog(0, String.Empty, String.Empty, nullGrantors.ToString(), String.Empty, String.Empty, w, GlobalMethods.ConversionSections.Documents.ToString(), GlobalMethods.EventType.Record_Balancing.ToString().Replace("_", " "))
        WriteReportEntry(w & ": " & nullGrantors)

        sSql = "SELECT COUNT(*) FROM Documents WHERE DocID NOT IN (SELECT DocID FROM Parties WHERE PartyType = 2)"
        cmd.CommandText = sSql
        nullGrantees = Val(cmd.ExecuteScalar & "")
        w = "Records with no grantees"
        WriteConversionLog(0, String.Empty, String.Empty, nullGrantees.ToString(), String.Empty, String.Empty, w, GlobalMethods.ConversionSections.Documents.ToString(), GlobalMethods.EventType.Record_Balancing.ToString().Replace("_", " "))
        WriteReportEntry(w & ": " & nullGrantees & vbNewLine)
        mReportWriter.Flush()

#End Region

        Dim imageCount As Integer = 0

        imageCount = 0
        sSql = "SELECT COUNT(*) FROM Images"
        cmd.CommandText = sSql
        imageCount = Val(cmd.ExecuteScalar & "")
        w = "Total Images"
        WriteConversionLog(0, String.Empty, String.Empty, imageCount.ToString(), String.Empty, String.Empty, w, GlobalMethods.ConversionSections.Images.ToString(), GlobalMethods.EventType.Record_Balancing.ToString().Replace("_", " "))
        WriteReportEntry(w & ": " & imageCount)


        Dim numDocsNoImages As Integer = 0

        numDocsNoImages = 0
        w = "Number of Records without Images"
        sSql = "SELECT COUNT(*) FROM Documents WHERE DocID NOT IN (SELECT DocID FROM Images)"
        cmd.CommandText = sSql
        numDocsNoImages = Val(cmd.ExecuteScalar & "")
        WriteConversionLog(0, String.Empty, String.Empty, numDocsNoImages.ToString(), String.Empty, String.Empty, w, GlobalMethods.ConversionSections.Documents.ToString(), GlobalMethods.EventType.Record_Balancing.ToString().Replace("_", " "))
        WriteReportEntry(w & ": " & numDocsNoImages & vbNewLine)
        mReportWriter.Flush()

#Region "Instruments not used"
        Dim da As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter
        Dim sloppyData As DataTable = New DataTable

        ' Instruments with no DocInstruments row are listed under a Code and Name header.
        sSql = "SELECT InstrumentID, Name, Code From Instruments WHERE InstrumentID NOT IN (SELECT InstrumentID FROM DocInstruments) ORDER BY Name"
        cmd.CommandText = sSql
        da.SelectCommand = cmd
        da.Fill(sloppyData)
        If sloppyData.Rows.Count > 0 Then
            w = "Instruments not used on Documents"
            WriteReportEntry(w & ":")
            WriteReportEntry("Code      Name")

            For Each row As Object In sloppyData.Rows
                ' The row's Code is padded to 10 characters and printed first, then the
                ' instrument's Name, matching the "Code      Name" header. The log gets the code
                ' as OriginalValue and the name as NewValue.
                Dim Code As String = row("Name")
                Dim Name As String = row("Code")
                Name = Name.PadRight(10, " ")
                WriteConversionLog(0, String.Empty, Trim(Name), Code, String.Empty, String.Empty, w, GlobalMethods.ConversionSections.Documents.ToString(), GlobalMethods.EventType.Record_Balancing.ToString().Replace("_", " "))

                WriteReportEntry(Name & Code)
            Next

            WriteReportEntry("")
            mReportWriter.Flush()
            sloppyData.Clear()
        End If
#End Region

#Region "Records by Year"

        sloppyData = New DataTable
        ' DATEPART groups documents by the year of RecordDateTime; documents with a NULL date form
        ' one group whose Year prints as empty text.
        sSql = "SELECT DATEPART([YEAR] , RecordDateTime) AS Year, COUNT(Documents.DocID) AS DocCount FROM Documents " & _
                "GROUP BY DATEPART([YEAR], RecordDateTime) ORDER BY DATEPART([YEAR], RecordDateTime)"
        cmd.CommandText = sSql
        da.SelectCommand = cmd
        da.Fill(sloppyData)
        If sloppyData.Rows.Count > 0 Then
            'Record counts per year
            w = "Record counts by year"
            WriteReportEntry(w & ":")
            WriteReportEntry("Year     Total Records")

            For Each row As Object In sloppyData.Rows
                Dim Year As String = row("Year") & ""
                Dim yearCount As String = Val(row("DocCount") & "").ToString()
                yearCount = yearCount.PadLeft(12, " ")
                WriteConversionLog(0, String.Empty, Year, Trim(yearCount), String.Empty, String.Empty, w, GlobalMethods.ConversionSections.Documents.ToString(), GlobalMethods.EventType.Record_Balancing.ToString().Replace("_", " "))
                WriteReportEntry(Year & yearCount)

            Next

            WriteReportEntry("")
            mReportWriter.Flush()
        End If

#End Region

#Region "Image counts per year"

        sloppyData = New DataTable
        ' The inner join keeps only documents with images, so a year that has documents but no
        ' images gets no row in this section.
        sSql = "SELECT DATEPART([YEAR], RecordDateTime) AS Year, COUNT(ImageID) AS ImageCount FROM Documents " & _
                        "INNER JOIN Images ON Documents.DocID = Images.DocID " & _
                        "GROUP BY DATEPART([YEAR], RecordDateTime) " & _
                        "ORDER BY DATEPART([YEAR], RecordDateTime)"

        cmd.CommandText = sSql
        da.SelectCommand = cmd
        da.Fill(sloppyData)

        ' The three columns are added after Fill, so the query result is untouched; the loop fills
        ' them per row from extra queries.
        sloppyData.Columns.Add("DocsWithImages")
        sloppyData.Columns.Add("DocsWithoutImages")
        sloppyData.Columns.Add("TotalDocs")

        If sloppyData.Rows.Count > 0 Then
            'Image record report - image counts for docs per year
            w = "Image counts by year"
            WriteReportEntry(w & ":")
            WriteReportEntry("Year     Total Records    Docs w/ Images    Docs w/o Images    Total Images")

            For Each row As Object In sloppyData.Rows
                Dim Year As String = row("Year") & ""
                Dim sYr As String = Val(row("ImageCount") & "").ToString()
                ' The year is compared as quoted text against DATEPART's integer result. Each row
                ' costs three more queries: documents with images, documents without images, and
                ' all documents in that year.
                sSql = "SELECT COUNT(Documents.DocID) FROM Documents WHERE DocID IN(SELECT DocID FROM Images) AND DATEPART([YEAR], RecordDateTime) = '" & Year & "'"
                cmd.CommandText = sSql
                Dim withImages As String = Val(cmd.ExecuteScalar & "").ToString
                row("DocsWithImages") = withImages

                sSql = "SELECT COUNT(Documents.DocID) FROM Documents WHERE DocID NOT IN(SELECT DocID FROM Images) AND DATEPART([YEAR], RecordDateTime) = '" & Year & "'"
                cmd.CommandText = sSql
                Dim withoutImages As String = Val(cmd.ExecuteScalar & "").ToString
                row("DocsWithoutImages") = withoutImages

                sSql = "SELECT COUNT(Documents.DocID) as DocCount FROM Documents WHERE DATEPART([Year], RecordDateTime) = '" & Year & "'"
                cmd.CommandText = sSql
                Dim totalDocs As String = Val(cmd.ExecuteScalar & "").ToString
                row("TotalDocs") = totalDocs

                ' Widths of 18, 19, 20 and 18 line the values up under the header columns that
                ' follow the year.
                totalDocs = totalDocs.PadLeft(18, " ")
                withImages = withImages.PadLeft(19, " ")
                withoutImages = withoutImages.PadLeft(20, " ")
                sYr = sYr.PadLeft(18, " ")

                WriteConversionLog(0, String.Empty, Year, Trim(sYr), String.Empty, String.Empty, w, GlobalMethods.ConversionSections.Images.ToString(), GlobalMethods.EventType.Record_Balancing.ToString().Replace("_", " "))

                WriteReportEntry(Year & totalDocs & withImages & withoutImages & sYr)


            Next

            WriteReportEntry("")
            mReportWriter.Flush()
        End If

#End Region

#Region "Records by Department"

        sloppyData = New DataTable
        ' Documents whose DepartmentID has no Departments row are left out by the inner join. Each
        ' listed department then gets three extra counts by DepartmentID.
        sSql = "SELECT COUNT(*) AS DocCount, DeptName, DepartmentID FROM Documents INNER JOIN Departments ON " & _
                "Documents.DepartmentID = Departments.DeptID GROUP BY DeptName, DepartmentID ORDER BY DeptName"
        cmd.CommandText = sSql
        da.SelectCommand = cmd
        da.Fill(sloppyData)

        sloppyData.Columns.Add("DocsWithImages")
        sloppyData.Columns.Add("DocsWithoutImages")
        sloppyData.Columns.Add("TotalImages")


        If sloppyData.Rows.Count > 0 Then

            w = "Record counts by department"
            WriteReportEntry(w & ":")
            WriteReportEntry("Department       Records       Docs w/ Images   Docs w/o Images   Total Images")

            For Each row As Object In sloppyData.Rows
                Dim deptCount As String = Val(row("DocCount") & "").ToString()
                Dim Dept As String = row("DeptName")
                Dim DeptID As Integer = Val(row("DepartmentID") & "")

                sSql = "SELECT COUNT(Documents.DocID) FROM Documents WHERE DocID IN(SELECT DocID FROM Images) AND DepartmentID = " & DeptID
                cmd.CommandText = sSql
                Dim withImages As String = Val(cmd.ExecuteScalar & "").ToString
                row("DocsWithImages") = withImages

                sSql = "SELECT COUNT(Documents.DocID) FROM Documents WHERE DocID NOT IN(SELECT DocID FROM Images) AND DepartmentID = " & DeptID
                cmd.CommandText = sSql
                Dim withoutImages As String = Val(cmd.ExecuteScalar & "").ToString
                row("DocsWithoutImages") = withoutImages

                sSql = "SELECT COUNT(Images.ImageID) as ImageCount FROM Images INNER JOIN Documents ON Documents.DocID = Images.Docid WHERE DepartmentID = " & DeptID
                cmd.CommandText = sSql
                Dim Total As String = Val(cmd.ExecuteScalar & "").ToString
                row("TotalImages") = Total

                deptCount = deptCount.PadLeft(16, " ")
                withImages = withImages.PadLeft(21, " ")
                withoutImages = withoutImages.PadLeft(18, " ")
                Total = Total.PadLeft(15, " ")
                ' In this section the log holds the document count as OriginalValue and the
                ' department name as NewValue, the reverse of the count-as-NewValue layout used
                ' above.
                WriteConversionLog(0, String.Empty, Trim(deptCount), Dept, String.Empty, String.Empty, w, GlobalMethods.ConversionSections.Documents.ToString(), GlobalMethods.EventType.Record_Balancing.ToString().Replace("_", " "))
                WriteReportEntry(Dept & deptCount & withImages & withoutImages & Total)


            Next

            WriteReportEntry("")
            mReportWriter.Flush()
        End If

#End Region

#Region "Image counts by department"

        sloppyData = New DataTable
        sSql = "SELECT DeptName, COUNT(ImageID) AS ImageCount FROM Departments INNER JOIN Documents ON Departments.DeptID = Documents.DepartmentID " & _
            "INNER JOIN Images ON Documents.DocID = Images.DocID GROUP BY DeptName ORDER BY DeptName"
        cmd.CommandText = sSql
        da.SelectCommand = cmd
        da.Fill(sloppyData)
        If sloppyData.Rows.Count > 0 Then
            'Image report - image counts by department

            w = "Image counts by department"
            WriteReportEntry(w & ":")
            WriteReportEntry("Images        Department")

            For Each row As Object In sloppyData.Rows
                Dim deptImages As String = Val(row("ImageCount") & "").ToString()
                Dim Dept As String = row("DeptName")

                deptImages = deptImages.PadLeft(8, " ")
                WriteConversionLog(0, String.Empty, deptImages, Dept, String.Empty, String.Empty, w, GlobalMethods.ConversionSections.Images.ToString(), GlobalMethods.EventType.Record_Balancing.ToString().Replace("_", " "))

                WriteReportEntry(deptImages & "       " & Dept)
            Next

            WriteReportEntry("")
            mReportWriter.Flush()
        End If

#End Region

#Region "Records with same doc number"

        sloppyData = New DataTable
        ' The subquery finds DocNumbers used more than once anywhere, and the outer query counts
        ' them per department. A number used once in each of two departments prints two lines with
        ' a count of 1 each. One used twice in the same department prints one line with 2.
        sSql = "SELECT DocNumber, DeptName, COUNT(DocNumber) AS dupes FROM DOCUMENTS INNER JOIN Departments ON " & _
            "Documents.DepartmentID = Departments.DeptID WHERE (DocNumber IN (SELECT DocNumber " & _
            "FROM Documents AS temp GROUP BY DocNumber HAVING (COUNT(DocID) > 1))) GROUP BY DocNumber, DeptName ORDER BY DocNumber"

        cmd.CommandText = sSql
        da.SelectCommand = cmd
        da.Fill(sloppyData)

        If sloppyData.Rows.Count > 0 Then
            w = "Duplicate doc numbers"
            WriteReportEntry(w & ":")
            WriteReportEntry("DocNumber           Department          Duplicates")

            For Each row As Object In sloppyData.Rows
                Dim DocNumber As String = row("DocNumber")
                Dim DeptName As String = row("DeptName")
                Dim Dupes As String = Val(row("dupes") & "").ToString

                DocNumber = DocNumber.PadRight(20, " ")
                DeptName = DeptName.PadRight(20, " ")
                Dupes = Dupes.PadLeft(3, " ")
                WriteConversionLog(0, Trim(DocNumber), Trim(DeptName), Dupes, String.Empty, String.Empty, w, GlobalMethods.ConversionSections.Documents.ToString(), GlobalMethods.EventType.Record_Balancing.ToString().Replace("_", " "))

                WriteReportEntry(DocNumber & DeptName & Dupes)


            Next

            WriteReportEntry("")
            mReportWriter.Flush()
        End If

#End Region

#End Region

        mReportWriter.Close()
        cmd.Dispose()
        MessageBox.Show("Report Written")
    End Sub

    ''' <summary>
    ''' Doubles each single quote so text can sit inside a quoted SQL literal: it's becomes it''s.
    ''' Concatenating with String.Empty first turns Nothing and DBNull into an empty string, so the
    ''' function never returns Nothing.
    ''' </summary>
    Public Function SqlSafe(o As Object) As String
        Dim s As String = o & String.Empty
        Return s.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Wraps the arguments in a ConversionLog and hands it to the ConversionLogProvider. The
    ''' original value comes before the new one in the argument order. The reports above put counts
    ''' in newVal and pass docId 0 when no single document applies.
    ''' </summary>
    Public Sub WriteConversionLog(docId As Integer, docNum As String, origVal As String, newVal As String, exc As String, detail As String, cmt As String, sec As String, typ As String)
        Dim log As New ConversionStorage.Domain.ConversionLog With {.DocID = docId, .ConversionSection = sec, .DocNumber = docNum, .Exception = exc, .Comment = cmt, .InnerException = detail, .Type = typ, .NewValue = newVal, .OriginalValue = origVal}
        ConversionStorage.DataController.ConversionLogProvider.StoreConversionLog(log)
    End Sub

    ''' <summary>
    ''' Gets the value of a field and returns it as a string. If the field is NULL then it returns and empty string. If the field name doesn't exist, it throws an error.
    ''' </summary>
    ''' <param name="dr">An open data reader.</param>
    ''' <param name="sField">The name of the field.</param>
    ''' <returns>A string containing the contents of the specified field.</returns>
    ''' <remarks></remarks>
    Public Function GetDataField(dr As Odbc.OdbcDataReader, sField As String) As String
        ' An empty field name returns an empty string without touching the reader. A NULL value
        ' also returns an empty string, and any other value is turned into text and trimmed on
        ' both sides.
        GetDataField = String.Empty
        If Not String.IsNullOrEmpty(sField) Then
            If Not IsDBNull(dr(sField)) Then
                GetDataField = Trim(dr(sField))
            End If
        End If
    End Function

    ''' <summary>
    ''' Gets the field value as a string from a Data Reader object.
    ''' </summary>
    ''' <param name="dataReader">Contains a data result set</param>
    ''' <param name="fieldName">The string value of the field to extract from the data result set.</param>
    ''' <returns>Returns the string value of the field from the data reader. IF the field doesn't exist, an -error will occur.</returns>
    ''' <remarks></remarks>
    Public Function GetDataField(dataReader As OleDb.OleDbDataReader, fieldName As String) As String
        ' Same rules as the ODBC overload, for an OleDb reader.
        GetDataField = String.Empty
        If Not String.IsNullOrEmpty(fieldName) Then
            If Not IsDBNull(dataReader(fieldName)) Then
                GetDataField = Trim(dataReader(fieldName))
            End If
        End If
    End Function

    ''' <summary>
    ''' Fills a DataTable with the results of a command.
    ''' </summary>
    ''' <param name="command">The command that selects the data</param>
    ''' <returns>Returns a DataTable holding the rows returned by the command.</returns>
    ''' <remarks></remarks>
    Public Function getDataTable(command As OleDb.OleDbCommand) As DataTable
        ' Fill opens the command's connection if it is closed and closes it again afterwards, but
        ' leaves an already open connection open. The adapter is disposed here, while the command
        ' and connection stay with the caller.
        Dim table As New DataTable
        Dim adapter As New OleDb.OleDbDataAdapter

        adapter.SelectCommand = command
        adapter.Fill(table)
        adapter.Dispose()

        Return table
    End Function

    ''' <summary>
    ''' Same steps as the OleDb overload, for ODBC commands.
    ''' </summary>
    Public Function getDataTable(command As Odbc.OdbcCommand) As DataTable
        Dim table As New DataTable
        Dim adapter As New Odbc.OdbcDataAdapter

        adapter.SelectCommand = command
        adapter.Fill(table)
        adapter.Dispose()

        Return table
    End Function

    ''' <summary>
    ''' Stores the passed instrument object as is. A failure is logged under the Instruments section
    ''' instead of being thrown, so a batch of inserts carries on.
    ''' </summary>
    Public Sub InsertIntsrument(instrument As ConversionStorage.Domain.Instrument)
        Try
            DataController.Instruments.StoreInstrument(instrument)
        Catch ex As Exception
            WriteConversionLog(0, String.Empty, String.Empty, String.Empty, ex.Message, If(ex.InnerException Is Nothing, String.Empty, ex.InnerException.ToString()), "Exception occurred writing instrument record", ConversionSections.Instruments.ToString(), "Exception")
        End Try


    End Sub

    ''' <summary>
    ''' Pads the page number to four digits: document "ABC", page 7 gives "ABC-0007.tif". Pages of
    ''' 10000 or more keep all their digits.
    ''' </summary>
    Public Function NameImageFile(doc As String, page As Integer) As String
        NameImageFile = doc & "-" & page.ToString().PadLeft(4, "0") & ".tif"
    End Function

    ''' <summary>
    ''' File.Copy without an overwrite flag throws when newFile already exists. That failure, and
    ''' any other one such as a missing source file or folder, is logged with both paths instead of
    ''' being thrown.
    ''' </summary>
    Public Sub StoreHistoricalIndexImage(oldFile As String, newFile As String, copyMove As CopyOrMoveImage)

        Try
            IO.File.Copy(oldFile, newFile)
        Catch ex As Exception
            WriteConversionLog(0, String.Empty, oldFile, newFile, ex.Message, If(ex.InnerException Is Nothing, String.Empty, ex.InnerException.ToString()), "Exception occurred copying historical index image", ConversionSections.HistoricalIndexImages.ToString(), EventType.Exception.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Same copy-and-log steps for document images. The log entry carries the document's id and
    ''' number, so a failed file can be traced to its record.
    ''' </summary>
    Public Sub StoreImageFile(doc As Int32, docNum As String, oldFile As String, newFile As String, copyMove As CopyOrMoveImage)

        Try
            IO.File.Copy(oldFile, newFile)
        Catch ex As Exception
            WriteConversionLog(doc, docNum, oldFile, newFile, ex.Message, If(ex.InnerException Is Nothing, String.Empty, ex.InnerException.ToString()), "File already existed in resource location and left in place", ConversionSections.Images.ToString(), EventType.Exception.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Copies the listed fields into a fresh Document before storing it, so any member not in the
    ''' list, including Id, keeps its default in the stored object. A storage failure is logged with
    ''' the source object's Id and number and is not rethrown.
    ''' </summary>
    Public Sub InsertDocument(con As SqlClient.SqlConnection, d As ConversionStorage.Domain.Document)
        Dim doc As New ConversionStorage.Domain.Document With _
            {.DocNum = d.DocNum,
            .RecDateTime = d.RecDateTime,
            .DocDate = d.DocDate,
            .DeptID = d.DeptID,
            .Consideration = d.Consideration,
            .Notes = d.Notes,
            .CreatorID = d.CreatorID,
            .DateCreated = d.DateCreated,
            .DateModified = d.DateModified,
            .DateReturned = d.DateReturned,
            .DateValidated = d.DateValidated,
            .Pages = d.Pages,
            .CustID = d.CustID,
            .UCCDesc = d.UCCDesc,
            .ReturnTo = d.ReturnTo,
            .ReturnAddress1 = d.ReturnAddress1,
            .ReturnAddress2 = d.ReturnAddress2,
            .ReturnCity = d.ReturnCity,
            .ReturnState = d.ReturnState,
            .ReturnZip = d.ReturnZip,
            .FileNumber = d.FileNumber,
            .OldDocNumber = d.OldDocNumber,
            .Paid = d.Paid,
            .eVendorID = d.eVendorID,
            .ReceivedFrom = d.ReceivedFrom,
            .TitleNumber = d.TitleNumber,
            .ReleasedBy = d.ReleasedBy,
            .ReceiptID = d.ReceiptID}

        Try
            DataController.Documents.StoreDocument(doc)
        Catch ex As Exception
            WriteConversionLog(d.Id, d.DocNum, String.Empty, String.Empty, ex.Message, If(ex.InnerException Is Nothing, String.Empty, ex.InnerException.ToString()), "Exception occurred writing document " & d.DocNum, ConversionSections.Documents.ToString(), "Exception")
        End Try
    End Sub

    ''' <summary>
    ''' Same copy-then-store steps for instruments; only the listed members are carried over, and
    ''' failures are logged under Instruments.
    ''' </summary>
    Public Sub InsertInstrument(con As SqlClient.SqlConnection, i As ConversionStorage.Domain.Instrument)
        Dim ins As New ConversionStorage.Domain.Instrument With _
            {.BookTypeID = i.BookTypeID,
            .Code = i.Code,
            .DocLabel2 = i.DocLabel2,
            .eRecord = i.eRecord,
            .eRecordingSchemaID = i.eRecordingSchemaID,
            .ExportToiDoc = i.ExportToiDoc,
            .FeeStructureID = i.FeeStructureID,
            .FieldGroupID = i.FieldGroupID,
            .FileNumberGroupID = i.FileNumberGroupID,
            .HasLabelsDefined = i.HasLabelsDefined,
            .LienSearch = i.LienSearch,
            .MortgageReg = i.MortgageReg,
            .Name = i.Name,
            .Party1 = i.Party1,
            .Party2 = i.Party2,
            .PT55 = i.PT55,
            .SalesReport = i.SalesReport,
            .ShowAssessorTab = i.ShowAssessorTab,
            .ShowCollateralTab = i.ShowCollateralTab,
            .ShowExtendedTab = i.ShowExtendedTab,
            .WorkflowSchemaID = i.WorkflowSchemaID}

        Try
            DataController.Instruments.StoreInstrument(ins)
        Catch ex As Exception
            WriteConversionLog(0, String.Empty, String.Empty, String.Empty, ex.Message, If(ex.InnerException Is Nothing, String.Empty, ex.InnerException.ToString()), "Exception occurred writing instrument record", ConversionSections.Instruments.ToString(), "Exception")
        End Try
    End Sub

    ''' <summary>
    ''' Copies book, page, volume, document and instrument ids into a new DocumentInstrument; a
    ''' failure is logged against the document id.
    ''' </summary>
    Public Sub InsertDocInstrument(con As SqlClient.SqlConnection, di As ConversionStorage.Domain.DocumentInstrument)
        Dim docInst As New ConversionStorage.Domain.DocumentInstrument With _
            {.Book = di.Book,
            .DocumentId = di.DocumentId,
            .InstrumentId = di.InstrumentId,
            .Page = di.Page,
            .VolCert = di.VolCert}

        Try
            DataController.DocumentInstruments.StoreDocumentInstrument(docInst)
        Catch ex As Exception
            WriteConversionLog(di.DocumentId, String.Empty, String.Empty, String.Empty, ex.Message, If(ex.InnerException Is Nothing, String.Empty, ex.InnerException.ToString()), "Exception occurred writing DocInstrument record", ConversionSections.Documents.ToString(), "Exception")
        End Try
    End Sub

    ''' <summary>
    ''' Writes a Converted and a Created entry for each document, and adds a Modified entry only
    ''' when md is positive; all of them go into one StoreEventLogs call. EventDateTime is rebuilt
    ''' from the current time and date as text. That drops fractions of a second and relies on CDate
    ''' reading the culture's own short date format back.
    ''' </summary>
    Public Sub InsertEventLogs(con As SqlClient.SqlConnection, id As Int32, num As String, user As Integer, md As Integer)
        Dim eventLogs As New List(Of ConversionStorage.Domain.EventLog)
        Dim c As ConversionStorage.Domain.EventLog = New ConversionStorage.Domain.EventLog With {.Title = "Converted",
                                 .Details = "Document " & num & " was converted into Document Pro.",
                                 .ItemType = 2,
                                 .EventDateTime = CDate(Now.ToLongTimeString & " " & Now.ToShortDateString),
                                 .UserID = 1,
                                 .ItemID = id,
                                 .WorkStation = GetMachineName}

        eventLogs.Add(c)

        'Created
        Dim e As ConversionStorage.Domain.EventLog = New ConversionStorage.Domain.EventLog With {.Title = "Created",
                                 .Details = "Document " & num & " created.",
                                 .ItemType = 2,
                                 .EventDateTime = CDate(Now.ToLongTimeString & " " & Now.ToShortDateString),
                                 .ItemID = id,
                                 .UserID = 1,
                                 .WorkStation = GetMachineName}
        eventLogs.Add(e)

        'Modified
        If md > 0 Then
            Dim m As ConversionStorage.Domain.EventLog = New ConversionStorage.Domain.EventLog With {.Title = "Modified",
                                     .Details = "Document " & num & " was modified.",
                                     .ItemType = 2,
                                     .EventDateTime = CDate(Now.ToLongTimeString & " " & Now.ToShortDateString),
                                     .ItemID = id,
                                     .UserID = 1,
                                     .WorkStation = String.Empty}
            eventLogs.Add(m)
        End If

        DataController.EventLogProvider.StoreEventLogs(eventLogs)
    End Sub

    ''' <summary>
    ''' Records a fee as one receipt item plus a balancing pair of transactions: a charge of -a on
    ''' account 1 and a cash payment of +a on account 0, so the two sum to zero. Example: a = 25.00
    ''' writes -25.00 and 25.00 against the same receipt item.
    ''' </summary>
    Public Sub InsertFees(con As SqlClient.SqlConnection, r As Integer, d As Integer, i As Integer, a As Decimal)
        Dim rcpts As New List(Of ConversionStorage.Domain.ReceiptItem)

        Dim ReceiptItem As ConversionStorage.Domain.ReceiptItem = New ConversionStorage.Domain.ReceiptItem With {.ReceiptID = r,
                                              .DocID = d,
                                              .InstrumentID = i,
                                              .ChargeTotal = a}
        rcpts.Add(ReceiptItem)

        DataController.receiptitem.StoreReceiptItems(rcpts)
        ' The new item's id comes from IDENT_CURRENT through GetNewRecordID, which returns the
        ' last identity generated for ReceiptItems by any session. It names this item only if no
        ' other insert into that table happens between the store and this read.
        Dim receiptItemId As Integer = GetNewRecordID(con, "ReceiptItems")

        'Add Transactions
        Dim ts As List(Of ConversionStorage.Domain.Transaction) = New List(Of ConversionStorage.Domain.Transaction)

        Dim charge As ConversionStorage.Domain.Transaction = New ConversionStorage.Domain.Transaction With {.ReceiptID = r,
                                             .ReceiptItemID = receiptItemId,
                                             .DocID = d,
                                             .AccountID = 1,
                                             .Amount = (a * (-1)),
                                             .PaymentType = "Charge"}
        ts.Add(charge)

        Dim cash As ConversionStorage.Domain.Transaction = New ConversionStorage.Domain.Transaction With {.ReceiptID = r,
                                             .ReceiptItemID = receiptItemId,
                                             .DocID = d,
                                             .AccountID = 0,
                                             .Amount = a,
                                             .PaymentType = "Cash"}
        ts.Add(cash)

        ConversionStorage.DataController.transaction.StoreTransactions(ts)
    End Sub

    ''' <summary>
    ''' Copies the document id, name, type and sort order into a new Party, and logs rather than
    ''' throws when storage fails.
    ''' </summary>
    Public Sub InsertParty(con As SqlClient.SqlConnection, p As ConversionStorage.Domain.Party)
        Dim party As New ConversionStorage.Domain.Party With _
            {.DocumentID = p.DocumentID,
            .PartyName = p.PartyName,
            .PartyType = p.PartyType,
            .SortOrder = p.SortOrder}

        Try
            DataController.Parties.StoreParty(party)
        Catch ex As Exception
            WriteConversionLog(p.DocumentID, String.Empty, String.Empty, String.Empty, ex.Message, If(ex.InnerException Is Nothing, String.Empty, ex.InnerException.ToString()), "Exception occurred writing party record", ConversionSections.Parties.ToString(), "Exception")
        End Try
    End Sub

    ''' <summary>
    ''' Unlike the other insert wrappers, this passes the object straight through with no Try, so a
    ''' storage exception reaches the caller.
    ''' </summary>
    Public Sub InsertLegal(con As SqlClient.SqlConnection, l As ConversionStorage.Domain.Legal)
        ConversionStorage.DataController.legals.StoreLegal(l)
    End Sub

    ''' <summary>
    ''' Trims the ends, then collapses each run of two or more whitespace characters, tabs and line
    ''' breaks included, into one space. A single tab between words is left as it is.
    ''' </summary>
    Public Function RemoveExtraSpaces(text As String) As String
        text = text.Trim
        Dim r As System.Text.RegularExpressions.Regex = New System.Text.RegularExpressions.Regex("\s\s+")
        Dim result As String = r.Replace(text, " ")
        Return result
    End Function

    ''' <summary>
    ''' Returns the text after the last space and puts everything before it, trimmed, into
    ''' Remainder. Example: "ALPHA BETA 12345" returns "12345" with Remainder "ALPHA BETA". Text
    ''' with no space returns itself with an empty Remainder. S is taken by value, so a caller can
    ''' pass the same variable for both arguments.
    ''' </summary>
    Public Function CutLastWord(S As String, ByRef Remainder As String) As String

        Dim iSpace As Integer, I As Integer

        S = Trim(S)

        iSpace = 1

        ' Scans from the end for the last space. iSpace stays 1 when none is found, which is the
        ' no-space signal tested below.
        For I = Len(S) To 1 Step -1

            If Mid$(S, I, 1) = " " Then
                iSpace = I + 1 : Exit For
            End If

        Next

        If iSpace = 1 Then
            CutLastWord = S
            Remainder = ""
        Else
            CutLastWord = Mid(S, iSpace)
            Remainder = Trim(Left(S, iSpace - 1))
        End If

    End Function

    'Parses a string of City, State Zip format into City, State, and Zip and makes sure that the State and City don't contain commas.
    Public Sub ParseCSZ(S As String, ByRef City As String, ByRef State As String, ByRef Zip As String)
        Dim pComma As Integer

        ' With a comma, the text before it is the city. The rest is split at a second comma if
        ' there is one; otherwise its last word is the zip and the remainder the state. Without
        ' any comma, the last word is the zip, the word before it the state and the rest the city.
        ' "ALPHA, BETA 12345" and "ALPHA BETA 12345" both give ALPHA, BETA and 12345, while "NEW
        ' ALPHA BETA 12345" gives the city "NEW ALPHA".
        pComma = InStr(S, ",")

        If pComma > 0 Then
            City = Trim(Left(S, pComma - 1))
            S = Trim(Mid(S, pComma + 1))
            pComma = InStr(S, ",")

            If pComma > 0 Then
                State = Trim(Left(S, pComma - 1))
                Zip = Trim(Mid(S, pComma + 1))
            Else
                ' Passing S as both arguments lets CutLastWord return the last word and write the
                ' shorter remainder back into S in one call.
                Zip = CutLastWord(S, S)
                State = S
            End If

        Else
            Zip = CutLastWord(S, S)
            State = CutLastWord(S, S)
            City = S
        End If

        ' As a last step, one trailing comma left on State or City is dropped, whichever branch
        ' produced them.
        If Right(State, 1) = "," Then State = RTrim(Left(State, Len(State) - 1))
        If Right(City, 1) = "," Then City = RTrim(Left(City, Len(City) - 1))
    End Sub

    ''' <summary>
    ''' Returns SQL Server's IDENT_CURRENT for the table, the last identity value generated for it
    ''' in any session or scope. A table without an identity column, or one that does not exist,
    ''' yields NULL, which Val turns into 0.
    ''' </summary>
    Public Function GetNewRecordID(con As SqlClient.SqlConnection, table As String) As Integer
        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand
        cmd.Connection = con

        Dim sSql As String = "SELECT IDENT_CURRENT('" & SqlSafe(table) & "')"
        cmd.CommandText = sSql
        GetNewRecordID = Val(cmd.ExecuteScalar & String.Empty)
        cmd.Dispose()
    End Function


End Module
