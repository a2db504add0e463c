' Writes an exception's full text to ErrorLog with the calling assembly's name and the current
' user. It returns the new row's ID, or 0 when logging fails. The one-argument overload uses the
' default connection string.
Imports System.Data.SqlClient

Public Class [Error]
    Public Shared Function Log(ex As Exception) As Integer
        Return [Error].Log(Database.ConnectionString, ex)
    End Function
    Public Shared Function Log(connectionString As String, ex As Exception) As Integer
        Dim sql As String = "
            INSERT INTO ErrorLog (
                dateLogged, source,
                message, username)
            VALUES (
                GETDATE(), @source,
                @message, @username);
            SELECT @@IDENTITY;"

        Try
            ' Frame 1 is whatever called this overload. When the call comes through the
            ' one-argument Log, that frame is the overload itself, so source becomes this
            ' assembly's name.
            Dim method As Reflection.MethodBase = New System.Diagnostics.StackTrace().GetFrame(1).GetMethod()
            Dim assem As Reflection.Assembly = method.ReflectedType.Assembly
            Dim source As String = assem.GetName().Name
            ' With no current user, an empty username is stored.
            Dim username As String = If(User.current IsNot Nothing, User.current.username, "")

            Using sqlConnect As New SqlConnection(connectionString)
                sqlConnect.Open()

                Dim sqlComm As New SqlCommand(sql, sqlConnect)
                With sqlComm.Parameters
                    .AddWithValue("message", ex.ToString)
                    .AddWithValue("source", source)
                    .AddWithValue("username", username)
                End With

                Return CInt(sqlComm.ExecuteScalar)
            End Using

        Catch e As Exception
            ' Any failure while logging is swallowed here and reported to the caller as 0.
            Return 0
        End Try
    End Function
End Class
