' Stand-in for SQL Server, used only to run the library's tests and example here.
' The T-SQL functions SQLite lacks (registered on each SQLite connection), and the value conversions of the engine.


Friend NotInheritable Class EngineFunctions

    ''' <summary>The one text form dates are stored in (sorts and compares as text).</summary>
    Public Const DateFormat As String = "yyyy-MM-dd HH:mm:ss.fff"
    Public Const Collation As String = "TSQLCI"
    Private Shared ReadOnly CanonicalDate As New Regex("^\d{4}-\d{2}-\d{2} \d{2}:\d{2}:\d{2}\.\d{3}$", RegexOptions.Compiled)
    Private Shared ReadOnly DateFormats As String() = {DateFormat, "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm", "yyyy-MM-dd",
        "yyyy-MM-ddTHH:mm:ss.FFFFFFF", "yyyy-MM-ddTHH:mm:ss", "yyyyMMdd", "yyyyMMdd HH:mm:ss"}

    ''' <summary>An error raised inside a function, carrying the SQL Server error number.</summary>
    Public Shared Function Fail(number As Integer, message As String) As Exception
        ' Errors come back as an InvalidOperationException with the error number packed into its
        ' message text, whereas the SQL Server client raises a SqlException whose Number property
        ' carries the number.
        Return New InvalidOperationException("#" & number & "#" & message)
    End Function

    Public Shared Sub Register(conn As SqliteConnection)
        conn.CreateCollation(Collation, AddressOf CompareText)
        conn.CreateFunction(Of String)("tsql_getdate", Function() Now.ToString(DateFormat, CultureInfo.InvariantCulture))
        conn.CreateFunction(Of String)("tsql_getutcdate", Function() Date.UtcNow.ToString(DateFormat, CultureInfo.InvariantCulture))
        conn.CreateFunction(Of String)("tsql_newid", Function() Guid.NewGuid().ToString().ToUpperInvariant())
        conn.CreateFunction(Of Object, Object, Object)("tsql_add", AddressOf Add, True)
        conn.CreateFunction(Of Object, Object)("tsql_todate", Function(v) ToDateText(v, False), True)
        conn.CreateFunction(Of Object, Object)("tsql_todateonly", Function(v) ToDateText(v, True), True)
        conn.CreateFunction(Of Object, Object)("tsql_tobit", AddressOf ToBitValue, True)
        conn.CreateFunction(Of Object, Object, Object)("tsql_tostr", AddressOf ToStr, True)
        conn.CreateFunction(Of Object, Object)("tsql_isnumeric", Function(v) If(IsNumericValue(v), 1L, 0L), True)
        conn.CreateFunction(Of Object)("tsql_charindex", AddressOf CharIndex, True)
        conn.CreateFunction(Of Object, Object, Object, Object)("tsql_replace", AddressOf ReplaceCI, True)
        conn.CreateFunction(Of Object, Object, Object)("tsql_right", AddressOf RightText, True)
        conn.CreateFunction(Of Object, Object)("tsql_floor", Function(v) If(IsNull(v), DBNull.Value, If(TypeOf v Is Double, CObj(Math.Floor(CDbl(v))), v)), True)
        conn.CreateFunction(Of Object, Object)("tsql_ceiling", Function(v) If(IsNull(v), DBNull.Value, If(TypeOf v Is Double, CObj(Math.Ceiling(CDbl(v))), v)), True)
        conn.CreateFunction(Of Object, Object, Object)("tsql_datepart", AddressOf DatePart, True)
        conn.CreateFunction(Of Object, Object, Object, Object)("tsql_dateadd", AddressOf DateAddPart, True)
        conn.CreateFunction(Of Object, Object, Object, Object)("tsql_datediff", AddressOf DateDiffPart, True)
        ' A negative count gives an empty string here, whereas SQL Server's REPLICATE returns NULL
        ' for a negative count.
        conn.CreateFunction(Of Object, Object, Object)("tsql_replicate", Function(s, n) If(IsNull(s) OrElse IsNull(n), DBNull.Value, CObj(String.Concat(Enumerable.Repeat(CStr(ToStr(s, Nothing)), Math.Max(0, CInt(ToDbl(n))))))), True)
    End Sub

    ''' <summary>SQL Server's default collation: case-insensitive, trailing spaces ignored.</summary>
    Public Shared Function CompareText(a As String, b As String) As Integer
        a = a.TrimEnd(" "c)
        b = b.TrimEnd(" "c)
        If String.Equals(a, b, StringComparison.OrdinalIgnoreCase) Then Return 0
        Dim c = String.Compare(a, b, CultureInfo.InvariantCulture, CompareOptions.IgnoreCase)
        If c = 0 Then c = String.Compare(a, b, StringComparison.OrdinalIgnoreCase)
        Return c
    End Function

    Public Shared Function IsNull(v As Object) As Boolean
        Return v Is Nothing OrElse TypeOf v Is DBNull
    End Function

    Public Shared Function IsCanonicalDate(s As String) As Boolean
        Return s IsNot Nothing AndAlso s.Length = 23 AndAlso CanonicalDate.IsMatch(s)
    End Function

    Public Shared Function TryParseDate(s As String, ByRef d As Date) As Boolean
        If s Is Nothing Then Return False
        s = s.Trim()
        If s = "" Then Return False
        If Date.TryParseExact(s, DateFormats, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return True
        If Date.TryParse(s, CultureInfo.CurrentCulture, DateTimeStyles.None, d) Then Return True
        Return Date.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.None, d)
    End Function

    Public Shared Function DateText(d As Date) As String
        Return d.ToString(DateFormat, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>A value as a date, or Nothing.</summary>
    Public Shared Function AsDate(v As Object) As Date?
        If IsNull(v) Then Return Nothing
        If TypeOf v Is Date Then Return CDate(v)
        If TypeOf v Is String Then
            Dim d As Date
            If CStr(v).Trim() = "" Then Return New Date(1900, 1, 1)
            If TryParseDate(CStr(v), d) Then Return d
            Throw Fail(241, "Conversion failed when converting date and/or time from character string.")
        End If
        If TypeOf v Is Long OrElse TypeOf v Is Double Then Return New Date(1900, 1, 1).AddDays(CDbl(v))
        Throw Fail(241, "Conversion failed when converting date and/or time from character string.")
    End Function

    Private Shared Function ToDateText(v As Object, dateOnly As Boolean) As Object
        Dim d = AsDate(v)
        If Not d.HasValue Then Return DBNull.Value
        Return DateText(If(dateOnly, d.Value.Date, d.Value))
    End Function

    Private Shared Function ToBitValue(v As Object) As Object
        If IsNull(v) Then Return DBNull.Value
        If TypeOf v Is String Then
            Dim s = CStr(v).Trim()
            If s.Equals("true", StringComparison.OrdinalIgnoreCase) Then Return 1L
            If s.Equals("false", StringComparison.OrdinalIgnoreCase) Then Return 0L
            Dim n As Double
            If Double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, n) Then Return If(n <> 0, 1L, 0L)
            Throw Fail(245, "Conversion failed when converting the nvarchar value '" & s & "' to data type bit.")
        End If
        Return If(ToDbl(v) <> 0, 1L, 0L)
    End Function

    Public Shared Function ToDbl(v As Object) As Double
        If TypeOf v Is Long Then Return CLng(v)
        If TypeOf v Is Double Then Return CDbl(v)
        If TypeOf v Is String Then
            Dim n As Double
            If Double.TryParse(CStr(v).Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, n) Then Return n
            Throw Fail(245, "Conversion failed when converting the nvarchar value '" & CStr(v) & "' to data type int.")
        End If
        Return Convert.ToDouble(v, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>Text of a value as CONVERT(varchar, value[, style]) gives it (dates by style 101/103/112/120/121).</summary>
    Private Shared Function ToStr(v As Object, style As Object) As Object
        If IsNull(v) Then Return DBNull.Value
        If TypeOf v Is String Then
            Dim s = CStr(v)
            If Not IsNull(style) AndAlso IsCanonicalDate(s) Then
                Dim d = Date.ParseExact(s, DateFormat, CultureInfo.InvariantCulture)
                Select Case CInt(ToDbl(style))
                    Case 101 : Return d.ToString("MM/dd/yyyy", CultureInfo.InvariantCulture)
                    Case 103 : Return d.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)
                    Case 112 : Return d.ToString("yyyyMMdd", CultureInfo.InvariantCulture)
                    ' Any style not listed here, and a date converted with no style at all, comes
                    ' back in the stored text form. SQL Server's default style instead gives text
                    ' such as "mon dd yyyy hh:miAM".
                    Case 120, 20 : Return d.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
                    Case 108 : Return d.ToString("HH:mm:ss", CultureInfo.InvariantCulture)
                End Select
            End If
            Return s
        End If
        If TypeOf v Is Long Then Return CLng(v).ToString(CultureInfo.InvariantCulture)
        If TypeOf v Is Double Then Return CDbl(v).ToString(CultureInfo.InvariantCulture)
        If TypeOf v Is Byte() Then Return Encoding.UTF8.GetString(CType(v, Byte()))
        Return Convert.ToString(v, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>T-SQL +: concatenation when a side is text, date plus days, else numeric addition. NULL gives NULL.</summary>
    Private Shared Function Add(a As Object, b As Object) As Object
        If IsNull(a) OrElse IsNull(b) Then Return DBNull.Value
        Dim aText = TypeOf a Is String, bText = TypeOf b Is String
        If aText AndAlso bText Then Return CStr(a) & CStr(b)
        If aText OrElse bText Then
            Dim s = CStr(If(aText, a, b)), other = If(aText, b, a)
            If IsCanonicalDate(s) AndAlso (TypeOf other Is Long OrElse TypeOf other Is Double) Then
                Return DateText(Date.ParseExact(s, DateFormat, CultureInfo.InvariantCulture).AddDays(ToDbl(other)))
            End If
            Dim n As Double
            ' Text that does not read as a number is concatenated here. In SQL Server, adding text
            ' to an int raises conversion error 245, because int outranks text and the text is
            ' converted.
            If TypeOf other Is Byte() OrElse Not Double.TryParse(s.Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, n) Then
                Return CStr(ToStr(a, Nothing)) & CStr(ToStr(b, Nothing))
            End If
            If TypeOf other Is Long AndAlso n = Math.Truncate(n) AndAlso Not s.Contains(".") Then Return CLng(other) + CLng(n)
            ' Text with a fraction plus an integer gives a Double here, so '1.5' + 1 returns 2.5.
            ' SQL Server converts '1.5' to int and fails with error 245.
            Return ToDbl(other) + n
        End If
        If TypeOf a Is Long AndAlso TypeOf b Is Long Then Return CLng(a) + CLng(b)
        If TypeOf a Is Byte() AndAlso TypeOf b Is Byte() Then Return CType(a, Byte()).Concat(CType(b, Byte())).ToArray()
        Return ToDbl(a) + ToDbl(b)
    End Function

    Public Shared Function IsNumericValue(v As Object) As Boolean
        If IsNull(v) Then Return False
        If TypeOf v Is Long OrElse TypeOf v Is Double Then Return True
        If TypeOf v Is String Then
            Dim s = CStr(v).Trim()
            ' A lone sign or point gives 0 here, whereas SQL Server's ISNUMERIC returns 1 for '+',
            ' '-' and '.'.
            If s = "" OrElse s = "." OrElse s = "+" OrElse s = "-" Then Return False
            Dim n As Double
            Return Double.TryParse(s, NumberStyles.Float Or NumberStyles.AllowThousands Or NumberStyles.AllowCurrencySymbol, CultureInfo.InvariantCulture, n)
        End If
        Return False
    End Function

    Private Shared Function CharIndex(args As Object()) As Object
        If IsNull(args(0)) OrElse IsNull(args(1)) Then Return DBNull.Value
        Dim find = CStr(ToStr(args(0), Nothing)), s = CStr(ToStr(args(1), Nothing))
        Dim start = 0
        If args.Length > 2 AndAlso Not IsNull(args(2)) Then start = Math.Max(0, CInt(ToDbl(args(2))) - 1)
        If find = "" OrElse start > s.Length Then Return 0L
        Return CLng(s.IndexOf(find, start, StringComparison.OrdinalIgnoreCase) + 1)
    End Function

    Private Shared Function ReplaceCI(s As Object, find As Object, repl As Object) As Object
        If IsNull(s) OrElse IsNull(find) OrElse IsNull(repl) Then Return DBNull.Value
        Dim f = CStr(ToStr(find, Nothing))
        If f = "" Then Return ToStr(s, Nothing)
        Return CStr(ToStr(s, Nothing)).Replace(f, CStr(ToStr(repl, Nothing)), StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Function RightText(s As Object, n As Object) As Object
        If IsNull(s) OrElse IsNull(n) Then Return DBNull.Value
        Dim t = CStr(ToStr(s, Nothing)), k = CInt(ToDbl(n))
        ' A negative length gives an empty string here, whereas SQL Server's RIGHT raises an
        ' invalid-length error; only a length of 0 gives an empty string there.
        If k <= 0 Then Return ""
        Return If(k >= t.Length, t, t.Substring(t.Length - k))
    End Function

    Private Shared Function PartName(p As Object) As String
        Select Case CStr(p).ToLowerInvariant()
            Case "year", "yy", "yyyy" : Return "year"
            Case "quarter", "qq", "q" : Return "quarter"
            Case "month", "mm", "m" : Return "month"
            Case "dayofyear", "dy", "y" : Return "dayofyear"
            Case "day", "dd", "d" : Return "day"
            Case "week", "wk", "ww" : Return "week"
            Case "weekday", "dw", "w" : Return "weekday"
            Case "hour", "hh" : Return "hour"
            Case "minute", "mi", "n" : Return "minute"
            Case "second", "ss", "s" : Return "second"
            Case "millisecond", "ms" : Return "millisecond"
        End Select
        Throw Fail(155, "'" & CStr(p) & "' is not a recognized datepart option.")
    End Function

    Private Shared Function DatePart(p As Object, v As Object) As Object
        Dim d = AsDate(v)
        If Not d.HasValue Then Return DBNull.Value
        Dim x = d.Value
        Select Case PartName(p)
            Case "year" : Return CLng(x.Year)
            Case "quarter" : Return CLng((x.Month - 1) \ 3 + 1)
            Case "month" : Return CLng(x.Month)
            Case "dayofyear" : Return CLng(x.DayOfYear)
            Case "day" : Return CLng(x.Day)
            Case "week" : Return CLng((x.DayOfYear + CInt(New Date(x.Year, 1, 1).DayOfWeek) - 1) \ 7 + 1)
            Case "weekday" : Return CLng(CInt(x.DayOfWeek) + 1)
            Case "hour" : Return CLng(x.Hour)
            Case "minute" : Return CLng(x.Minute)
            Case "second" : Return CLng(x.Second)
            Case Else : Return CLng(x.Millisecond)
        End Select
    End Function

    Private Shared Function DateAddPart(p As Object, n As Object, v As Object) As Object
        If IsNull(n) Then Return DBNull.Value
        Dim d = AsDate(v)
        If Not d.HasValue Then Return DBNull.Value
        Dim k = CInt(Math.Truncate(ToDbl(n)))
        Dim x = d.Value
        Select Case PartName(p)
            Case "year" : x = x.AddYears(k)
            Case "quarter" : x = x.AddMonths(3 * k)
            Case "month" : x = x.AddMonths(k)
            Case "dayofyear", "day", "weekday" : x = x.AddDays(k)
            Case "week" : x = x.AddDays(7 * k)
            Case "hour" : x = x.AddHours(k)
            Case "minute" : x = x.AddMinutes(k)
            Case "second" : x = x.AddSeconds(k)
            Case Else : x = x.AddMilliseconds(k)
        End Select
        Return DateText(x)
    End Function

    ''' <summary>DATEDIFF counts the boundaries crossed, as SQL Server does.</summary>
    Private Shared Function DateDiffPart(p As Object, v1 As Object, v2 As Object) As Object
        Dim d1 = AsDate(v1), d2 = AsDate(v2)
        If Not d1.HasValue OrElse Not d2.HasValue Then Return DBNull.Value
        Dim a = d1.Value, b = d2.Value
        Select Case PartName(p)
            Case "year" : Return CLng(b.Year - a.Year)
            Case "quarter" : Return CLng((b.Year - a.Year) * 4 + ((b.Month - 1) \ 3) - ((a.Month - 1) \ 3))
            Case "month" : Return CLng((b.Year - a.Year) * 12 + b.Month - a.Month)
            Case "dayofyear", "day", "weekday" : Return CLng((b.Date - a.Date).TotalDays)
            Case "week" : Return CLng((b.Date.AddDays(-CInt(b.DayOfWeek)) - a.Date.AddDays(-CInt(a.DayOfWeek))).TotalDays / 7)
            Case "hour" : Return CLng(Math.Floor((Trunc(b, TimeSpan.TicksPerHour) - Trunc(a, TimeSpan.TicksPerHour)) / TimeSpan.TicksPerHour))
            Case "minute" : Return CLng(Math.Floor((Trunc(b, TimeSpan.TicksPerMinute) - Trunc(a, TimeSpan.TicksPerMinute)) / TimeSpan.TicksPerMinute))
            Case "second" : Return CLng(Math.Floor((Trunc(b, TimeSpan.TicksPerSecond) - Trunc(a, TimeSpan.TicksPerSecond)) / TimeSpan.TicksPerSecond))
            Case Else : Return CLng(Math.Floor((Trunc(b, TimeSpan.TicksPerMillisecond) - Trunc(a, TimeSpan.TicksPerMillisecond)) / TimeSpan.TicksPerMillisecond))
        End Select
    End Function

    Private Shared Function Trunc(d As Date, unit As Long) As Double
        Return CDbl(d.Ticks - d.Ticks Mod unit)
    End Function

    ''' <summary>A client parameter value in the form SQLite stores: Boolean 0/1, Date as text, Decimal as REAL.</summary>
    Public Shared Function ToSqliteValue(v As Object) As Object
        If IsNull(v) Then Return DBNull.Value
        Select Case True
            Case TypeOf v Is Boolean : Return If(CBool(v), 1L, 0L)
            Case TypeOf v Is Date : Return DateText(CDate(v))
            Case TypeOf v Is DateTimeOffset : Return DateText(CType(v, DateTimeOffset).DateTime)
            ' Decimal is stored as a Double, so digits past Double precision are lost, unlike SQL
            ' Server's exact decimal.
            Case TypeOf v Is Decimal : Return CDbl(CDec(v))
            Case TypeOf v Is Single : Return CDbl(CSng(v))
            Case TypeOf v Is Integer, TypeOf v Is Short, TypeOf v Is Byte, TypeOf v Is Long : Return Convert.ToInt64(v)
            Case TypeOf v Is Guid : Return v.ToString().ToUpperInvariant()
            Case TypeOf v Is Char : Return CStr(v)
        End Select
        Return v
    End Function

    ''' <summary>The SQL Server type of a declared column type name (Nothing when unknown).</summary>
    Public Shared Function TypeOfDecl(decl As String) As SqlType?
        If String.IsNullOrEmpty(decl) Then Return Nothing
        Dim n = decl.Trim().ToUpperInvariant()
        Dim i = n.IndexOfAny({"("c, " "c})
        If i >= 0 Then n = n.Substring(0, i)
        Select Case n
            ' SMALLINT and TINYINT map to Int, so their values are read as Integer, whereas
            ' SqlClient returns Short and Byte for them.
            Case "INT", "SMALLINT", "TINYINT" : Return SqlType.Int
            Case "BIGINT" : Return SqlType.BigInt
            Case "BIT" : Return SqlType.Bit
            Case "DATETIME", "DATE", "SMALLDATETIME", "DATETIME2" : Return SqlType.DateTime
            Case "DECIMAL", "NUMERIC", "MONEY", "SMALLMONEY" : Return SqlType.Decimal
            ' REAL maps to Float and is read as Double, whereas SqlClient returns Single for real.
            Case "FLOAT", "REAL" : Return SqlType.Float
            Case "VARBINARY", "BINARY", "IMAGE" : Return SqlType.VarBinary
            ' UNIQUEIDENTIFIER maps to NVarChar and is read as text, whereas SqlClient returns a
            ' Guid.
            Case "CHAR", "VARCHAR", "NCHAR", "NVARCHAR", "NTEXT", "UNIQUEIDENTIFIER", "XML", "SYSNAME" : Return SqlType.NVarChar
        End Select
        Return Nothing
    End Function

    ''' <summary>Converts one value read from SQLite to the .NET type of a result column; False when it cannot.</summary>
    Public Shared Function TryConvert(v As Object, t As SqlType, ByRef result As Object) As Boolean
        result = DBNull.Value
        If IsNull(v) Then Return True
        Try
            Select Case t
                Case SqlType.Int, SqlType.BigInt
                    Dim n As Long
                    If TypeOf v Is Long Then
                        n = CLng(v)
                    ElseIf TypeOf v Is Double Then
                        n = CLng(Math.Truncate(CDbl(v)))
                    ElseIf TypeOf v Is String Then
                        If Not Long.TryParse(CStr(v).Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, n) Then Return False
                    Else
                        Return False
                    End If
                    If t = SqlType.Int Then
                        If n < Integer.MinValue OrElse n > Integer.MaxValue Then Return False
                        result = CInt(n)
                    Else
                        result = n
                    End If
                Case SqlType.Bit
                    If TypeOf v Is Long OrElse TypeOf v Is Double Then
                        result = ToDbl(v) <> 0
                    ElseIf TypeOf v Is String Then
                        result = CLng(ToBitValue(v)) <> 0
                    Else
                        Return False
                    End If
                Case SqlType.DateTime
                    If Not TypeOf v Is String Then Return False
                    Dim d As Date
                    If Not TryParseDate(CStr(v), d) Then Return False
                    result = d
                Case SqlType.Decimal
                    If TypeOf v Is Long Then
                        result = CDec(CLng(v))
                    ElseIf TypeOf v Is Double Then
                        result = CDec(CDbl(v))
                    ElseIf TypeOf v Is String Then
                        Dim m As Decimal
                        If Not Decimal.TryParse(CStr(v).Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, m) Then Return False
                        result = m
                    Else
                        Return False
                    End If
                Case SqlType.Float
                    If TypeOf v Is Long OrElse TypeOf v Is Double Then
                        result = ToDbl(v)
                    ElseIf TypeOf v Is String Then
                        Dim m As Double
                        If Not Double.TryParse(CStr(v).Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, m) Then Return False
                        result = m
                    Else
                        Return False
                    End If
                Case SqlType.VarBinary
                    If Not TypeOf v Is Byte() Then Return False
                    result = v
                Case Else
                    If TypeOf v Is Byte() Then
                        result = "0x" & Convert.ToHexString(CType(v, Byte()))
                    Else
                        result = ToStr(v, Nothing)
                    End If
            End Select
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>The type of an expression column, from its values.</summary>
    Public Shared Function TypeOfValues(values As IEnumerable(Of Object)) As SqlType
        Dim allLong = True, allNum = True, allBlob = True, allDate = True, any = False
        Dim big = False
        For Each v In values
            If IsNull(v) Then Continue For
            any = True
            If TypeOf v Is Long Then
                Dim n = CLng(v)
                If n < Integer.MinValue OrElse n > Integer.MaxValue Then big = True
            Else
                allLong = False
            End If
            If Not (TypeOf v Is Long OrElse TypeOf v Is Double) Then allNum = False
            If Not TypeOf v Is Byte() Then allBlob = False
            If Not (TypeOf v Is String AndAlso IsCanonicalDate(CStr(v))) Then allDate = False
        Next
        If Not any Then Return SqlType.NVarChar
        If allLong Then Return If(big, SqlType.BigInt, SqlType.Int)
        If allNum Then Return SqlType.Float
        If allBlob Then Return SqlType.VarBinary
        If allDate Then Return SqlType.DateTime
        Return SqlType.NVarChar
    End Function

End Class
