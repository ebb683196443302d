Imports System.Text
Imports System.Data.OleDb

''' <summary>
''' Wraps one stored connection string, one long-lived connection used by the data reader, and the
''' last data table or data reader produced. Methods report failure through their return value and
''' leave the message in _lastError.
''' </summary>
Public Class OledbDataAccess

    'Public Functions:
    '   SetConnectionString - Sets DB connection string
    '   OpenConnection - Open DB connection using the stored connection string
    '   OpenConnection(strConnString) - Open DB connection
    '   CloseConnection - Close DB connection
    '   IsConnected - returns true if connection to the database is active
    '   ExportRecordsToDelimFileDt - Exports the records in the data table to delimited file
    '   ExportRecordsToDelimFileDr - Exports the current record in the data reader to delimited
    '                                file
    '   QueryAndExportRecordsToDelimFileDr - Runs the query and exports the results to delimited 
    '                                        file
    '   QueryAndExportRecordsToDelimFileDt - Runs the query and exports the results to delimited
    '                                        file
    '   GetLastExportCount - Get the last export record count
    '   ExecuteQueryDataTable - Runs a SELECT query and populates a data table
    '   ExecuteCommandNonQuery - Runs a non-query SQL command (UPDATE, INSERT)
    '                            The function return value is the number of records affected
    '                            If < 0, then there was an error, which is stored in _lastError
    '   ExecuteQueryDataReader - Runs a SELECT query and stores the result in a data reader.
    '   GetDataTable - Returns the active data table object
    '   GetDataReader - Returns the active data reader object.
    '   GetDataConnection - Returns the current data connection object
    '   GetNextRowDr - Get next readable row
    '   CloseDataReader - Close and release the data reader object
    '   GetColValueByPosDr - Get the value of the specified column (by position) in the current 
    '                        record
    '   GetColValueByNameDr - Get the value of the specified column (by name) in the current row
    '   GetRowDelimDr - Get current row in the data reader as a delimited string
    '   GetColCountDr - Get number of columns in the datareader
    '   GetRowCountDt - Get the number of rows in the data table  
    '   GetColCountDt - Get number of columns in the data table
    '   GetRowValueByPosDt - Get value of column by row and column position (Col/Row) based
    '                        offset of 0
    '   GetRowValueByNameDt - Get value in column by row and column name
    '   GetColNamesDt - Get list of column names in a string, separated by delim
    '   GetColNamesDr - Get list of column names in a string, separated by delim
    '                   based on the default data reader.
    '   GetRowDelimDt - Get list of values in a row, separated by delmin
    '   GetColPosByNameDr - Get column position of the specified field name, based on the default
    '                       data reader. If the result = -2, then the column was not found.
    '   SetIbmiConnectionString - Build and set the connection string for IBMi (AS400)
    '                             access
    '   RunIbmiClCommand - Run the specified IBMi command from CL
    '   CallUSERCHECK - Call the USERCHECK program in the specified library to log in
    Friend _lastError As String  'Stores the last error message
    Friend _connectionString As String = ""

    ''' <summary>
    ''' Filled by ExecuteQueryDataTable and cleared by ExecuteQueryDataReader.
    ''' </summary>
    Friend _dTable As DataTable 'Data table to query data into
    Friend _iDtRows As Integer  'Number of rows in the table
    Friend _iDtColumns As Integer  'Number of columns in the table

    ''' <summary>
    ''' Set by ExecuteQueryDataReader on _conn. It stays open until CloseDataReader or
    ''' CloseConnection.
    ''' </summary>
    Friend _dReader As OleDbDataReader  'Active data reader to register the actual connection and at row pointer
    Friend _conn As OleDbConnection  'Connection object from which the datareader was created from
    Friend _cmd As OleDbCommand
    Friend _bConnectionOpen As Boolean = False 'Set to true if a connection to the database is active
    Friend _iLastExportCount As Integer  'Stores the last record count for an export
    Friend _connStringOledbIbmi As String = "Provider=IBMDA400;Persist Security Info=True;User ID=@@USERID;Password=@@PASSWORD;Data Source=@@SYSTEM;"

    'Return last error set in the class.
    Public Function GetLastError() As String
        Return Me._lastError
    End Function

    'Set the connection string
    Public Sub SetConnectionString(ByVal strConnString As String)
        Try

            'Clean up the last error
            Me._lastError = ""

            'Set the connection string
            Me._connectionString = strConnString
        Catch ex As Exception
            Me._lastError = ex.Message
        End Try
    End Sub
    Public Function OpenConnection() As Boolean
        Return OpenConnection("")
    End Function
    Public Function IsConnected() As Boolean
        Return _bConnectionOpen
    End Function

    'Open connection to the database
    Public Function OpenConnection(ByVal strConnString As String) As Boolean
        Try

            'Clean up the last error
            Me._lastError = ""

            'Set the connection string (if specified)
            If strConnString.Trim <> "" Then
                Me._connectionString = strConnString
            End If

            If Me._connectionString.Trim = "" Then
                Throw New System.Exception("No database connection string set.")
            End If

            'Close the previous connection, then create a new connection instance to the database
            'from the connection string
            If Me._conn IsNot Nothing Then Me._conn.Close()
            Me._conn = New OleDb.OleDbConnection()

            'Now open the connection.
            Me._conn.ConnectionString = Me._connectionString
            Me._conn.Open()
            Me._bConnectionOpen = True
            ' _lastError also holds success messages, so a non-empty value after this call does
            ' not mean failure. Rely on the return value.
            Me._lastError = "Connection opened successfully."

            Return True
        Catch ex As Exception
            Me._lastError = ex.Message
            Me._bConnectionOpen = False
            Return False
        End Try
    End Function

    'Close the database connection
    Public Function CloseConnection() As Boolean
        Try
            'Clean up the last error
            Me._lastError = ""

            'Close the database connection
            If Not IsNothing(Me._conn) Then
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

    'Query data from the database
    Public Function ExecuteQueryDataTable(ByVal sqlselect As String, Optional ByVal iStartRecord As Integer = 0, Optional ByVal iMaxRecords As Integer = 0) As Boolean
        Try
            'Clean up the last error
            Me._lastError = ""

            'Reset the data table
            Me._dTable = Nothing
            Me._iDtRows = 0
            Me._iDtColumns = 0

            'Ensure that the connection is open
            If Not Me.IsConnected Then
                Throw New System.Exception("Database connection not open.")
            End If

            'Ensure that the SQL starts with SELECT.
            If sqlselect.ToUpper.StartsWith("SELECT") = False Then
                Throw New System.Exception("Only SELECT queries can be run.")
            End If

            'Now execute the select query and populate a data table and return it
            Using connection As New System.Data.OleDb.OleDbConnection(Me._connectionString)
                connection.Open()
                Using adp As New System.Data.OleDb.OleDbDataAdapter(sqlselect, connection)
                    Dim dataTable As New System.Data.DataTable

                    'If the start record and max records are zero,
                    'then fill the data table with all records from the query.  Otherwise, use
                    'the iStartRecord and iMaxRecords 
                    If iStartRecord = 0 And iMaxRecords = 0 Then
                        adp.Fill(dataTable)
                    Else
                        ' With a start of 10 and a maximum of 5, rows 10 to 14 (zero-based) are
                        ' kept. A maximum of 0 with a nonzero start keeps every row from the start
                        ' onward. Rows before the start are still read from the result and
                        ' discarded.
                        adp.Fill(iStartRecord, iMaxRecords, dataTable)
                    End If

                    'Close the database connection.
                    adp.Dispose()
                    connection.Close()

                    'Now return the data table
                    Me._dTable = dataTable
                    ' Row and column counts are cached here for GetRowCountDt and GetColCountDt.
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

    'With doubleQuotes set, a value that holds the delimiter is written in double quotes, with
    'its own double quotes doubled, so it stays one field. Other values are written as they are.
    Private Function QuoteIfDelimited(ByVal sValue As String, ByVal delim As String, ByVal doubleQuotes As Boolean) As String
        If doubleQuotes AndAlso delim <> "" AndAlso sValue.Contains(delim) Then Return """" & sValue.Replace("""", """""") & """"
        Return sValue
    End Function

    Public Function ExportRecordsToDelimFileDt(ByVal outputFile As String, Optional ByVal delim As String = ",", _
                                               Optional ByVal replace As Boolean = False, _
                                               Optional ByVal removeLineFeeds As Boolean = True, _
                                               Optional ByVal doubleQuotes As Boolean = True, _
                                               Optional ByVal spaceBeforeDelim As Boolean = True, _
                                               Optional ByVal outputHeadings As Boolean = True) As Boolean
        Dim sbHeading As StringBuilder = New StringBuilder
        Dim sbData As StringBuilder = New StringBuilder
        Dim sSpaceBeforeDelim As String = ""
        Dim bForceAppend As Boolean = False

        Try
            'Clean up the last error
            Me._lastError = ""
            ' The count is reset first, so a failed export leaves it at 0.
            Me._iLastExportCount = 0

            ' With the defaults, the values A and B are written as "A ,B". The space goes before
            ' the delimiter, never after it.
            If spaceBeforeDelim = True Then
                sSpaceBeforeDelim = " "
            Else
                sSpaceBeforeDelim = ""
            End If

            With Me
                'Ensure that the output file is set
                If outputFile.Trim = "" Then
                    Throw New Exception("Output file must be specified.")
                End If

                If ._dTable Is Nothing Then
                    Throw New Exception("Data Table has no data. Export cancelled.")
                End If

                'If the file does not exist, then create it.

                'Check to see if the file exists
                If System.IO.File.Exists(outputFile) Then
                    bForceAppend = True
                    If replace = True Then
                        System.IO.File.Delete(outputFile)
                        bForceAppend = False
                    Else
                        'When the option is set not to replace, then append the lines
                    End If
                End If

                'Create a new delimited file and populate the data
                'First get the heading
                Dim i As Integer = 0
                If outputHeadings = True And bForceAppend = False Then
                    For iCol As Integer = 0 To ._dTable.Columns.Count - 1
                        If i = ._dTable.Columns.Count - 1 Then
                            'Last item
                            If removeLineFeeds = True Then
                                ' CRLF is replaced before CR and LF so that a pair becomes one
                                ' <CRLF> marker instead of <CR><LF>.
                                sbHeading.Append(QuoteIfDelimited(._dTable.Columns(iCol).ColumnName.Trim.Replace(vbCrLf, "<CRLF>").Replace(vbCr, "<CR>").Replace(vbLf, "<LF>"), delim, doubleQuotes))
                            Else
                                sbHeading.Append(QuoteIfDelimited(._dTable.Columns(iCol).ColumnName.Trim, delim, doubleQuotes))
                            End If
                        Else
                            'Not the last item, so add a delim after the column name
                            'Write to the file.
                            If removeLineFeeds = True Then
                                sbHeading.Append(QuoteIfDelimited(._dTable.Columns(iCol).ColumnName.Trim.Replace(vbCrLf, "<CRLF>").Replace(vbCr, "<CR>").Replace(vbLf, "<LF>"), delim, doubleQuotes) & sSpaceBeforeDelim & delim)
                            Else
                                sbHeading.Append(QuoteIfDelimited(._dTable.Columns(iCol).ColumnName.Trim, delim, doubleQuotes) & sSpaceBeforeDelim & delim)
                            End If
                        End If

                        i += 1
                    Next
                    sbHeading.AppendLine("")
                End If

                'Now get the data
                For Each dr As System.Data.DataRow In ._dTable.Rows
                    i = 0
                    For iCol As Integer = 0 To ._dTable.Columns.Count - 1
                        If i = ._dTable.Columns.Count - 1 Then
                            'Last item
                            If removeLineFeeds = True Then
                                sbData.Append(QuoteIfDelimited(dr(iCol).ToString.Replace(vbCrLf, "<CRLF>").Replace(vbCr, "<CR>").Replace(vbLf, "<LF>"), delim, doubleQuotes))
                            Else
                                sbData.Append(QuoteIfDelimited(dr(iCol).ToString, delim, doubleQuotes))
                            End If
                        Else
                            'Not the last item, so add a delim after the column name
                            'Write to the file.
                            If removeLineFeeds = True Then
                                sbData.Append(QuoteIfDelimited(dr(iCol).ToString.Replace(vbCrLf, "<CRLF>").Replace(vbCr, "<CR>").Replace(vbLf, "<LF>"), delim, doubleQuotes) & sSpaceBeforeDelim & delim)
                            Else
                                sbData.Append(QuoteIfDelimited(dr(iCol).ToString, delim, doubleQuotes) & sSpaceBeforeDelim & delim)
                            End If
                        End If
                        i += 1
                    Next
                    sbData.AppendLine("")
                Next

                'Write to the output file
                System.IO.File.AppendAllText(outputFile, sbHeading.ToString & sbData.ToString, System.Text.Encoding.UTF8)

                'Set the last export count
                Me._iLastExportCount = ._dTable.Rows.Count

            End With

            'Log the result
            Me._lastError = Me._dTable.Rows.Count & " rows were exported to delimited file " & outputFile
            Return True

        Catch ex As Exception
            Me._lastError = ex.Message
            Return False
        End Try

    End Function

    Public Function ExportRecordsToDelimFileDr(ByVal outputFile As String, Optional ByVal delim As String = ",", _
                                               Optional ByVal replace As Boolean = False, _
                                               Optional ByVal removeLineFeeds As Boolean = True, _
                                               Optional ByVal doubleQuotes As Boolean = True, _
                                               Optional ByVal spaceBeforeDelim As Boolean = True, _
                                               Optional ByVal outputHeadings As Boolean = True) As Boolean
        Dim sbHeading As StringBuilder = New StringBuilder
        Dim sbData As StringBuilder = New StringBuilder
        Dim sSpaceBeforeDelim As String = ""
        Dim iCtr As Integer = 0
        Dim bForceAppend As Boolean = False

        Try
            'Clean up the last error
            Me._lastError = ""
            ' The count is reset first, so a failed export leaves it at 0.
            Me._iLastExportCount = 0

            If spaceBeforeDelim = True Then
                sSpaceBeforeDelim = " "
            Else
                sSpaceBeforeDelim = ""
            End If

            With Me
                'Ensure that the output file is set
                If outputFile.Trim = "" Then
                    Throw New Exception("Output file must be specified.")
                End If

                If ._dReader Is Nothing Then
                    Throw New Exception("Data Reader has no data. Export cancelled.")
                End If

                'If the file does not exist, then create it.

                'Check to see if the file exists
                If System.IO.File.Exists(outputFile) Then
                    bForceAppend = True
                    If replace = True Then
                        System.IO.File.Delete(outputFile)
                        bForceAppend = False
                    Else
                        'When the option is set not to replace, then append the lines
                    End If
                End If

                'Create a new delimited file and populate the data
                'First get the heading
                Dim i As Integer = 0
                If outputHeadings = True And bForceAppend = False Then
                    For iCol As Integer = 0 To ._dReader.FieldCount - 1
                        If i = ._dReader.FieldCount - 1 Then
                            'Last item
                            If removeLineFeeds = True Then
                                sbHeading.Append(QuoteIfDelimited(._dReader.GetName(iCol).Trim.Replace(vbCrLf, "<CRLF>").Replace(vbCr, "<CR>").Replace(vbLf, "<LF>"), delim, doubleQuotes))
                            Else
                                sbHeading.Append(QuoteIfDelimited(._dReader.GetName(iCol).Trim, delim, doubleQuotes))
                            End If
                        Else
                            'Not the last item, so add a delim after the column name
                            'Write to the file.
                            If removeLineFeeds = True Then
                                sbHeading.Append(QuoteIfDelimited(._dReader.GetName(iCol).Trim.Replace(vbCrLf, "<CRLF>").Replace(vbCr, "<CR>").Replace(vbLf, "<LF>"), delim, doubleQuotes) & sSpaceBeforeDelim & delim)
                            Else
                                sbHeading.Append(QuoteIfDelimited(._dReader.GetName(iCol).Trim, delim, doubleQuotes) & sSpaceBeforeDelim & delim)
                            End If
                        End If

                        i += 1
                    Next
                    sbHeading.AppendLine("")
                End If

                'Now get the data
                While ._dReader.Read

                    i = 0
                    For iCol As Integer = 0 To ._dReader.FieldCount - 1
                        If i = ._dReader.FieldCount - 1 Then
                            'Last item
                            If removeLineFeeds = True Then
                                sbData.Append(QuoteIfDelimited(._dReader.GetValue(iCol).ToString.Replace(vbCrLf, "<CRLF>").Replace(vbCr, "<CR>").Replace(vbLf, "<LF>"), delim, doubleQuotes))
                            Else
                                sbData.Append(QuoteIfDelimited(._dReader.GetValue(iCol).ToString, delim, doubleQuotes))
                            End If
                        Else
                            'Not the last item, so add a delim after the column name
                            'Write to the file.
                            If removeLineFeeds = True Then
                                sbData.Append(QuoteIfDelimited(._dReader.GetValue(iCol).ToString.Replace(vbCrLf, "<CRLF>").Replace(vbCr, "<CR>").Replace(vbLf, "<LF>"), delim, doubleQuotes) & sSpaceBeforeDelim & delim)
                            Else
                                sbData.Append(QuoteIfDelimited(._dReader.GetValue(iCol).ToString, delim, doubleQuotes) & sSpaceBeforeDelim & delim)
                            End If
                        End If
                        i += 1
                    Next
                    sbData.AppendLine("")
                    iCtr = iCtr + 1
                End While

                'Write to the output file
                System.IO.File.AppendAllText(outputFile, sbHeading.ToString & sbData.ToString, System.Text.Encoding.UTF8)
                ' The count holds only the rows read here, not the total rows of the query.
                Me._iLastExportCount = iCtr

            End With

            'Log the result
            Me._lastError = iCtr & " rows were exported to delimited file " & outputFile
            Return True

        Catch ex As Exception
            Me._lastError = ex.Message
            Return False
        End Try

    End Function

    'Execute a query and export its results to a delimited file (DataReader version)
    Public Function QueryAndExportRecordsToDelimFileDr(ByVal sqlselect As String, ByVal outputFile As String, Optional ByVal delim As String = ",", _
                                                       Optional ByVal replace As Boolean = False, _
                                                       Optional ByVal removeLineFeeds As Boolean = True, _
                                                       Optional ByVal doubleQuotes As Boolean = True, _
                                                       Optional ByVal spaceBeforeDelim As Boolean = True, _
                                                       Optional ByVal outputHeadings As Boolean = True) As Boolean
        Try
            'Execute the query into the data reader
            Dim bQueryRc As Boolean = ExecuteQueryDataReader(sqlselect)

            'Error, then raise exception with the error message
            If bQueryRc = False Then
                ' The message from the query is folded into this one before the catch replaces
                ' _lastError with it.
                Throw New Exception("Query failed. Error: " & GetLastError())
            End If

            'Now export the records to a delimited file.
            Return ExportRecordsToDelimFileDr(outputFile, delim, replace, removeLineFeeds, doubleQuotes, spaceBeforeDelim, outputHeadings)

        Catch ex As Exception
            Me._lastError = ex.Message
            Return False
        End Try
    End Function

    'Execute a query and export its results to a delimited file (DataTable version)
    Public Function QueryAndExportRecordsToDelimFileDt(ByVal sqlselect As String, ByVal outputFile As String, Optional ByVal delim As String = ",", _
                                                       Optional ByVal replace As Boolean = False, _
                                                       Optional ByVal removeLineFeeds As Boolean = True, _
                                                       Optional ByVal doubleQuotes As Boolean = True, _
                                                       Optional ByVal spaceBeforeDelim As Boolean = True, _
                                                       Optional ByVal outputHeadings As Boolean = True) As Boolean
        Try
            'Execute the query into the data table
            Dim bQueryRc As Boolean = ExecuteQueryDataTable(sqlselect, 0, 0)

            'Error, then raise exception with the error message
            If bQueryRc = False Then
                ' The message from the query is folded into this one before the catch replaces
                ' _lastError with it.
                Throw New Exception("Query failed. Error: " & GetLastError())
            End If

            'Now export the records to a delimited file.
            Return ExportRecordsToDelimFileDt(outputFile, delim, replace, removeLineFeeds, doubleQuotes, spaceBeforeDelim, outputHeadings)

        Catch ex As Exception
            Me._lastError = ex.Message
            Return False
        End Try
    End Function

    'Get the last export count
    Public Function GetLastExportCount() As Integer

        Return Me._iLastExportCount

    End Function

    'Query data from the database
    Public Function ExecuteQueryDataReader(ByVal sqlselect As String) As Boolean
        Try
            'Clean up the last error
            Me._lastError = ""

            'Reset the data table
            Me._dTable = Nothing
            Me._iDtRows = 0
            Me._iDtColumns = 0

            'Ensure that the connection is open
            If Not Me.IsConnected Then
                Throw New System.Exception("Database connection not open.")
            End If

            'Ensure that the SQL starts with SELECT.
            If sqlselect.ToUpper.StartsWith("SELECT") = False Then
                Throw New System.Exception("Only SELECT queries can be run.")
            End If

            'Execute the SQL and store the data reader in the current connection, closing the
            'previous reader first.
            Me._cmd = Me._conn.CreateCommand()
            Me._cmd.CommandText = sqlselect
            If Me._dReader IsNot Nothing Then Me._dReader.Close()
            Me._dReader = Me._cmd.ExecuteReader()

            Return True
        Catch ex As Exception
            Me._lastError = ex.Message
            Return False
        End Try
    End Function

    'Get the data table object
    Public Function GetDataTable() As DataTable
        Try
            'Clean up the last error
            Me._lastError = ""

            Return Me._dTable
        Catch ex As Exception
            Me._lastError = ex.Message
            Return Nothing
        End Try
    End Function

    'Get the data reader object
    Public Function GetDataReader() As OleDbDataReader
        Try
            'Clean up the last error
            Me._lastError = ""

            Return Me._dReader
        Catch ex As Exception
            Me._lastError = ex.Message
            Return Nothing
        End Try
    End Function

    'Get the data connection object
    Public Function GetDataConnection() As OleDbConnection
        Try
            'Clean up the last error
            Me._lastError = ""

            Return Me._conn
        Catch ex As Exception
            Me._lastError = ex.Message
            Return Nothing
        End Try
    End Function


    'Get next row in the data reader
    Public Function GetNextRowDr() As Boolean
        Try
            'Clean up the last error
            Me._lastError = ""

            ' False means either the end of the data or an error, such as having no reader. Only a
            ' non-empty GetLastError separates the two.
            Return Me._dReader.Read

        Catch ex As Exception
            Me._lastError = ex.Message
            Return False
        End Try
    End Function

    'Close the data reader
    Public Function CloseDataReader() As Boolean
        Try
            'Clean up the last error
            Me._lastError = ""

            Me._dReader.Close()
            Return True
        Catch ex As Exception
            Me._lastError = ex.Message
            Return False
        End Try
    End Function

    'Get the value of the specified column (by position) in the current record
    'The iCol offset starts at 0.
    Public Function GetColValueByPosDr(ByVal iCol As Integer) As String
        Try
            'Clean up the last error
            Me._lastError = ""

            'Return the column value by position
            Return Me._dReader.GetValue(iCol).ToString

        Catch ex As Exception
            Me._lastError = ex.Message
            Return ""
        End Try
    End Function

    'Get the value of the current row in the data reader as a delimited string
    Public Function GetRowDelimDr(Optional ByVal sDelim As String = ",") As String
        Try
            Dim sRowText As String = ""
            Dim i As Integer = 0

            'Clean up the last error
            Me._lastError = ""

            For i = 0 To Me._dReader.FieldCount - 1
                sRowText = sRowText & Me._dReader.GetValue(i).ToString & sDelim
            Next

            'Remove the last trailing delim
            If sRowText.Length > 0 Then
                sRowText = sRowText.Remove(sRowText.Length - sDelim.Length)
            End If

            Return sRowText

        Catch ex As Exception
            Me._lastError = ex.Message
            Return ""
        End Try
    End Function

    'Get the number of columns in the data reader
    Public Function GetColCountDr() As Integer
        ' Unlike the other getters, this has no Try, so with no reader the exception reaches the
        ' caller.
        Return Me._dReader.FieldCount
    End Function

    'Get the number of rows in the data table  
    Public Function GetRowCountDt() As Integer
        'Return the row count in the data table
        Return Me._iDtRows
    End Function

    'Get the number of columns in the data table
    Public Function GetColCountDt() As Integer
        Return Me._iDtColumns
    End Function

    'Get value of column by row and column position (Col/Row) rows and columns are based offset
    'of 0
    Public Function GetRowValueByPosDt(ByVal iRow As Integer, ByVal iCol As Integer) As String
        Try

            'Initialize the return value
            Dim sReturn As String = ""

            'Clean up the last error
            Me._lastError = ""

            'Get the string value from the row.column object.
            sReturn = Me._dTable.Rows(iRow).Item(iCol).ToString

            Return sReturn
        Catch ex As Exception
            Me._lastError = ex.Message
            ' **ERROR cannot be told apart from a stored value with that text. Because _lastError
            ' is cleared first, a non-empty GetLastError afterwards is the reliable sign of
            ' failure.
            Return "**ERROR"
        End Try
    End Function
    'Get the string value from the row.column object.
    Public Function GetRowValueByNameDt(ByVal iRow As Integer, ByVal sColName As String) As String
        Try

            'Initialize the return value
            Dim sReturn As String = ""

            'Clean up the last error
            Me._lastError = ""

            'Get the string value from the row.column object.
            sReturn = Me._dTable.Rows(iRow).Item(sColName).ToString

            Return sReturn

        Catch ex As Exception
            Me._lastError = ex.Message
            Return "**ERROR"
        End Try
    End Function

    'Get the string value of the specified column for the current row in the data reader
    Public Function GetColValueByNameDr(ByVal sColName As String) As String
        Try

            'Initialize the return value
            Dim sReturn As String = ""

            'Clean up the last error
            Me._lastError = ""

            'Get the column positional value. A missing name keeps the lookup's not-found message.
            Dim iPos As Integer = GetColPosByNameDr(sColName.Trim)
            If iPos < 0 Then Return "**ERROR"

            'Get the col value
            sReturn = Me._dReader.GetValue(iPos).ToString

            Return sReturn

        Catch ex As Exception
            Me._lastError = ex.Message
            Return "**ERROR"
        End Try
    End Function

    'Get the column names in a data table
    Public Function GetColNamesDt(Optional ByVal sDelim As String = ",") As String
        Try

            Dim sReturn As String = ""

            'Clean up the last error
            Me._lastError = ""

            'Run through the datatable's columns to assemble the resulting string
            For Each col As DataColumn In Me._dTable.Columns
                sReturn = sReturn & col.ColumnName & sDelim
            Next

            'Remove the last trailing delim
            If sReturn.Length > 0 Then
                sReturn = sReturn.Remove(sReturn.Length - sDelim.Length)
            End If

            Return sReturn

        Catch ex As Exception
            Me._lastError = ex.Message
            Return ""
        End Try
    End Function

    'Get the column names in a data reader
    Public Function GetColNamesDr(Optional ByVal sDelim As String = ",") As String
        Try

            Dim sColNames As String = ""
            Dim i As Integer = 0

            'Clean up the last error
            Me._lastError = ""

            'Run through the datareader's columns to assemble the resulting string
            For i = 0 To Me._dReader.FieldCount - 1
                sColNames = sColNames & Me._dReader.GetName(i) & sDelim
            Next

            'Remove the last trailing delim
            If sColNames.Length > 0 Then
                sColNames = sColNames.Remove(sColNames.Length - sDelim.Length)
            End If

            Return sColNames

        Catch ex As Exception
            Me._lastError = ex.Message
            Return ""
        End Try
    End Function

    'Get the column number based on a field's name in the current data reader
    Public Function GetColPosByNameDr(ByVal sFieldName As String) As Integer
        Try

            Dim i As Integer = 0

            'Clean up the last error
            Me._lastError = ""

            'Loop through the column names to find a match
            For i = 0 To Me._dReader.FieldCount - 1
                ' The match ignores case and surrounding spaces. If two columns share a name, the
                ' first one wins.
                If sFieldName.ToLower.Trim = Me._dReader.GetName(i).ToLower.Trim Then
                    'A match was found.  Returns the column position immediately
                    Return i
                End If
            Next

            Throw New System.Exception(sFieldName & " was not found in the field list.")

        Catch ex As Exception
            Me._lastError = ex.Message
            ' -2 is returned both for a name that is not found and for a missing reader.
            Return -2
        End Try
    End Function

    'Get the specified row as a delimited string from the data table.
    Public Function GetRowDelimDt(ByVal iRow As Integer, Optional ByVal sDelim As String = ",") As String
        Try
            Dim sReturn As String = ""

            'Clean up the last error
            Me._lastError = ""

            'Get the values for each row and populate the return variable
            For Each col As DataColumn In Me._dTable.Columns
                sReturn = sReturn & Me._dTable.Rows(iRow).Item(col.ColumnName) & sDelim
            Next

            'Remove the last trailing delim from the variable
            If sReturn.Length > 0 Then
                sReturn = sReturn.Remove(sReturn.Length - sDelim.Length)
            End If
            Return sReturn

        Catch ex As Exception
            Me._lastError = ex.Message
            Return ""
        End Try
    End Function

    'Execute a non-select query
    Public Function ExecuteCommandNonQuery(ByVal sqlcommand As String) As Integer
        Try
            'Clean up the last error
            Me._lastError = ""

            'Ensure that the connection is open
            If Not Me.IsConnected Then
                Throw New System.Exception("Database connection not open.")
            End If

            'Ensure that the SQL does not start with SELECT.
            If sqlcommand.ToUpper.StartsWith("SELECT") = True Then
                Throw New System.Exception("SELECT queries are not allowed here.")
            End If

            Using connection As New System.Data.OleDb.OleDbConnection(Me._connectionString)
                connection.Open()

                Dim cmd As OleDbCommand = New OleDbCommand(sqlcommand, connection)
                Dim iRowsAffected As Integer = cmd.ExecuteNonQuery

                'Close the database connection.
                connection.Close()
                Return iRowsAffected
            End Using

        Catch ex As Exception
            Me._lastError = ex.Message

            'Set a return value = -2 to flag an error
            Return -2
        End Try
    End Function

    'Set an IBMI connection string
    Public Sub SetIbmiConnectionString(ByVal sSystem As String, ByVal sUserID As String, ByVal sPassword As String)
        Try
            'Clean up the last error
            Me._lastError = ""
            ' The template is copied before the placeholders are replaced, so later calls start
            ' from clean placeholders again. The new string takes effect at the next
            ' OpenConnection and in every method that opens its own connection.
            Me._connectionString = Me._connStringOledbIbmi

            Me._connectionString = Me._connectionString.Replace("@@SYSTEM", sSystem)
            Me._connectionString = Me._connectionString.Replace("@@USERID", sUserID)
            Me._connectionString = Me._connectionString.Replace("@@PASSWORD", sPassword)

        Catch ex As Exception
            Me._lastError = ex.Message
        End Try
    End Sub

    'Run an IBMi CL command and checks to see that it completes successfully
    Public Function RunIbmiClCommand(ByVal sCommandLine As String) As Boolean
        Dim sCL As String = ""
        Dim sCLlen As String = ""

        Try
            'Clean up the last error
            Me._lastError = ""

            Using connection As New System.Data.OleDb.OleDbConnection(Me._connectionString)
                connection.Open()
                Dim cmd As OleDbCommand = New OleDbCommand
                cmd.Connection = connection

                'Get the length of the CL command line.
                sCL = sCommandLine
                sCLlen = Format(sCL.Trim.Length, "0000000000.00000")
                sCL = sCL.Replace("'", "''")

                cmd.CommandType = CommandType.Text
                ' QCMDEXC takes the command text and its length as a decimal with five places, so
                ' the length is sent as a number such as 0000000016.00000. The length is measured
                ' before single quotes are doubled, because the server sees the unescaped text.
                ' For SNDMSG MSG('Hi') the length is 16, although the escaped literal in the SQL
                ' is longer.
                cmd.CommandText = "call qsys.qcmdexc('" & Trim(sCL) & "'," & Trim(sCLlen) & ")"

                'Execute the CL
                Dim iRetCode As Integer = cmd.ExecuteNonQuery

                'Close the connection and return the result to indicate that the CL command
                'was run successfully.
                connection.Close()
                ' Success is reported only when ExecuteNonQuery returns a nonzero count. Errors
                ' from the command itself arrive as exceptions and end in the catch with False.
                Return iRetCode <> 0
            End Using

        Catch ex As Exception
            Me._lastError = ex.Message
            Return False

        End Try
    End Function

    'Call USERCHECK to authenicate whether login credentials are OK
    Public Function CallUSERCHECK(ByVal sUser As String, ByVal sPassword As String, ByVal sLibrary As String) As Boolean
        Try
            'Clean up the last error
            Me._lastError = ""

            'Now open the connection.
            Using connection As New System.Data.OleDb.OleDbConnection(Me._connectionString)
                connection.Open()

                'Create the command object
                Dim cmd As OleDbCommand = New OleDbCommand
                cmd.Connection = connection

                'Set up the IUSER parameter
                cmd.Parameters.Add("IUSER", OleDbType.Char, 10)
                cmd.Parameters("IUSER").Direction = ParameterDirection.Input
                cmd.Parameters("IUSER").Value = sUser

                'Set up the IPASS parameter
                cmd.Parameters.Add("IPASS", OleDbType.Char, 50)
                cmd.Parameters("IPASS").Direction = ParameterDirection.Input
                cmd.Parameters("IPASS").Value = sPassword

                'Set up the ILIBRARY parameter
                cmd.Parameters.Add("ILIBRARY", OleDbType.Char, 10)
                cmd.Parameters("ILIBRARY").Direction = ParameterDirection.Input
                cmd.Parameters("ILIBRARY").Value = sLibrary

                'Set up the RTNVALID parameter (Integer)
                cmd.Parameters.Add("RTNVALID", OleDbType.Integer)
                cmd.Parameters("RTNVALID").Direction = ParameterDirection.Output
                'Set the initial value of the parameter.
                cmd.Parameters("RTNVALID").Value = 0

                cmd.CommandType = CommandType.StoredProcedure
                ' The library both qualifies the procedure name and is passed as ILIBRARY. For
                ' library MYLIB the call target is MYLIB.USERCHECK.
                cmd.CommandText = "@@LIBRARY.@@SPROCNAME"
                cmd.CommandText = cmd.CommandText.Replace("@@LIBRARY", sLibrary)
                cmd.CommandText = cmd.CommandText.Replace("@@SPROCNAME", "USERCHECK")

                cmd.ExecuteNonQuery()

                'Check results
                If cmd.Parameters("RTNVALID").Value = 0 Then
                    Throw New System.Exception("Error - Invalid login for user " & sUser)
                End If

                'Close the connection and return the result to indicate that the login
                'was checked successfully.
                connection.Close()
                Return True
            End Using

        Catch ex As Exception
            ' Every failure, including connection and procedure errors, is reported with this
            ' prefix.
            Me._lastError = "User login error: " & ex.Message
            Return False

        End Try
    End Function
End Class
