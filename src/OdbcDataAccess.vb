Option Explicit On

Imports System.Data.Odbc

''' <summary>
''' Holds one ODBC connection plus the result of the most recent query, either as a filled DataTable
''' or as an open forward-only reader. Every public member reports failure through its return value
''' and GetLastError rather than by throwing.
''' </summary>
Public Class OdbcDataAccess
    'PROGRAMMER INFORMATION
    'This data class is meant to only handle connections and queries
    'and deliver results to a single instantiation of this class.
    'No attempt will be made to handle mulitple queries on a single connection
    'instatiation of this class.

    Friend _lastError As String

    Friend _connectionString As String = ""

    'Data objects for a recordset returned as a data table
    Friend _dTable As DataTable ' Collect data into a data table instead of a recordset
    ''' <summary>
    ''' Set only after a successful Fill, and reset to 0 when either Execute query method starts.
    ''' </summary>
    Friend _iDtRows As Integer
    Friend _iDtColumns As Integer

    'Data objects for a recordset returned as a data reader object
    Friend _dReader As OdbcDataReader

    'Data objects for maintaining a connection
    Friend _conn As OdbcConnection
    Friend _cmd As OdbcCommand

    'Common objects for both types of data retrieval mechanisms
    Friend _bConnectionOpen As Boolean = False
    ''' <summary>
    ''' Rows written by the most recent export. It stays 0 when that export failed.
    ''' </summary>
    Friend _iLastExportCount As Integer

    Public Function GetLastError() As String

        Return _lastError

    End Function

    Public Sub SetConnectionString(strConnString As String)
        Try
            _lastError = ""
            ' This only stores the string. It takes effect at the next OpenConnection and does not
            ' touch a connection that is already open.
            _connectionString = strConnString
        Catch ex As Exception
            _lastError = ex.Message
            Exit Sub
        End Try
    End Sub

    Public Function OpenConnection() As Boolean
        Return OpenConnection("")
    End Function

    Public Function IsConnected() As Boolean

        Return _bConnectionOpen

    End Function

    Public Function OpenConnection(strConnString As String) As Boolean
        'Opens the connection to the database
        Try
            _lastError = ""
            ' A blank argument keeps the string stored earlier. A Nothing argument throws on Trim
            ' and ends up as a False return.
            If strConnString.Trim <> "" Then
                _connectionString = strConnString
            End If

            If _connectionString.Trim = "" Then
                Throw New Exception("No database connection string set.")
            End If

            ' A new connection object replaces _conn on every call. The previous one is closed
            ' first.
            If _conn IsNot Nothing Then _conn.Close()
            _conn = New OdbcConnection()
            _conn.ConnectionString = _connectionString
            _conn.Open()
            _bConnectionOpen = True
            ' A successful open also leaves a message in _lastError, so callers must test the
            ' return value, not whether GetLastError is empty.
            _lastError = "Connection opened successfully."
            Return True
        Catch ex As Exception
            _lastError = ex.Message
            _bConnectionOpen = False
            Return False
        End Try

    End Function

    Public Function CloseConnection() As Boolean
        'Close the currently open database connection.
        Try
            _lastError = ""
            ' Calling this without an open connection is allowed and still returns True.
            If _conn IsNot Nothing Then
                _conn.Close()
                _conn = Nothing
            End If

            _lastError = "Connection closed successfully."
            ' The flag is cleared even when Close fails. It records only what Open and Close
            ' reported, not the live state of _conn.
            _bConnectionOpen = False
            Return True
        Catch ex As Exception
            _lastError = ex.Message
            _bConnectionOpen = False
            Return False
        End Try
    End Function

    Public Function ExecuteQueryDataTable(sqlselect As String, Optional iStartRecord As Integer = 0, _
                                            Optional iMaxRecords As Integer = 0) As Boolean
        Try
            _lastError = ""
            _dTable = Nothing
            _iDtRows = 0
            _iDtColumns = 0
            If IsConnected() = False Then Throw New Exception("Database connection not open.")

            ' The test is a plain prefix match after ToUpper, so leading spaces or a query that
            ' starts with WITH or a comment is rejected. Lower-case "select" passes.
            If sqlselect.ToUpper.StartsWith("SELECT") = False Then Throw New Exception("Only SELECT queries can be run.")

            ' The query runs on its own ODBC connection built from the stored string, so the
            ' open connection is only checked for, never used here.
            Using conn As New OdbcConnection(_connectionString)
                conn.Open()
                Using da As New OdbcDataAdapter(sqlselect, conn)

                    Dim dAnsw As New DataTable
                    ' Both zero means every row. Otherwise Fill skips iStartRecord rows and keeps
                    ' at most iMaxRecords, and a zero maximum keeps all remaining rows. For
                    ' example, start 10 and max 0 returns rows from the eleventh on.
                    If iStartRecord = 0 And iMaxRecords = 0 Then
                        'just fill it with whatever records were selected
                        da.Fill(dAnsw)
                    Else
                        'fill it with just the records we want
                        da.Fill(iStartRecord, iMaxRecords, dAnsw)
                    End If
                    da.Dispose()
                    conn.Close()
                    _dTable = dAnsw

                    'set values to return record counts
                    _iDtRows = _dTable.Rows.Count
                    _iDtColumns = _dTable.Columns.Count

                    Return True


                End Using
            End Using

        Catch ex As Exception
            _lastError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' With doubleQuotes set, a value that holds the delimiter is written in double quotes, with
    ''' its own double quotes doubled, so it stays one field. Other values are written as they are.
    ''' </summary>
    Private Function QuoteIfDelimited(sValue As String, delim As String, doubleQuotes As Boolean) As String
        If doubleQuotes AndAlso delim <> "" AndAlso sValue.Contains(delim) Then Return """" & sValue.Replace("""", """""") & """"
        Return sValue
    End Function

    Public Overloads Function ExportRecordsToDelimFileDt(outputFile As String, _
                                                         Optional delim As String = ",", _
                                                         Optional replace As Boolean = False, _
                                                         Optional removeLineFeeds As Boolean = True, _
                                                         Optional doubleQuotes As Boolean = True, _
                                                         Optional spaceBeforeDelim As Boolean = True, _
                                                         Optional outputHeadings As Boolean = True) As Boolean
        'reads outputs the last recordset as a delimited file, with a command line option
        'for the delimiter
        Dim headBuild As New System.Text.StringBuilder
        Dim recordBuild As New System.Text.StringBuilder
        Dim spaceDelim As String = ""
        Dim outputFileExists As Boolean = False

        Try
            _lastError = ""
            ' The count is reset first so a failed export reports 0 rows.
            _iLastExportCount = 0
            ' With the default settings each value is followed by a space and the delimiter. For
            ' example, values 1 and 2 give "1 ,2".
            If spaceBeforeDelim Then
                spaceDelim = " "
            Else
                spaceDelim = ""
            End If

            If outputFile.Trim = "" Then Throw New Exception("Output file must be specified.")
            If _dTable Is Nothing Then Throw New Exception("Data Table has no data. Export cancelled.")

            If System.IO.File.Exists(outputFile) = True Then
                outputFileExists = True
                If replace = True Then
                    System.IO.File.Delete(outputFile)
                    outputFileExists = False
                Else
                    ' no need to replace, the file already exists and no header lines are needed
                End If
            End If

            ' ********** Build the output string using a StringBuilder object which is very fast.
            Dim iColCtr As Integer = 0
            ' Headings are written only to a new or replaced file, so appending to an existing
            ' file adds data lines without a second heading row.
            If outputHeadings = True And outputFileExists = False Then
                For i As Integer = 0 To _dTable.Columns.Count - 1
                    If iColCtr = _dTable.Columns.Count - 1 Then
                        If removeLineFeeds = True Then
                            ' Headings are trimmed. Data values are never trimmed.
                            headBuild.Append(QuoteIfDelimited(_dTable.Columns(i).ColumnName.Trim.Replace(vbCrLf, "<CRLF>").Replace(vbCr, "<CR>").Replace(vbLf, "<LF>"), delim, doubleQuotes))
                        Else
                            headBuild.Append(QuoteIfDelimited(_dTable.Columns(i).ColumnName.Trim, delim, doubleQuotes))
                        End If


                    Else
                        If removeLineFeeds = True Then
                            headBuild.Append(QuoteIfDelimited(_dTable.Columns(i).ColumnName.Trim.Replace(vbCrLf, "<CRLF>").Replace(vbCr, "<CR>").Replace(vbLf, "<LF>"), delim, doubleQuotes) & spaceDelim & delim)
                        Else
                            headBuild.Append(QuoteIfDelimited(_dTable.Columns(i).ColumnName.Trim, delim, doubleQuotes) & spaceDelim & delim)
                        End If
                    End If
                    iColCtr += 1
                Next
                headBuild.AppendLine("")
            End If

            For Each drow As DataRow In _dTable.Rows
                iColCtr = 0
                ' loops through each column to get one line of data
                For i As Integer = 0 To _dTable.Columns.Count - 1
                    ' iColCtr always equals i, so this test picks the last column, which gets no
                    ' trailing delimiter.
                    If iColCtr = _dTable.Columns.Count - 1 Then ' last column there is no comma
                        If removeLineFeeds = True Then
                            ' CRLF is replaced before the lone CR and LF, so a Windows line break
                            ' becomes one token. For example, "a" & vbCrLf & "b" is written as
                            ' "a<CRLF>b", not "a<CR><LF>b".
                            recordBuild.Append(QuoteIfDelimited(drow.Item(i).ToString.Replace(vbCrLf, "<CRLF>").Replace(vbCr, "<CR>").Replace(vbLf, "<LF>"), delim, doubleQuotes))
                        Else
                            recordBuild.Append(QuoteIfDelimited(drow.Item(i).ToString, delim, doubleQuotes))
                        End If
                    Else
                        If removeLineFeeds = True Then
                            recordBuild.Append(QuoteIfDelimited(drow.Item(i).ToString.Replace(vbCrLf, "<CRLF>").Replace(vbCr, "<CR>").Replace(vbLf, "<LF>"), delim, doubleQuotes) & spaceDelim & delim)
                        Else
                            recordBuild.Append(QuoteIfDelimited(drow.Item(i).ToString, delim, doubleQuotes) & spaceDelim & delim)
                        End If
                    End If
                    iColCtr += 1 ' increment the column counter
                Next ' loop through the columns

                recordBuild.AppendLine("")

            Next ' loop through the rows
            ' The whole output is built in memory and written in one call, so an error while
            ' reading rows leaves the file unchanged. With replace set, the file has already been
            ' deleted at that point. AppendAllText creates the file if it is missing.
            System.IO.File.AppendAllText(outputFile, headBuild.ToString & recordBuild.ToString, System.Text.Encoding.UTF8)

            ' Zero rows still writes the heading line, with a count of 0.
            _iLastExportCount = _dTable.Rows.Count
            _lastError = _dTable.Rows.Count & " rows were exported to delimited file " & outputFile
            Return True

        Catch ex As Exception
            _lastError = ex.Message
            Return False
        End Try
    End Function

    Public Overloads Function ExportRecordsToDelimFileDr(outputFile As String, _
                                                     Optional delim As String = ",", _
                                                     Optional replace As Boolean = False, _
                                                     Optional removeLineFeeds As Boolean = True, _
                                                     Optional doubleQuotes As Boolean = True, _
                                                     Optional spaceBeforeDelim As Boolean = True, _
                                                     Optional outputHeadings As Boolean = True) As Boolean
        'reads from the _dRead connection and outputs the last recordset as a delimited file, with a command line option
        'for the delimiter
        Dim headBuild As New System.Text.StringBuilder
        Dim recordBuild As New System.Text.StringBuilder
        Dim spaceDelim As String = ""
        Dim iRecCount As Integer = 0
        Dim outputFileExists As Boolean = False

        Try
            _lastError = ""
            _iLastExportCount = 0
            If spaceBeforeDelim Then
                spaceDelim = " "
            Else
                spaceDelim = ""
            End If

            If outputFile.Trim = "" Then Throw New Exception("Output file must be specified.")
            If _dReader Is Nothing Then Throw New Exception("Data Reader has no data. Export cancelled.")

            If System.IO.File.Exists(outputFile) = True Then
                outputFileExists = True
                If replace = True Then
                    System.IO.File.Delete(outputFile)
                    outputFileExists = False
                Else
                    ' no need to replace, the file already exists and no header lines are needed
                End If
            End If

            ' ********** Build the output string using a StringBuilder object which is very fast.
            Dim iColCtr As Integer = 0
            ' FieldCount is available even when the query returned no rows, so a heading can be
            ' written for an empty result.
            If outputHeadings = True And outputFileExists = False Then
                For i As Integer = 0 To _dReader.FieldCount - 1
                    If iColCtr = _dReader.FieldCount - 1 Then
                        If removeLineFeeds = True Then
                            headBuild.Append(QuoteIfDelimited(_dReader.GetName(i).Trim.Replace(vbCrLf, "<CRLF>").Replace(vbCr, "<CR>").Replace(vbLf, "<LF>"), delim, doubleQuotes))
                        Else
                            headBuild.Append(QuoteIfDelimited(_dReader.GetName(i).Trim, delim, doubleQuotes))
                        End If


                    Else
                        If removeLineFeeds = True Then
                            headBuild.Append(QuoteIfDelimited(_dReader.GetName(i).Trim.Replace(vbCrLf, "<CRLF>").Replace(vbCr, "<CR>").Replace(vbLf, "<LF>"), delim, doubleQuotes) & spaceDelim & delim)
                        Else
                            headBuild.Append(QuoteIfDelimited(_dReader.GetName(i).Trim, delim, doubleQuotes) & spaceDelim & delim)
                        End If
                    End If
                    iColCtr += 1
                Next
                headBuild.AppendLine("")
            End If

            ' This consumes the open reader from its current position. Rows already read through
            ' GetNextRowDr are not exported, and afterwards the reader is at its end but is not
            ' closed.
            While _dReader.Read
                iColCtr = 0
                ' loops through each column to get one line of data
                For i As Integer = 0 To _dReader.FieldCount - 1
                    If iColCtr = _dReader.FieldCount - 1 Then ' last column there is no comma
                        If removeLineFeeds = True Then
                            recordBuild.Append(QuoteIfDelimited(_dReader.GetValue(i).ToString.Replace(vbCrLf, "<CRLF>").Replace(vbCr, "<CR>").Replace(vbLf, "<LF>"), delim, doubleQuotes))
                        Else
                            recordBuild.Append(QuoteIfDelimited(_dReader.GetValue(i).ToString, delim, doubleQuotes))
                        End If
                    Else
                        If removeLineFeeds = True Then
                            recordBuild.Append(QuoteIfDelimited(_dReader.GetValue(i).ToString.Replace(vbCrLf, "<CRLF>").Replace(vbCr, "<CR>").Replace(vbLf, "<LF>"), delim, doubleQuotes) & spaceDelim & delim)
                        Else
                            recordBuild.Append(QuoteIfDelimited(_dReader.GetValue(i).ToString, delim, doubleQuotes) & spaceDelim & delim)
                        End If
                    End If
                    iColCtr += 1 ' increment the column counter
                Next ' loop through the columns

                recordBuild.AppendLine("")
                iRecCount += 1 ' increment the record counter

            End While
            System.IO.File.AppendAllText(outputFile, headBuild.ToString & recordBuild.ToString, System.Text.Encoding.UTF8)

            _iLastExportCount = iRecCount
            _lastError = iRecCount & " rows were exported to delimited file " & outputFile
            Return True

        Catch ex As Exception
            _lastError = ex.Message
            Return False
        End Try
    End Function

    Public Function QueryAndExportRecordsToDelimFileDr(sqlselect As String, outputFile As String, _
                                             Optional delim As String = ",", _
                                             Optional replace As Boolean = False, _
                                             Optional removeLineFeeds As Boolean = True, _
                                             Optional doubleQuotes As Boolean = True, _
                                             Optional spaceBeforeDelim As Boolean = True, _
                                             Optional outputHeadings As Boolean = True) As Boolean
        'Runs the SQL command and outputs the result to the delimiter file.

        Try

            Dim bAns As Boolean = ExecuteQueryDataReader(sqlselect)

            If bAns = False Then
                ' The query's own message is kept inside this one, because the catch below
                ' overwrites _lastError.
                Throw New Exception("Query failed. Error: " & GetLastError())
            End If

            ' The export result and its message are passed back unchanged.
            Return ExportRecordsToDelimFileDr(outputFile, delim, replace, removeLineFeeds, doubleQuotes, spaceBeforeDelim, outputHeadings)

        Catch ex As Exception
            _lastError = ex.Message
            Return False
        End Try

    End Function

    Public Function QueryAndExportRecordsToDelimFileDt(sqlselect As String, outputFile As String, _
                                             Optional delim As String = ",", _
                                             Optional replace As Boolean = False, _
                                             Optional removeLineFeeds As Boolean = True, _
                                             Optional doubleQuotes As Boolean = True, _
                                             Optional spaceBeforeDelim As Boolean = True, _
                                             Optional outputHeadings As Boolean = True) As Boolean
        'Runs the SQL command and outputs the result to the delimiter file.

        Try

            Dim bAns As Boolean = ExecuteQueryDataTable(sqlselect)

            If bAns = False Then
                Throw New Exception("Query failed. Error: " & GetLastError())
            End If

            Return ExportRecordsToDelimFileDt(outputFile, delim, replace, removeLineFeeds, doubleQuotes, spaceBeforeDelim, outputHeadings)

        Catch ex As Exception
            _lastError = ex.Message
            Return False
        End Try

    End Function

    Public Function GetLastExportCount() As Integer

        Return _iLastExportCount

    End Function

    Public Function ExecuteQueryDataReader(sqlselect As String) As Boolean
        'Runs a query that provides multiple records back through a reader
        'object using the internal connection object.
        Try
            _lastError = ""
            ' Clearing the table here means the Dt getters return 0 or "**ERROR" after a reader
            ' query, until ExecuteQueryDataTable is run again.
            _dTable = Nothing
            _iDtRows = 0
            _iDtColumns = 0
            If IsConnected() = False Then Throw New Exception("Database connection not open.")

            If sqlselect.ToUpper.StartsWith("SELECT") = False Then Throw New Exception("Only SELECT queries can be run.")

            _cmd = _conn.CreateCommand()
            _cmd.CommandText = sqlselect
            ' The reader stays open on _conn until CloseDataReader is called. Starting another
            ' query closes the previous one first.
            If _dReader IsNot Nothing Then _dReader.Close()
            _dReader = _cmd.ExecuteReader

            Return True
        Catch ex As Exception
            _lastError = ex.Message
            Return False
        End Try

    End Function

    Public Function GetDataTable() As DataTable
        'Return a data table object
        'the data table contains the last query 
        'This command only works with the ExecuteQueryDataTable function

        Try
            _lastError = ""
            ' This returns the internal table itself, not a copy. Rows the caller changes are seen
            ' by the Dt getters, but the cached row and column counts are not updated.
            Return _dTable
        Catch ex As Exception
            _lastError = ex.Message
            Return Nothing
        End Try
    End Function

    Public Function GetDataConnection() As OdbcConnection
        'Return a data connection object
        'the object contains the information about the current open database connection.
        'If there is no open connection, nothing is returned
        Try
            _lastError = ""
            Return _conn
        Catch ex As Exception
            _lastError = ex.Message
            Return Nothing
        End Try
    End Function

    Public Function GetDataReader() As OdbcDataReader
        'Return a data reader object
        'the data reader object contains the last query 
        'This command only works with the ExecuteQueryDataReader function

        Try
            _lastError = ""
            Return _dReader
        Catch ex As Exception
            _lastError = ex.Message
            Return Nothing
        End Try
    End Function


    Public Function GetNextRowDr() As Boolean

        Try
            _lastError = ""
            Return _dReader.Read() '- Read does a move next automatically
        Catch ex As Exception
            _lastError = ex.Message
            Return False
        End Try

    End Function

    Public Function CloseDataReader() As Boolean
        'Closes the currently active data reader object, this action since
        ' only one reader should be in effect at any one time on an open database connection

        Try
            _lastError = ""
            ' A reader that was never created throws NullReferenceException. It is caught and
            ' reported as False with the message in _lastError.
            _dReader.Close()
            Return True
        Catch ex As Exception
            _lastError = ex.Message
            Return False
        End Try

    End Function

    Public Function GetColValueByPosDr(iCol As Integer) As String
        ' Returns a string representation of the data item in a column of the current record
        ' that is pointed to by a data reader object.
        Try
            _lastError = ""
            Return _dReader.GetValue(iCol).ToString

        Catch ex As Exception
            _lastError = ex.Message
            Return ""
        End Try

    End Function

    Public Function GetRowDelimDr(Optional sDelim As String = ",") As String
        'Returns a string that contains the entire row of data records from the
        'current recordset row, returns each value converted to string in the order
        'and position they are in the recordset.
        'Does not include the column names in this output.
        Try
            Dim sOutStr As String = ""
            Dim i As Integer = 0
            _lastError = ""
            ' loops through each column to get one line of data
            For i = 0 To _dReader.FieldCount - 1
                sOutStr = sOutStr & _dReader.GetValue(i).ToString & sDelim
            Next ' loop through the columns
            If sOutStr.Length > 0 Then sOutStr = sOutStr.Remove(sOutStr.Length - sDelim.Length)
            Return sOutStr
        Catch ex As Exception
            _lastError = ex.Message
            Return ""
        End Try

    End Function

    Public Function GetColCountDr() As Integer
        ' Returns the number of columns available in the recordset even if the recordset itself
        'is empty. If the recordset is empty and this function is called, it would be normal
        'for the call to return 0
        Return _dReader.FieldCount

    End Function

    Public Function GetRowCountDt() As Integer
        Return _iDtRows
    End Function

    Public Function GetColCountDt() As Integer
        Return _iDtColumns
    End Function


    Public Function GetRowValueByPosDt(iRow As Integer, iCol As Integer) As String
        Try
            Dim sOutStr As String = ""
            _lastError = ""
            ' "**ERROR" is a sentinel, so a stored value that is literally "**ERROR" can only be
            ' told apart by checking GetLastError. DBNull converts to an empty string.
            sOutStr = _dTable.Rows(iRow).Item(iCol).ToString

            Return sOutStr
        Catch ex As Exception
            _lastError = ex.Message
            Return "**ERROR"
        End Try

    End Function

    Public Function GetRowValueByNameDt(iRow As Integer, sColName As String) As String
        Try
            Dim sOutStr As String = ""
            _lastError = ""
            sOutStr = _dTable.Rows(iRow).Item(sColName).ToString

            Return sOutStr
        Catch ex As Exception
            _lastError = ex.Message
            Return "**ERROR"
        End Try

    End Function

    Public Function GetColValueByNameDr(sColName As String) As String
        Try
            Dim sOutStr As String = ""

            _lastError = ""
            'find the position of the column in the reader
            Dim iPos As Integer = GetColPosByNameDr(sColName.Trim)
            ' A missing name keeps the lookup's not-found message in _lastError.
            If iPos < 0 Then Return "**ERROR"

            sOutStr = _dReader.GetValue(iPos).ToString

            Return sOutStr

        Catch ex As Exception
            _lastError = ex.Message
            Return "**ERROR"
        End Try

    End Function

    Public Function GetColNamesDt(Optional sDelim As String = ",") As String
        ' REturns a list of the names of the columns in the current row.
        Try
            Dim sOutStr As String = ""
            _lastError = ""

            For Each col As DataColumn In _dTable.Columns
                sOutStr = sOutStr & col.ColumnName & sDelim
            Next

            If sOutStr.Length > 0 Then sOutStr = sOutStr.Remove(sOutStr.Length - sDelim.Length)
            Return sOutStr
        Catch ex As Exception
            _lastError = ex.Message
            Return ""
        End Try
    End Function

    Public Function GetColNamesDr(Optional sDelim As String = ",") As String
        ' REturns a list of the names of the columns in the current row.
        Try
            Dim sOutStr As String = ""
            Dim i As Integer = 0
            _lastError = ""
            For i = 0 To _dReader.FieldCount - 1
                sOutStr = sOutStr & _dReader.GetName(i) & sDelim
            Next
            If sOutStr.Length > 0 Then sOutStr = sOutStr.Remove(sOutStr.Length - sDelim.Length)
            Return sOutStr
        Catch ex As Exception
            _lastError = ex.Message
            Return ""
        End Try
    End Function

    Public Function GetColPosByNameDr(sFieldName As String) As Integer
        ' Return the position in the query columns for the datafield name in the parameter
        ' This is a 0 base  value
        ' If the dataFieldName is not found the function will return a -2

        Try
            Dim i As Integer = 0
            _lastError = ""
            For i = 0 To _dReader.FieldCount - 1
                ' The comparison ignores case and surrounding spaces, and the first matching
                ' column wins when names repeat. A miss returns -2 with the message in _lastError.
                If sFieldName.ToLower.Trim = _dReader.GetName(i).ToLower.Trim Then
                    Return i
                End If
            Next
            ' We didn't find the column name

            Throw New Exception(sFieldName & " was not found in the field list.")

        Catch ex As Exception
            _lastError = ex.Message
            Return -2
        End Try
    End Function

    Public Function GetRowDelimDt(iRow As Integer, Optional sDelim As String = ",") As String
        ' Return the entire row of the datatable as a string with all the fields
        ' delimited by the sDelim default to a comma. The row passed as a method parm
        ' is zero-index base row.
        Try
            Dim sOutStr As String = ""
            _lastError = ""
            For Each col As DataColumn In _dTable.Columns
                sOutStr = sOutStr & _dTable.Rows(iRow).Item(col.ColumnName) & sDelim
            Next
            If sOutStr.Length > 0 Then sOutStr = sOutStr.Remove(sOutStr.Length - sDelim.Length)
            Return sOutStr
        Catch ex As Exception
            _lastError = ex.Message
            Return ""
        End Try

    End Function

    Public Function ExecuteCommandNonQuery(sqlcommand As String) As Integer
        ' This method runs a SQL command directly against the database and makes no effort
        ' to handle the results. The number of records affected should be returned by this method.
        Try
            _lastError = ""
            If IsConnected() = False Then Throw New Exception("Database connection not open.")

            ' This is a prefix test on the upper-cased text, so "select" is refused in any case,
            ' but a SELECT with leading spaces passes.
            If sqlcommand.ToUpper.StartsWith("SELECT") Then Throw New Exception("SELECT queries are not allowed here.")

            ' The command runs on a separate ODBC connection built from the stored string, so the
            ' open connection is only checked for.
            Using conn As New OdbcConnection(_connectionString)
                conn.Open()
                Dim cmd As New OdbcCommand(sqlcommand, conn)

                ' ExecuteNonQuery returns the number of records affected by this SQL
                Dim iAnswer As Integer = cmd.ExecuteNonQuery()

                conn.Close()

                ' ExecuteNonQuery gives -1 for statements that change no rows, such as DDL. -2
                ' here always means this method failed.
                Return iAnswer
            End Using

        Catch ex As Exception
            _lastError = ex.Message
            Return -2
        End Try

    End Function

End Class
