Public Class SourceRowsTests
    Inherits ZalsaLiaTest

    <Fact>
    Public Sub LegacyRowsAreReadThroughOdbc()
        Using con As New Odbc.OdbcConnection("Driver=SQLite3;Database=" & Path.Combine(NewFolder(), "legacy.db"))
            con.Open()
            Dim cmd As New Odbc.OdbcCommand("CREATE TABLE legacy (DocNo TEXT, Grantor TEXT); " &
                                            "INSERT INTO legacy VALUES (' 2020-1 ', NULL), ('2020-2', 'SMITH')", con)
            cmd.ExecuteNonQuery()

            cmd.CommandText = "SELECT DocNo, Grantor FROM legacy ORDER BY DocNo"
            Dim table As DataTable = getDataTable(cmd)
            Assert.Equal(2, table.Rows.Count)
            Assert.Equal("SMITH", table.Rows(1)("Grantor"))

            Using reader As Odbc.OdbcDataReader = cmd.ExecuteReader()
                Assert.True(reader.Read())
                Assert.Equal("2020-1", GetDataField(reader, "DocNo"))
                Assert.Equal("", GetDataField(reader, "Grantor"))
                Assert.Equal("", GetDataField(reader, ""))
                Assert.ThrowsAny(Of Exception)(Function() GetDataField(reader, "Missing"))
            End Using
        End Using
    End Sub
End Class
