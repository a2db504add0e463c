Public Module Conversion
    Public Function ToBoolean(src As Object) As Boolean
        Dim value As String = ToString(src)
        ' Lowercasing makes "TRUE" and "True" count as true, while "1" must match exactly; an
        ' integer 1 also counts because ToString renders it as "1". Anything else, such as "yes",
        ' is False.
        Return value.ToLower() = "true" Or value = "1"
    End Function

    Public Function ToDate(src As Object) As Date
        Dim result As Date = DateExtensions.NullDate
        Try
            Date.TryParse(src, result)
        Catch ex As Exception
        End Try
        Return result
    End Function

    Public Function ToDouble(src As Object) As Double
        Dim result As Double = Double.NaN
        ' Nothing, DBNull and empty text skip parsing and yield NaN.
        If Not String.IsNullOrEmpty(ToString(src)) Then
            Try
                ' TryParse sets result to 0 on failure, so it is reset to NaN to keep "abc" apart
                ' from a real 0. Parsing follows the current culture.
                If Not Double.TryParse(src, result) Then result = Double.NaN
            Catch ex As Exception
            End Try
        End If
        Return result
    End Function

    Public Function ToInteger(src As Object) As Integer
        Dim result As Integer = 0
        Try
            ' A failed parse leaves 0, and a decimal such as "12.5" also fails, so both return 0.
            Integer.TryParse(src, result)
        Catch ex As Exception
        End Try
        Return result
    End Function

    Public Function ToString(src As Object) As String
        If src Is Nothing Then
            Return ""
        Else
            Try
                ' Numbers and dates convert to their text form. DBNull, or an object with no
                ' string conversion, throws and falls back to an empty string.
                Return CType(src, String)
            Catch ex As Exception
                Return ""
            End Try
        End If
    End Function

    Public Function ToTime(src As Object) As TimeSpan
        Try
            Return CType(src, TimeSpan)
        Catch ex As Exception
            ' In a TimeSpan function Nothing means TimeSpan.Zero, so a failed conversion looks
            ' like a zero duration.
            Return Nothing
        End Try
    End Function

    Public Function ToNullableBoolean(src As Object) As Boolean?
        ' Static arrays are built once and reused across calls. Input is lowercased first, so
        ' "TRUE" gives True and "yes" gives Nothing.
        Static TruthyValues As String() = {"1", "true"}
        Static FalsyValues As String() = {"0", "false"}
        Dim value As String = ToString(src).ToLower()
        If TruthyValues.Contains(value) Then
            Return True
        ElseIf FalsyValues.Contains(value) Then
            Return False
        Else
            Return Nothing
        End If
    End Function

    Public Function ToNullableDate(src As Object) As Date?
        Try
            Dim d As Date
            ' A parsed date equal to DateExtensions.NullDate counts as missing and returns
            ' Nothing.
            If Date.TryParse(src, d) AndAlso d <> DateExtensions.NullDate Then
                Return d
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function ToNullableDouble(src As Object) As Double?
        Try
            Dim n As Double
            ' CType(Nothing, Double?) makes the If expression nullable. A bare Nothing would be
            ' typed Double and come back as 0 instead of Nothing.
            Return If(Double.TryParse(src, n), n, CType(Nothing, Double?))
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function ToNullableInteger(src As Object) As Integer?
        Try
            Dim n As Integer
            ' Same typed Nothing as in the Double case, so "12.5" or "abc" yields Nothing rather
            ' than 0.
            Return If(Integer.TryParse(src, n), n, CType(Nothing, Integer?))
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

End Module
