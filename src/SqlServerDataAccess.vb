' Wraps a SQL Server database behind calls that return True, False or a marker value instead of
' throwing, and the detail is left in a shared message field that GetLastError reads. The caller
' sets or passes a connection string and opens a connection, which sets the flag that every query
' and command checks. After that, either ExecuteQueryDataTable fills an in-memory table for the Dt
' getters and the Dt export, or ExecuteQueryDataReader opens a forward-only reader on the shared
' connection for the Dr getters and the Dr export. The two export paths write the same delimited
' format, and the QueryAndExport methods chain a query with its export.
Imports System.IO
Imports System.Data.SqlClient
Imports System.Text

Public Class SqlServerDataAccess
    ''' <summary>
    ''' Holds the error text of the last failed call, or a success message from some calls. Nearly
    ''' every public method clears it on entry, so it reflects only the most recent call.
    ''' </summary>
    Friend _lastError As String
    ''' <summary>
    ''' Stored by SetConnectionString or by OpenConnection when given a non-blank string.
    ''' ExecuteQueryDataTable and ExecuteCommandNonQuery open their own connections from it rather
    ''' than using _conn.
    ''' </summary>
    Friend _connectionString As String = ""
    Friend _dTable As DataTable
    ''' <summary>
    ''' Cached row and column counts of _dTable, zeroed at the start of either query method and set
    ''' only after a table fill succeeds.
    ''' </summary>
    Friend _iDtRows As Integer
    Friend _iDtColumns As Integer
    Friend _dReader As SqlDataReader
    ''' <summary>
    ''' The shared connection. Only ExecuteQueryDataReader runs commands on it, so any open reader
    ''' depends on it staying open.
    ''' </summary>
    Friend _conn As SqlConnection
    Friend _cmd As SqlCommand
    ''' <summary>
    ''' Only a record of the last open or close outcome. It is not refreshed from the real
    ''' connection state.
    ''' </summary>
    Friend _bConnectionOpen As Boolean = False
    ''' <summary>
    ''' Row count of the last successful export, reset to 0 at the start of each export so that a
    ''' failed export reads 0.
    ''' </summary>
    Friend _iLastExportCount As Integer

    Public Function GetLastError() As String
        Return _lastError
    End Function
    ''' <summary>
    ''' Only stores the string; nothing is validated or opened until OpenConnection is called.
    ''' </summary>
    Public Sub SetConnectionString(ByVal strConnString As String)
        Try
            Me._lastError = ""
            Me._connectionString = strConnString

        Catch ex As Exception
            Me._lastError = ex.Message
        End Try
    End Sub
    ''' <summary>
    ''' Passing an empty string makes the overload below reuse the stored connection string.
    ''' </summary>
    Public Function OpenConnection() As Boolean
        Return OpenConnection("")
    End Function
    Public Function IsConnected() As Boolean
        Return Me._bConnectionOpen
    End Function
    Public Function OpenConnection(ByVal strConnString As String) As Boolean
        Try
            Me._lastError = ""

            ' A blank or whitespace-only argument keeps the stored string, so a call with no
            ' argument reconnects with the same settings.
            If Not strConnString.Trim() = "" Then
                Me._connectionString = strConnString
            End If

            If Me._connectionString.Trim() = "" Then Throw New Exception("No database connection string set.")

            ' The previous connection, if any, is closed before it is replaced.
            If Me._conn IsNot Nothing Then Me._conn.Close()
            Me._conn = New SqlConnection()
            Me._conn.ConnectionString = Me._connectionString
            ' If Open fails, the new unopened connection object stays in _conn and the flag is set
            ' False in the handler.
            Me._conn.Open()
            Me._bConnectionOpen = True
            ' On success _lastError carries this message rather than staying empty, so an empty
            ' value does not by itself mean success.
            Me._lastError = "Connection opened successfully."
            Return True

        Catch ex As Exception
            Me._lastError = ex.Message
            Me._bConnectionOpen = False
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Succeeds even when no connection was ever opened, and always leaves the connected flag
    ''' False.
    ''' </summary>
    Public Function CloseConnection() As Boolean
        Try
            Me._lastError = ""
            If Not Me._conn Is Nothing Then
                Me._conn.Close()
                Me._conn = Nothing
            End If

            Me._lastError = "Connection closed successfully."
            Me._bConnectionOpen = False
            Return True
        Catch ex As Exception
            Me._lastError = ex.Message
            Me._bConnectionOpen = False
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Fills a new DataTable and stores it in _dTable for the Dt getters and
    ''' ExportRecordsToDelimFileDt. Any earlier table and counts are discarded first, so they stay
    ''' cleared if this call fails.
    ''' </summary>
    Public Function ExecuteQueryDataTable(ByVal sqlselect As String, Optional ByVal iStartRecord As Integer = 0, Optional ByVal iMaxRecords As Integer = 0) As Boolean
        Try
            ' executes query and populates our data table and counts 
            Me._lastError = ""
            Me._dTable = Nothing
            Me._iDtRows = 0
            Me._iDtColumns = 0

            ' The connected flag must be set even though the fill below uses its own connection,
            ' not _conn.
            If Me.IsConnected() = False Then Throw New Exception("Database connection not open.")
            ' The check is case-insensitive because of ToUpper, but text with leading spaces or a
            ' leading comment is rejected.
            If Not sqlselect.ToUpper().StartsWith("SELECT") Then Throw New Exception("Only SELECT queries can be run.")

            ' A separate connection is opened for each fill, so the table does not depend on _conn
            ' or on any reader open on it.
            Using cn As New SqlConnection(Me._connectionString)
                cn.Open()

                Using da As New SqlDataAdapter(sqlselect, cn)

                    Dim dt As New DataTable

                    ' With both values 0 every row is loaded. Otherwise the adapter skips
                    ' iStartRecord rows and keeps at most iMaxRecords; for example, a start of 20
                    ' and a maximum of 10 loads result rows 20 to 29, and a maximum of 0 with a
                    ' start of 20 loads every row from 20 on.
                    If iStartRecord = 0 And iMaxRecords = 0 Then
                        da.Fill(dt)
                    Else
                        da.Fill(iStartRecord, iMaxRecords, dt)
                    End If

                    da.Dispose()
                    cn.Close()

                    ' The table and its counts are assigned only after the fill has fully
                    ' succeeded.
                    Me._dTable = dt
                    Me._iDtRows = Me._dTable.Rows.Count
                    Me._iDtColumns = Me._dTable.Columns.Count

                    Return True

                End Using
            End Using
        Catch ex As Exception
            Me._lastError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' With doubleQuotes set, a value that holds the delimiter is written in double quotes, with
    ''' its own double quotes doubled, so it stays one field. Other values are written as they are.
    ''' </summary>
    Private Function QuoteIfDelimited(ByVal sValue As String, ByVal delim As String, ByVal doubleQuotes As Boolean) As String
        ' For example, with delimiter "," the value a,b"c is written as "a,b""c". The value a"c,
        ' which holds no delimiter, is left unquoted.
        If doubleQuotes AndAlso delim <> "" AndAlso sValue.Contains(delim) Then Return """" & sValue.Replace("""", """""") & """"
        Return sValue
    End Function
    ''' <summary>
    ''' Writes the rows held in _dTable, so ExecuteQueryDataTable must have succeeded first. The
    ''' table is not changed, so the same results can be exported more than once.
    ''' </summary>
    Public Function ExportRecordsToDelimFileDt(ByVal outputFile As String, Optional ByVal delim As String = ",", Optional ByVal replace As Boolean = False, Optional ByVal removeLineFeeds As Boolean = True, Optional ByVal doubleQuotes As Boolean = True, Optional ByVal spaceBeforeDelim As Boolean = True, Optional ByVal outputHeadings As Boolean = True) As Boolean
        ' Exports current query results to a delimited file.. returns True if the export succeeded

        ' spaceBeforeDelim outputs a space or no space before the delimiter eg. hello^goodbye or hello ^goodbye

        Dim sHeadings As New System.Text.StringBuilder
        Dim sRows As New System.Text.StringBuilder
        Dim spaceBeforeDelimString As String = ""
        Dim bFileExists As Boolean = False
        Try
            Me._lastError = ""
            Me._iLastExportCount = 0

            ' With the space turned on, three columns a, b and c are written as a ,b ,c. The space
            ' goes before each delimiter, never after it.
            If spaceBeforeDelim Then
                spaceBeforeDelimString = " "
            Else
                spaceBeforeDelimString = ""
            End If


            If outputFile.Trim() = "" Then Throw New Exception("Output file must be specified.")
            ' Only a missing table stops the export; an empty table still succeeds and writes a
            ' header line with no rows.
            If Me._dTable Is Nothing Then Throw New Exception("Data Table has no data. Export cancelled.")

            ' Check if file already exists.. if it does and replace = true, delete it, else the rows are appended
            If System.IO.File.Exists(outputFile) = True Then
                ' When the file is kept, the new rows are appended after its existing content.
                bFileExists = True
                If replace = True Then
                    System.IO.File.Delete(outputFile)
                    bFileExists = False
                End If
            End If


            ' export the column names as a header position on the first row ONLY if the file did not exist earlier or was deleted for replacement
            Dim iReset As Integer = 0
            ' Headings are written only for a new or replaced file, so appending to an existing
            ' file never adds a second header line.
            If outputHeadings = True And bFileExists = False Then
                For a = 0 To Me._dTable.Columns.Count - 1
                    ' iReset runs in step with the column index, so this is true only for the last
                    ' column, which is written without a trailing delimiter.
                    If iReset = Me._dTable.Columns.Count - 1 Then
                        If removeLineFeeds = True Then
                            ' Column names are trimmed; row values below are not. CRLF is replaced
                            ' before CR and LF, so a Windows line break becomes one <CRLF> marker
                            ' and not <CR><LF>.
                            sHeadings.Append(QuoteIfDelimited(Me._dTable.Columns(a).ColumnName.Trim().Replace(vbCrLf, "<CRLF>").Replace(vbCr, "<CR>").Replace(vbLf, "<LF>"), delim, doubleQuotes))
                        Else
                            sHeadings.Append(QuoteIfDelimited(Me._dTable.Columns(a).ColumnName.Trim(), delim, doubleQuotes))
                        End If

                    Else
                        If removeLineFeeds = True Then
                            sHeadings.Append(QuoteIfDelimited(Me._dTable.Columns(a).ColumnName.Trim().Replace(vbCrLf, "<CRLF>").Replace(vbCr, "<CR>").Replace(vbLf, "<LF>"), delim, doubleQuotes) & spaceBeforeDelimString & delim)
                        Else
                            sHeadings.Append(QuoteIfDelimited(Me._dTable.Columns(a).ColumnName.Trim(), delim, doubleQuotes) & spaceBeforeDelimString & delim)
                        End If
                    End If

                    iReset += 1

                Next
                ' Ends the header line with the platform newline, the same way each data row is
                ' ended.
                sHeadings.AppendLine("")
            End If

            ' The line feeds are replaced before quoting is decided, so a quoted value never holds
            ' a line break.
            If removeLineFeeds = True Then ' if yes replace all vbcr/vblf/vbcrlf with some text
                For Each dr As DataRow In Me._dTable.Rows
                    iReset = 0
                    For b = 0 To Me._dTable.Columns.Count - 1
                        If iReset = Me._dTable.Columns.Count - 1 Then
                            ' A null database value converts to an empty string through ToString,
                            ' so it is written as an empty field.
                            sRows.Append(QuoteIfDelimited(dr(b).ToString().Replace(vbCrLf, "<CRLF>").Replace(vbCr, "<CR>").Replace(vbLf, "<LF>"), delim, doubleQuotes))
                        Else
                            sRows.Append(QuoteIfDelimited(dr(b).ToString().Replace(vbCrLf, "<CRLF>").Replace(vbCr, "<CR>").Replace(vbLf, "<LF>"), delim, doubleQuotes) & spaceBeforeDelimString & delim)
                        End If
                        iReset += 1
                    Next
                    sRows.AppendLine("")
                Next
            Else ' do not replace 
                For Each dr As DataRow In Me._dTable.Rows
                    iReset = 0
                    For b = 0 To Me._dTable.Columns.Count - 1
                        If iReset = Me._dTable.Columns.Count - 1 Then
                            sRows.Append(QuoteIfDelimited(dr(b).ToString(), delim, doubleQuotes))
                        Else
                            sRows.Append(QuoteIfDelimited(dr(b).ToString(), delim, doubleQuotes) & spaceBeforeDelimString & delim)
                        End If
                        iReset += 1
                    Next
                    sRows.AppendLine("")
                Next
            End If

            ' The headings and all rows are built in memory and written in one append, so on
            ' failure the file gets nothing from this call. A missing file is created.
            System.IO.File.AppendAllText(outputFile, sHeadings.ToString() & sRows.ToString(), System.Text.Encoding.UTF8)
            ' Counts the table rows, set only after the write has succeeded.
            Me._iLastExportCount = Me._dTable.Rows.Count
            Me._lastError = Me._dTable.Rows.Count & " rows were exported to delimited file " & outputFile
            Return True
        Catch ex As Exception
            Me._lastError = ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Reads the open reader from its current position to its end. Rows already read by
    ''' GetNextRowDr are skipped, and afterwards the reader is exhausted but still open, so a second
    ''' export writes headings only.
    ''' </summary>
    Public Function ExportRecordsToDelimFileDr(ByVal outputFile As String, Optional ByVal delim As String = ",", Optional ByVal replace As Boolean = False, Optional ByVal removeLineFeeds As Boolean = True, Optional ByVal doubleQuotes As Boolean = True, Optional ByVal spaceBeforeDelim As Boolean = True, Optional ByVal outputHeadings As Boolean = True) As Boolean
        ' Exports current query results to a delimited file.. returns True if the export succeeded
        Dim fileHeadings As New System.Text.StringBuilder
        Dim fileRows As New System.Text.StringBuilder
        Dim spaceBeforeDelimString As String = ""
        Dim iRows As Integer = 0
        Dim bFileExists As Boolean = False
        Try
            Me._lastError = ""
            Me._iLastExportCount = 0

            If spaceBeforeDelim Then
                spaceBeforeDelimString = " "
            Else
                spaceBeforeDelimString = ""
            End If

            If outputFile.Trim() = "" Then Throw New Exception("Output file must be specified.")
            ' A reader that was closed is still not Nothing, so this check passes and the Read
            ' call below then fails with the reader's own error.
            If Me._dReader Is Nothing Then Throw New Exception("Data Reader has no data. Export cancelled.")

            ' Check if file already exists.. if it does and replace = true, delete it, else the rows are appended
            If System.IO.File.Exists(outputFile) = True Then
                bFileExists = True
                If replace = True Then
                    System.IO.File.Delete(outputFile)
                    bFileExists = False
                End If
            End If

            ' export the column names as a header position on the first row ONLY if the file did not exist earlier or was deleted for replacement
            Dim iReset As Integer = 0
            ' The reader's field names are available before any row is read, so headings can be
            ' written first.
            If outputHeadings = True And bFileExists = False Then

                For a = 0 To Me._dReader.FieldCount - 1
                    If iReset = Me._dReader.FieldCount - 1 Then
                        If removeLineFeeds = True Then
                            fileHeadings.Append(QuoteIfDelimited(Me._dReader.GetName(a).Trim().Replace(vbCrLf, "<CRLF>").Replace(vbCr, "<CR>").Replace(vbLf, "<LF>"), delim, doubleQuotes))
                        Else
                            fileHeadings.Append(QuoteIfDelimited(Me._dReader.GetName(a).Trim(), delim, doubleQuotes))
                        End If

                    Else
                        If removeLineFeeds = True Then
                            fileHeadings.Append(QuoteIfDelimited(Me._dReader.GetName(a).Trim().Replace(vbCrLf, "<CRLF>").Replace(vbCr, "<CR>").Replace(vbLf, "<LF>"), delim, doubleQuotes) & spaceBeforeDelimString & delim)
                        Else
                            fileHeadings.Append(QuoteIfDelimited(Me._dReader.GetName(a).Trim(), delim, doubleQuotes) & spaceBeforeDelimString & delim)
                        End If

                    End If

                    iReset += 1

                Next
                fileHeadings.AppendLine("")

            End If

            ' export rows 
            While Me._dReader.Read() = True
                iReset = 0
                ' Uses the same last-field rule, line feed markers and quoting as the table
                ' export, so the two paths give the same file format.
                For b = 0 To Me._dReader.FieldCount - 1
                    If iReset = Me._dReader.FieldCount - 1 Then
                        If removeLineFeeds = True Then
                            fileRows.Append(QuoteIfDelimited(Me._dReader.GetValue(b).ToString().Replace(vbCrLf, "<CRLF>").Replace(vbCr, "<CR>").Replace(vbLf, "<LF>"), delim, doubleQuotes))
                        Else
                            fileRows.Append(QuoteIfDelimited(Me._dReader.GetValue(b).ToString(), delim, doubleQuotes))
                        End If

                    Else
                        If removeLineFeeds = True Then
                            fileRows.Append(QuoteIfDelimited(Me._dReader.GetValue(b).ToString().Replace(vbCrLf, "<CRLF>").Replace(vbCr, "<CR>").Replace(vbLf, "<LF>"), delim, doubleQuotes) & spaceBeforeDelimString & delim)
                        Else
                            fileRows.Append(QuoteIfDelimited(Me._dReader.GetValue(b).ToString(), delim, doubleQuotes) & spaceBeforeDelimString & delim)
                        End If
                    End If
                    iReset += 1
                Next
                fileRows.AppendLine("")
                ' Counted as rows are read, because a reader gives no total in advance.
                iRows += 1
            End While
            ' Nothing is written if reading fails partway, but the rows read up to that point are
            ' already consumed from the reader.
            System.IO.File.AppendAllText(outputFile, fileHeadings.ToString() & fileRows.ToString(), System.Text.Encoding.UTF8)
            Me._iLastExportCount = iRows
            Me._lastError = iRows & " rows were exported to delimited file " & outputFile
            Return True
        Catch ex As Exception
            Me._lastError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The reader opened here is left open after the export, holding _conn until CloseDataReader or
    ''' the next reader query.
    ''' </summary>
    Public Function QueryAndExportRecordsToDelimFileDr(ByVal sqlselect As String, ByVal outputFile As String, Optional ByVal delim As String = ",", Optional ByVal replace As Boolean = False, Optional ByVal removeLineFeeds As Boolean = True, Optional ByVal doubleQuotes As Boolean = True, Optional ByVal spaceBeforeDelim As Boolean = True, Optional ByVal outputHeadings As Boolean = True) As Boolean
        ' Executes query , export records to a delimited file.. returns True if the export succeeded
        Dim bStat As Boolean = False
        Try
            ' Executes query 
            bStat = ExecuteQueryDataReader(sqlselect)

            ' The query's own message is kept inside this message, since it is replaced in the
            ' handler below.
            If bStat = False Then Throw New Exception("Query failed. Error: " & GetLastError())

            ' Returns the export's result directly; on failure the export has already set
            ' _lastError.
            bStat = ExportRecordsToDelimFileDr(outputFile, delim, replace, removeLineFeeds, doubleQuotes, spaceBeforeDelim, outputHeadings)
            Return bStat
        Catch ex As Exception
            Me._lastError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Runs the full query into memory first, with no paging, so the whole result is held before
    ''' anything is written.
    ''' </summary>
    Public Function QueryAndExportRecordsToDelimFileDt(ByVal sqlselect As String, ByVal outputFile As String, Optional ByVal delim As String = ",", Optional ByVal replace As Boolean = False, Optional ByVal removeLineFeeds As Boolean = True, Optional ByVal doubleQuotes As Boolean = True, Optional ByVal spaceBeforeDelim As Boolean = True, Optional ByVal outputHeadings As Boolean = True) As Boolean
        ' Executes query , export records to a delimited file.. returns True if the export succeeded
        Dim bStat As Boolean = False
        Try
            ' Executes query 
            bStat = ExecuteQueryDataTable(sqlselect)

            ' The fill error is carried into this message, which replaces it.
            If bStat = False Then Throw New Exception("Query failed. Error: " & GetLastError())

            bStat = ExportRecordsToDelimFileDt(outputFile, delim, replace, removeLineFeeds, doubleQuotes, spaceBeforeDelim, outputHeadings)
            Return bStat
        Catch ex As Exception
            Me._lastError = ex.Message
            Return False
        End Try
    End Function
    Public Function GetLastExportCount() As Integer
        Return Me._iLastExportCount
    End Function

    ' --- READER FUNCTIONS --- 
    Public Function ExecuteQueryDataReader(ByVal sqlselect As String) As Boolean
        Try
            ' executes query and opens a data reader over the results
            Me._lastError = ""
            ' A reader query also clears the table and its counts, so the Dt getters and the table
            ' export fail after this call until the next table query.
            Me._dTable = Nothing
            Me._iDtRows = 0
            Me._iDtColumns = 0

            ' The flag is checked but not _conn itself; if the open failed, _conn is an unopened
            ' connection and CreateCommand or ExecuteReader fails into the handler.
            If Me.IsConnected() = False Then Throw New Exception("Database connection not open.")
            If Not sqlselect.ToUpper().StartsWith("SELECT") Then Throw New Exception("Only SELECT queries can be run.")

            ' Runs on _conn, the shared connection. A previous reader still open on _conn is closed
            ' first, so that ExecuteReader does not fail on it.
            Me._cmd = Me._conn.CreateCommand()
            Me._cmd.CommandText = sqlselect
            If Me._dReader IsNot Nothing Then Me._dReader.Close()

            ' The reader is kept in _dReader and positioned before the first row. GetNextRowDr or
            ' the Dr export must call Read before values are available.
            Me._dReader = Me._cmd.ExecuteReader()

            Return True

        Catch ex As Exception
            Me._lastError = ex.Message
            Return False
        End Try

    End Function

    Public Function GetDataTable() As DataTable
        Try
            Me._lastError = ""
            Return Me._dTable
        Catch ex As Exception
            Me._lastError = ex.Message
            Return Nothing
        End Try
    End Function
    Public Function GetDataReader() As SqlDataReader
        Try
            Me._lastError = ""
            Return Me._dReader
        Catch ex As Exception
            Me._lastError = ex.Message
            Return Nothing
        End Try
    End Function
    Public Function GetDataConnection() As SqlConnection
        Try
            Me._lastError = ""
            Return Me._conn
        Catch ex As Exception
            Me._lastError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns False both at the end of the rows and on error, for example when no reader exists;
    ''' only an empty GetLastError shows a normal end.
    ''' </summary>
    Public Function GetNextRowDr() As Boolean
        Try
            Me._lastError = ""
            Return Me._dReader.Read()
        Catch ex As Exception
            Me._lastError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Leaves _dReader assigned after closing it, so later Dr calls reach a closed reader and
    ''' report its error.
    ''' </summary>
    Public Function CloseDataReader() As Boolean
        Try
            Me._lastError = ""
            Me._dReader.Close()
            Return True
        Catch ex As Exception
            Me._lastError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' A null database value comes back as an empty string; an error also gives an empty string,
    ''' told apart only by GetLastError.
    ''' </summary>
    Public Function GetColValueByPosDr(ByVal iCol As Integer) As String
        Try
            Me._lastError = ""
            Return Me._dReader.GetValue(iCol).ToString()
        Catch ex As Exception
            Me._lastError = ex.Message
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Joins every field of the current row, so GetNextRowDr must have returned True first. Values
    ''' are not quoted and line feeds are kept.
    ''' </summary>
    Public Function GetRowDelimDr(Optional ByVal sDelim As String = ",") As String
        Try
            Dim sVal As String = ""
            Dim a As Integer = 0
            Me._lastError = ""

            For a = 0 To Me._dReader.FieldCount - 1
                sVal = sVal & Me._dReader.GetValue(a).ToString() & sDelim
            Next

            ' remove the last delimiter
            If sVal.Length > 0 Then
                ' Drops exactly one trailing delimiter. For example, values 1, x and an empty
                ' value with delimiter "," build "1,x,," and return "1,x,".
                sVal = sVal.Remove(sVal.Length - sDelim.Length)
            End If

            Return sVal

        Catch ex As Exception
            Me._lastError = ex.Message
            Return ""
        End Try

    End Function
    ''' <summary>
    ''' Has no error handling, so unlike most getters it throws when no reader has been opened.
    ''' </summary>
    Public Function GetColCountDr() As Integer
        Return Me._dReader.FieldCount
    End Function
    ''' <summary>
    ''' These return the counts cached by the last table query, not a fresh count of _dTable.
    ''' </summary>
    Public Function GetRowCountDt() As Integer
        Return Me._iDtRows
    End Function
    Public Function GetColCountDt() As Integer
        Return Me._iDtColumns
    End Function
    ''' <summary>
    ''' Row and column are zero-based. An out-of-range index or a missing table returns "**ERROR"
    ''' and leaves the exception message in GetLastError.
    ''' </summary>
    Public Function GetRowValueByPosDt(ByVal iRow As Integer, ByVal iCol As Integer) As String
        Try
            Dim sVal As String = ""
            Me._lastError = ""

            sVal = Me._dTable.Rows(iRow).Item(iCol).ToString()

            Return sVal
        Catch ex As Exception
            Me._lastError = ex.Message
            Return "**ERROR"
        End Try
    End Function
    Public Function GetRowValueByNameDt(ByVal iRow As Integer, ByVal sColName As String) As String
        Try
            Dim sVal As String = ""
            Me._lastError = ""

            sVal = Me._dTable.Rows(iRow).Item(sColName).ToString()

            Return sVal
        Catch ex As Exception
            Me._lastError = ex.Message
            Return "**ERROR"
        End Try
    End Function
    Public Function GetColValueByNameDr(ByVal sColName As String) As String
        Try
            Dim sVal As String = ""
            Me._lastError = ""

            ' When the name is not found the lookup returns -2, and "**ERROR" is returned with the
            ' lookup's not-found message kept.
            Dim iPos As Integer = Me.GetColPosByNameDr(sColName.Trim())
            ' The column lookup has already stored its not-found message, and returning here keeps
            ' it from being cleared.
            If iPos < 0 Then Return "**ERROR"

            sVal = Me._dReader.GetValue(iPos).ToString()

            Return sVal
        Catch ex As Exception
            Me._lastError = ex.Message
            Return "**ERROR"
        End Try
    End Function
    ''' <summary>
    ''' Names are joined as they are, with no trimming or quoting, and the final delimiter is
    ''' removed as in GetRowDelimDr.
    ''' </summary>
    Public Function GetColNamesDt(Optional ByVal sDelim As String = ",") As String
        Try
            Dim sVal As String = ""
            Me._lastError = ""

            For Each col As DataColumn In Me._dTable.Columns
                sVal = sVal & col.ColumnName & sDelim
            Next

            ' remove the last delimiter
            If sVal.Length > 0 Then
                sVal = sVal.Remove(sVal.Length - sDelim.Length)
            End If

            Return sVal

        Catch ex As Exception
            Me._lastError = ex.Message
            Return ""
        End Try

    End Function
    Public Function GetColNamesDr(Optional ByVal sDelim As String = ",") As String
        Try
            Dim sVal As String = ""
            Dim a As Integer = 0
            Me._lastError = ""

            For a = 0 To Me._dReader.FieldCount - 1
                sVal = sVal & Me._dReader.GetName(a) & sDelim
            Next

            ' remove the last delimiter
            If sVal.Length > 0 Then
                sVal = sVal.Remove(sVal.Length - sDelim.Length)
            End If

            Return sVal

        Catch ex As Exception
            Me._lastError = ex.Message
            Return ""
        End Try

    End Function
    ''' <summary>
    ''' Matching ignores case and surrounding spaces, so " Name " finds a field named NAME. With
    ''' duplicate names the first position is returned.
    ''' </summary>
    Public Function GetColPosByNameDr(ByVal sFieldName As String) As Integer
        Try
            Dim a As Integer = 0
            Me._lastError = ""

            For a = 0 To Me._dReader.FieldCount - 1
                If sFieldName.ToLower().Trim() = Me._dReader.GetName(a).ToLower().Trim() Then
                    Return a
                End If
            Next

            ' The not-found case is thrown into the handler below so that it shares the -2 result
            ' and message with other failures, such as no reader.
            Throw New Exception(sFieldName & " was not found in the field list.")

        Catch ex As Exception
            Me._lastError = ex.Message
            Return -2
        End Try
    End Function
    ''' <summary>
    ''' Reads a zero-based row of the stored table by column name, giving the same joined format as
    ''' GetRowDelimDr; a bad row index or missing table returns an empty string.
    ''' </summary>
    Public Function GetRowDelimDt(ByVal iRow As Integer, Optional ByVal sDelim As String = ",") As String
        Try
            Dim sVal As String = ""
            Me._lastError = ""

            For Each col As DataColumn In Me._dTable.Columns
                sVal = sVal & Me._dTable.Rows(iRow)(col.ColumnName) & sDelim
            Next

            ' remove the last delimiter
            If sVal.Length > 0 Then
                sVal = sVal.Remove(sVal.Length - sDelim.Length)
            End If

            Return sVal

        Catch ex As Exception
            Me._lastError = ex.Message
            Return ""
        End Try
    End Function

    ' DATABASE COMMAND (INSERT,UPDATE,DELETE) 
    ' RETURNS NUMBER OF ROWS AFFECTED
    Public Function ExecuteCommandNonQuery(ByVal sqlcommand As String) As Integer
        Try
            Me._lastError = ""

            ' Requires the connected flag even though the command runs on its own connection
            ' below.
            If Me.IsConnected() = False Then Throw New Exception("Database connection not open.")
            ' This check is also case-insensitive through ToUpper, and only a leading SELECT is
            ' refused; any other statement text is sent as given.
            If sqlcommand.ToUpper().StartsWith("SELECT") Then Throw New Exception("SELECT queries are not allowed here.")

            ' A fresh connection is used so the command can run while a reader is still open on
            ' _conn.
            Using cn As New SqlConnection(Me._connectionString)
                cn.Open()

                Dim cmd As New SqlCommand(sqlcommand, cn)
                ' The affected row count from SQL Server; statements that change no rows through
                ' the standard count return -1.
                Dim iCount As Integer = cmd.ExecuteNonQuery()

                cn.Close()

                Return iCount
            End Using

        Catch ex As Exception
            Me._lastError = ex.Message
            ' -2 marks failure because it cannot be confused with a row count or with the -1 that
            ' ExecuteNonQuery can return.
            Return -2
        End Try
    End Function

End Class
