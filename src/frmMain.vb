Public Class frmMain

    <STAThread()>
    Public Shared Sub Main()
        Application.EnableVisualStyles()
        Application.Run(My.Forms.frmMain)
    End Sub

    Public Sub New()
        InitializeComponent()
        txtReportFolder.Text = Application.StartupPath
    End Sub

    ''' <summary>
    ''' Appends msg to ZalsaLia.log in the report folder, opened on the first entry.
    ''' </summary>
    Public Sub WriteLogEntry(msg As String)
        If mLogWriter Is Nothing Then
            mLogFile = New IO.FileStream(IO.Path.Combine(txtReportFolder.Text, "ZalsaLia.log"), IO.FileMode.Append)
            mLogWriter = New IO.StreamWriter(mLogFile) With {.AutoFlush = True}
        End If
        mLogWriter.WriteLine(msg)
    End Sub

    ''' <summary>
    ''' Runs one report on a connection to the destination server and database, into the report folder.
    ''' </summary>
    Private Sub RunReport(report As Action(Of SqlClient.SqlConnection, String))
        Try
            Using con As New SqlClient.SqlConnection(Replace(Replace(SQLCLIENT_CONSTR, "[server]", txtDestSql.Text), "[database]", txtDestDatabase.Text))
                con.Open()
                report(con, txtReportFolder.Text)
            End Using
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text)
        Finally
            ' A report that failed part way leaves its file open; close it so the next run can write it.
            If mReportWriter IsNot Nothing Then mReportWriter.Close()
        End Try
    End Sub

    Private Sub btnConversionReport_Click(sender As Object, e As EventArgs) Handles btnConversionReport.Click
        RunReport(AddressOf DoConversionReport)
    End Sub

    Private Sub btnDocCountsReport_Click(sender As Object, e As EventArgs) Handles btnDocCountsReport.Click
        RunReport(AddressOf DoDocCountsReport)
    End Sub

    Private Sub btnTitlesBalancingReport_Click(sender As Object, e As EventArgs) Handles btnTitlesBalancingReport.Click
        RunReport(AddressOf DoTitlesBalancingReport)
    End Sub

    Private Sub btnMarriageLicenseReport_Click(sender As Object, e As EventArgs) Handles btnMarriageLicenseReport.Click
        RunReport(AddressOf DoMarriageLicenseBalanceReport)
    End Sub
End Class
