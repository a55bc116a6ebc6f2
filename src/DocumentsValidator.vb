''' <summary>
''' Collects one document's fields through a series of set calls, checking lengths and dates as they
''' arrive, then builds the ConversionStorage document and its instrument link from the stored
''' state. Most string setters throw ArgumentOutOfRangeException when a value is longer than its
''' limit. setBook and setPage instead truncate and add a Truncation entry to the caller's
''' ConversionLog list, and setDocumentDate logs an invalid date. Those log entries copy the
''' document number held at that moment, so setDocNumber should run first. Validate returns Nothing
''' unless a document number and a record date after 1/1/1900 are held, and ValidateDocInstrument
''' pairs a given document ID with the instrument ID, book and page held here.
''' </summary>
Public Class DocumentsValidator
    ''' <summary>
    ''' Held so that log entries written by later setters can carry the document number; Validate
    ''' also requires it to be non-empty.
    ''' </summary>
    Private sDocNumber As String = String.Empty
    Private iDeptID As Integer = 0
    Private sDocDate As String = String.Empty
    ''' <summary>
    ''' Stays Nothing when setDocumentDate receives no date; the unparsed text goes to sDocDate
    ''' instead, so the document goes out without a DocDate.
    ''' </summary>
    Private dtDocDate As Nullable(Of DateTime) = Nothing
    Private sRecDate As String = String.Empty
    Private sRecTime As String = String.Empty
    Private sRecTimeSuffix As String = String.Empty
    ''' <summary>
    ''' Has no initializer, so it starts as DateTime.MinValue, which is before 1/1/1900; until
    ''' setRecordDateTime stores a later date, Validate returns Nothing.
    ''' </summary>
    Private dtRecordDateTime As DateTime
    Private iCustID As Integer = 0
    Private iReceiptID As Integer = 0
    Private sReceivedFrom As String = String.Empty
    Private sReturnTo As String = String.Empty
    Private sReturnAdd1 As String = String.Empty
    Private sReturnAdd2 As String = String.Empty
    Private sReturnCity As String = String.Empty
    Private sReturnState As String = String.Empty
    Private sReturnZip As String = String.Empty
    Private dtDateReturned As Nullable(Of DateTime) = Nothing
    Private iPages As Integer = 0
    Private dPaid As Decimal = 0
    Private sNotes As String = String.Empty
    ''' <summary>
    ''' Starts at 0 rather than Nothing, so a document whose consideration is never set goes out
    ''' with 0.
    ''' </summary>
    Private dConsideration As Nullable(Of Decimal) = 0.0
    Private sUCCDesc As String = String.Empty
    Private sReleasedBy As String = String.Empty
    Private sFileNumber As String = String.Empty
    Private bExempt As Boolean = False
    Private bCharged As Boolean = False
    Private sTitleNumber As String = String.Empty
    ''' <summary>
    ''' Stamped once when the validator is created and passed on as DateCreated; reusing one
    ''' instance for several documents gives them all the same time.
    ''' </summary>
    Private dtCreateDateTime As DateTime = DateTime.Now
    Private iCreatorID As Integer = 0
    ''' <summary>
    ''' Stamped at construction like dtCreateDateTime and passed on as DateModified.
    ''' </summary>
    Private dtLastModDateTime As DateTime = DateTime.Now
    Private iLastModID As Integer = 0
    Private dtValidatedDate As Nullable(Of DateTime) = Nothing
    Private eVendorID As Integer = 0
    Private NewDeptID As Integer = 0
    Private dtExpirationDate As Nullable(Of DateTime) = Nothing
    Private dMortgageAmount As Decimal = 0
    Private sBook As String = String.Empty
    Private sPage As String = String.Empty
    Private sVolCert As String = String.Empty
    Private sInstName As String = String.Empty
    Private sInstCode As String = String.Empty
    ''' <summary>
    ''' Instrument ID shared by setInstrumentName and setInstrumentCode, so whichever of the two
    ''' runs last decides the value ValidateDocInstrument returns.
    ''' </summary>
    Private iInst As Integer = 0

    ''' <summary>
    ''' Rejects rather than truncates: a 21-character number throws and the previous number stays in
    ''' place. A Nothing argument fails on Length with a NullReferenceException.
    ''' </summary>
    Public Sub setDocNumber(ByVal DocNum As String)
        If DocNum.Length > 20 Then
            Throw New System.ArgumentOutOfRangeException("DocNumber", "Docnumber must be 20 characters or fewer")
        End If
        sDocNumber = DocNum
    End Sub

    Public Sub setDepartmentID(ByVal DepartmentID As Integer)
        iDeptID = DepartmentID
    End Sub

    ''' <summary>
    ''' When no date is given, the raw text is kept in sDocDate and an Invalid_Entry is logged,
    ''' while dtDocDate keeps its earlier value; the entry's DocNumber is whatever setDocNumber last
    ''' stored.
    ''' </summary>
    Public Sub setDocumentDate(ByVal DocumentDate As Nullable(Of Date), ByVal value As String, ByVal d As String, ByVal l As List(Of ConversionStorage.Domain.ConversionLog))
        If IsNothing(DocumentDate) Then
            sDocDate = value
            l.Add(New ConversionStorage.Domain.ConversionLog With {.DocNumber = sDocNumber, .DocID = 0, .OriginalValue = value, .NewValue = String.Empty, .Exception = String.Empty, .InnerException = String.Empty, .Comment = "Invalid Document Date", .ConversionSection = GlobalMethods.ConversionSections.Documents.ToString, .Type = GlobalMethods.EventType.Invalid_Entry.ToString})
        Else
            dtDocDate = DocumentDate
        End If
    End Sub

    ''' <summary>
    ''' Dates on or before the 1/1/1900 cutoff, such as DateTime.MinValue, become Nothing; only
    ''' later dates are kept.
    ''' </summary>
    Public Sub setDateReturned(ByVal dtm As DateTime)
        If dtm > DateValue("1/1/1900") Then
            dtDateReturned = dtm
        Else
            dtDateReturned = Nothing
        End If
    End Sub

    Public Sub setRecordDateTime(ByVal RecordDateTime As Nullable(Of Date), ByVal value As String, ByVal d As String, ByVal l As List(Of ConversionStorage.Domain.ConversionLog))
        If Not IsNothing(RecordDateTime) Then
            ' Stored as given; a date on or before the cutoff is kept here but still makes
            ' Validate return Nothing.
            dtRecordDateTime = RecordDateTime
        Else
            ' A missing record date is stored as 1/1/1900, the same cutoff setDateReturned treats
            ' as no date, and Validate then gives Nothing.
            dtRecordDateTime = DateValue("1/1/1900")
        End If
    End Sub

    Public Sub setCustomerID(ByVal CustomerID As Integer, ByVal value As String, ByVal con As SqlClient.SqlConnection, ByVal d As String, ByVal l As List(Of ConversionStorage.Domain.ConversionLog))
        iCustID = CustomerID
    End Sub

    Public Sub setReceiptID(ByVal ReceiptID As Integer, ByVal value As String, ByVal d As String, ByVal l As List(Of ConversionStorage.Domain.ConversionLog))

    End Sub

    ''' <summary>
    ''' ReceivedFrom and the return-address setters below share one rule: a value over 50 characters
    ''' throws and the field keeps its old value, so callers must shorten or catch.
    ''' </summary>
    Public Sub setReceivedFrom(ByVal ReceivedFrom As String)
        If ReceivedFrom.Length > 50 Then
            Throw New System.ArgumentOutOfRangeException("ReceivedFrom", "ReceivedFrom must be 50 charaters or fewer")
        End If
        sReceivedFrom = ReceivedFrom
    End Sub

    Public Sub setReturnTo(ByVal ReturnTo As String)
        If ReturnTo.Length > 50 Then
            Throw New System.ArgumentOutOfRangeException("ReturnTo", "ReturnTo must be 50 characters or fewer")
        End If
        sReturnTo = ReturnTo
    End Sub

    Public Sub setReturnAdd1(ByVal returnAdd1 As String)
        If returnAdd1.Length > 50 Then
            Throw New System.ArgumentOutOfRangeException("ReturnAdd1", "ReturnAddress1 must be 50 characters or fewer")
        End If
        sReturnAdd1 = returnAdd1
    End Sub

    Public Sub setReturnAdd2(ByVal ReturnAdd2 As String)
        If ReturnAdd2.Length > 50 Then
            Throw New System.ArgumentOutOfRangeException("ReturnAdd2", "ReturnAddress2 must be 50 characters or fewer")
        End If
        sReturnAdd2 = ReturnAdd2
    End Sub

    Public Sub setReturnCity(ByVal ReturnCity As String)
        If ReturnCity.Length > 50 Then
            Throw New System.ArgumentOutOfRangeException("ReturnCity", "ReturnCity must be 50 charaters or fewer")
        End If
        sReturnCity = ReturnCity
    End Sub

    ''' <summary>
    ''' Any value of two characters or fewer, including an empty one, is accepted; three or more
    ''' throws.
    ''' </summary>
    Public Sub setReturnState(ByVal ReturnState As String)
        If ReturnState.Length > 2 Then
            Throw New System.ArgumentOutOfRangeException("ReturnState", "ReturnState must be 2 characters")
        End If
        sReturnState = ReturnState
    End Sub

    ''' <summary>
    ''' A ZIP of exactly 5 or 10 characters, or an empty one, is kept; any other length is replaced
    ''' by an empty string without a log entry, so a 9-character value is dropped rather than
    ''' stored.
    ''' </summary>
    Public Sub setReturnZip(ByVal ReturnZip As String)
        If ReturnZip.Length = 5 Or ReturnZip.Length = 10 Or String.IsNullOrEmpty(ReturnZip) Then
            sReturnZip = ReturnZip
        Else
            sReturnZip = String.Empty
        End If
    End Sub

    Public Sub setDateReturned(ByVal DateReturned As Nullable(Of Date), ByVal value As String, ByVal d As String, ByVal l As List(Of ConversionStorage.Domain.ConversionLog))

    End Sub

    Public Sub setPages(ByVal Pages As Integer, ByVal value As String, ByVal d As String, ByVal l As List(Of ConversionStorage.Domain.ConversionLog))
        iPages = Pages
    End Sub

    Public Sub setPaid(ByVal Paid As Decimal, ByVal value As String, ByVal d As String, ByVal l As List(Of ConversionStorage.Domain.ConversionLog))

    End Sub

    ''' <summary>
    ''' Appends instead of replacing: when notes "A" are already held, a call with "B" gives A,
    ''' Environment.NewLine, then B. A call while sNotes is empty just assigns.
    ''' </summary>
    Public Sub setNotes(ByVal Notes As String, ByVal d As String, ByVal l As List(Of ConversionStorage.Domain.ConversionLog))
        If Not String.IsNullOrEmpty(sNotes) Then
            sNotes &= Environment.NewLine & Notes
        Else
            sNotes = Notes
        End If
    End Sub

    Public Sub setConsideration(ByVal Consideration As Decimal, ByVal value As String, ByVal d As String, ByVal l As List(Of ConversionStorage.Domain.ConversionLog))
        If Not IsNothing(Consideration) Then
            dConsideration = Consideration
        Else
            If Not String.IsNullOrEmpty(value) Then
                If IsNumeric(value) Then
                    dConsideration = Val(value)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Throws above 40 characters; ReleasedBy, FileNumber and TitleNumber below follow the same
    ''' rule with limits of 20, 20 and 10.
    ''' </summary>
    Public Sub setUCCDesc(ByVal UCCDesc As String, ByVal d As String, ByVal l As List(Of ConversionStorage.Domain.ConversionLog))
        If UCCDesc.Length > 40 Then
            Throw New System.ArgumentOutOfRangeException("UCCDesc", "UCCDesc must be 40 characters or fewer")
        End If
        sUCCDesc = UCCDesc
    End Sub

    Public Sub setReleasedBy(ByVal ReleasedBy As String, ByVal d As String, ByVal l As List(Of ConversionStorage.Domain.ConversionLog))
        If ReleasedBy.Length > 20 Then
            Throw New System.ArgumentOutOfRangeException("ReleasedBy", "ReleasedBy must be 20 characters or fewer")
        End If
        sReleasedBy = ReleasedBy
    End Sub

    Public Sub setFileNumber(ByVal FileNumber As String, ByVal d As String, ByVal l As List(Of ConversionStorage.Domain.ConversionLog))
        If FileNumber.Length > 20 Then
            Throw New System.ArgumentOutOfRangeException("FileNumber", "FileNumber must be 20 characters or fewer")
        End If
        sFileNumber = FileNumber
    End Sub

    Public Sub setExempt(ByVal Exempt As Boolean, ByVal value As String, ByVal d As String, ByVal l As List(Of ConversionStorage.Domain.ConversionLog))

    End Sub

    Public Sub setCharged(ByVal Charged As Boolean, ByVal value As String, ByVal d As String, ByVal l As List(Of ConversionStorage.Domain.ConversionLog))

    End Sub

    Public Sub setTitleNumber(ByVal TitleNumber As String, ByVal d As String, ByVal l As List(Of ConversionStorage.Domain.ConversionLog))
        If TitleNumber.Length > 10 Then
            Throw New System.ArgumentOutOfRangeException("TitleNumber", "TitleNumber must be 10 characters or fewer")
        End If
        sTitleNumber = TitleNumber
    End Sub

    Public Sub setCreateDateTime(ByVal CreateDateTime As Nullable(Of Date), ByVal value As String, ByVal d As String, ByVal l As List(Of ConversionStorage.Domain.ConversionLog))

    End Sub

    ''' <summary>
    ''' CreatorID arrives as text. A numeric string such as "42" is parsed with Val and stored, and
    ''' any other text leaves iCreatorID unchanged, or 0 if it was never set.
    ''' </summary>
    Public Sub setCreatorID(ByVal CreatorID As String, ByVal value As String, ByVal d As String, ByVal l As List(Of ConversionStorage.Domain.ConversionLog))
        If IsNumeric(CreatorID) Then
            iCreatorID = Val(CreatorID)
        Else

        End If
    End Sub

    Public Sub setLastModDateTime(ByVal LastModDateTime As Nullable(Of Date), ByVal value As String, ByVal d As String, ByVal l As List(Of ConversionStorage.Domain.ConversionLog))

    End Sub

    Public Sub setLastModID(ByVal LastModID As Integer, ByVal value As String, ByVal con As SqlClient.SqlConnection, ByVal d As String, ByVal l As List(Of ConversionStorage.Domain.ConversionLog))

    End Sub

    Public Sub setValidatedDate(ByVal ValidatedDate As Nullable(Of Date), ByVal value As String, ByVal d As String, ByVal l As List(Of ConversionStorage.Domain.ConversionLog))

    End Sub

    Public Sub setGetReturnLabel(ByVal GetReturnLabel As Boolean, ByVal value As String, ByVal d As String, ByVal l As List(Of ConversionStorage.Domain.ConversionLog))

    End Sub

    Public Sub seteRecorded(ByVal eRecorded As Boolean, ByVal value As String, ByVal d As String, ByVal l As List(Of ConversionStorage.Domain.ConversionLog))

    End Sub

    Public Sub seteVendorID(ByVal eVendorID As Integer, ByVal value As String, ByVal d As String, ByVal l As List(Of ConversionStorage.Domain.ConversionLog))

    End Sub

    Public Sub setExpirationDate(ByVal ExpirationDate As Nullable(Of Date), ByVal value As String, ByVal d As String, ByVal l As List(Of ConversionStorage.Domain.ConversionLog))

    End Sub

    Public Sub setMortgageAmount(ByVal MortgageAmount As Decimal, ByVal value As String, ByVal d As String, ByVal l As List(Of ConversionStorage.Domain.ConversionLog))

    End Sub


    ''' <summary>
    ''' Looks up the instrument by name; when that lookup yields 0, the ID looked up for the name
    ''' UNKNOWN is used instead.
    ''' </summary>
    Public Sub setInstrumentName(ByVal con As SqlClient.SqlConnection, ByVal Instrument As String, ByVal d As String, ByVal l As List(Of ConversionStorage.Domain.ConversionLog))
        sInstName = Instrument
        iInst = GlobalMethods.GetInstID(con, sInstName)
        If iInst = 0 Then
            iInst = GlobalMethods.GetInstID(con, "UNKNOWN")
        End If
    End Sub

    ''' <summary>
    ''' Unlike setInstrumentName, a result of 0 is stored as is, with no UNKNOWN fallback.
    ''' </summary>
    Public Sub setInstrumentCode(ByVal con As SqlClient.SqlConnection, ByVal Code As String, ByVal d As String, ByVal l As List(Of ConversionStorage.Domain.ConversionLog))
        sInstCode = Code
        iInst = GlobalMethods.GetInstIDByCode(con, sInstCode)
    End Sub

    ''' <summary>
    ''' A book longer than 30 characters keeps only its first 30, and a Truncation entry records
    ''' both values; a 35-character book loses its last 5 characters. Length alone never makes this
    ''' setter throw.
    ''' </summary>
    Public Sub setBook(ByVal Book As String, ByVal d As String, ByVal l As List(Of ConversionStorage.Domain.ConversionLog))
        If Book.Length > 30 Then
            sBook = Book.Substring(0, 30)
            l.Add(New ConversionStorage.Domain.ConversionLog With {.DocNumber = sDocNumber, .DocID = 0, .OriginalValue = Book, .NewValue = sBook, .Exception = String.Empty, .InnerException = String.Empty, .Comment = "Truncating Book ", .ConversionSection = GlobalMethods.ConversionSections.Documents.ToString, .Type = GlobalMethods.EventType.Truncation.ToString})
        Else
            sBook = Book
        End If
    End Sub

    ''' <summary>
    ''' Same as setBook, with a 10-character limit and a Page comment on the log entry.
    ''' </summary>
    Public Sub setPage(ByVal Page As String, ByVal d As String, ByVal l As List(Of ConversionStorage.Domain.ConversionLog))
        If Page.Length > 10 Then
            sPage = Page.Substring(0, 10)
            l.Add(New ConversionStorage.Domain.ConversionLog With {.DocNumber = sDocNumber, .DocID = 0, .OriginalValue = Page, .NewValue = sPage, .Exception = String.Empty, .InnerException = String.Empty, .Comment = "Truncating Page", .ConversionSection = GlobalMethods.ConversionSections.Documents.ToString, .Type = GlobalMethods.EventType.Truncation.ToString})
        Else
            sPage = Page
        End If
    End Sub

    Public Sub setVolume(ByVal Vol As String, ByVal d As String, ByVal l As List(Of ConversionStorage.Domain.ConversionLog))

    End Sub

    Public Function Validate(ByVal l As List(Of ConversionStorage.Domain.ConversionLog)) As ConversionStorage.Domain.Document

        'Only return the document object if its document number and record date (after 1/1/1900) are present.
        If Not String.IsNullOrEmpty(sDocNumber) AndAlso dtRecordDateTime > DateValue("1/1/1900") Then
            ' CreatorID and LastModID are written as 1, and DateCreated and DateModified come from
            ' the stamps taken at construction; sDocDate, sBook, sPage and iInst are not part of
            ' this object.
            Return New ConversionStorage.Domain.Document With {.DocNum = sDocNumber, .DocDate = dtDocDate, .RecDateTime = dtRecordDateTime, .DeptID = iDeptID, .CustID = iCustID, .ReceivedFrom = sReceivedFrom, .ReturnTo = sReturnTo, .ReturnAddress1 = sReturnAdd1, .ReturnAddress2 = sReturnAdd2, .ReturnCity = sReturnCity, .ReturnState = sReturnState, .ReturnZip = sReturnZip, .DateReturned = dtDateReturned, .Pages = iPages, .Notes = sNotes, .Consideration = dConsideration, .UCCDesc = sUCCDesc, .ReleasedBy = sReleasedBy, .FileNumber = sFileNumber, .TitleNumber = sTitleNumber, .DateCreated = dtCreateDateTime, .CreatorID = 1, .LastModID = 1, .DateModified = dtLastModDateTime}
        Else
            ' Nothing marks a rejected document, so callers must check for it before saving it or
            ' linking an instrument.
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Builds the link from the document ID passed as d and the held instrument, book and page
    ''' state; nothing is checked, so an iInst of 0 or an empty book and page go through as they
    ''' are.
    ''' </summary>
    Public Function ValidateDocInstrument(ByVal d As Integer) As ConversionStorage.Domain.DocumentInstrument
        Return New ConversionStorage.Domain.DocumentInstrument With {.DocumentId = d, .InstrumentId = iInst, .Book = sBook, .Page = sPage, .VolCert = sVolCert}
    End Function


    ''' <summary>
    ''' Lists the document fields by name, largely following the order of the setters above, with
    ''' NewDeptID and DocNumberPadded added near the end.
    ''' </summary>
    Public Enum Field
        DocNumber
        DepartmentID
        DocumentDate
        RecordDateTime
        CustomerID
        ReceiptID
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
        Exempt
        Charged
        TitleNumber
        CreateDate
        CreatorID
        LastModDateTime
        LastModID
        ValidatedDate
        PrintReturnLabel
        eRecorded
        eVendorID
        NewDeptID
        DocNumberPadded
        ExpirationDate
        MortgageAmount
    End Enum
End Class
