''' <summary>
''' Drives ConversionStorage's insert and lookup routines against a fresh destination database and
''' reads the results back with direct SQL. The first test chains the inserts so that later rows
''' point at the ids the earlier ones are expected to receive in an empty database. The second test
''' drops tables so that stores fail.
''' </summary>
Public Class StorageTests
    Inherits ZalsaLiaTest

    <Fact>
    Public Sub ConvertedRecordsAreStoredThroughConversionStorage()
        ' Selected is needed because some calls, such as InsertIntsrument and WriteConversionLog,
        ' get no connection and reach the database through ConversionStorage's own connection
        ' string.
        Using d As Destination = New Destination().Selected()
            Dim con As SqlClient.SqlConnection = d.Connection
            Dim log As New List(Of ConversionLog)
            Dim v As New DocumentsValidator
            v.setDocNumber("2020-1")
            v.setRecordDateTime(#1/2/2020 10:00:00 AM#, "", "", log)
            v.setConsideration(1500.5D, "", "", log)
            ' The document, DEED and the DEED link are expected to take id 1, which the
            ' DocumentId, InstrumentId and DocID values below rely on; LIEN then takes id 2.
            InsertDocument(con, v.Validate(log))
            InsertInstrument(con, New Instrument With {.Name = "DEED", .Code = "D", .ShowExtendedTab = True})
            InsertIntsrument(New Instrument With {.Name = "LIEN", .Code = "L"})
            InsertDocInstrument(con, New DocumentInstrument With {.DocumentId = 1, .InstrumentId = 1, .Book = "B1", .Page = "P1"})
            InsertParty(con, New Party With {.DocumentID = 1, .PartyName = "SMITH", .PartyType = 1, .SortOrder = 1})
            InsertLegal(con, New Legal With {.DocID = 1, .Lot = "4", .Legal = "LOT 4"})
            ' One call is expected to write three event log rows for item 1.
            InsertEventLogs(con, 1, "2020-1", 1, 1)
            ' One call for receipt 7 is expected to yield one receipt item of 25.5 and two
            ' transactions for document 1 that cancel out to a sum of 0.
            InsertFees(con, 7, 1, 1, 25.5D)
            WriteConversionLog(1, "2020-1", "old", "new", "", "", "corrected", "Documents", "Data Correction")

            Assert.Equal(#1/2/2020 10:00:00 AM#, d.Scalar("SELECT RecordDateTime FROM Documents WHERE DocNumber = '2020-1'"))
            Assert.Equal(1500.5D, GetConsideration(con, 1))
            ' Scalar returns Object, so COUNT results are compared with Long literals and the
            ' charge total with a Double.
            Assert.Equal(1L, d.Scalar("SELECT COUNT(*) FROM Instruments WHERE Name = 'DEED' AND ShowExtendedTab = 1"))
            Assert.Equal(2, GetInstID(con, "LIEN"))
            Assert.Equal("B1", d.Scalar("SELECT Book FROM DocInstruments WHERE DocID = 1 AND InstrumentID = 1"))
            Assert.Equal("SMITH", d.Scalar("SELECT PartyName FROM Parties WHERE DocID = 1 AND PartyType = 1"))
            Assert.Equal("LOT 4", d.Scalar("SELECT Legal FROM Legals WHERE DocID = 1"))
            Assert.Equal(3L, d.Scalar("SELECT COUNT(*) FROM EventLogs WHERE ItemID = 1"))
            Assert.Equal(1, GetReceiptItemID(con, 7))
            Assert.Equal(25.5, d.Scalar("SELECT ChargeTotal FROM ReceiptItems WHERE ReceiptID = 7"))
            Assert.Equal(2L, d.Scalar("SELECT COUNT(*) FROM Transactions WHERE ReceiptItemID = 1 AND DocID = 1"))
            Assert.Equal(0.0, d.Scalar("SELECT SUM(Amount) FROM Transactions"))
            Assert.Equal("corrected", d.Scalar("SELECT Comment FROM ConversionLog WHERE Type = 'Data Correction'"))
        End Using
    End Sub

    <Fact>
    Public Sub AFailedStoreIsLoggedWhereTheCodeCatchesIt()
        Using d As Destination = New Destination().Selected()
            ' With Documents dropped, InsertDocument is expected to catch the SQL error and write
            ' an Exception row to ConversionLog instead. InsertLegal, with Legals dropped, is
            ' expected to let the SqlException out.
            d.Execute("DROP TABLE Documents", "DROP TABLE Legals")
            InsertDocument(d.Connection, New Document With {.Id = 9, .DocNum = "2020-9", .RecDateTime = #1/2/2020#, .DateCreated = #1/2/2020#, .DateModified = #1/2/2020#})
            Assert.Equal("Exception occurred writing document 2020-9", d.Scalar("SELECT Comment FROM ConversionLog WHERE DocID = 9 AND Type = 'Exception'"))
            Assert.Throws(Of SqlClient.SqlException)(Sub() InsertLegal(d.Connection, New Legal With {.DocID = 9}))
        End Using
    End Sub
End Class
