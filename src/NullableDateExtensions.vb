Imports System.Runtime.CompilerServices

Public Module NullableDateExtensions

    ''' <summary>
    ''' Formats a date value for an HTML5 input of type=date
    ''' </summary>
    <Extension()>
    Public Function FormatForHtml(ByVal this As Date?) As String
        ' Delegates to FormatForHtml5, so a value at or past NullDate also gives an empty string.
        If this.HasValue Then Return this.Value.FormatForHtml5
        Return ""
    End Function

    ''' <summary>
    ''' Formats a time value for an HTML5 input of type=time
    ''' </summary>
    <Extension()>
    Public Function FormatForHtmlTime(ByVal this As Date?) As String
        If this.HasValue Then Return this.Value.ToString("HH:mm")
        Return ""
    End Function

End Module
