Imports System.Data.SqlClient

''' <summary>
''' Stores converted records in the destination database that CreateConnectionString names. Each
''' store opens its own connection, INSERTs with parameters and throws to the caller on failure.
''' </summary>
Public NotInheritable Class DataController

    ''' <summary>
    ''' Shared by every nested store class, so all stores in the process write to one destination.
    ''' It stays empty until CreateConnectionString runs, and a store made before then fails in
    ''' con.Open, as SqlClient will not open a connection that has no connection string.
    ''' </summary>
    Private Shared sConnectionString As String = String.Empty

    Public Shared Sub CreateConnectionString(server As String, database As String)
        ' The arguments go in as given, with Windows authentication of the running account.
        ' CreateConnectionString("SQL1", "Records") gives Data Source=SQL1;Initial
        ' Catalog=Records;Integrated Security=SSPI; and a later call redirects every store that
        ' follows it.
        sConnectionString = "Data Source=" & server & ";Initial Catalog=" & database & ";Integrated Security=SSPI;"
    End Sub

    ''' <summary>
    ''' INSERTs one row; each key of values is a column, Nothing is stored as NULL.
    ''' </summary>
    Private Shared Sub Insert(table As String, values As Dictionary(Of String, Object))
        ' A fresh connection and command are made for each row. Using disposes both, also when
        ' ExecuteNonQuery throws, and SqlClient's default pooling reuses the underlying
        ' connection.
        Using con As New SqlConnection(sConnectionString), cmd As SqlCommand = con.CreateCommand()
            Dim names As New List(Of String)
            For Each column As KeyValuePair(Of String, Object) In values
                names.Add("@" & column.Key)
                ' Each parameter is named @ plus the column key, so keys must be valid parameter
                ' names. Nothing, including an empty Nullable such as Document.DocDate, becomes
                ' DBNull, because SqlClient treats a parameter holding Nothing as not supplied.
                cmd.Parameters.AddWithValue("@" & column.Key, If(column.Value, DBNull.Value))
            Next
            ' Columns and placeholders come from the same unchanged dictionary, so they pair by
            ' position: {"DocID", 5}, {"Page", "12"} into table T gives INSERT INTO T (DocID,
            ' Page) VALUES (@DocID, @Page). Table and column names are spliced in as text, and an
            ' empty dictionary gives an empty column list, which SQL Server rejects.
            cmd.CommandText = "INSERT INTO " & table & " (" & String.Join(", ", values.Keys) & ") VALUES (" & String.Join(", ", names) & ")"
            con.Open()
            ' The affected-row count is ignored. Any SqlException, such as an unknown column or a
            ' broken constraint, passes out through the calling Store method.
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Class Documents
        ''' <summary>
        ''' Sends 29 of Document's 30 properties and leaves out Id. Several keys differ from the
        ''' property names (DocNum is sent as DocNumber, DateCreated as CreateDateTime), and it is
        ''' the key that must match the Documents column.
        ''' </summary>
        Public Shared Sub StoreDocument(d As Domain.Document)
            Insert("Documents", New Dictionary(Of String, Object) From {
                {"DocNumber", d.DocNum}, {"RecordDateTime", d.RecDateTime}, {"DocumentDate", d.DocDate},
                {"DepartmentID", d.DeptID}, {"CustomerID", d.CustID}, {"ReceiptID", d.ReceiptID},
                {"ReceivedFrom", d.ReceivedFrom}, {"ReturnTo", d.ReturnTo}, {"ReturnAdd1", d.ReturnAddress1},
                {"ReturnAdd2", d.ReturnAddress2}, {"ReturnCity", d.ReturnCity}, {"ReturnState", d.ReturnState},
                {"ReturnZip", d.ReturnZip}, {"DateReturned", d.DateReturned}, {"Pages", d.Pages}, {"Paid", d.Paid},
                {"Notes", d.Notes}, {"Consideration", d.Consideration}, {"UCCDesc", d.UCCDesc},
                {"ReleasedBy", d.ReleasedBy}, {"FileNumber", d.FileNumber}, {"TitleNumber", d.TitleNumber},
                {"oldDocNumber", d.OldDocNumber}, {"CreateDateTime", d.DateCreated}, {"CreatorID", d.CreatorID},
                {"LastModDateTime", d.DateModified}, {"LastModID", d.LastModID}, {"ValidatedDate", d.DateValidated},
                {"eVendorID", d.eVendorID}})
        End Sub
    End Class

    Public Class Instruments
        Public Shared Sub StoreInstrument(i As Domain.Instrument)
            ' AddWithValue types the Boolean flags as bit, so these columns receive 1 or 0 and
            ' never NULL.
            Insert("Instruments", New Dictionary(Of String, Object) From {
                {"Name", i.Name}, {"Code", i.Code}, {"Party1", i.Party1}, {"Party2", i.Party2},
                {"BookTypeID", i.BookTypeID}, {"FeeStructureID", i.FeeStructureID}, {"DocLabel2", i.DocLabel2},
                {"FieldGroupID", i.FieldGroupID}, {"WorkflowSchemaID", i.WorkflowSchemaID},
                {"FileNumberGroupID", i.FileNumberGroupID}, {"eRecordingSchemaID", i.eRecordingSchemaID},
                {"eRecord", i.eRecord}, {"ExportToiDoc", i.ExportToiDoc}, {"HasLabelsDefined", i.HasLabelsDefined},
                {"LienSearch", i.LienSearch}, {"MortgageReg", i.MortgageReg}, {"PT55", i.PT55},
                {"SalesReport", i.SalesReport}, {"ShowAssessorTab", i.ShowAssessorTab},
                {"ShowCollateralTab", i.ShowCollateralTab}, {"ShowExtendedTab", i.ShowExtendedTab}})
        End Sub
    End Class

    Public Class DocumentInstruments
        Public Shared Sub StoreDocumentInstrument(di As Domain.DocumentInstrument)
            ' DocumentId and InstrumentId go out under the column names DocID and InstrumentID.
            Insert("DocInstruments", New Dictionary(Of String, Object) From {
                {"DocID", di.DocumentId}, {"InstrumentID", di.InstrumentId}, {"Book", di.Book}, {"Page", di.Page},
                {"VolCert", di.VolCert}})
        End Sub
    End Class

    Public Class Parties
        Public Shared Sub StoreParty(p As Domain.Party)
            Insert("Parties", New Dictionary(Of String, Object) From {
                {"DocID", p.DocumentID}, {"PartyName", p.PartyName}, {"PartyType", p.PartyType}, {"SortOrder", p.SortOrder}})
        End Sub
    End Class

    Public Class legals
        Public Shared Sub StoreLegal(l As Domain.Legal)
            Insert("Legals", New Dictionary(Of String, Object) From {
                {"Block", l.Block}, {"Lot", l.Lot}, {"Twp", l.Twp}, {"Rge", l.Rge}, {"Sec", l.Sec}, {"Legal", l.Legal},
                {"LegalCompare", l.LegalCompare}, {"Notes", l.Notes}, {"Custom1", l.Custom1}, {"Custom2", l.Custom2},
                {"Custom3", l.Custom3}, {"Page", l.Page}, {"Sort", l.Sort}, {"AbstractNumber", l.AbstractNumber},
                {"SurveyName", l.SurveyName}, {"CityID", l.CityID}, {"SubdivisionID", l.SubdivisionID}, {"DocID", l.DocID}})
        End Sub
    End Class

    Public Class EventLogProvider
        ''' <summary>
        ''' Each log is its own INSERT on its own connection, with no enclosing transaction. A
        ''' failure part way leaves the earlier rows stored and the rest unsent, and an empty list
        ''' stores nothing.
        ''' </summary>
        Public Shared Sub StoreEventLogs(logs As List(Of Domain.EventLog))
            For Each e As Domain.EventLog In logs
                Insert("EventLogs", New Dictionary(Of String, Object) From {
                    {"Title", e.Title}, {"Details", e.Details}, {"ItemType", e.ItemType}, {"ItemID", e.ItemID},
                    {"EventDateTime", e.EventDateTime}, {"UserID", e.UserID}, {"WorkStation", e.WorkStation}})
            Next
        End Sub
    End Class

    Public Class receiptitem
        ''' <summary>
        ''' Same one-connection-per-row pattern as StoreEventLogs, with no transaction across the
        ''' list.
        ''' </summary>
        Public Shared Sub StoreReceiptItems(items As List(Of Domain.ReceiptItem))
            For Each r As Domain.ReceiptItem In items
                Insert("ReceiptItems", New Dictionary(Of String, Object) From {
                    {"ReceiptID", r.ReceiptID}, {"DocID", r.DocID}, {"InstrumentID", r.InstrumentID}, {"ChargeTotal", r.ChargeTotal}})
            Next
        End Sub
    End Class

    Public Class transaction
        ''' <summary>
        ''' One INSERT per transaction, in list order. A failure stops the loop with the earlier
        ''' rows already stored.
        ''' </summary>
        Public Shared Sub StoreTransactions(transactions As List(Of Domain.Transaction))
            For Each t As Domain.Transaction In transactions
                Insert("Transactions", New Dictionary(Of String, Object) From {
                    {"ReceiptID", t.ReceiptID}, {"ReceiptItemID", t.ReceiptItemID}, {"DocID", t.DocID},
                    {"AccountID", t.AccountID}, {"Amount", t.Amount}, {"PaymentType", t.PaymentType}})
            Next
        End Sub
    End Class

    Public Class ConversionLogProvider
        Public Shared Sub StoreConversionLog(log As Domain.ConversionLog)
            Insert("ConversionLog", New Dictionary(Of String, Object) From {
                {"DocID", log.DocID}, {"DocNumber", log.DocNumber}, {"OriginalValue", log.OriginalValue},
                {"NewValue", log.NewValue}, {"Exception", log.Exception}, {"InnerException", log.InnerException},
                {"Comment", log.Comment}, {"ConversionSection", log.ConversionSection}, {"Type", log.Type}})
        End Sub
    End Class

End Class
