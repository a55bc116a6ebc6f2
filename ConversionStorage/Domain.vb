''' <summary>
''' The records that the conversion stores in the destination database, one class a table.
''' </summary>
Namespace Domain

    ''' <summary>
    ''' One row for DataController.ConversionLogProvider. Every text property left unset is Nothing
    ''' and is stored as NULL, while DocID, a plain Integer, is stored as 0 when unset.
    ''' </summary>
    Public Class ConversionLog
        Public Property DocID As Integer
        Public Property DocNumber As String
        Public Property OriginalValue As String
        Public Property NewValue As String
        Public Property Exception As String
        Public Property InnerException As String
        Public Property Comment As String
        Public Property ConversionSection As String
        Public Property Type As String
    End Class

    Public Class Document
        ''' <summary>
        ''' Not written by DataController.Documents.StoreDocument, which sends every other property.
        ''' </summary>
        Public Property Id As Integer
        Public Property DocNum As String
        ''' <summary>
        ''' A plain Date must be set before storing. Left at Date.MinValue, it is below the range of
        ''' the datetime parameter that SqlClient infers, and the INSERT throws.
        ''' </summary>
        Public Property RecDateTime As Date
        ''' <summary>
        ''' Nullable, so an empty value boxes to Nothing and is stored as NULL, unlike RecDateTime.
        ''' </summary>
        Public Property DocDate As Nullable(Of Date)
        Public Property DeptID As Integer
        Public Property CustID As Integer
        Public Property ReceiptID As Integer
        Public Property ReceivedFrom As String
        Public Property ReturnTo As String
        Public Property ReturnAddress1 As String
        Public Property ReturnAddress2 As String
        Public Property ReturnCity As String
        Public Property ReturnState As String
        Public Property ReturnZip As String
        Public Property DateReturned As Nullable(Of Date)
        ''' <summary>
        ''' A plain Integer, so an unset value is stored as 0 and never as NULL. The same holds for
        ''' the other Integer and Decimal properties of Document.
        ''' </summary>
        Public Property Pages As Integer
        Public Property Paid As Decimal
        Public Property Notes As String
        ''' <summary>
        ''' Nullable, so an unknown consideration stays NULL rather than becoming 0, unlike Paid.
        ''' </summary>
        Public Property Consideration As Nullable(Of Decimal)
        Public Property UCCDesc As String
        Public Property ReleasedBy As String
        Public Property FileNumber As String
        Public Property TitleNumber As String
        Public Property OldDocNumber As String
        ''' <summary>
        ''' Same rule as RecDateTime: it must be set, since Date.MinValue cannot be sent as
        ''' datetime.
        ''' </summary>
        Public Property DateCreated As Date
        Public Property CreatorID As Integer
        Public Property DateModified As Date
        Public Property LastModID As Integer
        Public Property DateValidated As Nullable(Of Date)
        Public Property eVendorID As Integer
    End Class

    ''' <summary>
    ''' DocumentId and InstrumentId are sent as the DocID and InstrumentID columns of
    ''' DocInstruments. Book, Page and VolCert are kept as text.
    ''' </summary>
    Public Class DocumentInstrument
        Public Property DocumentId As Integer
        Public Property InstrumentId As Integer
        Public Property Book As String
        Public Property Page As String
        Public Property VolCert As String
    End Class

    ''' <summary>
    ''' The Boolean flags default to False, so an unset flag is stored as 0 and not as NULL.
    ''' </summary>
    Public Class Instrument
        Public Property Name As String
        Public Property Code As String
        Public Property Party1 As String
        Public Property Party2 As String
        Public Property BookTypeID As Integer
        Public Property FeeStructureID As Integer
        Public Property DocLabel2 As String
        Public Property FieldGroupID As Integer
        Public Property WorkflowSchemaID As Integer
        Public Property FileNumberGroupID As Integer
        Public Property eRecordingSchemaID As Integer
        Public Property eRecord As Boolean
        Public Property ExportToiDoc As Boolean
        Public Property HasLabelsDefined As Boolean
        Public Property LienSearch As Boolean
        Public Property MortgageReg As Boolean
        Public Property PT55 As Boolean
        Public Property SalesReport As Boolean
        Public Property ShowAssessorTab As Boolean
        Public Property ShowCollateralTab As Boolean
        Public Property ShowExtendedTab As Boolean
    End Class

    Public Class Party
        ''' <summary>
        ''' Stored as the DocID column of Parties.
        ''' </summary>
        Public Property DocumentID As Integer
        Public Property PartyName As String
        Public Property PartyType As Integer
        Public Property SortOrder As Integer
    End Class

    ''' <summary>
    ''' The fields of GlobalMethods.LegalFields.
    ''' </summary>
    Public Class Legal
        Public Property Block As String
        Public Property Lot As String
        Public Property Twp As String
        Public Property Rge As String
        Public Property Sec As String
        Public Property Legal As String
        Public Property LegalCompare As String
        Public Property Notes As String
        Public Property Custom1 As String
        Public Property Custom2 As String
        Public Property Custom3 As String
        Public Property Page As String
        ''' <summary>
        ''' A plain Integer, stored as 0 when unset, while the String fields of Legal are stored as
        ''' NULL when they are Nothing.
        ''' </summary>
        Public Property Sort As Integer
        Public Property AbstractNumber As String
        Public Property SurveyName As String
        Public Property CityID As Integer
        Public Property SubdivisionID As Integer
        Public Property DocID As Integer
    End Class

    Public Class EventLog
        Public Property Title As String
        Public Property Details As String
        Public Property ItemType As Integer
        Public Property ItemID As Integer
        ''' <summary>
        ''' Same rule as RecDateTime: it must be set, since Date.MinValue cannot be sent as
        ''' datetime.
        ''' </summary>
        Public Property EventDateTime As Date
        Public Property UserID As Integer
        Public Property WorkStation As String
    End Class

    Public Class ReceiptItem
        Public Property ReceiptID As Integer
        Public Property DocID As Integer
        Public Property InstrumentID As Integer
        Public Property ChargeTotal As Decimal
    End Class

    Public Class Transaction
        Public Property ReceiptID As Integer
        Public Property ReceiptItemID As Integer
        Public Property DocID As Integer
        Public Property AccountID As Integer
        ''' <summary>
        ''' Decimal, which AddWithValue sends as a decimal parameter, so amounts are not rounded
        ''' through floating point on the way out.
        ''' </summary>
        Public Property Amount As Decimal
        Public Property PaymentType As String
    End Class

    Public Class Image
        Public Property ID As Integer
        Public Property DocID As Integer
        Public Property FileName As String
        Public Property PageNumber As Integer
        Public Property RelativePath As String
    End Class

    Public Class HistoricalIndexListing
        Public Property Name As String
        Public Property ParentID As Integer
        Public Property Restricted As Boolean
    End Class

    Public Class HistoricalIndexImage
        Public Property HistoricalIndexListingID As Integer
        Public Property RelativePath As String
        Public Property FileName As String
        Public Property PageNumber As Integer
    End Class

End Namespace
