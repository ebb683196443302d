' Stand-in for System.Data.OleDb, which works on Windows only: just the members OledbDataAccess
' calls, each handing its work on to Npgsql, so PostgreSQL answers in place of the OLE DB provider.
' In the connection string Data Source names the PostgreSQL host, User ID and Password pass through,
' and Provider and Persist Security Info are ignored.
Namespace Global.System.Data.OleDb

    Public Enum OleDbType
        [Integer] = 3
        [Char] = 129
    End Enum

    Public Class OleDbConnection
        Implements IDisposable

        Friend ReadOnly Npgsql As New NpgsqlConnection()
        Private _connectionString As String = ""

        Public Sub New()
        End Sub

        Public Sub New(connectionString As String)
            Me.ConnectionString = connectionString
        End Sub

        Public Property ConnectionString As String
            Get
                Return _connectionString
            End Get
            Set(value As String)
                Dim given As New Common.DbConnectionStringBuilder() With {.ConnectionString = value}
                Dim target As New NpgsqlConnectionStringBuilder()
                For Each key As String In given.Keys
                    Select Case key.ToLowerInvariant()
                        Case "provider", "persist security info"
                        Case "data source"
                            target.Host = given(key)
                        Case Else
                            target(key) = given(key)
                    End Select
                Next
                Npgsql.ConnectionString = target.ConnectionString
                _connectionString = value
            End Set
        End Property

        Public Sub Open()
            Npgsql.Open()
        End Sub

        Public Sub Close()
            Npgsql.Close()
        End Sub

        Public Function CreateCommand() As OleDbCommand
            Return New OleDbCommand("", Me)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Npgsql.Dispose()
        End Sub
    End Class

    Public Class OleDbCommand
        Friend ReadOnly Npgsql As New NpgsqlCommand()
        Private _connection As OleDbConnection

        Public Sub New()
            Parameters = New OleDbParameterCollection(Npgsql.Parameters)
        End Sub

        Public Sub New(commandText As String, connection As OleDbConnection)
            Me.New()
            Me.CommandText = commandText
            Me.Connection = connection
        End Sub

        Public ReadOnly Property Parameters As OleDbParameterCollection

        Public Property Connection As OleDbConnection
            Get
                Return _connection
            End Get
            Set(value As OleDbConnection)
                _connection = value
                ' Setting Nothing throws here, because value.Npgsql is read at once, whereas
                ' System.Data.OleDb's OleDbCommand accepts a null connection.
                Npgsql.Connection = value.Npgsql
            End Set
        End Property

        Public Property CommandText As String
            Get
                Return Npgsql.CommandText
            End Get
            Set(value As String)
                Npgsql.CommandText = value
            End Set
        End Property

        Public Property CommandType As CommandType
            Get
                Return Npgsql.CommandType
            End Get
            Set(value As CommandType)
                Npgsql.CommandType = value
            End Set
        End Property

        Public Function ExecuteNonQuery() As Integer
            Return Npgsql.ExecuteNonQuery()
        End Function

        Public Function ExecuteReader() As OleDbDataReader
            Return New OleDbDataReader(Npgsql.ExecuteReader())
        End Function
    End Class

    Public Class OleDbParameterCollection
        Private ReadOnly _parameters As NpgsqlParameterCollection

        Friend Sub New(parameters As NpgsqlParameterCollection)
            _parameters = parameters
        End Sub

        Public Function Add(name As String, type As OleDbType) As NpgsqlParameter
            Return Add(name, type, 0)
        End Function

        Public Function Add(name As String, type As OleDbType, size As Integer) As NpgsqlParameter
            ' Every type other than Char becomes an Npgsql integer, and the caller gets Npgsql's
            ' parameter back, unlike System.Data.OleDb, where the parameter keeps the OleDbType it
            ' was given and is an OleDbParameter.
            Return _parameters.Add(name, If(type = OleDbType.Char, NpgsqlDbType.Char, NpgsqlDbType.Integer), size)
        End Function

        Default Public ReadOnly Property Item(name As String) As NpgsqlParameter
            Get
                Return _parameters(name)
            End Get
        End Property
    End Class

    Public Class OleDbDataReader
        Private ReadOnly _reader As NpgsqlDataReader

        Friend Sub New(reader As NpgsqlDataReader)
            _reader = reader
        End Sub

        Public ReadOnly Property FieldCount As Integer
            Get
                Return _reader.FieldCount
            End Get
        End Property

        Public Function Read() As Boolean
            Return _reader.Read()
        End Function

        Public Function GetName(ordinal As Integer) As String
            Return _reader.GetName(ordinal)
        End Function

        Public Function GetValue(ordinal As Integer) As Object
            Return _reader.GetValue(ordinal)
        End Function

        Public Sub Close()
            _reader.Close()
        End Sub
    End Class

    Public Class OleDbDataAdapter
        Implements IDisposable

        Private ReadOnly _adapter As NpgsqlDataAdapter

        Public Sub New(selectCommandText As String, connection As OleDbConnection)
            _adapter = New NpgsqlDataAdapter(selectCommandText, connection.Npgsql)
        End Sub

        Public Function Fill(table As DataTable) As Integer
            Return _adapter.Fill(table)
        End Function

        Public Function Fill(startRecord As Integer, maxRecords As Integer, table As DataTable) As Integer
            Return _adapter.Fill(startRecord, maxRecords, table)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            _adapter.Dispose()
        End Sub
    End Class

End Namespace
