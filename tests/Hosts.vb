' Makes each class under test, connected to its host here: the SQL Server stand-in (started once,
' on a free loopback port), PostgreSQL over ODBC, and PostgreSQL through the OLE DB stand-in.
Friend Module Hosts

    ''' <summary>
    ''' The SQL Server listener starts only when a test first reads Value, and only once for the
    ''' whole test run.
    ''' </summary>
    Private ReadOnly SqlServerPort As New Lazy(Of Integer)(AddressOf StartSqlServer)

    ''' <summary>
    ''' A VALUES list gives three fixed rows without needing any table in the database.
    ''' </summary>
    Public Const Rows As String = "SELECT id, name FROM (VALUES (1, 'ann'), (2, 'bob'), (3, 'cy')) AS t(id, name) ORDER BY id"

    ''' <summary>
    ''' Tests pass "wrong" as the password to provoke an authentication failure.
    ''' </summary>
    Public Function ConnectionString(kind As String, Optional password As String = "backend") As String
        Select Case kind
            Case "sqlserver"
                Return "Server=127.0.0.1," & SqlServerPort.Value & ";Database=backend;User ID=backend;Password=" & password
            Case "odbc"
                Return "Driver={PostgreSQL Unicode};Server=localhost;Port=5432;Database=backend;Uid=backend;Pwd=" & password
            Case Else
                ' The OLE DB classes map Data Source to the PostgreSQL host and drop the Provider
                ' key.
                Return "Provider=IBMDA400;Data Source=localhost;User ID=backend;Password=" & password
        End Select
    End Function

    Public Function NewDataAccess(kind As String) As Object
        Select Case kind
            Case "sqlserver"
                Return New SqlServerDataAccess()
            Case "odbc"
                Return New OdbcDataAccess()
            Case Else
                Return New OledbDataAccess()
        End Select
    End Function

    Public Function Connect(kind As String) As Object
        Dim db As Object = NewDataAccess(kind)
        Assert.True(db.OpenConnection(ConnectionString(kind)), db.GetLastError())
        Return db
    End Function

    Private Function StartSqlServer() As Integer
        ' Binding to port 0 lets the system choose a free port, which is read and then released
        ' for the server thread to bind.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        ' A background thread doesn't keep the test process alive when the tests end.
        Dim server As New Thread(Sub() SqlServer.Program.Main({port.ToString()})) With {.IsBackground = True}
        server.Start()
        ' The loop waits up to 100 tries of 100 ms, about ten seconds, for the listener to accept
        ' a connection.
        For attempt As Integer = 1 To 100
            Try
                Using client As New TcpClient("127.0.0.1", port)
                    Return port
                End Using
            Catch ex As SocketException
                Thread.Sleep(100)
            End Try
        Next
        Throw New InvalidOperationException("The SQL Server stand-in did not start.")
    End Function

End Module
