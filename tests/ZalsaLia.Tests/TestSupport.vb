<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests share: the main window that GlobalMethods reads, fresh destination databases on
''' the SQL Server stand-in, and a way through the modal message box that ends each report.
''' </summary>
Friend Module TestSupport
    Private sharedDestination As Destination

    Friend ReadOnly Property MainForm As frmMain
        Get
            Return Global.ZalsaLia.My.Forms.frmMain
        End Get
    End Property

    ''' <summary>
    ''' Shows the main window with its shared server and database filled in before GlobalMethods
    ''' reads them, once, when GlobalMethods is first used.
    ''' </summary>
    Friend Function SharedServer() As Destination
        If sharedDestination Is Nothing Then
            If Environment.GetEnvironmentVariable("NTLM_USER_FILE") Is Nothing Then
                Environment.SetEnvironmentVariable("NTLM_USER_FILE", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ntlm_user"))
            End If
            sharedDestination = New Destination
            MainForm.txtSharedServer.Text = sharedDestination.Server
            MainForm.txtDestDatabase.Text = "dest"
            MainForm.Show()
        End If
        Return sharedDestination
    End Function

    Friend Function NewFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "zalsalia-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>
    ''' Runs action and closes every modal box it opens; gives the number of boxes closed.
    ''' </summary>
    Friend Function CloseModalBoxes(action As Action) As Integer
        Dim closed As Integer = 0
        Using t As New Timer With {.Interval = 100}
            AddHandler t.Tick, Sub()
                                   For Each f As Form In Application.OpenForms.Cast(Of Form)().Where(Function(x) x.Modal).ToList()
                                       f.Close()
                                       closed += 1
                                   Next
                               End Sub
            t.Start()
            action()
        End Using
        Return closed
    End Function
End Module

''' <summary>
''' Every test class: GlobalMethods meets the main window filled in.
''' </summary>
Public MustInherit Class ZalsaLiaTest
    Protected Sub New()
        SharedServer()
    End Sub
End Class

''' <summary>
''' A fresh destination database with the schema, served by the SQL Server stand-in on a free
''' loopback port, and an open connection to it.
''' </summary>
Public Class Destination
    Implements IDisposable
    Public ReadOnly Server As String
    Public ReadOnly Connection As SqlClient.SqlConnection

    Public Sub New()
        Dim standIn As New SqlServerStandIn.Server(0, Path.Combine(NewFolder(), "dest.db"), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DestinationSchema.sql"))
        standIn.Start()
        Server = "127.0.0.1," & standIn.Port
        Connection = New SqlClient.SqlConnection(Replace(Replace(SQLCLIENT_CONSTR, "[server]", Server), "[database]", "dest"))
        Connection.Open()
    End Sub

    ''' <summary>
    ''' Points the main window's destination server and ConversionStorage here.
    ''' </summary>
    Public Function Selected() As Destination
        MainForm.txtDestSql.Text = Server
        ConversionStorage.DataController.CreateConnectionString(Server, "dest")
        Return Me
    End Function

    Public Sub Execute(ParamArray statements As String())
        For Each sql As String In statements
            Using cmd As New SqlClient.SqlCommand(sql, Connection)
                cmd.ExecuteNonQuery()
            End Using
        Next
    End Sub

    Public Function Scalar(sql As String) As Object
        Using cmd As New SqlClient.SqlCommand(sql, Connection)
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Connection.Close()
    End Sub
End Class
