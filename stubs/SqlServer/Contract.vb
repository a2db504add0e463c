' Stand-in for SQL Server, used only to run the library's tests and example here.
' The types shared by the TDS front end (Tds*.vb, Program.vb) and the T-SQL engine (Engine*.vb).

''' <summary>SQL Server type of a parameter or result column, as the TDS layer sends or reads it.</summary>
Public Enum SqlType
    Int
    BigInt
    Bit
    DateTime
    [Decimal]
    Float
    NVarChar
    VarBinary
End Enum

Public Class ResultColumn
    Public Name As String
    Public Type As SqlType
    Public Sub New(name As String, type As SqlType)
        Me.Name = name
        Me.Type = type
    End Sub
End Class

''' <summary>
''' One result set. Row values: DBNull.Value for NULL, else Integer (Int), Long (BigInt), Boolean (Bit),
''' Date (DateTime), Decimal (Decimal), Double (Float), String (NVarChar), Byte() (VarBinary).
''' </summary>
Public Class ResultSet
    Public Columns As New List(Of ResultColumn)
    Public Rows As New List(Of Object())
End Class

''' <summary>What one statement of a batch gives back: a result set (or Nothing) and a row count (-1 for none).</summary>
Public Class StatementResult
    Public Results As ResultSet
    Public RowCount As Long = -1
End Class

''' <summary>A parameter of an sp_executesql request. Name includes the @. Value is DBNull.Value for NULL.</summary>
Public Class SqlParam
    Public Name As String
    Public Type As SqlType
    Public Value As Object
    ''' <summary>False when the client sent the parameter as "default" (no value): SQL Server refuses it with error 8178.</summary>
    Public Supplied As Boolean = True
End Class

''' <summary>An error to send to the client as an ERROR token; PartialResults holds what ran before it.</summary>
Public Class SqlErrorException
    Inherits Exception
    Public ReadOnly Number As Integer
    Public ReadOnly Severity As Byte
    Public PartialResults As New List(Of StatementResult)
    Public Sub New(number As Integer, message As String, Optional severity As Byte = 16)
        MyBase.New(message)
        Me.Number = number
        Me.Severity = severity
    End Sub
End Class
