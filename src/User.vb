''' <summary>
''' The staff member signed in to the application. The library's caller sets current after its own
''' sign-in; it stays Nothing until then.
''' </summary>
Public Class User
    Public Shared Property current As User

    ''' <summary>The Employee id of this staff member.</summary>
    Public Property id As Integer
    Public Property username As String
    Public Property email As String
    ''' <summary>"Admin" sees every contract; other types see the contracts they work on.</summary>
    Public Property userType As String
End Class
