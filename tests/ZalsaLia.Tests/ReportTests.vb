''' <summary>
''' Drives each report button on the main window against a Destination, then reads the text file the
''' report writes into a new folder and looks for expected lines, most of them fixed-width rows
''' built with PadLeft or PadRight. A report ends with one modal box, which the helper closes and
''' counts. The last test points the window at a server that cannot be reached and expects the box,
''' no file and a window still shown.
''' </summary>
Public Class ReportTests
    Inherits ZalsaLiaTest

    ''' <summary>
    ''' Clicks a report button on the main window with the destination and a new report folder
    ''' filled in, closes the box that ends it and gives the report's lines.
    ''' </summary>
    Private Shared Function RunReport(destination As Destination, button As Button, file As String) As String()
        destination.Selected()
        MainForm.txtReportFolder.Text = NewFolder()
        ' Exactly one closed box is required before the file is read.
        Assert.Equal(1, CloseModalBoxes(AddressOf button.PerformClick))
        Return IO.File.ReadAllLines(Path.Combine(MainForm.txtReportFolder.Text, file))
    End Function

    ''' <summary>
    ''' Two DEED documents in the LAND department: 2019-1 has receipt 0, an image and one type 1
    ''' party, while 2020-1 has receipt 5 and a legal. LIEN has no documents.
    ''' </summary>
    Private Shared Sub FillDocuments(d As Destination)
        d.Execute("INSERT INTO Departments (DeptName) VALUES ('LAND')",
                  "INSERT INTO Instruments (Name, Code) VALUES ('DEED', 'D'); INSERT INTO Instruments (Name, Code) VALUES ('LIEN', 'L')",
                  "INSERT INTO Documents (DocNumber, RecordDateTime, DepartmentID, ReceiptID) VALUES ('2019-1', '2019-01-02 10:00:00.000', 1, 0)",
                  "INSERT INTO Documents (DocNumber, RecordDateTime, DepartmentID, ReceiptID) VALUES ('2020-1', '2020-03-04 11:30:00.000', 1, 5)",
                  "INSERT INTO DocInstruments (DocID, InstrumentID) VALUES (1, 1); INSERT INTO DocInstruments (DocID, InstrumentID) VALUES (2, 1)",
                  "INSERT INTO Images (DocID, PageNumber) VALUES (1, 1)",
                  "INSERT INTO Parties (DocID, PartyName, PartyType, SortOrder) VALUES (1, 'SMITH', 1, 1)",
                  "INSERT INTO Legals (DocID, Lot) VALUES (2, '4')")
    End Sub

    <Fact>
    Public Sub ConversionReportWritesTheCountsAndReplacesItsLogRows()
        Using d As New Destination
            FillDocuments(d)
            Dim lines As String() = RunReport(d, MainForm.btnConversionReport, "BalancingReport.txt")
            Assert.Equal("-------------- CONVERSION STATS FOR SAMPLE ----------------", lines(0))
            Assert.Contains("Number of Index Records Converted: 2", lines)
            Assert.Contains("First Recorded document date and time: 01/02/2019 10:00:00", lines)
            Assert.Contains("Last Recorded document date and time:  03/04/2020 11:30:00", lines)
            ' Only 2019-1 counts as having no receipt, so a ReceiptID of 0 is treated as none.
            Assert.Contains("Records with no receipts: 1", lines)
            Assert.Contains("Records with no Legals: 1", lines)
            ' Both documents count as lacking grantees, so the type 1 party on 2019-1 is not one.
            Assert.Contains("Records with no grantees: 2", lines)
            Assert.Contains("Number of Records without Images: 1", lines)
            ' LIEN is listed by code and name even though no document uses it.
            Assert.Contains("L         LIEN", lines)
            Assert.Contains("2020" & "1".PadLeft(12), lines)
            Assert.Contains("LAND" & "2".PadLeft(16) & "1".PadLeft(21) & "1".PadLeft(18) & "1".PadLeft(15), lines)

            ' The report also writes Record Balancing rows to ConversionLog.
            Dim logged As Object = d.Scalar("SELECT COUNT(*) FROM ConversionLog WHERE Type = 'Record Balancing'")
            Assert.True(logged > 0)
            RunReport(d, MainForm.btnConversionReport, "BalancingReport.txt")
            ' A second run leaves the count unchanged, so the report replaces its earlier rows
            ' instead of adding to them.
            Assert.Equal(logged, d.Scalar("SELECT COUNT(*) FROM ConversionLog WHERE Type = 'Record Balancing'"))
        End Using
    End Sub

    <Fact>
    Public Sub ConversionReportOnAnEmptyDatabaseOrWithoutRecordDatesWritesTheCounts()
        Using d As New Destination
            Dim lines As String() = RunReport(d, MainForm.btnConversionReport, "BalancingReport.txt")
            Assert.Contains("Number of Index Records Converted: 0", lines)
            Assert.Contains("Total Images: 0", lines)
            ' With no record dates, the first and last date lines are left out.
            Assert.DoesNotContain(lines, Function(l) l.StartsWith("First Recorded"))

            ' N-1 has no record date and no department, but it has one image.
            d.Execute("INSERT INTO Documents (DocNumber) VALUES ('N-1')", "INSERT INTO Images (DocID, PageNumber) VALUES (1, 1)")
            lines = RunReport(d, MainForm.btnConversionReport, "BalancingReport.txt")
            Assert.Contains("Number of Index Records Converted: 1", lines)
            Assert.DoesNotContain(lines, Function(l) l.StartsWith("Last Recorded"))
            Assert.Contains("1".PadLeft(12), lines)
            Assert.Contains("0".PadLeft(18) & "0".PadLeft(19) & "0".PadLeft(20) & "1".PadLeft(18), lines)
        End Using
    End Sub

    <Fact>
    Public Sub DocCountsReportCountsDocumentsByInstrument()
        Using d As New Destination
            FillDocuments(d)
            Dim lines As String() = RunReport(d, MainForm.btnDocCountsReport, "DocCountsReport.txt")
            ' Both documents are DEED, so the D row spans their first and last record times with a
            ' count of 2.
            Assert.Contains("D".PadRight(26) & "01/02/2019 10:00:00".PadRight(26) & "03/04/2020 11:30:00".PadRight(26) & "2".PadLeft(10), lines)
        End Using
    End Sub

    <Fact>
    Public Sub TitlesBalancingReportCountsTitlesAndLiens()
        Using d As New Destination
            ' One of the two titles is cancelled, and one lien row with default values counts as a
            ' lien.
            d.Execute("INSERT INTO Titles (IssueDate, Cancelled) VALUES ('2018-05-06 09:00:00.000', 0)",
                      "INSERT INTO Titles (IssueDate, Cancelled) VALUES ('2019-07-08 10:00:00.000', 1)",
                      "INSERT INTO TitleLiens DEFAULT VALUES")
            Dim lines As String() = RunReport(d, MainForm.btnTitlesBalancingReport, "TitlesBalancingReport.txt")
            Assert.Contains("Number of Titles: 2", lines)
            Assert.Contains("Earliest issued title date and time: 05/06/2018 09:00:00", lines)
            Assert.Contains("Latest issued title date and time: 07/08/2019 10:00:00", lines)
            Assert.Contains("Number of cancelled titles: 1", lines)
            Assert.Contains("Number of liens for titles: 1", lines)
        End Using
    End Sub

    <Fact>
    Public Sub MarriageLicenseReportCountsLicensesWithBothParties()
        Using d As New Destination
            d.Execute("INSERT INTO MarriageLicenses (LicenseNumber) VALUES ('ML1'); INSERT INTO MarriageLicenses (LicenseNumber) VALUES ('ML2')",
                      "INSERT INTO MarriageParties (LicenseID, Type) VALUES (1, 1); INSERT INTO MarriageParties (LicenseID, Type) VALUES (1, 2)",
                      "INSERT INTO MarriageParties (LicenseID, Type) VALUES (2, 1)")
            Dim lines As String() = RunReport(d, MainForm.btnMarriageLicenseReport, "MarriageLicenseBalancingReport.txt")
            ' Only license 1 has parties of both types 1 and 2.
            Assert.Contains("1".PadLeft(14) & "1".PadLeft(18) & "1".PadLeft(14), lines)
        End Using
    End Sub

    <Fact>
    Public Sub AReportThatCannotConnectIsShownAndTheWindowGoesOn()
        ' Port 1 on the local machine is expected to refuse the connection, so the one box closed
        ' is the error and no report file is written.
        MainForm.txtDestSql.Text = "127.0.0.1,1"
        MainForm.txtReportFolder.Text = NewFolder()
        Assert.Equal(1, CloseModalBoxes(AddressOf MainForm.btnDocCountsReport.PerformClick))
        Assert.Empty(Directory.GetFiles(MainForm.txtReportFolder.Text))
        Assert.True(MainForm.Visible)
    End Sub
End Class
