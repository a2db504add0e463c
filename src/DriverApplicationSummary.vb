''' <summary>
''' Represents one driver application row from web_DriverApplication, joined with its service
''' contract and customer name, and moves it through the statuses incomplete, submitted, rejected
''' and deleted. The constructors fill fields through _Load, either from an application id or from
''' the newest application for a driver and contract pair. The mutators first set the in-memory
''' fields, then call _LogChanges, then run their UPDATE or INSERT, all on one connection and
''' transaction. _LogChanges must run before the UPDATE, because it compares the stored row against
''' the in-memory values. Submit and Update can also call _SendNotifications, which writes e-mail
''' records in the same transaction, so those records roll back with it.
''' </summary>
Public Class DriverApplicationSummary

    Public ReadOnly Property id As Integer
    Public ReadOnly Property driverAccountId As Integer
    Public ReadOnly Property contractId As Integer
    Public ReadOnly Property dateStarted As Date
    Public ReadOnly Property dateUpdated As Date
    Public ReadOnly Property dateSubmitted As Date?
    ''' <summary>
    ''' Zero means no open transfer; _Load sets it from the first web_DriverMoveApplication row for
    ''' this application with no transferCompleteDate.
    ''' </summary>
    Public ReadOnly Property transferId As Integer = 0
    Public ReadOnly Property canDriverEdit As Boolean = True
    Public Property currentFile As String = Nothing
    Public Property status As String = "incomplete"
    Public ReadOnly Property responsible As String
        Get
            ' Maps the status text to the party expected to act next; any status not listed here
            ' falls to the Case Else text.
            Select Case status
                Case "incomplete"
                    Return "Driver"
                Case "deleted"
                    Return ""
                Case "submitted"
                    Return "Client"
                Case "in review"
                    Return "OBDAVIO"
                Case "prequal", "hired"
                    Return "*"
                Case "rejected"
                    Return "*"
                Case "transfer pending"
                    Return "Driver"
                Case Else
                    Return "AlriTro - bug"
            End Select
        End Get
    End Property
    Public ReadOnly Property clientName As String
    Public ReadOnly Property applicantSocial As String
    Public ReadOnly Property applicantSocialMasked As String
        Get
            ' Pads on the left before taking the last four characters, so a short value still
            ' yields four characters. For example, "123456789" gives "6789", shown as
            ' "***-**-6789", and "12" gives "  12".
            Dim social As String = Right("1234567    " & applicantSocial, 4)
            Return "***-**-" & social
        End Get
    End Property
    Public ReadOnly Property applicantNameFirst As String
    Public ReadOnly Property applicantNameMiddle As String
    Public ReadOnly Property applicantNameLast As String
    Public ReadOnly Property applicantNameSuffix As String
    Public ReadOnly Property applicantName As String
        Get
            ' Builds "Last, First Middle, Suffix" and drops the middle name or the suffix, with
            ' its separator, when it is empty. For example, Smith, John, an empty middle name and
            ' Jr give "Smith, John, Jr".
            Return applicantNameLast & ", " & applicantNameFirst &
                (If(String.IsNullOrEmpty(applicantNameMiddle), "", " " & applicantNameMiddle)) &
                (If(String.IsNullOrEmpty(applicantNameSuffix), "", ", " & applicantNameSuffix))
        End Get
    End Property
    Public ReadOnly Property includePSP As Boolean
    Public ReadOnly Property includeCBC As Boolean
    Public ReadOnly Property includeDach As Boolean

    ''' <summary>
    ''' Loads the row first, so an unknown id throws ArgumentOutOfRangeException before any status
    ''' change.
    ''' </summary>
    Public Shared Sub Delete(appId As Integer, deletedBy As String)
        Dim appSummary As New DriverApplicationSummary(appId)
        appSummary.Delete(deletedBy)
    End Sub
    ''' <summary>
    ''' Finds the driver's newest application under an active contract. If none exists, only
    ''' driverAccountId and contractId are set and id stays 0, ready for Create.
    ''' </summary>
    Public Sub New(driverAccountId As Integer, contractId As Integer)
        _driverAccountId = driverAccountId
        _contractId = contractId
        Using dbConnection As SqlClient.SqlConnection = New SqlClient.SqlConnection(Database.ConnectionString)
            dbConnection.Open()
            Dim sqlCmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("", dbConnection)
            sqlCmd.Parameters.AddWithValue("driverAccountId", driverAccountId)
            sqlCmd.Parameters.AddWithValue("contractId", contractId)

            sqlCmd.CommandText = "
                SELECT COUNT(*) FROM ServiceContract 
                WHERE ID=@contractId AND Status='Active'"
            ' The contract must exist with Status 'Active'; otherwise the constructor throws
            ' before it reads any application.
            If sqlCmd.ExecuteScalar() = 0 Then Throw New ArgumentOutOfRangeException("contractId", "Cannot find client contract.")

            ' TOP 1 with ORDER BY dateStarted DESC picks the most recently started application.
            ' xferId and includeDash are constant 0 here, so transferId stays 0 and includeDach
            ' stays False on this path.
            sqlCmd.CommandText = "
                SELECT TOP 1 app.id, app.driverAccountId, app.clientId, cust.[Name] AS clientName,
	                app.dateStarted, app.dateUpdated, app.dateSubmitted,
	                app.[status], app.canDriverEdit, app.currentFile, app.applicantSocial, app.applicantNameFirst, app.applicantNameMiddle, app.applicantNameLast, app.applicantNameSuffix,
                    contract.AppIncludePSP AS includePSP, contract.UsesCBC includeCBC,
                    0 xferId, 0 includeDash
                FROM web_DriverApplication app
                LEFT JOIN ServiceContract contract ON app.clientId = contract.id
                LEFT JOIN Customer cust ON contract.CustomerId = cust.id
                WHERE app.driverAccountId=@driverAccountId AND app.clientId=@contractId
                ORDER BY app.dateStarted DESC"

            Dim dReader As SqlClient.SqlDataReader = sqlCmd.ExecuteReader()
            If dReader.Read() Then _Load(dReader)

        End Using
    End Sub
    ''' <summary>
    ''' Reads the row inside its own transaction and commits it; throws ArgumentOutOfRangeException
    ''' when the id has no row.
    ''' </summary>
    Public Sub New(appId As Integer)
        Using dbConnection As SqlClient.SqlConnection = New SqlClient.SqlConnection(Database.ConnectionString)
            dbConnection.Open()
            Using sqlTran As SqlClient.SqlTransaction = dbConnection.BeginTransaction()
                _New(appId, dbConnection, sqlTran)
                sqlTran.Commit()
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Reads through the caller's connection and transaction, so the read sees that transaction's
    ''' uncommitted changes.
    ''' </summary>
    Public Sub New(appId As Integer, connection As SqlClient.SqlConnection, transaction As SqlClient.SqlTransaction)
        _New(appId, connection, transaction)
    End Sub
    Private Sub _New(appId As Integer, connection As SqlClient.SqlConnection, transaction As SqlClient.SqlTransaction)

        Dim sql As String = "
            SELECT app.id, app.driverAccountId, app.clientId, cust.[Name] AS clientName,
	            app.dateStarted, app.dateUpdated, app.dateSubmitted,
	            app.[status], app.canDriverEdit, app.currentFile, app.applicantSocial, app.applicantNameFirst, app.applicantNameMiddle, app.applicantNameLast, app.applicantNameSuffix,
                contract.AppIncludePSP AS includePSP, contract.UsesCBC includeCBC,
                (SELECT TOP 1 id FROM web_DriverMoveApplication WHERE appId=app.id AND transferCompleteDate IS NULL) xferId,
				(SELECT TOP 1 CASE WHEN CHARINDEX('CDL',Endorsements)>0 THEN 1 ELSE 0 END FROM web_DriverApplicationLicenses WHERE appId=app.id) includeDash
            FROM web_DriverApplication app
            LEFT JOIN ServiceContract contract ON app.clientId = contract.id
            LEFT JOIN Customer cust ON contract.CustomerId = cust.id
            WHERE app.id=@appId;"
        Dim sqlCmd As SqlClient.SqlCommand = New SqlClient.SqlCommand(sql, connection, transaction)
        sqlCmd.Parameters.AddWithValue("appId", appId)
        Using dReader As SqlClient.SqlDataReader = sqlCmd.ExecuteReader()
            If dReader.Read() Then
                _Load(dReader)
            Else
                Throw New ArgumentOutOfRangeException("appId", "Cannot find application.")
            End If
        End Using
    End Sub
    ''' <summary>
    ''' Inserts a new incomplete application for the current driverAccountId and contractId and
    ''' takes its new identity as id. Local dates come from Now(), while the database uses
    ''' GETDATE(), so the two can differ slightly.
    ''' </summary>
    Public Sub Create(createdBy As String)
        _dateStarted = Now()
        _dateUpdated = Now()
        _dateSubmitted = Nothing
        _canDriverEdit = True
        currentFile = Nothing
        _transferId = 0
        status = "incomplete"
        Using dbConn As SqlClient.SqlConnection = New SqlClient.SqlConnection(Database.ConnectionString)
            dbConn.Open()
            Using sqlTran As SqlClient.SqlTransaction = dbConn.BeginTransaction()
                ' Captured before _id is overwritten. A nonzero value means this object was loaded
                ' from an existing application and is now starting a new one.
                Dim sourceAppId As Integer = id
                Dim sqlCmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("
                    INSERT INTO web_DriverApplication (driverAccountId, clientId, dateStarted, dateUpdated, status, canDriverEdit)
                    VALUES (@driverAccountId, @contractId, GETDATE(), GETDATE(), @status, 1);
                    SELECT @@IDENTITY;", dbConn, sqlTran)
                sqlCmd.Parameters.AddWithValue("driverAccountId", driverAccountId)
                sqlCmd.Parameters.AddWithValue("contractId", contractId)
                sqlCmd.Parameters.AddWithValue("status", status)
                ' The batch's SELECT @@IDENTITY returns the generated key, which becomes this
                ' object's id.
                _id = sqlCmd.ExecuteScalar()

                ' Links old and new applications in EditLog with two rows: the first is filed
                ' under the old id, and the second, after the parameter is swapped, under the new
                ' id. Both record old id to new id.
                If sourceAppId > 0 Then
                    Dim logCmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("
                        INSERT INTO EditLog (EditDate, EditBy, Item, FieldName, ItemID, OldValue, NewValue) VALUES
                        (GETDATE(), '[Driver]', 'WebApp', '[New Application]', @appId, @oldAppId, @newAppId)
                        ", dbConn, sqlTran)
                    logCmd.Parameters.AddWithValue("appId", sourceAppId)
                    logCmd.Parameters.AddWithValue("oldAppId", sourceAppId)
                    logCmd.Parameters.AddWithValue("newAppId", id)
                    logCmd.ExecuteNonQuery()
                    logCmd.Parameters("appId").Value = id
                    logCmd.ExecuteNonQuery()
                End If

                sqlTran.Commit()
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Marks the row deleted rather than removing it. After commit, id is set to 0, so later calls
    ''' on this object target no row.
    ''' </summary>
    Public Sub Delete(deletedBy As String)
        Using dbConnection As SqlClient.SqlConnection = New SqlClient.SqlConnection(Database.ConnectionString)
            dbConnection.Open()
            Using dbTran As SqlClient.SqlTransaction = dbConnection.BeginTransaction()
                ' Set before _LogChanges so the status change is written to EditLog.
                status = "deleted"
                _LogChanges(deletedBy, dbConnection, dbTran)
                Dim sqlCmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("
                    UPDATE web_DriverApplication SET status='deleted' WHERE ID=@appId", dbConnection, dbTran)
                sqlCmd.Parameters.AddWithValue("appId", _id)
                sqlCmd.ExecuteNonQuery()
                dbTran.Commit()
            End Using
        End Using
        _id = 0
    End Sub
    ''' <summary>
    ''' Same sequence as Delete, but the status becomes rejected and id is kept, so the object still
    ''' refers to its row.
    ''' </summary>
    Public Sub Reject(rejectedBy As String)
        Using dbConnection As SqlClient.SqlConnection = New SqlClient.SqlConnection(Database.ConnectionString)
            dbConnection.Open()
            Using dbTran As SqlClient.SqlTransaction = dbConnection.BeginTransaction()
                status = "rejected"
                _LogChanges(rejectedBy, dbConnection, dbTran)
                Dim sqlCmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("
                    UPDATE web_DriverApplication SET status='rejected' WHERE ID=@appId", dbConnection, dbTran)
                sqlCmd.Parameters.AddWithValue("appId", _id)
                sqlCmd.ExecuteNonQuery()
                dbTran.Commit()
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Runs inside the caller's transaction, so the caller must commit. The log entries, the UPDATE
    ''' and the e-mail records all commit or roll back together.
    ''' </summary>
    Public Sub Submit(modifiedBy As String, connection As SqlClient.SqlConnection, transaction As SqlClient.SqlTransaction)
        ' These in-memory values mirror the UPDATE below. _LogChanges compares them against the
        ' stored row, so a canDriverEdit change from True to False and the status change are both
        ' logged.
        _dateSubmitted = Now()
        currentFile = "Submit.aspx"
        _canDriverEdit = False
        status = "submitted"
        _LogChanges(modifiedBy, connection, transaction)
        Dim sqlCmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("
            UPDATE web_DriverApplication
            SET dateSubmitted=GETDATE(), currentFile='Submit.aspx', canDriverEdit=0, status='submitted'
            WHERE id=@appId", connection, transaction)
        sqlCmd.Parameters.AddWithValue("appId", _id)
        sqlCmd.ExecuteNonQuery()
        _SendNotifications(connection, transaction)
    End Sub
    ''' <summary>
    ''' Saves the in-memory currentFile and status and stamps dateUpdated. With resubmit, it also
    ''' locks driver editing in the database and, when allowEmail is True, sends the submission
    ''' e-mails.
    ''' </summary>
    Public Sub Update(modifiedBy As String, connection As SqlClient.SqlConnection, transaction As SqlClient.SqlTransaction,
                      Optional resubmit As Boolean = False, Optional allowEmail As Boolean = True)
        Dim currentValues As New DriverApplicationSummary(_id, connection, transaction)
        _LogChanges(modifiedBy, connection, transaction)
        Dim sqlCmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("
            UPDATE web_DriverApplication
            SET dateUpdated=GETDATE(), currentFile=@currentFile, status=@status
            " & If(resubmit, ", canDriverEdit=0", "") & "
            WHERE id=@appId;", connection, transaction)
        sqlCmd.Parameters.AddWithValue("appId", id)
        sqlCmd.Parameters.AddWithSafeValue("currentFile", currentFile)
        sqlCmd.Parameters.AddWithValue("status", status)
        sqlCmd.ExecuteNonQuery()
        ' Uses the non-short-circuit And; both flags must be True for e-mails to be queued.
        If resubmit And allowEmail Then _SendNotifications(connection, transaction)
    End Sub
    ''' <summary>
    ''' Opens its own connection and transaction and commits only after the inner Update returns.
    ''' allowEmail keeps its default of True, so a resubmit here always reaches the notification
    ''' step.
    ''' </summary>
    Public Sub Update(modifiedBy As String, Optional resubmit As Boolean = False)
        Using dbConnection As SqlClient.SqlConnection = New SqlClient.SqlConnection(Database.ConnectionString)
            dbConnection.Open()
            Using dbTran As SqlClient.SqlTransaction = dbConnection.BeginTransaction()
                Update(modifiedBy, dbConnection, dbTran, resubmit)
                dbTran.Commit()
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Copies one reader row into the backing fields. id, driverAccountId, clientId, the dates,
    ''' canDriverEdit and status are cast directly and need non-null columns; the other columns go
    ''' through the Conversion helpers.
    ''' </summary>
    Private Sub _Load(dReader As SqlClient.SqlDataReader)
        _id = dReader("id")
        _driverAccountId = dReader("driverAccountId")
        ' The contract id is stored in the clientId column.
        _contractId = dReader("clientId")
        _clientName = Conversion.ToString(dReader("clientName"))
        _dateStarted = dReader("dateStarted")
        _dateUpdated = dReader("dateUpdated")
        _dateSubmitted = Conversion.ToNullableDate(dReader("dateSubmitted"))
        _canDriverEdit = dReader("canDriverEdit")
        status = dReader("status")
        currentFile = Conversion.ToString(dReader("currentFile"))
        _applicantSocial = Conversion.ToString(dReader("applicantSocial"))
        _applicantNameFirst = Conversion.ToString(dReader("applicantNameFirst"))
        _applicantNameMiddle = Conversion.ToString(dReader("applicantNameMiddle"))
        _applicantNameLast = Conversion.ToString(dReader("applicantNameLast"))
        _applicantNameSuffix = Conversion.ToString(dReader("applicantNameSuffix"))
        _includePSP = Conversion.ToBoolean(dReader("includePSP"))
        _transferId = Conversion.ToInteger(dReader("xferId"))
        _includeCBC = Conversion.ToBoolean(dReader("includeCBC"))
        _includeDach = Conversion.ToBoolean(dReader("includeDash"))
    End Sub

    ''' <summary>
    ''' Writes at most two EditLog rows, one for canDriverEdit and one for status, and only for the
    ''' fields whose stored value differs from the in-memory value. For example, stored "incomplete"
    ''' against in-memory "submitted" gives one row: status, incomplete to submitted.
    ''' </summary>
    Private Sub _LogChanges(modifiedBy As String, connection As SqlClient.SqlConnection, transaction As SqlClient.SqlTransaction)
        'gather old values
        Dim oldCanEdit As Boolean = True
        ' If no row is found, the defaults True and empty stand in for the old values.
        Dim oldStatus As String = ""
        Dim oldCmd As New SqlClient.SqlCommand("
            SELECT canDriverEdit, status FROM web_DriverApplication WHERE id=@appId", connection, transaction)
        oldCmd.Parameters.AddWithValue("appId", _id)
        Dim oldReader As SqlClient.SqlDataReader = oldCmd.ExecuteReader()
        If oldReader.Read() Then
            oldCanEdit = oldReader.Item(0)
            oldStatus = oldReader.Item(1)
        End If
        ' The reader is closed before logCmd runs on the same connection, which cannot serve a
        ' second command while a reader is open.
        oldReader.Close()

        Dim logCmd As New SqlClient.SqlCommand("
            INSERT INTO EditLog (EditDate, EditBy, Item, FieldName, ItemID, OldValue, NewValue) VALUES
            (GETDATE(), @ModifiedBy, 'WebApp', @FieldName, @appId, @OldValue, @NewValue)
            ", connection, transaction)
        logCmd.Parameters.AddWithValue("appId", _id)
        logCmd.Parameters.AddWithValue("ModifiedBy", modifiedBy)
        ' The three varchar parameters are declared once and refilled for each field, so one
        ' command object writes both log rows.
        logCmd.Parameters.Add(New SqlClient.SqlParameter("FieldName", SqlDbType.VarChar))
        logCmd.Parameters.Add(New SqlClient.SqlParameter("OldValue", SqlDbType.VarChar))
        logCmd.Parameters.Add(New SqlClient.SqlParameter("NewValue", SqlDbType.VarChar))
        If oldCanEdit <> canDriverEdit Then
            logCmd.Parameters("FieldName").Value = "canDriverEdit"
            logCmd.Parameters("OldValue").Value = oldCanEdit.ToString()
            logCmd.Parameters("NewValue").Value = canDriverEdit.ToString()
            logCmd.ExecuteNonQuery()
        End If
        If oldStatus <> status Then
            logCmd.Parameters("FieldName").Value = "status"
            logCmd.Parameters("OldValue").Value = oldStatus
            logCmd.Parameters("NewValue").Value = status
            logCmd.ExecuteNonQuery()
        End If
    End Sub

    ''' <summary>
    ''' Queues one submission e-mail per client address. It returns quietly, writing nothing, when
    ''' there is no company row, the from address is null or empty, the contract row is missing, or
    ''' the client's submission address is null.
    ''' </summary>
    Private Sub _SendNotifications(connection As SqlClient.SqlConnection, transaction As SqlClient.SqlTransaction)
        'Gather email details
        Dim fromAddress, subject, bodyTemplate As String
        ' With no WHERE clause, only the first Company row the query returns is used.
        Dim companyCmd As New SqlClient.SqlCommand("SELECT e.Address,c.emailWebAppSubmittedSubject,emailWebAppSubmittedBody
            FROM Company c LEFT JOIN CompanyEmails e ON e.id=c.emailWebAppSubmittedFromId",
            connection, transaction)
        Using companyReader As SqlClient.SqlDataReader = companyCmd.ExecuteReader()
            If Not companyReader.Read() OrElse IsDBNull(companyReader.Item(0)) OrElse String.IsNullOrEmpty(companyReader.Item(0)) Then Return
            fromAddress = companyReader.Item(0)
            subject = companyReader.Item(1)
            bodyTemplate = companyReader.Item(2)
        End Using
        Dim clientCmd As New SqlClient.SqlCommand("SELECT cust.[name], ApplicationSubmissionEmail
            FROM ServiceContract sc LEFT JOIN Customer cust ON cust.Id=sc.CustomerId 
            WHERE sc.id=@contractId", connection, transaction)
        clientCmd.Parameters.AddWithValue("contractId", contractId)
        Dim clientAddress, clientName As String
        Using clientReader As SqlClient.SqlDataReader = clientCmd.ExecuteReader()
            If Not clientReader.Read() OrElse IsDBNull(clientReader.Item(1)) Then Return
            clientName = clientReader.Item(0)
            clientAddress = clientReader.Item(1)
        End Using

        ' Fills the body placeholders. The applicant and customer names are HTML-encoded, and the
        ' contract id is inserted as a number, so the template can be HTML.
        Dim htmBody As String = bodyTemplate.Replace("#CONTRACTID#", contractId).Replace("#APPLICANTNAME#", System.Net.WebUtility.HtmlEncode(applicantName)).Replace("#CUSTOMERNAME#", System.Net.WebUtility.HtmlEncode(clientName))
        ' The address field holds a semicolon-separated list. One e-mail record is created for
        ' each non-blank entry, trimmed.
        For Each email In clientAddress.Split(";"c).Select(Function(a) a.Trim()).Where(Function(a) a <> "")
            ' The from address also serves as the display name. Each record is written on the same
            ' connection and transaction, so it is stored only if the caller's transaction
            ' commits.
            Dim sendEmail As New AutomationServer_EmailsSent With {
                .EmailFrom = fromAddress, .EmailFromName = fromAddress, .EmailTo = email,
                .EmailSubject = subject, .EmailBody = htmBody
            }
            sendEmail.Create(connection, transaction)
        Next
    End Sub

End Class
