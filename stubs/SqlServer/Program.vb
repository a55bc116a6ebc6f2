' Stands in for Microsoft SQL Server, which these machines lack. It listens on a loopback port,
' speaks TDS to System.Data.SqlClient and keeps the database in a SQLite file, where SQLite does the
' real work; see Tds.vb and Database.vb.
Module Program

    ''' <summary>
    ''' SqlServer.exe PORT DATABASE-FILE [SCHEMA-SCRIPT]: port 0 takes a free one; the schema script
    ''' is run on a new database file. Prints the port it listens on.
    ''' </summary>
    Sub Main(args As String())
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: SqlServer.exe PORT DATABASE-FILE [SCHEMA-SCRIPT]")
            Environment.Exit(2)
        End If
        Dim server As New Server(Integer.Parse(args(0)), args(1), If(args.Length > 2, args(2), Nothing))
        Console.WriteLine("listening on 127.0.0.1:" & server.Port)
        server.Serve()
    End Sub
End Module

''' <summary>
''' Accepts TDS clients on 127.0.0.1, each on its own thread, all on one database.
''' </summary>
Public Class Server
    Private ReadOnly listener As Net.Sockets.TcpListener
    Private ReadOnly db As Database

    Public Sub New(port As Integer, file As String, schema As String)
        db = New Database(file, schema)
        listener = New Net.Sockets.TcpListener(Net.IPAddress.Loopback, port)
        listener.Start()
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        End Get
    End Property

    Public Sub Serve()
        Do
            Dim session As New TdsSession(listener.AcceptTcpClient(), db)
            Dim t As New Threading.Thread(AddressOf session.Run) With {.IsBackground = True}
            t.Start()
        Loop
    End Sub

    ''' <summary>
    ''' Serves on a background thread.
    ''' </summary>
    Public Sub Start()
        Dim t As New Threading.Thread(AddressOf Serve) With {.IsBackground = True}
        t.Start()
    End Sub
End Class
