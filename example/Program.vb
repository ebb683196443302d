' Runs one query through the chosen class, prints its rows and exports them to a delimited file:
' dotnet run --project example -- <sqlserver|odbc|oledb> "<connection string>" "<select>" <output file>
Module Program

    Function Main(args As String()) As Integer
        Dim db As Object = Nothing
        If args.Length = 4 Then
            Select Case args(0)
                Case "sqlserver"
                    db = New SqlServerDataAccess()
                Case "odbc"
                    db = New OdbcDataAccess()
                Case "oledb"
                    db = New OledbDataAccess()
            End Select
        End If
        If db Is Nothing Then
            Console.Error.WriteLine("usage: <sqlserver|odbc|oledb> ""<connection string>"" ""<select>"" <output file>")
            Return 2
        End If

        If Not db.OpenConnection(args(1)) OrElse Not db.ExecuteQueryDataTable(args(2)) Then
            Console.Error.WriteLine(CStr(db.GetLastError()))
            Return 1
        End If
        For row As Integer = 0 To db.GetRowCountDt() - 1
            Console.WriteLine(CStr(db.GetRowDelimDt(row)))
        Next
        Dim exported As Boolean = db.ExportRecordsToDelimFileDt(args(3))
        Console.WriteLine(CStr(db.GetLastError()))
        db.CloseConnection()
        Return If(exported, 0, 1)
    End Function

End Module
