' Stand-in for SQL Server, which can't be had here: a console program that listens on 127.0.0.1 at
' the port given as its argument, one thread per client, and speaks just the TDS that
' System.Data.SqlClient uses with Encrypt=false: pre-login (no encryption), login, SQL batches and
' attention. Each login's user, password and database open a PostgreSQL connection on localhost
' through Npgsql, and each batch runs there. Result columns go back as nvarchar text in
' PostgreSQL's own text form (NULL stays NULL), and PostgreSQL's errors as error tokens.
Public Module Program

    Public Sub Main(args As String())
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Do
            Dim session As New TdsSession(listener.AcceptTcpClient())
            Dim worker As New Thread(AddressOf session.Run) With {.IsBackground = True}
            worker.Start()
        Loop
    End Sub

End Module

Public Class TdsSession
    Private Const PreLogin As Byte = &H12, Login7 As Byte = &H10, SqlBatch As Byte = &H1, Attention As Byte = &H6
    Private Const DoneMore As Short = &H1, DoneError As Short = &H2, DoneCount As Short = &H10, DoneAttention As Short = &H20

    Private ReadOnly _client As TcpClient
    Private ReadOnly _stream As NetworkStream
    Private _packetSize As Integer = 4096
    Private _postgres As NpgsqlConnection

    Public Sub New(client As TcpClient)
        _client = client
        _stream = client.GetStream()
    End Sub

    Public Sub Run()
        Try
            Dim type As Byte
            Dim message As Byte() = Nothing
            Do While ReadMessage(type, message)
                Dim reply As New MemoryStream()
                Dim w As New BinaryWriter(reply)
                Select Case type
                    Case PreLogin
                        WritePreLoginReply(w)
                    Case Login7
                        Login(message, w)
                    Case SqlBatch
                        Batch(message, w)
                    Case Attention
                        WriteDone(w, DoneAttention, 0)
                End Select
                Send(reply.ToArray())
            Loop
        Catch ex As IOException
            ' The client went away.
        Finally
            _postgres?.Dispose()
            _client.Dispose()
        End Try
    End Sub

    ' A message is one or more packets: an 8-byte header (type, status, big-endian length, ...)
    ' and a payload. Status bit 1 marks the last packet.
    Private Function ReadMessage(ByRef type As Byte, ByRef message As Byte()) As Boolean
        Dim payload As New MemoryStream()
        Dim header(7) As Byte
        Do
            If Not ReadFully(header) Then Return False
            type = header(0)
            Dim body((header(2) * 256 + header(3)) - 9) As Byte
            If Not ReadFully(body) Then Return False
            payload.Write(body, 0, body.Length)
        Loop Until (header(1) And 1) = 1
        message = payload.ToArray()
        Return True
    End Function

    Private Function ReadFully(buffer As Byte()) As Boolean
        Dim done As Integer = 0
        Do While done < buffer.Length
            Dim n As Integer = _stream.Read(buffer, done, buffer.Length - done)
            If n = 0 Then Return False
            done += n
        Loop
        Return True
    End Function

    ' Replies go back as tabular-result packets no larger than the packet size.
    Private Sub Send(reply As Byte())
        Dim offset As Integer = 0
        Dim packetId As Integer = 1
        Do
            Dim size As Integer = Math.Min(_packetSize - 8, reply.Length - offset)
            Dim last As Boolean = offset + size = reply.Length
            Dim length As Integer = size + 8
            Dim header As Byte() = {4, If(last, 1, 0), CByte(length >> 8), CByte(length And &HFF), 0, 0, CByte(packetId Mod 256), 0}
            _stream.Write(header, 0, 8)
            _stream.Write(reply, offset, size)
            offset += size
            packetId += 1
        Loop Until offset = reply.Length
    End Sub

    ' Options VERSION, ENCRYPTION (2: not supported) and INSTOPT, then their data.
    Private Shared Sub WritePreLoginReply(w As BinaryWriter)
        w.Write(New Byte() {0, 0, 16, 0, 6, 1, 0, 22, 0, 1, 2, 0, 23, 0, 1, &HFF})
        w.Write(New Byte() {16, 0, 0, 0, 0, 0, 2, 0})
    End Sub

    Private Sub Login(message As Byte(), w As BinaryWriter)
        Dim requestedPacketSize As Integer = BitConverter.ToInt32(message, 8)
        Dim target As New NpgsqlConnectionStringBuilder() With {
            .Host = "localhost",
            .Username = LoginField(message, 40),
            .Password = LoginPassword(message)}
        Dim database As String = LoginField(message, 68)
        If database <> "" Then target.Database = database
        Try
            _postgres = New NpgsqlConnection(target.ConnectionString)
            _postgres.Open()
        Catch ex As Exception
            _postgres = Nothing
            WriteError(w, 18456, 14, ex.Message)
            WriteDone(w, DoneError, 0)
            Return
        End Try
        WriteToken(w, &HAD, Sub(t)
                                 t.Write(CByte(1))
                                 t.Write(New Byte() {&H74, 0, 0, 4})
                                 WriteBVarChar(t, "PostgreSQL")
                                 t.Write(New Byte() {16, 0, 0, 0})
                             End Sub)
        WriteToken(w, &HE3, Sub(t)
                                 t.Write(CByte(4))
                                 WriteBVarChar(t, requestedPacketSize.ToString())
                                 WriteBVarChar(t, _packetSize.ToString())
                             End Sub)
        WriteDone(w, 0, 0)
        _packetSize = requestedPacketSize
    End Sub

    ' A LOGIN7 field is an offset and a character count at a fixed place in the message.
    Private Shared Function LoginField(message As Byte(), at As Integer) As String
        Return Encoding.Unicode.GetString(message, BitConverter.ToUInt16(message, at), BitConverter.ToUInt16(message, at + 2) * 2)
    End Function

    ' The password's bytes come with their nibbles swapped and then XORed with &HA5.
    Private Shared Function LoginPassword(message As Byte()) As String
        Dim start As Integer = BitConverter.ToUInt16(message, 44)
        Dim bytes(BitConverter.ToUInt16(message, 46) * 2 - 1) As Byte
        For i As Integer = 0 To bytes.Length - 1
            Dim b As Integer = message(start + i) Xor &HA5
            bytes(i) = CByte(((b << 4) Or (b >> 4)) And &HFF)
        Next
        Return Encoding.Unicode.GetString(bytes)
    End Function

    ' A batch is the ALL_HEADERS block (its first four bytes give its length), then the SQL text.
    Private Sub Batch(message As Byte(), w As BinaryWriter)
        Dim headersLength As Integer = BitConverter.ToInt32(message, 0)
        Dim sql As String = Encoding.Unicode.GetString(message, headersLength, message.Length - headersLength)
        Try
            Dim affected As Integer
            Using command As New NpgsqlCommand(sql, _postgres) With {.AllResultTypesAreUnknown = True},
                  reader As NpgsqlDataReader = command.ExecuteReader()
                Do
                    If reader.FieldCount > 0 Then
                        WriteColumns(w, reader)
                        Dim rows As Integer = 0
                        Do While reader.Read()
                            Dim values(reader.FieldCount - 1) As Object
                            reader.GetValues(values)
                            w.Write(CByte(&HD1))
                            For Each value As Object In values
                                WritePlpText(w, TryCast(value, String))
                            Next
                            rows += 1
                        Loop
                        WriteDone(w, DoneMore Or DoneCount, rows)
                    End If
                Loop While reader.NextResult()
                reader.Close()
                affected = reader.RecordsAffected
            End Using
            WriteDone(w, If(affected >= 0, DoneCount, 0), Math.Max(affected, 0))
        Catch ex As Exception
            WriteError(w, 50000, 16, ex.Message)
            WriteDone(w, DoneError, 0)
        End Try
    End Sub

    ' Every column is a nullable nvarchar(max) with a Latin1 collation.
    Private Shared Sub WriteColumns(w As BinaryWriter, reader As NpgsqlDataReader)
        w.Write(CByte(&H81))
        w.Write(CUShort(reader.FieldCount))
        For i As Integer = 0 To reader.FieldCount - 1
            w.Write(0UI)
            w.Write(CUShort(1))
            w.Write(CByte(&HE7))
            w.Write(UShort.MaxValue)
            w.Write(New Byte() {9, 4, &HD0, 0, &H34})
            WriteBVarChar(w, reader.GetName(i))
        Next
    End Sub

    ' Partly length-prefixed data: the total length (all ones for NULL), one chunk, a zero chunk.
    Private Shared Sub WritePlpText(w As BinaryWriter, value As String)
        If value Is Nothing Then
            w.Write(ULong.MaxValue)
            Return
        End If
        Dim bytes As Byte() = Encoding.Unicode.GetBytes(value)
        w.Write(CULng(bytes.Length))
        If bytes.Length > 0 Then
            w.Write(bytes.Length)
            w.Write(bytes)
        End If
        w.Write(0)
    End Sub

    Private Shared Sub WriteError(w As BinaryWriter, number As Integer, severity As Byte, text As String)
        WriteToken(w, &HAA, Sub(t)
                                 t.Write(number)
                                 t.Write(CByte(1))
                                 t.Write(severity)
                                 t.Write(CUShort(text.Length))
                                 t.Write(Encoding.Unicode.GetBytes(text))
                                 WriteBVarChar(t, "PostgreSQL")
                                 WriteBVarChar(t, "")
                                 t.Write(1)
                             End Sub)
    End Sub

    Private Shared Sub WriteDone(w As BinaryWriter, status As Short, rows As Long)
        w.Write(CByte(&HFD))
        w.Write(status)
        w.Write(CShort(0))
        w.Write(rows)
    End Sub

    ' A token whose body is preceded by its length in bytes.
    Private Shared Sub WriteToken(w As BinaryWriter, token As Byte, body As Action(Of BinaryWriter))
        Dim buffer As New MemoryStream()
        body(New BinaryWriter(buffer))
        w.Write(token)
        w.Write(CUShort(buffer.Length))
        w.Write(buffer.ToArray())
    End Sub

    Private Shared Sub WriteBVarChar(w As BinaryWriter, text As String)
        w.Write(CByte(text.Length))
        w.Write(Encoding.Unicode.GetBytes(text))
    End Sub

End Class
