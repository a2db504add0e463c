' Loads and saves one row of the EmployeeTime table, and each method opens its own connection. The
' Id-taking constructor reads a row through _LoadData, and Save picks Create while Id is 0 and
' Update otherwise. Create stores the new identity and Delete resets Id to 0, so a Save after
' either one behaves to match.
Imports System.Data.SqlClient

Public Class EmployeeTime

    Public ReadOnly Property Id As Integer = 0
    Public Property EmployeeId As Integer = 0
    Public Property TranDate As Date = Today
    Public Property Hours As Double
    Public Property TypeId As Integer = 0
    Public Property Description As String = ""
    Public ReadOnly Property EnteredBy As String
    Public ReadOnly Property EnteredDate As Date
    Public ReadOnly Property EditedBy As String
    Public ReadOnly Property EditedDate As Date

    Public Sub New()
        EmployeeId = User.current.id
    End Sub

    Public Sub New(ByVal timeId As Integer)
        Using cn As New SqlConnection(Database.ConnectionString)
            cn.Open()
            Dim q As New SqlCommand("SELECT * FROM EmployeeTime WHERE ID=@timeId", cn)
            q.Parameters.AddWithValue("timeId", timeId)
            Dim dr As SqlDataReader = q.ExecuteReader
            ' Only the first matching row is read, and no row raises ArgumentOutOfRangeException
            ' rather than leaving a blank entry.
            If dr.Read Then
                _LoadData(dr)
            Else
                Throw New ArgumentOutOfRangeException("timeId", "Cannot find specified employee time entry.")
            End If
        End Using
    End Sub

    Public Sub Create(ByVal createdBy As String)
        Using cn As New SqlConnection(Database.ConnectionString)
            cn.Open()
            ' Both audit pairs start out equal, with the given user and the server clock, and the
            ' trailing SELECT returns the new key to ExecuteScalar.
            Dim q As New SqlCommand(
                "INSERT INTO EmployeeTime (EmployeeID, TranDate, Hours, TypeID, Description, EnteredBy, EnteredDate, EditedBy, EditedDate) 
                VALUES (@employeeId, @tranDate, @hours, @typeId, @description, @modifiedBy, GETDATE(), @modifiedBy, GETDATE());
                SELECT @@IDENTITY;", cn)
            ' The shared parameter set also carries timeId, which only the UPDATE text refers to.
            _FillParameters(q.Parameters, createdBy)
            ' The key is converted to Integer on assignment, and from here Save will update
            ' instead of insert.
            _Id = q.ExecuteScalar
        End Using
    End Sub

    Public Sub Delete()
        Using cn As New SqlConnection(Database.ConnectionString)
            cn.Open()
            Dim q As New SqlCommand("DELETE FROM EmployeeTime WHERE ID=@timeId;", cn)
            q.Parameters.AddWithValue("timeId", Id)
            q.ExecuteNonQuery()
            ' With Id back to 0, a later Save inserts the same values as a new row.
            _Id = 0
        End Using
    End Sub

    Public Sub Save(ByVal modifiedBy As String)
        If Id = 0 Then Create(modifiedBy) Else Update(modifiedBy)
    End Sub

    Public Sub Update(ByVal modifiedBy As String)
        Using cn As New SqlConnection(Database.ConnectionString)
            cn.Open()
            Dim q As New SqlCommand(
                "UPDATE EmployeeTime
                SET EmployeeId=@employeeId, TranDate=@tranDate, Hours=@hours, TypeId=@typeId, Description=@description, EditedBy=@modifiedBy, EditedDate=GETDATE()
                WHERE ID=@timeId", cn)
            ' The entered audit columns are left as they were, and only the edited pair changes.
            _FillParameters(q.Parameters, modifiedBy)
            q.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Names here must match the @ names in both the INSERT and UPDATE texts.
    ''' </summary>
    Private Sub _FillParameters(ByVal params As SqlParameterCollection, ByVal modifiedBy As String)
        With params
            .AddWithValue("timeId", Id)
            .AddWithValue("employeeId", EmployeeId)
            .AddWithValue("tranDate", TranDate)
            .AddWithValue("hours", Hours)
            .AddWithValue("typeId", TypeId)
            .AddWithValue("description", Description)
            .AddWithValue("modifiedBy", modifiedBy)
        End With
    End Sub

    Private Sub _LoadData(ByVal dReader As SqlDataReader)
        _Id = dReader("ID")
        EmployeeId = dReader("EmployeeID")
        TranDate = dReader("TranDate")
        Hours = dReader("Hours")
        TypeId = dReader("TypeID")
        Description = dReader("Description")
        ' Read-only audit properties are set through their backing fields because they have no
        ' setters.
        _EnteredBy = dReader("EnteredBy")
        _EnteredDate = dReader("EnteredDate")
        _EditedBy = dReader("EditedBy")
        _EditedDate = dReader("EditedDate")
    End Sub

End Class
