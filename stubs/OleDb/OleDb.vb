' Stands in for System.Data.OleDb, which Mono does not implement: the members that ZalsaLia uses,
' handing the work on to System.Data.SqlClient for SQL_CONSTR's SQLOLEDB provider.

Public Class OleDbConnection
    Friend ReadOnly Inner As New SqlConnection

    ''' <summary>
    ''' Keeps the keys that SqlClient knows and drops the others, such as Provider.
    ''' </summary>
    Public Property ConnectionString As String
        Get
            Return Inner.ConnectionString
        End Get
        Set(value As String)
            Dim given As New Common.DbConnectionStringBuilder With {.ConnectionString = value}
            Dim kept As New SqlConnectionStringBuilder
            For Each key As String In given.Keys
                Try
                    ' A key that SqlConnectionStringBuilder rejects, Provider among them, is
                    ' dropped without error, so the string reads back without it.
                    ' System.Data.OleDb requires a Provider and keeps it in the string.
                    kept(key) = given(key)
                Catch ex As ArgumentException
                End Try
            Next
            Inner.ConnectionString = kept.ConnectionString
        End Set
    End Property

    Public ReadOnly Property State As ConnectionState
        Get
            Return Inner.State
        End Get
    End Property

    Public Sub Open()
        Inner.Open()
    End Sub

    Public Sub Close()
        Inner.Close()
    End Sub
End Class

Public Class OleDbCommand
    Implements IDisposable
    Friend ReadOnly Inner As New SqlCommand
    Private oConnection As OleDbConnection

    Public Property Connection As OleDbConnection
        Get
            Return oConnection
        End Get
        Set(value As OleDbConnection)
            oConnection = value
            Inner.Connection = If(value Is Nothing, Nothing, value.Inner)
        End Set
    End Property

    Public Property CommandText As String
        Get
            Return Inner.CommandText
        End Get
        Set(value As String)
            Inner.CommandText = value
        End Set
    End Property

    Public Function ExecuteScalar() As Object
        Return Inner.ExecuteScalar()
    End Function

    Public Function ExecuteReader() As OleDbDataReader
        Return New OleDbDataReader(Inner.ExecuteReader())
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Inner.Dispose()
    End Sub
End Class

Public Class OleDbDataReader
    Private ReadOnly oReader As SqlDataReader

    Friend Sub New(reader As SqlDataReader)
        oReader = reader
    End Sub

    Public Function Read() As Boolean
        Return oReader.Read()
    End Function

    Default Public ReadOnly Property Item(name As String) As Object
        Get
            Return oReader(name)
        End Get
    End Property
End Class

Public Class OleDbDataAdapter
    Implements IDisposable
    Public Property SelectCommand As OleDbCommand

    ''' <summary>
    ''' Opens the command's connection if it is closed and closes it again afterwards.
    ''' </summary>
    Public Function Fill(table As DataTable) As Integer
        Using adapter As New SqlDataAdapter(SelectCommand.Inner)
            Return adapter.Fill(table)
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class
