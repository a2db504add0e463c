' Date helpers built around a sentinel NullDate: Clip folds out-of-range dates onto it,
' FormatForHtml5 renders it as empty, and Unclip maps it to a later sentinel.
Imports System.Runtime.CompilerServices

Public Module DateExtensions

    Public ReadOnly Property NullDate As Date
        Get
            Return #9/9/9998#
        End Get
    End Property

    ''' <summary>
    ''' Formats a date value for an HTML5 input of type=date
    ''' </summary>
    <Extension()>
    Public Function FormatForHtml5(ByVal this As Date) As String
        ' Dates on or after NullDate, including Unclip's result, give an empty string.
        If Not this < NullDate Then Return ""
        Return this.ToString("yyyy-MM-dd")
    End Function

    <Extension()>
    Public Function Clip(ByVal src As Date) As Date
        ' Only dates from year 1900 up to NullDate inclusive are kept, and anything else becomes
        ' NullDate.
        If src.Year >= 1900 AndAlso src <= NullDate Then Return src
        Return NullDate
    End Function

    <Extension()>
    Public Function Format(ByVal src As Date, Optional ByVal fmt As String = "M/d/yyyy") As String
        Return src.ToString(fmt)
    End Function

    <Extension()>
    Public Function Unclip(ByVal src As Date) As Date
        If src = NullDate Then Return #9/9/9999#
        Return src
    End Function

    <Extension()>
    Public Function RoundToDay(ByVal src As Date, Optional ByVal RoundUp As Boolean = False) As Date
        If RoundUp Then
            ' Rounding up gives the day's last millisecond, 23:59:59.999, for an inclusive end
            ' bound.
            Return New Date(src.Year, src.Month, src.Day).AddDays(1).AddMilliseconds(-1)
        Else
            Return New Date(src.Year, src.Month, src.Day)
        End If
    End Function

End Module
