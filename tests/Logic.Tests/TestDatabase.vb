<Assembly: TestFramework("Logic.Tests.ConnectedTestFramework", "Logic.Tests")>

''' <summary>
''' The xunit framework, with the library pointed at the stand-in before any test runs, so no test
''' reaches the fixed addresses in src/Database.vb.
''' </summary>
Public Class ConnectedTestFramework
    Inherits Xunit.Sdk.XunitTestFramework
    Public Sub New(messageSink As Xunit.Abstractions.IMessageSink)
        MyBase.New(messageSink)
        Connect()
    End Sub
End Class

''' <summary>
''' Points the library at the SQL Server stand-in that test.sh starts (its connection string comes in
''' LOGIC_TEST_CONNECTION), and gives the tests a few plain ways to put rows in and read them back.
''' </summary>
Public Module TestDatabase
    Public Sub Connect()
        Database.ConnectionString = Environment.GetEnvironmentVariable("LOGIC_TEST_CONNECTION")
    End Sub

    ''' <summary>Runs one statement with parameters given as name, value pairs; returns the first value.</summary>
    Public Function Scalar(sql As String, ParamArray nameValues() As Object) As Object
        Connect()
        Using cn As New SqlConnection(Database.ConnectionString)
            cn.Open()
            Return Command(sql, cn, nameValues).ExecuteScalar()
        End Using
    End Function

    Public Function Count(sql As String, ParamArray nameValues() As Object) As Integer
        Return CInt(Scalar(sql, nameValues))
    End Function

    ''' <summary>The rows of a query, each as an array of its values.</summary>
    Public Function Rows(sql As String, ParamArray nameValues() As Object) As List(Of Object())
        Dim result As New List(Of Object())
        Connect()
        Using cn As New SqlConnection(Database.ConnectionString)
            cn.Open()
            Using r = Command(sql, cn, nameValues).ExecuteReader()
                While r.Read()
                    Dim values(r.FieldCount - 1) As Object
                    r.GetValues(values)
                    result.Add(values)
                End While
            End Using
        End Using
        Return result
    End Function

    Private Function Command(sql As String, cn As SqlConnection, nameValues() As Object) As SqlCommand
        Dim cmd As New SqlCommand(sql, cn)
        For i = 0 To nameValues.Length - 1 Step 2
            cmd.Parameters.AddWithValue(CStr(nameValues(i)), nameValues(i + 1))
        Next
        Return cmd
    End Function

    ''' <summary>Inserts a row and returns its new id: Insert("Employee", "FirstName", "Ann", ...).</summary>
    Public Function Insert(table As String, ParamArray nameValues() As Object) As Integer
        Dim names As New List(Of String)
        For i = 0 To nameValues.Length - 1 Step 2
            names.Add(CStr(nameValues(i)))
        Next
        Dim sql = "INSERT INTO " & table & " (" & String.Join(", ", names) & ") VALUES (" &
            String.Join(", ", names.Select(Function(n) "@" & n)) & "); SELECT @@IDENTITY;"
        Return CInt(Scalar(sql, nameValues))
    End Function

    ''' <summary>Signs a staff member in, as the application does before it calls the library.</summary>
    Public Sub SignIn(id As Integer, Optional userType As String = "Admin")
        Connect()
        User.current = New User With {.id = id, .username = "tester" & id, .email = "tester" & id & "@example.com", .userType = userType}
    End Sub
End Module
