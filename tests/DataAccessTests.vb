' Connecting, queries into a table and a reader, both exports and commands, for each of the three
' classes on its host here.
Public Class DataAccessTests

    ''' <summary>
    ''' xUnit builds a new instance for each test case, so each case writes to its own temporary
    ''' file and cases don't read each other's output.
    ''' </summary>
    Private ReadOnly _file As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".txt")

    ''' <summary>
    ''' Each InlineData runs the test once, and the kind picks both the class and its connection
    ''' string through Hosts.
    ''' </summary>
    <Theory, InlineData("sqlserver"), InlineData("odbc"), InlineData("oledb")>
    Public Sub ConnectsAndCloses(kind As String)
        Dim db As Object = NewDataAccess(kind)
        ' OpenConnection with no argument must use the string stored here, and GetLastError
        ' carries a status text after a success as well as after a failure.
        db.SetConnectionString(ConnectionString(kind))
        Assert.True(CBool(db.OpenConnection()), db.GetLastError())
        Assert.True(CBool(db.IsConnected()))
        Assert.Equal("Connection opened successfully.", CStr(db.GetLastError()))
        Assert.True(CBool(db.CloseConnection()))
        Assert.False(CBool(db.IsConnected()))
        Assert.Equal("Connection closed successfully.", CStr(db.GetLastError()))
    End Sub

    <Theory, InlineData("sqlserver"), InlineData("odbc"), InlineData("oledb")>
    Public Sub QueriesIntoATable(kind As String)
        Dim db As Object = Connect(kind)
        Assert.True(CBool(db.ExecuteQueryDataTable(Rows)), db.GetLastError())
        Assert.Equal(3, CInt(db.GetRowCountDt()))
        Assert.Equal(2, CInt(db.GetColCountDt()))
        Assert.Equal(3, CInt(db.GetDataTable().Rows.Count))
        ' Row and column positions count from zero, so (1, 1) is the second row's name, and values
        ' come back as text, such as "3" for an integer id.
        Assert.Equal("bob", CStr(db.GetRowValueByPosDt(1, 1)))
        Assert.Equal("3", CStr(db.GetRowValueByNameDt(2, "id")))
        Assert.Equal("id,name", CStr(db.GetColNamesDt()))
        Assert.Equal("2;bob", CStr(db.GetRowDelimDt(1, ";")))

        ' Start record 1 with at most 1 record keeps only bob; a maximum of 0 means no limit, so
        ' (1, 0) keeps bob and cy, now at positions 0 and 1.
        Assert.True(CBool(db.ExecuteQueryDataTable(Rows, 1, 1)))
        Assert.Equal(1, CInt(db.GetRowCountDt()))
        Assert.Equal("bob", CStr(db.GetRowValueByNameDt(0, "name")))
        Assert.True(CBool(db.ExecuteQueryDataTable(Rows, 1, 0)))
        Assert.Equal("2,bob", CStr(db.GetRowDelimDt(0)))
        Assert.Equal("3,cy", CStr(db.GetRowDelimDt(1)))
    End Sub

    <Theory, InlineData("sqlserver"), InlineData("odbc"), InlineData("oledb")>
    Public Sub QueriesIntoAReader(kind As String)
        Dim db As Object = Connect(kind)
        Assert.True(CBool(db.ExecuteQueryDataReader(Rows)), db.GetLastError())
        Assert.NotNull(db.GetDataConnection())
        Assert.NotNull(db.GetDataReader())
        Assert.Equal(2, CInt(db.GetColCountDr()))
        Assert.Equal("id,name", CStr(db.GetColNamesDr()))
        ' Name lookup ignores case and surrounding spaces, so " NAME " finds column 1.
        Assert.Equal(1, CInt(db.GetColPosByNameDr(" NAME ")))
        Assert.True(CBool(db.GetNextRowDr()))
        Assert.Equal("ann", CStr(db.GetColValueByPosDr(1)))
        Assert.Equal("1", CStr(db.GetColValueByNameDr("Id")))
        Assert.Equal("1|ann", CStr(db.GetRowDelimDr("|")))
        Assert.True(CBool(db.GetNextRowDr()))
        Assert.True(CBool(db.GetNextRowDr()))
        Assert.Equal("cy", CStr(db.GetColValueByNameDr("name")))
        Assert.False(CBool(db.GetNextRowDr()))
        ' Running past the last row returns False without setting an error text.
        Assert.Equal("", CStr(db.GetLastError()))
        ' A new reader query closes the one still open and starts from its first row.
        Assert.True(CBool(db.ExecuteQueryDataReader(Rows)), db.GetLastError())
        Assert.True(CBool(db.GetNextRowDr()))
        Assert.Equal("1,ann", CStr(db.GetRowDelimDr()))
        Assert.True(CBool(db.CloseDataReader()))
    End Sub

    <Theory, InlineData("sqlserver"), InlineData("odbc"), InlineData("oledb")>
    Public Sub ExportsTheTable(kind As String)
        Dim db As Object = Connect(kind)
        Assert.True(CBool(db.ExecuteQueryDataTable(Rows)))
        Assert.True(CBool(db.ExportRecordsToDelimFileDt(_file)), db.GetLastError())
        Assert.True(CBool(db.QueryAndExportRecordsToDelimFileDt(Rows & " DESC", _file, "|", False, True, True, False)))
        Assert.Equal(3, CInt(db.GetLastExportCount()))
        ' The first export writes a heading and a space before each delimiter; the second call's
        ' three descending rows follow with a bare | and no heading, so that call appends to the
        ' file.
        Assert.Equal({"id ,name", "1 ,ann", "2 ,bob", "3 ,cy", "3|cy", "2|bob", "1|ann"}, File.ReadAllLines(_file))

        ' Column v holds a CR LF pair and w ends in a lone LF, to show how line breaks inside
        ' values are written.
        Dim lineBreak As String = "SELECT 'a' || chr(13) || chr(10) || 'b' AS v, 'c' || chr(10) AS w"
        Assert.True(CBool(db.QueryAndExportRecordsToDelimFileDt(lineBreak, _file, ",", True)))
        ' With True the line breaks are written as the markers <CRLF> and <LF>, keeping each
        ' record on one line.
        Assert.Equal({"v ,w", "a<CRLF>b ,c<LF>"}, File.ReadAllLines(_file))
        Assert.True(CBool(db.QueryAndExportRecordsToDelimFileDt(lineBreak, _file, ",", True, False, True, True, False)))
        ' Here the breaks go out as they are and with no heading: "a", CR LF, "b ,c", LF, then the
        ' record's own line end, which ReadAllLines reads as three lines, the last empty.
        Assert.Equal({"a", "b ,c", ""}, File.ReadAllLines(_file))
        Assert.Equal("1 rows were exported to delimited file " & _file, CStr(db.GetLastError()))

        ' A heading or value that holds the delimiter is quoted, its own quotes doubled.
        Assert.True(CBool(db.QueryAndExportRecordsToDelimFileDt("SELECT 'say ""hi"", ann' AS ""v,w"", 'c' AS x", _file, ",", True)))
        Assert.Equal({"""v,w"" ,x", """say """"hi"""", ann"" ,c"}, File.ReadAllLines(_file))
        File.Delete(_file)
    End Sub

    <Theory, InlineData("sqlserver"), InlineData("odbc"), InlineData("oledb")>
    Public Sub ExportsTheReader(kind As String)
        Dim db As Object = Connect(kind)
        Assert.True(CBool(db.QueryAndExportRecordsToDelimFileDr(Rows, _file, ";", True, True, True, False)), db.GetLastError())
        Assert.Equal(3, CInt(db.GetLastExportCount()))
        Assert.True(CBool(db.CloseDataReader()))
        Assert.True(CBool(db.ExecuteQueryDataReader(Rows)))
        Assert.True(CBool(db.GetNextRowDr()))
        Assert.True(CBool(db.ExportRecordsToDelimFileDr(_file)))
        Assert.Equal(2, CInt(db.GetLastExportCount()))
        ' The reader had already moved to ann with GetNextRowDr, so the plain export writes only
        ' bob and cy, a count of 2, appended after the four lines of the first export.
        Assert.Equal({"id;name", "1;ann", "2;bob", "3;cy", "2 ,bob", "3 ,cy"}, File.ReadAllLines(_file))

        Assert.True(CBool(db.QueryAndExportRecordsToDelimFileDr("SELECT 'ann;bob' AS v, 'c' AS w", _file, ";", True, True, True, False)), db.GetLastError())
        ' A value holding the delimiter is quoted in the reader export too, and the file now holds
        ' only these two lines.
        Assert.Equal({"v;w", """ann;bob"";c"}, File.ReadAllLines(_file))
        File.Delete(_file)
    End Sub

    <Theory, InlineData("sqlserver"), InlineData("odbc"), InlineData("oledb")>
    Public Sub RunsCommands(kind As String)
        Dim db As Object = Connect(kind)
        ' Each kind gets its own table, so the three runs, which all reach the same PostgreSQL
        ' database, don't share rows.
        Dim table As String = "commands_" & kind
        ' -2 is the failure result of ExecuteCommandNonQuery, as ReportsFailures shows.
        Assert.NotEqual(-2, CInt(db.ExecuteCommandNonQuery("CREATE TABLE IF NOT EXISTS " & table & " (id int)")))
        ' Rows left by earlier runs are removed so the counts below start from an empty table.
        db.ExecuteCommandNonQuery("DELETE FROM " & table)
        Assert.Equal(3, CInt(db.ExecuteCommandNonQuery("INSERT INTO " & table & " VALUES (1), (2), (3)")))
        Assert.Equal(2, CInt(db.ExecuteCommandNonQuery("update " & table & " SET id = id * 10 WHERE id > 1")))
        Assert.True(CBool(db.ExecuteQueryDataTable("SELECT sum(id) FROM " & table)))
        ' The update turns 2 and 3 into 20 and 30, so the sum is 1 + 20 + 30 = 51.
        Assert.Equal("51", CStr(db.GetRowValueByPosDt(0, 0)))
    End Sub

    <Theory, InlineData("sqlserver"), InlineData("odbc"), InlineData("oledb")>
    Public Sub ReportsFailures(kind As String)
        Dim db As Object = NewDataAccess(kind)
        Assert.False(CBool(db.ExecuteQueryDataTable(Rows)))
        Assert.Equal("Database connection not open.", CStr(db.GetLastError()))
        Assert.False(CBool(db.OpenConnection(ConnectionString(kind, "wrong"))))
        ' The server's own message comes through, including on the SQL Server path.
        Assert.Contains("password authentication failed", CStr(db.GetLastError()))
        Assert.False(CBool(db.IsConnected()))

        db = Connect(kind)
        Assert.False(CBool(db.CloseDataReader()))
        Assert.False(CBool(db.ExportRecordsToDelimFileDt(_file)))
        Assert.Equal("Data Table has no data. Export cancelled.", CStr(db.GetLastError()))
        ' A statement that isn't a SELECT is refused with this message.
        Assert.False(CBool(db.QueryAndExportRecordsToDelimFileDt("DELETE FROM commands", _file)))
        Assert.Equal("Query failed. Error: Only SELECT queries can be run.", CStr(db.GetLastError()))
        Assert.False(CBool(db.ExecuteQueryDataTable("SELECT * FROM no_such_table")))
        Assert.Contains("no_such_table", CStr(db.GetLastError()))
        ' The SELECT check ignores case, so "select 1" is refused as well.
        Assert.Equal(-2, CInt(db.ExecuteCommandNonQuery("select 1")))
        Assert.Equal("SELECT queries are not allowed here.", CStr(db.GetLastError()))
        Assert.Equal(-2, CInt(db.ExecuteCommandNonQuery("UPDATE no_such_table SET id = 1")))
        Assert.Contains("no_such_table", CStr(db.GetLastError()))

        Assert.True(CBool(db.ExecuteQueryDataTable(Rows)))
        Assert.False(CBool(db.ExportRecordsToDelimFileDt(" ")))
        Assert.Equal("Output file must be specified.", CStr(db.GetLastError()))
        ' Only rows 0 to 2 exist, so row 3, like an unknown column name, gives the text "**ERROR"
        ' rather than an exception.
        Assert.Equal("**ERROR", CStr(db.GetRowValueByPosDt(3, 0)))
        Assert.Equal("**ERROR", CStr(db.GetRowValueByNameDt(0, "nope")))

        Assert.True(CBool(db.ExecuteQueryDataReader(Rows)))
        Assert.Equal(0, CInt(db.GetRowCountDt()))
        Assert.True(CBool(db.GetNextRowDr()))
        Assert.Equal(-2, CInt(db.GetColPosByNameDr("nope")))
        Assert.Equal("nope was not found in the field list.", CStr(db.GetLastError()))
        Assert.Equal("**ERROR", CStr(db.GetColValueByNameDr("nope")))
    End Sub

    <Theory, InlineData("sqlserver"), InlineData("odbc"), InlineData("oledb")>
    Public Sub DropsTheWholeTrailingDelimiterAndTrimsHeadings(kind As String)
        Dim db As Object = Connect(kind)
        Dim padded As String = "SELECT 1 AS a, 2 AS "" b """
        Assert.True(CBool(db.ExecuteQueryDataTable(padded)))
        ' Column names keep their spaces here, and the whole two-character delimiter is dropped
        ' from the end, not just its last character.
        Assert.Equal("a|| b ", CStr(db.GetColNamesDt("||")))
        ' An empty delimiter joins the values directly.
        Assert.Equal("12", CStr(db.GetRowDelimDt(0, "")))
        Assert.True(CBool(db.ExportRecordsToDelimFileDt(_file, "||", True)))
        ' The file export, unlike GetColNamesDt, trims headings, so " b " is written as "b".
        Assert.Equal({"a ||b", "1 ||2"}, File.ReadAllLines(_file))
        File.Delete(_file)

        Assert.True(CBool(db.ExecuteQueryDataReader(padded)))
        Assert.True(CBool(db.GetNextRowDr()))
        Assert.Equal("a|| b ", CStr(db.GetColNamesDr("||")))
        Assert.Equal("12", CStr(db.GetRowDelimDr("")))
    End Sub

End Class
