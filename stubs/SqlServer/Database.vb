' Part of the SQL Server stand-in: runs T-SQL on a SQLite file, translating only what ZalsaLia's
' T-SQL and its schema need.
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

''' <summary>
''' What one statement gave: a result set (Columns and Rows), a row count, or an error.
''' </summary>
Public Class StatementResult
    Public Columns As String()
    Public Rows As New List(Of Object())
    Public Count As Integer
    Public Command As Integer
    Public ErrorMessage As String
End Class

Public Class Database
    Private ReadOnly con As SqliteConnection
    Private ReadOnly file As String
    Private ReadOnly schemas As New List(Of String)

    Public Sub New(file As String, schemaScript As String)
        Me.file = Path.GetFullPath(file)
        Dim isNew As Boolean = Not IO.File.Exists(Me.file)
        con = New SqliteConnection("Data Source=" & Me.file)
        con.Open()
        For Each attached As String In Directory.GetFiles(Path.GetDirectoryName(Me.file), Path.GetFileName(Me.file) & ".schema.*")
            Attach(attached.Substring(attached.LastIndexOf("."c) + 1))
        Next
        If isNew AndAlso schemaScript IsNot Nothing Then
            Dim failed As StatementResult = Execute(IO.File.ReadAllText(schemaScript), New Dictionary(Of String, Object)).FirstOrDefault(Function(r) r.ErrorMessage IsNot Nothing)
            If failed IsNot Nothing Then Throw New InvalidOperationException(failed.ErrorMessage)
        End If
    End Sub

    ''' <summary>
    ''' A schema is a database of its own, attached under its name, so that schema.table resolves.
    ''' </summary>
    Private Sub Attach(name As String)
        Using cmd As New SqliteCommand("ATTACH DATABASE @file AS [" & name & "]", con)
            cmd.Parameters.AddWithValue("@file", file & ".schema." & name)
            cmd.ExecuteNonQuery()
        End Using
        schemas.Add(name)
    End Sub

    ''' <summary>
    ''' Runs a batch statement by statement; the first failing statement ends it.
    ''' </summary>
    Public Function Execute(batch As String, parameters As Dictionary(Of String, Object)) As List(Of StatementResult)
        Dim results As New List(Of StatementResult)
        ' Every session shares this one SQLite connection, so batches run one at a time. A
        ' transaction begun by one session also takes in every other session's statements until it
        ' ends, unlike SQL Server, where each session has its own.
        SyncLock con
            For Each statement As String In SplitBatch(batch)
                Dim result As New StatementResult
                results.Add(result)
                Try
                    Run(statement, parameters, result)
                Catch ex As Exception
                    result.ErrorMessage = ex.Message
                    Exit For
                End Try
            Next
        End SyncLock
        Return results
    End Function

    Private Sub Run(statement As String, parameters As Dictionary(Of String, Object), result As StatementResult)
        Dim schema As Match = Regex.Match(statement, "^\s*CREATE\s+SCHEMA\s+\[?(\w+)\]?\s*$", RegexOptions.IgnoreCase)
        If schema.Success Then
            Attach(schema.Groups(1).Value)
            Return
        End If

        Dim keyword As String = Regex.Match(statement, "^\s*(\w+)").Groups(1).Value.ToUpperInvariant()
        result.Command = If(keyword = "SELECT", &HC1, If(keyword = "INSERT", &HC3, If(keyword = "DELETE", &HC4, If(keyword = "UPDATE", &HC5, 0))))
        Using cmd As New SqliteCommand(Translate(statement), con)
            For Each name As Match In Regex.Matches(cmd.CommandText, "@\w+")
                If parameters.ContainsKey(name.Value) AndAlso Not cmd.Parameters.Contains(name.Value) Then
                    cmd.Parameters.AddWithValue(name.Value, ToSqlite(parameters(name.Value)))
                End If
            Next
            Using reader As SqliteDataReader = cmd.ExecuteReader()
                If reader.FieldCount = 0 Then
                    result.Count = reader.RecordsAffected
                    Return
                End If
                result.Columns = Enumerable.Range(0, reader.FieldCount).Select(Function(i) reader.GetName(i)).ToArray()
                While reader.Read()
                    Dim row(reader.FieldCount - 1) As Object
                    reader.GetValues(row)
                    result.Rows.Add(row)
                End While
                result.Count = result.Rows.Count
            End Using
        End Using
    End Sub

    Private Shared Function ToSqlite(value As Object) As Object
        If TypeOf value Is Date Then Return CDate(value).ToString("yyyy-MM-dd HH:mm:ss.fff", Globalization.CultureInfo.InvariantCulture)
        If TypeOf value Is Boolean Then Return If(CBool(value), 1L, 0L)
        ' Decimal goes to SQLite as Double, so an amount may come back rounded to the nearest
        ' binary fraction, unlike SQL Server's exact decimal. Dates go as invariant text.
        If TypeOf value Is Decimal Then Return CDbl(value)
        Return value
    End Function

    ''' <summary>
    ''' Splits a batch at the semicolons that stand outside quotes and brackets.
    ''' </summary>
    Private Shared Function SplitBatch(batch As String) As List(Of String)
        Dim statements As New List(Of String)
        Dim current As New StringBuilder
        Dim closing As Char = Nothing
        For Each c As Char In batch
            If closing <> Nothing Then
                If c = closing Then closing = Nothing
            ElseIf c = "'"c OrElse c = """"c Then
                closing = c
            ElseIf c = "["c Then
                closing = "]"c
            ElseIf c = ";"c Then
                statements.Add(current.ToString())
                current.Clear()
                Continue For
            End If
            current.Append(c)
        Next
        statements.Add(current.ToString())
        Return statements.Where(Function(s) s.Trim().Length > 0).ToList()
    End Function

    ''' <summary>
    ''' The T-SQL that SQLite reads otherwise: TOP n, DATEPART(YEAR, x), IDENT_CURRENT('T'),
    ''' information_schema.tables, INT IDENTITY(1,1) and (MAX) lengths; the character columns of a
    ''' new table compare without regard to case, as under SQL Server's default collation.
    ''' </summary>
    Private Function Translate(sql As String) As String
        If Regex.IsMatch(sql, "\bCREATE\s+TABLE\b", RegexOptions.IgnoreCase) Then
            sql = Regex.Replace(sql, "\b(N?(VAR)?CHAR|N?TEXT)\b(\s*\(\s*(\d+|MAX)\s*\))?", "$0 COLLATE NOCASE", RegexOptions.IgnoreCase)
        End If
        Dim top As Match = Regex.Match(sql, "^\s*SELECT\s+TOP\s*\(?\s*(\d+)\s*\)?", RegexOptions.IgnoreCase)
        ' Only a TOP at the head of the statement becomes LIMIT. SELECT TOP 5 Name FROM T turns
        ' into SELECT  Name FROM T LIMIT 5, while a TOP inside a subquery is left for SQLite to
        ' reject.
        If top.Success Then sql = "SELECT " & sql.Substring(top.Length) & " LIMIT " & top.Groups(1).Value
        sql = Regex.Replace(sql, "DATEPART\s*\(\s*\[?(year|yyyy|yy)\]?\s*,\s*([^()]+?)\s*\)", "CAST(strftime('%Y', $2) AS INTEGER)", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "IDENT_CURRENT\s*\(\s*'([^']*)'\s*\)", "(SELECT seq FROM sqlite_sequence WHERE name = '$1' COLLATE NOCASE)", RegexOptions.IgnoreCase)
        Dim tables As String = String.Join(" UNION ALL ", {"main"}.Concat(schemas).Select(Function(s) "SELECT name AS table_name FROM [" & s & "].sqlite_master WHERE type IN ('table', 'view')"))
        sql = Regex.Replace(sql, "information_schema\.tables", "(" & tables & ")", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "\bINT\s+IDENTITY\s*\(\s*\d+\s*,\s*\d+\s*\)", "INTEGER PRIMARY KEY AUTOINCREMENT", RegexOptions.IgnoreCase)
        Return Regex.Replace(sql, "\(\s*MAX\s*\)", "", RegexOptions.IgnoreCase)
    End Function
End Class
