' OledbDataAccess's IBM i calls, on the IBM i stand-in in stubs/ibmi.sql.
Public Class IbmiTests

    ''' <summary>
    ''' Only the connection template is filled; no connection is opened here.
    ''' </summary>
    Private Shared Function Ibmi() As OledbDataAccess
        Dim db As New OledbDataAccess()
        db.SetIbmiConnectionString("localhost", "backend", "backend")
        Return db
    End Function

    <Fact>
    Public Sub FillsTheConnectionTemplate()
        Dim db As OledbDataAccess = Ibmi()
        Assert.True(db.OpenConnection(), db.GetLastError())
        ' The template is filled in this exact key order, and Provider and Persist Security Info
        ' stay in the text as given.
        Assert.Equal("Provider=IBMDA400;Persist Security Info=True;User ID=backend;Password=backend;Data Source=localhost;",
                     db.GetDataConnection().ConnectionString)
    End Sub

    <Fact>
    Public Sub RunsClCommands()
        Dim db As OledbDataAccess = Ibmi()
        Dim command As String = "SNDMSG MSG('Hi') TOUSR(QSYSOPR)"
        ' No connection is open yet, so RunIbmiClCommand must manage its own, and the command text
        ' is expected as the latest row of qsys.cmdlog.
        Assert.True(db.RunIbmiClCommand(command), db.GetLastError())
        Assert.True(db.OpenConnection())
        Assert.True(db.ExecuteQueryDataTable("SELECT command FROM qsys.cmdlog ORDER BY id DESC LIMIT 1"))
        Assert.Equal(command, db.GetRowValueByPosDt(0, 0))

        Assert.False(db.RunIbmiClCommand(" "))
        ' A blank command fails with an error text that mentions blank.
        Assert.Contains("blank", db.GetLastError())
    End Sub

    <Fact>
    Public Sub ChecksUserLogins()
        Dim db As OledbDataAccess = Ibmi()
        Assert.True(db.CallUSERCHECK("APPUSER", "APPPASS", "APPLIB"), db.GetLastError())
        Assert.False(db.CallUSERCHECK("APPUSER", "wrong", "APPLIB"))
        ' A rejected login returns False and puts the check's message, naming the user, into
        ' GetLastError.
        Assert.Equal("User login error: Error - Invalid login for user APPUSER", db.GetLastError())
    End Sub

End Class
