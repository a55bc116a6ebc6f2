''' <summary>
''' Checks that the main window shows its connection fields and four buttons, that a new form's
''' report folder defaults to the startup path, and how UpdateStatus formats and throttles progress.
''' </summary>
Public Class MainWindowTests
    Inherits ZalsaLiaTest

    <Fact>
    Public Sub MainWindowOpensWithItsFieldsAndOneButtonPerReport()
        MainForm.Show()
        Assert.True(MainForm.Visible)
        Assert.All({MainForm.txtSharedServer, MainForm.txtDestSql, MainForm.txtDestDatabase}, Sub(t) Assert.True(t.Visible))
        Assert.Equal(4, MainForm.Controls.OfType(Of Button)().Count())
        Using another As New frmMain
            Assert.Equal(Application.StartupPath, another.txtReportFolder.Text)
        End Using
    End Sub

    <Fact>
    Public Sub UpdateStatusShowsCountsAndWaitsASecondUnlessForced()
        UpdateStatus("Documents", 10, True)
        UpdateStatus("Documents", 37, 150, True)
        ' 37 of 150 rounds to 25%; 27 is the rise from the earlier count of 10.
        Assert.Equal("Documents Percent: 25% Count: 37 (27)", MainForm.lblStatus.Text)

        UpdateStatus("Now", True)
        UpdateStatus("Later")
        Assert.Equal("Now", MainForm.lblStatus.Text)
    End Sub
End Class
