''' <summary>
''' Represents one Training row: it loads the row by id, deletes by id, and inserts or updates it,
''' stamping the entered and edited audit columns with GETDATE(). Both constructors set trainingDate
''' to today and expireDate to three years ahead; the id overload then loads the row or throws
''' ArgumentOutOfRangeException. Save inserts through Create when id is 0, storing the new identity,
''' and otherwise updates that row. Create, Update and _Load each read the cached OBDAVIO company
''' setting to decide whether DriverName and SpecificTopic are included. expireDate and
''' trainingQuizDate are stored as NULL unless expires or trainingQuiz is set.
''' </summary>
Public Class Training
    Public ReadOnly Property id As Integer
    Public ReadOnly Property enteredDate As Date
    Public ReadOnly Property enteredBy As String
    Public ReadOnly Property editedDate As Date
    Public ReadOnly Property editedBy As String
    Public Property contractID As Integer
    Public Property driverID As Integer
    Public Property topicID As Integer
    Public Property trainingDate As Date
    Public Property expires As Boolean
    Public Property expireDate As Date
    Public Property trainingQuiz As Boolean
    Public Property trainingQuizDate As Date
    Public Property notes As String
    Public Property driverName As String
    Public Property specificTopic As String
    Public Class DataEventing
        Public Shared Event MassCreation(contractId As Integer)
        Public Shared Sub RaiseMassCreationEvent(contractId As Integer)
            RaiseEvent MassCreation(contractId)
        End Sub
    End Class
    Public Shared Sub Delete(trainingId As Integer)
        Dim sql As String = "DELETE FROM Training WHERE ID=@trainingId"
        Using cn As New SqlClient.SqlConnection(Database.ConnectionString)
            cn.Open()
            Dim cmd As New SqlClient.SqlCommand(sql, cn)
            cmd.Parameters.AddWithValue("trainingId", trainingId)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Sub New()
        trainingDate = Today
        expireDate = Today.AddYears(3)
        _id = 0
    End Sub

    Public Sub New(trainingId As Integer)
        trainingDate = Today
        expireDate = Today.AddYears(3)
        _id = 0
        Dim sql As String = <![CDATA[
            SELECT *
            FROM Training
            WHERE ID=@trainingId
            ]]>.Value
        Using cn As New SqlClient.SqlConnection(Database.ConnectionString)
            cn.Open()
            Dim cmd As New SqlClient.SqlCommand(sql, cn)
            cmd.Parameters.AddWithValue("@trainingId", trainingId)
            Dim dr As SqlClient.SqlDataReader = cmd.ExecuteReader
            If dr.Read Then
                _Load(dr)
            Else
                Throw New ArgumentOutOfRangeException("trainingId", "Cannot find specified training entry.")
            End If
        End Using
    End Sub

    Public Sub Create(createdBy As String)
        ' With isOBDAVIO on, DriverName and SpecificTopic are also written. Otherwise they are
        ' left out of the statement.
        Dim isObdavio As Boolean = Logic.CompanySettings.LoadCached.isOBDAVIO
        Dim sql As String = "
            INSERT INTO Training (
                ContractID, DriverID, TopicID, TrainingDate, Notes, Expires, ExpireDate,
                TrainingQuiz, TrainingQuizDate,
                EnteredBy, EnteredDate, EditedBy, EditedDate" & If(isObdavio, ",DriverName, SpecificTopic", "") & ") VALUES (
                @contractId, @driverId, @topicId, @trainingDate, @notes, @expires, @expireDate,
                @trainingQuiz, @trainingQuizDate,
                @modifiedBy, GETDATE(), @modifiedBy, GETDATE()" & If(isObdavio, ",@driverName, @specificTopic", "") & "); SELECT @@IDENTITY;"
        Using cn As New SqlClient.SqlConnection(Database.ConnectionString)
            cn.Open()
            Dim cmd As New SqlClient.SqlCommand(sql, cn)
            _AddParams(cmd.Parameters, createdBy)
            _id = cmd.ExecuteScalar
        End Using
    End Sub

    Public Sub Save(modifiedBy As String)
        If _id = 0 Then
            Create(modifiedBy)
        Else
            Update(modifiedBy)
        End If
    End Sub

    Public Sub Update(modifiedBy As String)
        Dim isOBDAVIO As Boolean = CompanySettings.LoadCached.isOBDAVIO
        Dim sql As String = "
            UPDATE Training SET
                ContractID=@contractId, DriverID=@driverId,  TopicID=@topicId, 
                TrainingDate=@trainingDate, Notes=@notes,
                Expires=@expires, ExpireDate=@expireDate,
                TrainingQuiz=@trainingQuiz, TrainingQuizDate=@trainingQuizDate,
                EditedBy=@modifiedBy, EditedDate=GETDATE()" & If(isOBDAVIO, ",DriverName=@driverName, SpecificTopic=@specificTopic", "") & "
            WHERE ID=@trainingId;"

        Using cn As New SqlClient.SqlConnection(Database.ConnectionString)
            cn.Open()
            Dim cmd As New SqlClient.SqlCommand(sql, cn)
            _AddParams(cmd.Parameters, modifiedBy)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ' SERIALIZATION METHODS  ///////////////////////////////////////////

    Private Sub _AddParams(params As SqlClient.SqlParameterCollection, modifiedBy As String)
        ' Both Create and Update use this, so the parameters for both statements are always added.
        ' driverName and specificTopic are left Nothing when the setting that reads them is off, and
        ' are then sent as NULL. notes must not be Nothing.
        With params
            .AddWithValue("modifiedBy", modifiedBy)
            .AddWithValue("trainingId", _id)
            .AddWithValue("contractId", contractID)
            .AddWithValue("driverId", driverID)
            .AddWithSafeValue("driverName", driverName)
            .AddWithValue("topicId", topicID)
            .AddWithValue("trainingDate", trainingDate)
            .AddWithValue("notes", notes)
            .AddWithSafeValue("specificTopic", specificTopic)
            .AddWithValue("expires", expires)
            If expires Then .AddWithValue("expireDate", expireDate) Else .AddWithValue("expireDate", DBNull.Value)
            .AddWithValue("trainingQuiz", trainingQuiz)
            If trainingQuiz Then .AddWithValue("trainingQuizDate", trainingQuizDate) Else .AddWithValue("trainingQuizDate", DBNull.Value)
        End With
    End Sub
    Private Sub _Load(dReader As SqlClient.SqlDataReader)
        _id = dReader("ID")

        contractID = dReader("ContractID")
        driverID = dReader("DriverID")
        topicID = dReader("TopicID")
        trainingDate = dReader("TrainingDate")
        notes = dReader("Notes")


        _enteredBy = dReader("EnteredBy")
        _enteredDate = dReader("EnteredDate")
        _editedBy = dReader("EditedBy")
        _editedDate = dReader("EditedDate")

        expires = dReader("Expires")
        If Not IsDBNull(dReader("ExpireDate")) Then expireDate = dReader("ExpireDate")
        trainingQuiz = dReader("TrainingQuiz")
        If Not IsDBNull(dReader("TrainingQuizDate")) Then trainingQuizDate = dReader("TrainingQuizDate")

        Dim isOBDAVIO As Boolean = CompanySettings.LoadCached.isOBDAVIO
        If isOBDAVIO Then
            driverName = dReader("DriverName")
            specificTopic = dReader("SpecificTopic")
        End If

    End Sub

End Class
