' Gives two-decimal text for an optional number, so 3.14159 gives "3.14", and empty text when
' there is no value.
Imports System.Runtime.CompilerServices

Public Module NullableDoubleExtensions

    <Extension()>
    Public Function FormatForHtml(this As Double?) As String
        If this.HasValue Then Return this.Value.ToString("F2")
        Return ""
    End Function

End Module
