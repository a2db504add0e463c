' Adds SQL parameters that turn a sentinel value into DBNull: zero for integers, NaN for doubles,
' Nothing for strings and no value for nullable booleans.
Imports System.Data.SqlClient
Imports System.Runtime.CompilerServices

Module SqlParameterCollectionExtensions

    <Extension()>
    Public Sub AddWithSafeValue(ByVal this As SqlParameterCollection, name As String, value As Integer)
        ' Zero cannot be stored through this overload because it always becomes NULL, so use it
        ' only where 0 means no value.
        If value = 0 Then
            this.AddWithValue(name, DBNull.Value)
        Else
            this.AddWithValue(name, value)
        End If
    End Sub

    <Extension()>
    Public Sub AddWithSafeValue(ByVal this As SqlParameterCollection, name As String, value As Double)
        ' NaN never compares equal, so IsNaN is the only test that catches it.
        If Double.IsNaN(value) Then
            this.AddWithValue(name, DBNull.Value)
        Else
            this.AddWithValue(name, value)
        End If
    End Sub

    <Extension()>
    Public Sub AddWithSafeValue(ByVal this As SqlParameterCollection, name As String, value As String)
        If value Is Nothing Then
            this.AddWithValue(name, DBNull.Value)
        Else
            this.AddWithValue(name, value)
        End If
    End Sub

    <Extension()>
    Public Sub AddWithSafeValue(ByVal this As SqlParameterCollection, name As String, value As Boolean?)
        If value.HasValue Then
            this.AddWithValue(name, value.Value)
        Else
            this.AddWithValue(name, DBNull.Value)
        End If
    End Sub

End Module
