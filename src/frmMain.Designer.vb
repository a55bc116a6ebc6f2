<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    Friend WithEvents lblSharedServer As Label
    Friend WithEvents txtSharedServer As TextBox
    Friend WithEvents lblDestSql As Label
    Friend WithEvents txtDestSql As TextBox
    Friend WithEvents lblDestDatabase As Label
    Friend WithEvents txtDestDatabase As TextBox
    Friend WithEvents lblReportFolder As Label
    Friend WithEvents txtReportFolder As TextBox
    Friend WithEvents btnConversionReport As Button
    Friend WithEvents btnDocCountsReport As Button
    Friend WithEvents btnTitlesBalancingReport As Button
    Friend WithEvents btnMarriageLicenseReport As Button
    Friend WithEvents lblStatus As Label

    Private Sub InitializeComponent()
        Me.lblSharedServer = New Label With {.Text = "Shared server", .Location = New Point(12, 15), .AutoSize = True}
        Me.txtSharedServer = New TextBox With {.Location = New Point(160, 12), .Width = 300}
        Me.lblDestSql = New Label With {.Text = "Destination server", .Location = New Point(12, 45), .AutoSize = True}
        Me.txtDestSql = New TextBox With {.Location = New Point(160, 42), .Width = 300}
        Me.lblDestDatabase = New Label With {.Text = "Destination database", .Location = New Point(12, 75), .AutoSize = True}
        Me.txtDestDatabase = New TextBox With {.Location = New Point(160, 72), .Width = 300}
        Me.lblReportFolder = New Label With {.Text = "Report folder", .Location = New Point(12, 105), .AutoSize = True}
        Me.txtReportFolder = New TextBox With {.Location = New Point(160, 102), .Width = 300}
        Me.btnConversionReport = New Button With {.Text = "Conversion Report", .Location = New Point(12, 140), .Size = New Size(220, 28)}
        Me.btnDocCountsReport = New Button With {.Text = "Doc Counts Report", .Location = New Point(240, 140), .Size = New Size(220, 28)}
        Me.btnTitlesBalancingReport = New Button With {.Text = "Titles Balancing Report", .Location = New Point(12, 175), .Size = New Size(220, 28)}
        Me.btnMarriageLicenseReport = New Button With {.Text = "Marriage License Report", .Location = New Point(240, 175), .Size = New Size(220, 28)}
        Me.lblStatus = New Label With {.Text = "Ready", .Location = New Point(12, 215), .Size = New Size(448, 20)}
        Me.Controls.AddRange(New Control() {lblSharedServer, txtSharedServer, lblDestSql, txtDestSql, lblDestDatabase,
            txtDestDatabase, lblReportFolder, txtReportFolder, btnConversionReport, btnDocCountsReport,
            btnTitlesBalancingReport, btnMarriageLicenseReport, lblStatus})
        Me.ClientSize = New Size(475, 245)
        Me.Text = "ZalsaLia"
    End Sub
End Class
