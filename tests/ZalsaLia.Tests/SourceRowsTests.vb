''' <summary>
''' Checks that getDataTable and GetDataField read rows the same way through ODBC and OLE DB. Each
''' test writes a row with padding spaces and a NULL, reads it back as a table, then steps a data
''' reader over it. The ODBC test builds its own SQLite file, while the OLE DB test goes through a
''' Destination and the SQL_CONSTR template.
''' </summary>
Public Class SourceRowsTests
    Inherits ZalsaLiaTest

    <Fact>
    Public Sub LegacyRowsAreReadThroughOdbc()
        Using con As New Odbc.OdbcConnection("Driver=SQLite3;Database=" & Path.Combine(NewFolder(), "legacy.db"))
            con.Open()
            Dim cmd As New Odbc.OdbcCommand("CREATE TABLE legacy (DocNo TEXT, Grantor TEXT); " &
                                            "INSERT INTO legacy VALUES (' 2020-1 ', NULL), ('2020-2', 'SMITH')", con)
            cmd.ExecuteNonQuery()

            ' The padded key sorts first because a space comes before the digit 2, so Rows(1) is
            ' the SMITH row.
            cmd.CommandText = "SELECT DocNo, Grantor FROM legacy ORDER BY DocNo"
            Dim table As DataTable = getDataTable(cmd)
            Assert.Equal(2, table.Rows.Count)
            Assert.Equal("SMITH", table.Rows(1)("Grantor"))

            Using reader As Odbc.OdbcDataReader = cmd.ExecuteReader()
                ' GetDataField is expected to trim the padding, to turn both a NULL value and an
                ' empty column name into "", and to throw for a column the row lacks.
                Assert.True(reader.Read())
                Assert.Equal("2020-1", GetDataField(reader, "DocNo"))
                Assert.Equal("", GetDataField(reader, "Grantor"))
                Assert.Equal("", GetDataField(reader, ""))
                Assert.ThrowsAny(Of Exception)(Function() GetDataField(reader, "Missing"))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub RowsAreReadThroughOleDb()
        Using d As New Destination
            d.Execute("INSERT INTO Documents (DocNumber, Notes) VALUES (' 2020-1 ', NULL)")
            Dim con As New OleDb.OleDbConnection With {.ConnectionString = Replace(Replace(SQL_CONSTR, "[database]", "dest"), "[server]", d.Server)}
            Dim cmd As New OleDb.OleDbCommand With {.Connection = con, .CommandText = "SELECT DocNumber, Notes FROM Documents"}
            ' getDataTable runs here before con.Open, so the test expects it to work on a
            ' connection that is not yet open.
            Assert.Equal(1, getDataTable(cmd).Rows.Count)

            con.Open()
            Dim reader As OleDb.OleDbDataReader = cmd.ExecuteReader()
            Assert.True(reader.Read())
            Assert.Equal("2020-1", GetDataField(reader, "DocNumber"))
            Assert.Equal("", GetDataField(reader, "Notes"))
            con.Close()
        End Using
    End Sub
End Class
