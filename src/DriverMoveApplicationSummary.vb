' Loads a driver's move record together with the names of the source and target customers, lets a
' caller save the page reached, and closes the transfer. The constructor runs one query keyed by
' the transfer id and fills the read-only properties. Update reuses that loaded id, and Complete
' uses both id and appId, so they depend on the constructor having found a row. If no row matches,
' the properties keep their initial values: id 0, empty names, currentPage Nothing, so Update and
' Complete would then target id 0.
Imports System.Data.SqlClient

Public Class DriverMoveApplicationSummary
    ''' <summary>
    ''' Read-only values are set only in the constructor, and isComplete also by Complete.
    ''' </summary>
    Public ReadOnly Property id As Integer
    Public ReadOnly Property appId As Integer
    Public ReadOnly Property driverAccountId As Integer
    Public ReadOnly Property sourceName As String = ""
    Public ReadOnly Property targetName As String = ""
    Public ReadOnly Property targetId As Integer
    Public ReadOnly Property isComplete As Boolean = False
    Public Property currentPage As String = Nothing

    Public Sub New(ByVal xferId As Integer)
        Using conn As New SqlConnection(Database.ConnectionString)
            conn.Open()
            ' The source customer comes from the previous contract on the move record, and the
            ' target customer from the contract held in the application's clientId. The CASE turns
            ' the completion date into a 0 or 1 flag.
            Dim cmd As New SqlCommand("SELECT xfer.id,xfer.appId,app.driverAccountId,xfer.currentPage,
                    cust1.Name sourceName, cust2.Name targetName, sc2.id targetId,
                    CASE WHEN transferCompleteDate IS NULL THEN 0 ELSE 1 END isComplete
                FROM web_DriverMoveApplication xfer
                LEFT JOIN web_DriverApplication app ON app.id=xfer.appId
                LEFT JOIN ServiceContract sc1 ON sc1.id=xfer.previousContractId
                LEFT JOIN Customer cust1 ON cust1.id=sc1.CustomerId
                LEFT JOIN ServiceContract sc2 ON sc2.id=app.clientId
                LEFT JOIN Customer cust2 ON cust2.id=sc2.CustomerId
                WHERE xfer.id=@xferId", conn)
            cmd.Parameters.AddWithValue("xferId", xferId)
            Dim reader As SqlDataReader = cmd.ExecuteReader

            If reader.Read Then
                ' id and appId are assigned directly rather than through Conversion.ToInteger, so
                ' a NULL appId would raise a cast error instead of becoming 0.
                id = reader("id")
                appId = reader("appId")
                driverAccountId = Conversion.ToInteger(reader("driverAccountId"))
                ' Convert.ToString turns a NULL page or name into an empty string, and
                ' Conversion.ToInteger a NULL id into 0, as the LEFT JOINs may give.
                currentPage = Convert.ToString(reader("currentPage"))
                sourceName = Convert.ToString(reader("sourceName"))
                targetName = Convert.ToString(reader("targetName"))
                targetId = Conversion.ToInteger(reader("targetId"))
                isComplete = reader("isComplete")
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Stamps the transfer complete and puts the application back to the status that Driver.Move
    ''' saved in previousStatus before it set 'transfer pending'.
    ''' </summary>
    Public Sub Complete()
        Using conn As New SqlConnection(Database.ConnectionString)
            conn.Open()
            Dim cmd = New SqlCommand("UPDATE web_DriverMoveApplication SET transferCompleteDate=GETDATE() WHERE id=@xferId;
                UPDATE web_DriverApplication
                SET status=(SELECT previousStatus FROM web_DriverMoveApplication WHERE id=@xferId)
                WHERE id=@appId;", conn)
            cmd.Parameters.AddWithValue("xferId", id)
            cmd.Parameters.AddWithValue("appId", appId)
            cmd.ExecuteNonQuery()
        End Using
        ' The backing field is set only after the batch succeeds, so an exception from
        ' ExecuteNonQuery leaves isComplete False.
        _isComplete = True
    End Sub

    Public Sub Update()
        Using conn As New SqlConnection(Database.ConnectionString)
            conn.Open()
            Dim cmd = New SqlCommand("UPDATE web_DriverMoveApplication
                SET currentPage=@currentPage
                WHERE id=@xferId", conn)
            cmd.Parameters.AddWithValue("xferId", id)
            ' Only currentPage is written back. The other properties are read-only and are never
            ' saved from here.
            cmd.Parameters.AddWithValue("currentPage", currentPage)
            cmd.ExecuteNonQuery()
        End Using
    End Sub
End Class
