' Represents a driver account stored in the web_DriverAccount SQL Server table, loaded by id, by
' email, or by email and password. The password path fetches the stored salt, hashes the given
' password with it, and matches on email plus hash. On a match it stamps dateLastLogin and adds a
' web_Logins row on the same connection. Save picks Create or Update by whether id is still 0, and
' both fill their parameters through _FillSaveParameters. ChangePassword writes a fresh salt and
' hash for the current id, then calls PasswordReset.Cleanup; every operation opens its own
' connection from ConnectionString.
Imports System.Data.SqlClient

Public Class DriverAccount

    ''' <summary>
    ''' Stays 0 until a constructor loads a row or Create assigns the new identity; Save relies on
    ''' this to choose between insert and update.
    ''' </summary>
    Public ReadOnly Property id As Integer
    Public ReadOnly Property dateCreated As Date
    ''' <summary>
    ''' Left as Nothing when the column is DBNull, which _Load checks explicitly.
    ''' </summary>
    Public ReadOnly Property dateLastLogin As Date? = Nothing

    Public Property nameFirst As String
    Public Property nameMiddle As String = ""
    Public Property nameLast As String
    Public Property nameSuffix As String = ""
    ''' <summary>
    ''' Example: Lee, Ann, B and Jr give "Lee, Ann B, Jr"; an empty suffix has Length 0, which If
    ''' treats as False, giving "Lee, Ann B".
    ''' </summary>
    Public ReadOnly Property nameFull As String
        Get
            Return nameLast & ", " & nameFirst & " " & nameMiddle &
                    If(nameSuffix.Length, ", " & nameSuffix, "")
        End Get
    End Property
    Public Property social As String = ""
    Public Property dateBirth As Date = NullDate

    Public Property email As String
    Public Property phone As String


    ''' <summary>
    ''' Builds an unsaved account with id 0, to be filled in and then saved.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(userId As Integer)
        Dim sql As String = "
            SELECT * FROM web_DriverAccount
            WHERE id=@userId;"

        Using conn As New SqlConnection(ConnectionString)
            conn.Open()

            Dim cmd As New SqlCommand(sql, conn)
            cmd.Parameters.AddWithValue("userId", userId)

            Dim dReader As SqlDataReader = cmd.ExecuteReader()
            ' Only the first matching row is read; the lookup constructors all signal a miss with
            ' this same exception type.
            If dReader.Read() Then
                _Load(dReader)
            Else
                ' Indicate that the user couldn't be found
                Throw New ArgumentOutOfRangeException()
            End If
        End Using
    End Sub

    Public Sub New(email As String)
        Dim sql As String = "
            SELECT * FROM web_DriverAccount
            WHERE email=@email"

        Using conn As New SqlConnection(ConnectionString)
            conn.Open()

            Dim cmd As New SqlCommand(sql, conn)
            cmd.Parameters.AddWithValue("email", email)

            Dim dReader As SqlDataReader = cmd.ExecuteReader()
            If dReader.Read() Then
                _Load(dReader)
            Else
                ' Indicate that the user couldn't be found
                Throw New ArgumentOutOfRangeException()
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Fails with ArgumentOutOfRangeException in three places: no usable salt, Security.Hash
    ''' returning Nothing, or no row matching both email and hash.
    ''' </summary>
    Public Sub New(email As String, password As String)
        ' Get the salt stored for this email
        Dim salt As Byte() = _GetUserSalt(email)
        ' Nothing when no row matches the e-mail, or when its salt is NULL (no password set yet).
        If salt Is Nothing Then ' Indicates that the user doesn't exist
            Throw New ArgumentOutOfRangeException()
        End If

        ' Check in Database by hashing provided password with user's salt
        ' that the email and password combination is correct.
        Dim hash As Byte() = Security.Hash(password, salt)
        If hash Is Nothing Then ' Indicates that the password was invalid
            Throw New ArgumentOutOfRangeException()
        End If

        Dim sql As String = "
            SELECT * FROM web_DriverAccount
            WHERE email=@email AND passwordHash=@hash"

        ' Update the last time a user has logged in and log the login
        Dim sqlUpdate As String = "
            UPDATE web_DriverAccount SET dateLastLogin=GETDATE() WHERE id=@userId
            INSERT INTO web_Logins (type,accountId,dateLogged) VALUES ('driver',@userId,GETDATE())"

        Using conn As New SqlConnection(ConnectionString)
            conn.Open()

            Dim cmd As New SqlCommand(sql, conn)
            cmd.Parameters.AddWithValue("email", email)
            cmd.Parameters.AddWithValue("hash", hash)

            Dim dReader As SqlDataReader = cmd.ExecuteReader()
            If dReader.Read() Then
                _Load(dReader)
            Else
                ' Indicate that the user couldn't be found
                Throw New ArgumentOutOfRangeException()
            End If
            ' The reader must be closed before the same connection runs another command, since by
            ' default a connection allows one open reader at a time.
            dReader.Close()

            ' Update with user's id we just got from the query
            cmd.CommandText = sqlUpdate
            ' The email and hash parameters stay on the command unused; both statements in the
            ' batch share @userId, now the loaded row's id.
            cmd.Parameters.AddWithValue("userId", id)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' The row is found by id, so the account must already be loaded or created; a new salt is
    ''' generated on every call.
    ''' </summary>
    Public Sub ChangePassword(password As String)
        Dim salt As Byte() = Security.GenerateSalt()
        Dim hash As Byte() = Security.Hash(password, salt)

        ' Update the user information in the database
        Dim sql As String = "
            UPDATE web_DriverAccount
            SET passwordHash=@hash, passwordSalt=@salt
            WHERE id=@userId"
        Using conn As New SqlConnection(ConnectionString)
            conn.Open()

            Dim cmd As New SqlCommand(sql, conn)
            cmd.Parameters.AddWithValue("userId", id)
            cmd.Parameters.AddWithValue("hash", hash)
            cmd.Parameters.AddWithValue("salt", salt)

            cmd.ExecuteNonQuery()
        End Using

        ' Remove any password resets since there is a new password.
        PasswordReset.Cleanup(Me)
    End Sub

    Public Sub Create()
        Dim sqlCheck As String = "
            SELECT COUNT(id) FROM web_DriverAccount
            WHERE email=@email;"
        Dim sqlInsert As String = "
            INSERT INTO web_driverAccount (
                dateCreated, 
                nameFirst, nameMiddle, nameLast, nameSuffix,
                social, dateBirth, email, phone)
            VALUES (
                GETDATE(), 
                @nameFirst, @nameMiddle, @nameLast, @nameSuffix,
                @social, @dateBirth, @email, @phone);
            SELECT @@IDENTITY;"

        Using conn As New SqlConnection(ConnectionString)
            conn.Open()

            ' Check that the user isn't in the database. E-mail is UNIQUE
            Dim cmd As New SqlCommand(sqlCheck, conn)
            ' All save parameters are added here so the same command can run the insert next; the
            ' check query uses only @email.
            _FillSaveParameters(cmd)

            Dim result As Object = cmd.ExecuteScalar()
            ' COUNT gives 0 when no row has this email; the Object result is compared through late
            ' binding.
            If result > 0 Then Throw New InvalidOperationException("The user already exists.")

            ' Add the user into the Accounts table, grab the resulting user id
            cmd.CommandText = sqlInsert
            ' The batch's final SELECT @@IDENTITY returns the new row's id, written to the backing
            ' field because id is ReadOnly; later Save calls then go to Update.
            _id = cmd.ExecuteScalar()
        End Using
    End Sub
    Public Sub Save()
        ' An id of 0 means the account has no row yet.
        If id = 0 Then
            Create()
        Else
            Update()
        End If
    End Sub
    Public Sub Update()
        ' Update the user information in the database
        Dim sql As String = "
            UPDATE web_driverAccount
            SET nameFirst=@nameFirst, nameMiddle=@nameMiddle,
                nameLast=@nameLast, nameSuffix=@nameSuffix,
                social=@social, dateBirth=@dateBirth, 
                email=@email, phone=@phone
            WHERE id=@userId"

        Using conn As New SqlConnection(ConnectionString)
            conn.Open()
            Dim cmd As New SqlCommand(sql, conn)
            ' Also supplies @userId from id, which is the WHERE key here.
            _FillSaveParameters(cmd)
            cmd.ExecuteNonQuery()
        End Using
    End Sub
    ''' <summary>
    ''' The command's Parameters collection is changed in place, so the caller sees the added
    ''' parameters.
    ''' </summary>
    Private Sub _FillSaveParameters(ByRef cmd As SqlCommand)
        With cmd.Parameters
            .AddWithValue("userId", id)
            .AddWithValue("nameFirst", nameFirst)
            .AddWithValue("nameMiddle", nameMiddle)
            .AddWithValue("nameLast", nameLast)
            .AddWithValue("nameSuffix", nameSuffix)
            .AddWithValue("social", social)
            .AddWithValue("dateBirth", dateBirth)
            .AddWithValue("email", email)
            .AddWithValue("phone", phone)
        End With
    End Sub

    Private Function _GetUserSalt(email As String) As Byte()
        Dim sql As String = "SELECT passwordSalt FROM web_DriverAccount WHERE email=@email"
        Using conn As New SqlConnection(ConnectionString)
            conn.Open()

            Dim cmd As New SqlCommand(sql, conn)
            cmd.Parameters.AddWithValue("email", email)

            ' ExecuteScalar gives Nothing when no row matches, and a NULL salt comes back as
            ' DBNull; TryCast turns both into Nothing for the caller's single check.
            Return TryCast(cmd.ExecuteScalar(), Byte())
        End Using
    End Function

    Private Sub _Load(dReader As SqlDataReader)
        ' Read once into a local so the DBNull test and the assignment use the same value; the
        ' local shadows the property of the same name.
        Dim dateLastLogin = dReader("dateLastLogin")

        _id = dReader("id")
        _dateCreated = dReader("dateCreated")
        _dateLastLogin = If(TypeOf dateLastLogin Is DBNull, Nothing, dateLastLogin)

        ' These columns are assigned without a DBNull check, unlike dateLastLogin.
        nameFirst = dReader("nameFirst")
        nameMiddle = dReader("nameMiddle")
        nameLast = dReader("nameLast")
        nameSuffix = dReader("nameSuffix")
        social = dReader("social")
        dateBirth = dReader("dateBirth")

        email = dReader("email")
        phone = dReader("phone")
    End Sub
End Class
