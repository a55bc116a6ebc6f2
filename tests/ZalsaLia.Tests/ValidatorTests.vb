''' <summary>
''' Checks the validator classes that turn raw field values into storage records. Setters take each
''' value, apply length and range rules, and add a ConversionLog entry for each truncation, and
''' Validate builds the record. DocumentsValidator also builds the document's instrument link, so
''' Book and Page come out of ValidateDocInstrument rather than the Document.
''' </summary>
Public Class ValidatorTests
    Inherits ZalsaLiaTest

    <Fact>
    Public Sub DocumentsValidatorBuildsTheDocumentAndItsInstrumentLinkAndLogsTruncation()
        Dim log As New List(Of ConversionLog)
        Dim v As New DocumentsValidator
        v.setDocNumber("2020-0001")
        v.setRecordDateTime(#1/2/2020 10:00:00 AM#, "", "", log)
        ' Book has 35 characters and Page has 12, both over the limits, so the link should hold
        ' the first 30 and the first 10 characters.
        v.setBook(New String("B"c, 35), "", log)
        v.setPage("123456789012", "", log)

        Dim doc As Document = v.Validate(log)
        Assert.Equal("2020-0001", doc.DocNum)
        Assert.Equal(#1/2/2020 10:00:00 AM#, doc.RecDateTime)
        ' CreatorID was never set, so 1 is the default that Validate is expected to fill in.
        Assert.Equal(1, doc.CreatorID)

        Dim link As DocumentInstrument = v.ValidateDocInstrument(42)
        Assert.Equal(42, link.DocumentId)
        Assert.Equal(New String("B"c, 30), link.Book)
        Assert.Equal("1234567890", link.Page)

        ' Order matters: the Book entry comes first, and its comment ends in a space.
        Assert.Equal({"Truncating Book ", "Truncating Page"}, log.Select(Function(e) e.Comment))
        Assert.All(log, Sub(e)
                            Assert.Equal("2020-0001", e.DocNumber)
                            Assert.Equal("Truncation", e.Type)
                            Assert.Equal("Documents", e.ConversionSection)
                        End Sub)
        ' OriginalValue keeps the full page value from before truncation.
        Assert.Equal("123456789012", log(1).OriginalValue)
    End Sub

    <Fact>
    Public Sub DocumentsValidatorGivesNothingWithoutADocNumberOrRecordDateAndRejectsLongValues()
        Dim v As New DocumentsValidator
        ' Validate gives Nothing when the doc number or the record date is missing, without
        ' throwing.
        Assert.Null(v.Validate(New List(Of ConversionLog)))
        v.setDocNumber("7")
        v.setRecordDateTime(Nothing, "", "", New List(Of ConversionLog))
        Assert.Null(v.Validate(New List(Of ConversionLog)))
        ' A doc number that is too long and a three-letter return state throw instead of being
        ' truncated and logged.
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() v.setDocNumber(New String("1"c, 21)))
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() v.setReturnState("TEX"))
    End Sub

    <Fact>
    Public Sub DocumentsValidatorFieldRules()
        Dim log As New List(Of ConversionLog)
        Dim v As New DocumentsValidator
        v.setDocNumber("7")
        ' A four-digit zip becomes "" and a 1900-01-01 return date becomes Nothing, both without a
        ' log entry. A second note is appended after a newline instead of replacing the first.
        v.setReturnZip("1234")
        v.setDateReturned(#1/1/1900#)
        v.setNotes("A", "", log)
        v.setNotes("B", "", log)
        v.setCreatorID("12", "", "", log)
        v.setRecordDateTime(#1/2/2020#, "", "", log)

        Dim doc As Document = v.Validate(log)
        Assert.Equal("", doc.ReturnZip)
        Assert.Null(doc.DateReturned)
        Assert.Equal("A" & Environment.NewLine & "B", doc.Notes)
        Assert.Empty(log)
    End Sub

    <Fact>
    Public Sub InstrumentsValidatorTruncatesAndLogsNameAndCode()
        Dim log As New List(Of ConversionLog)
        Dim v As New InstrumentsValidator
        v.setInstrumentName(New String("N"c, 55), log)
        ' The second argument names the instrument in the log comment; the 17-character code is
        ' cut to 15.
        v.setCode("DEED-OF-TRUST-XYZ", "DEED", log)

        Dim inst As Instrument = v.Validate()
        Assert.Equal(New String("N"c, 50), inst.Name)
        Assert.Equal("DEED-OF-TRUST-X", inst.Code)
        Assert.Equal({"Truncating instrument name", "Truncating instrument code for DEED"}, log.Select(Function(e) e.Comment))
        Assert.All(log, Sub(e) Assert.Equal("Instruments", e.ConversionSection))
    End Sub

    <Fact>
    Public Sub ImageAndHistoricalIndexValidatorsBuildRecordsAndCheckRanges()
        Dim images As New ImagesValidator
        images.setDocID(5)
        images.setPageNumber(2)
        images.setFileName("5-0002.tif")
        Dim image As ConversionStorage.Domain.Image = images.Validate()
        Assert.Equal(5, image.DocID)
        Assert.Equal(2, image.PageNumber)
        Assert.Null(image.RelativePath)
        ' Zero is out of range for image page numbers and doc ids, whereas index pages accept 0
        ' and reject only negatives.
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() images.setPageNumber(0))
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() images.setDocID(0))

        Dim pages As New HistoricalIndexImageValidator
        pages.setIndexListingID(0)
        pages.setPageNumber(0)
        pages.setFileName("index.tif")
        Assert.Equal("index.tif", pages.Validate().FileName)
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() pages.setPageNumber(-1))
        ' Relative paths over 30 characters and listing names over 100 characters throw instead of
        ' being truncated.
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() pages.setRelativePath(New String("p"c, 31)))

        Dim listing As New HistoricalIndexListingValidator
        listing.setName("Grantor Index 1900")
        listing.setParentID(3)
        Assert.Equal(3, listing.Validate().ParentID)
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() listing.setName(New String("x"c, 101)))
    End Sub
End Class
