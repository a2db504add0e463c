' Holds the RTF report template and OutlookLocation for the current user, loading them on
' construction and writing them back in Save. When the user has no row, the UserID 1 row is loaded
' as a starting point with its ID cleared, so Save inserts a new row instead of changing that one.
' If neither row exists, the default ReportData and an ID of 0 remain.
Imports System.Data.SqlClient

Public Class OnsiteContractTemplate
    Public ReadOnly Property ID As Integer

    Public Property UserID As Integer
    ''' <summary>
    ''' Default RTF, kept only when no template row is found.
    ''' </summary>
    Public Property ReportData As String = "{\rtf{\fonttbl {\f0 Times New Roman;}} \f0\False(Template)}"
    Public Property OutlookLocation As String

    Public Sub New()
        _id = 0
        Dim cmdText1 As String = "SELECT * FROM OnsiteContractTemplate WHERE UserID=@userId"
        Dim cmdText2 As String = "SELECT * FROM OnsiteContractTemplate WHERE UserID=1"

        Using sqlConnection As New SqlConnection(Database.ConnectionString)
            sqlConnection.Open()
            Dim sqlCommand As New SqlCommand(cmdText1, sqlConnection)
            sqlCommand.Parameters.AddWithValue("userId", User.current.id)
            Dim dReader As SqlDataReader = sqlCommand.ExecuteReader()
            If dReader.Read() Then
                _Load(dReader)
            Else
                ' The first reader must be closed before the same command runs again on this
                ' connection.
                dReader.Close()
                sqlCommand.CommandText = cmdText2
                dReader = sqlCommand.ExecuteReader()
                If dReader.Read() Then
                    _Load(dReader)
                    _id = 0
                End If
            End If
        End Using
    End Sub
    Public Sub Save()
        Dim cmdText As String
        ' ID 0 means this object has no row yet, so Save inserts and reads back the new identity;
        ' otherwise it updates by ID.
        If ID = 0 Then
            cmdText = "INSERT INTO OnsiteContractTemplate(UserID,ReportData,OutlookLocation) VALUES(@userId,@data,@outlook); SELECT @@IDENTITY;"
        Else
            cmdText = "UPDATE OnsiteContractTemplate SET UserID=@userId, ReportData=@data, OutlookLocation=@outlook WHERE ID=@templateId"
        End If
        Using sqlConnection As New SqlConnection(Database.ConnectionString)
            sqlConnection.Open()
            Dim sqlCommand As New SqlCommand(cmdText, sqlConnection)
            With sqlCommand.Parameters
                ' templateId is added in both cases, although the INSERT text does not use it.
                .AddWithValue("templateId", ID)
                .AddWithValue("userId", UserID)
                .AddWithValue("data", ReportData)
                .AddWithSafeValue("outlook", OutlookLocation)
            End With
            If ID = 0 Then
                _id = CInt(sqlCommand.ExecuteScalar())
            Else
                sqlCommand.ExecuteNonQuery()
            End If
        End Using
    End Sub
    Private Sub _Load(dReader As SqlDataReader)
        _id = CInt(dReader.Item("ID"))
        UserID = CInt(dReader.Item("UserID"))
        ReportData = CStr(dReader.Item("ReportData"))
        OutlookLocation = Conversion.ToString(dReader.Item("OutlookLocation"))
    End Sub
End Class
