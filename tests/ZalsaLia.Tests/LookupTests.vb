''' <summary>
''' Runs the lookup helpers against a Destination database after inserting rows through its Execute
''' method. The expected IDs assume each table starts empty, so the first inserted row gets ID 1.
''' Lookups that miss are expected to give 0, an empty string or Nothing. Strings with apostrophes
''' are passed raw, so the helpers must do their own quoting.
''' </summary>
Public Class LookupTests
    Inherits ZalsaLiaTest

    <Fact>
    Public Sub DocumentInstrumentIsFoundByNameWithTheUnknownFallbackOrByCode()
        Using d As New Destination
            ' UNKNOWN is inserted first, so it gets ID 1 and DEED gets ID 2; the fallback
            ' assertions below depend on this order.
            d.Execute("INSERT INTO Instruments (Name, Code) VALUES ('UNKNOWN', 'U')", "INSERT INTO Instruments (Name, Code) VALUES ('DEED', 'D')")
            Dim log As New List(Of ConversionLog)
            Dim v As New DocumentsValidator
            v.setInstrumentName(d.Connection, "DEED", "", log)
            Assert.Equal(2, v.ValidateDocInstrument(1).InstrumentId)
            ' Name matching ignores case, so deed still finds ID 2.
            v.setInstrumentName(d.Connection, "deed", "", log)
            Assert.Equal(2, v.ValidateDocInstrument(1).InstrumentId)
            ' An unmatched name falls back to the UNKNOWN row, ID 1.
            v.setInstrumentName(d.Connection, "NO SUCH", "", log)
            Assert.Equal(1, v.ValidateDocInstrument(1).InstrumentId)
            v.setInstrumentCode(d.Connection, "D", "", log)
            Assert.Equal(2, v.ValidateDocInstrument(1).InstrumentId)
            ' An unmatched code gets no fallback and leaves InstrumentId at 0.
            v.setInstrumentCode(d.Connection, "X", "", log)
            Assert.Equal(0, v.ValidateDocInstrument(1).InstrumentId)
        End Using
    End Sub

    <Fact>
    Public Sub LookupsGiveTheIDOrZero()
        Using d As New Destination
            Dim con As SqlClient.SqlConnection = d.Connection
            ' The SQL literal 'O''1' stores the doc number O'1, which GetDocID is then given
            ' unescaped.
            d.Execute("INSERT INTO Documents (DocNumber, DepartmentID, RecordDateTime) VALUES ('O''1', 3, '2020-01-02 10:00:00.000')",
                      "INSERT INTO Images (DocID, PageNumber) VALUES (1, 2)",
                      "INSERT INTO States (Name, Abbreviation) VALUES ('Texas', 'TX')",
                      "INSERT INTO HistoricalIndexListings (Name, ParentID) VALUES ('1900', NULL)",
                      "INSERT INTO HistoricalIndexListings (Name, ParentID) VALUES ('A', 1)",
                      "INSERT INTO Instruments (Name) VALUES ('DEED'); INSERT INTO Instruments (Name) VALUES ('MARRIAGE LICENSE')")
            Assert.Equal(1, GetDocID(con, "O'1"))
            ' The row's DepartmentID is 3, so asking for department 4 misses.
            Assert.Equal(0, GetDocID(con, "O'1", 4))
            Assert.Equal(#1/2/2020 10:00:00 AM#, GetRecordDate(con, 1).Value)
            Assert.Null(GetRecordDate(con, 2))
            Assert.True(ImageExists(con, 1, 2))
            Assert.False(ImageExists(con, 1, 1))
            Assert.Equal(0, GetPartySort(con, 1, 1))
            Assert.Equal(1, GetStateID(con, "TX"))
            ' A state is found by its abbreviation or by its full name.
            Assert.Equal(1, GetStateID(con, "Texas"))
            Assert.Equal(1, GetHistoricalFolderID(con, "1900"))
            ' A has ParentID 1, so it is found only when that parent ID is passed.
            Assert.Equal(0, GetHistoricalFolderID(con, "A"))
            Assert.Equal(2, GetHistoricalFolderID(con, "A", 1))
            ' The marriage license instrument is the second row, inserted in the same batch as
            ' DEED.
            Assert.Equal(2, GetMarrigeLicInstrument(con))
        End Using
    End Sub

    <Fact>
    Public Sub OptionsConversionTablesAndNewRecordIDs()
        Using d As New Destination
            Dim con As SqlClient.SqlConnection = d.Connection
            SetOption("County", "1", con)
            SetOption("County", "it's 2", con)
            ' Setting the same key twice leaves one row holding the latest value, with its
            ' apostrophe intact.
            Assert.Equal(1L, d.Scalar("SELECT COUNT(*) FROM Options"))
            Assert.Equal("it's 2", d.Scalar("SELECT OptionValue FROM Options WHERE OptionKey = 'County'"))

            Assert.True(HasConversionTable(con, "Documents"))
            Assert.False(HasConversionTable(con, "Legacy"))

            d.Execute("INSERT INTO Receipts (ReceiptNumber) VALUES ('R1')", "INSERT INTO Receipts (ReceiptNumber) VALUES ('R2')")
            ' With two rows the result is 2, the last ID rather than the next one; ZipCodes, given
            ' no rows here, yields 0.
            Assert.Equal(2, GetNewRecordID(con, "Receipts"))
            Assert.Equal(0, GetNewRecordID(con, "ZipCodes"))
        End Using
    End Sub

    <Fact>
    Public Sub OptionSetInATransactionStaysOnlyWhenCommitted()
        Using d As New Destination
            Dim trans As SqlClient.SqlTransaction = d.Connection.BeginTransaction()
            SetOption("LastRun", "x", d.Connection, trans)
            trans.Commit()
            trans = d.Connection.BeginTransaction()
            SetOption("County", "y", d.Connection, trans)
            ' Only the committed option remains, so the table holds just the LastRun row.
            trans.Rollback()
            Assert.Equal("x", d.Scalar("SELECT OptionValue FROM Options WHERE OptionKey = 'LastRun'"))
            Assert.Equal(1L, d.Scalar("SELECT COUNT(*) FROM Options"))
        End Using
    End Sub

    <Fact>
    Public Sub CityNameIsReadFromTheCountyCrossReference()
        Using d As New Destination
            ' The cross-reference table sits in the CCAXREP schema under the name txt; GetCityName
            ' maps a Municipality Code to its Description and gives an empty string for an unknown
            ' code.
            d.Execute("CREATE SCHEMA CCAXREP",
                      "CREATE TABLE CCAXREP.txt ([Municipality Code] NVARCHAR(10), [Municipality Description] NVARCHAR(50))",
                      "INSERT INTO CCAXREP.txt VALUES ('01', 'SAN ANTONIO'); INSERT INTO CCAXREP.txt VALUES ('02', 'CONVERSE')")
            Assert.Equal("CONVERSE", GetCityName(d.Connection, "02"))
            Assert.Equal("", GetCityName(d.Connection, "99"))
            ' The table is found by its name alone, although it sits in the CCAXREP schema.
            Assert.True(HasConversionTable(d.Connection, "txt"))
        End Using
    End Sub

    <Fact>
    Public Sub DocumentPagesAndNotesAreUpdated()
        Using d As New Destination
            d.Execute("INSERT INTO Documents (DocNumber, Pages) VALUES ('1', 1)")
            UpdateDocPages(d.Connection, 1, 3)
            UpdateDocNotes(d.Connection, 1, "it's noted")
            Assert.Equal(3, d.Scalar("SELECT Pages FROM Documents WHERE DocID = 1"))
            Assert.Equal("it's noted", GetDocNotes(d.Connection, 1))
        End Using
    End Sub

    <Fact>
    Public Sub StoreImageFileCopiesAndLogsACopyOntoAnExistingFile()
        Using d As Destination = New Destination().Selected()
            Dim folder As String = NewFolder()
            Dim source As String = Path.Combine(folder, "scan.tif")
            Dim target As String = Path.Combine(folder, NameImageFile("2020-1", 1))
            File.WriteAllText(source, "page")
            StoreImageFile(1, "2020-1", source, target, CopyOrMoveImage.CopySkip)
            Assert.Equal("page", File.ReadAllText(target))
            Assert.Equal(0L, d.Scalar("SELECT COUNT(*) FROM ConversionLog"))

            ' A second CopySkip onto the now existing target is logged as an Images exception
            ' whose OriginalValue is the source path.
            StoreImageFile(1, "2020-1", source, target, CopyOrMoveImage.CopySkip)
            Assert.Equal(source, d.Scalar("SELECT OriginalValue FROM ConversionLog WHERE DocID = 1 AND ConversionSection = 'Images' AND Type = 'Exception'"))
        End Using
    End Sub

    <Fact>
    Public Sub SharedConnectionReachesTheSharedServerThroughOleDb()
        SharedServer().Execute("INSERT INTO Documents (DocNumber, DepartmentID) VALUES ('T-1', 3)")
        ' SharedConnection is expected to be open once ConnectedToDB is set; the flag is cleared
        ' in Finally so a failed assertion does not leave it set.
        ConnectedToDB = True
        Try
            Assert.Equal(ConnectionState.Open, SharedConnection.State)
            Assert.Equal(1, GetTitlesDocID(SharedConnection, "T-1", 3))
            Assert.Equal(0, GetTitlesDocID(SharedConnection, "T-1", 4))
        Finally
            ConnectedToDB = False
        End Try
    End Sub
End Class
