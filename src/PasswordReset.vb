' Creates, looks up and removes password-reset codes in web_PasswordReset for client or driver
' accounts, which are told apart by an accountType string. An account constructor generates a code
' not yet in the table, and Create inserts it with the server's current time. The code constructor
' loads a reset only while it is under a day old. Cleanup deletes every reset belonging to one
' account.
Imports System.Data.SqlClient

Public Class PasswordReset
    ''' <summary>
    ''' Set only by _Load. For an object built from an account, it keeps the default Date even after
    ''' Create.
    ''' </summary>
    Public ReadOnly Property dateCreated As Date

    Public Property accountType As String
    Public Property accountId As Integer
    Public Property code As String

    Public Shared Sub Cleanup(account As ClientAccount)
        _Cleanup("ClientAccount", account.id)
    End Sub
    Public Shared Sub Cleanup(account As DriverAccount)
        _Cleanup("DriverAccount", account.id)
    End Sub

    Public Sub New(code As String)
        ' Age is DATEDIFF in seconds divided by 86400 with integer division, so "< 1" keeps only
        ' codes under 86400 seconds old: 86399 seconds gives 0 and passes, while 86400 gives 1 and
        ' fails.
        Dim cmdText As String = "
            SELECT * FROM web_PasswordReset 
            WHERE code=@code AND DATEDIFF(S, dateCreated, GETDATE()) / 86400 < 1"

        Using sqlConnection As New SqlConnection(Database.ConnectionString)
            sqlConnection.Open()

            Dim sqlCommand As New SqlCommand(cmdText, sqlConnection)
            sqlCommand.Parameters.AddWithValue("code", code)
            Dim dReader As SqlDataReader = sqlCommand.ExecuteReader()

            If dReader.Read() Then
                _Load(dReader)
            Else
                ' A missing or expired code ends in ArgumentOutOfRangeException, so an object
                ' built here always holds a valid row.
                Throw New ArgumentOutOfRangeException()
            End If
        End Using
    End Sub
    Public Sub New(account As ClientAccount)
        accountType = "ClientAccount"
        accountId = account.id
        ' The code exists only in memory until Create runs.
        code = _GenerateUniqueCode()
    End Sub
    Public Sub New(account As DriverAccount)
        accountType = "DriverAccount"
        accountId = account.id
        code = _GenerateUniqueCode()
    End Sub
    Public Sub Create()
        Dim cmdText As String =
        "
            INSERT INTO web_PasswordReset (
                dateCreated, accountType, accountId, code)
            VALUES (
                GETDATE(), @accountType, @accountId, @code);"

        Using sqlConnection As New SqlConnection(Database.ConnectionString)
            sqlConnection.Open()

            Dim sqlCommand As New SqlCommand(cmdText, sqlConnection)

            sqlCommand.Parameters.AddWithValue("accountType", accountType)
            sqlCommand.Parameters.AddWithValue("accountId", accountId)
            sqlCommand.Parameters.AddWithValue("code", code)

            sqlCommand.ExecuteNonQuery()
        End Using
    End Sub
    ''' <summary>
    ''' Removes all reset rows of the account, whether expired or not.
    ''' </summary>
    Private Shared Sub _Cleanup(accountType As String, accountId As Integer)
        Dim cmdText As String = "
            DELETE FROM web_PasswordReset 
            WHERE accountType=@accountType AND accountId=@accountId"

        Using sqlConnection As New SqlConnection(Database.ConnectionString)
            sqlConnection.Open()

            Dim sqlCommand As New SqlCommand(cmdText, sqlConnection)

            sqlCommand.Parameters.AddWithValue("accountType", accountType)
            sqlCommand.Parameters.AddWithValue("accountId", accountId)

            sqlCommand.ExecuteNonQuery()
        End Using
    End Sub
    Private Function _GenerateUniqueCode() As String
        Dim result As String = ""

        Using sqlConnection As New SqlConnection(Database.ConnectionString)
            sqlConnection.Open()
            Dim cmdText As String = "SELECT COUNT(*) FROM web_PasswordReset WHERE code=@code"
            Dim sqlCommand As New SqlCommand(cmdText, sqlConnection)
            sqlCommand.Parameters.AddWithValue("code", "")

            ' Each attempt hashes a random 8-character password with a fresh salt and uses the
            ' Base64 form of the hash as the code. The loop repeats while COUNT(*) finds that code
            ' already stored. The plain password and the salt are discarded.
            Do
                Dim plain As String = Security.GeneratePassword(8)
                Dim salt As Byte() = Security.GenerateSalt()
                Dim hashed As Byte() = Security.Hash(plain, salt)

                result = Convert.ToBase64String(hashed)
                sqlCommand.Parameters("code").Value = result
            Loop While sqlCommand.ExecuteScalar() > 0
        End Using

        Return result
    End Function
    Private Sub _Load(dReader As SqlDataReader)
        _dateCreated = CDate(dReader.Item("dateCreated"))
        accountType = CStr(dReader.Item("accountType"))
        accountId = CInt(dReader.Item("accountId"))
        code = CStr(dReader.Item("code"))
    End Sub
End Class
