''' <summary>
''' Checks that Error.Log writes the exception's message and the signed-in user's name to ErrorLog
''' and returns a rising row id, and that it returns zero rather than throwing when the server
''' cannot be reached.
''' </summary>
Public Class ErrorLogTests
    <Fact>
    Public Sub LogWritesARowAndReturnsItsId()
        SignIn(41)
        Dim id = [Error].Log(New InvalidOperationException("disk full on unit 7"))

        Assert.True(id > 0)
        Assert.Contains("disk full on unit 7", CStr(Scalar("SELECT message FROM ErrorLog WHERE id=@id", "id", id)))
        Assert.Equal("tester41", CStr(Scalar("SELECT username FROM ErrorLog WHERE id=@id", "id", id)))
        Assert.True(id < [Error].Log(New Exception("second")))
    End Sub

    <Fact>
    Public Sub LogReturnsZeroWhenTheServerCannotBeReached()
        Dim closedPort = "Data Source=127.0.0.1,1;Initial Catalog=Logic;User ID=logic;Password=logic;Connect Timeout=3"
        Assert.Equal(0, [Error].Log(closedPort, New Exception("lost")))
    End Sub
End Class
