''' <summary>Password and hash helpers, value conversion helpers and the extension modules.</summary>
Public Class ConversionTests
    ''' <summary>
    ''' Every character of a generated password must come from this set.
    ''' </summary>
    Private Const Alphabet As String = "ABCDEFGHIJKLMNPQRSTUVWXYZabcdefghjkmnpqrstuvwxyz23456789@#$=+?"

    <Fact>
    Public Sub PasswordsAndSaltedHashes()
        ' GeneratePassword with no argument gives 8 characters.
        Dim pw1 = Security.GeneratePassword(12), pw2 = Security.GeneratePassword()
        Assert.Equal({12, 8}, {pw1.Length, pw2.Length})
        Assert.All(pw1 & pw2, Sub(c) Assert.True(Alphabet.Contains(c), c))
        ' Two 12-character passwords are expected to differ, so generation does not repeat a fixed
        ' result.
        Assert.NotEqual(pw1, Security.GeneratePassword(12))

        Dim salt = Security.GenerateSalt(), salt2 = Security.GenerateSalt()
        ' GenerateSalt returns 64 bytes, and two calls must give different salts.
        Assert.Equal(64, salt.Length)
        Assert.NotEqual(salt, salt2)
        Dim h = Security.Hash(pw1, salt)
        Using sha As New SHA256Managed()
            ' Hash is SHA-256 over the password's bytes in Encoding.Default followed by the salt
            ' bytes, so the same password and salt always give the same 32 bytes.
            Assert.Equal(sha.ComputeHash(Encoding.Default.GetBytes(pw1).Concat(salt).ToArray()), h)
        End Using
        Assert.Equal(h, Security.Hash(pw1, salt))
        Assert.NotEqual(h, Security.Hash(pw1, salt2))
        Assert.NotEqual(h, Security.Hash(pw2, salt))
    End Sub

    <Fact>
    Public Sub HashNeedsASaltAndLeavesItsInputAlone()
        Dim src = Encoding.ASCII.GetBytes("secret")
        ' A Nothing salt throws ArgumentNullException, while a 3-byte salt still yields a 32-byte
        ' hash and leaves the source bytes unchanged.
        Assert.Throws(Of ArgumentNullException)(Sub() Security.Hash(src, Nothing))
        Assert.Equal(32, Security.Hash(src, {1, 2, 3}).Length)
        Assert.Equal(Encoding.ASCII.GetBytes("secret"), src)
        ' A requested length of 0 yields an empty password.
        Assert.Equal("", Security.GeneratePassword(0))
    End Sub

    <Fact>
    Public Sub ValuesFromARowAreConverted()
        ' True, "TRUE" and 1 count as true, but "yes" does not.
        Assert.Equal({True, True, True, False}, {Conversion.ToBoolean(True), Conversion.ToBoolean("TRUE"), Conversion.ToBoolean(1), Conversion.ToBoolean("yes")})
        Assert.Equal(#3/5/2024 2:20:00 PM#, Conversion.ToDate(#3/5/2024 2:20:00 PM#))
        ' ToDate accepts year-month-day text as well as a Date value.
        Assert.Equal(#3/5/2024#, Conversion.ToDate("2024-03-05"))
        Assert.Equal({12.5, 3.0}, {Conversion.ToDouble(12.5D), Conversion.ToDouble("3")})
        Assert.Equal({42, 7}, {Conversion.ToInteger(42L), Conversion.ToInteger("7")})
        Assert.Equal({"abc", "5"}, {Conversion.ToString("abc"), Conversion.ToString(5)})
        Assert.Equal(TimeSpan.FromMinutes(90), Conversion.ToTime(TimeSpan.FromMinutes(90)))
        Assert.Equal({True, False}, {Conversion.ToNullableBoolean("True").Value, Conversion.ToNullableBoolean(0).Value})
        Assert.Equal(#3/5/2024#, Conversion.ToNullableDate("2024-03-05").Value)
        Assert.Equal(2.5, Conversion.ToNullableDouble("2.5").Value)
        Assert.Equal(9, Conversion.ToNullableInteger(9).Value)
    End Sub

    <Fact>
    Public Sub MissingValuesGiveEachHelpersDefault()
        ' DBNull and Nothing are both treated as a missing value by every helper.
        For Each missing In {DBNull.Value, Nothing}
            Assert.False(Conversion.ToBoolean(missing))
            ' A missing Double becomes NaN, not 0.
            Assert.True(Double.IsNaN(Conversion.ToDouble(missing)))
            Assert.Equal(0, Conversion.ToInteger(missing))
            Assert.Equal("", Conversion.ToString(missing))
            Assert.Equal(TimeSpan.Zero, Conversion.ToTime(missing))
            Assert.Null(Conversion.ToNullableBoolean(missing))
            Assert.Null(Conversion.ToNullableDate(missing))
            Assert.Null(Conversion.ToNullableDouble(missing))
            Assert.Null(Conversion.ToNullableInteger(missing))
        Next
        ' A NULL date reads as the NullDate sentinel, and the sentinel itself counts as missing.
        Assert.Equal(DateExtensions.NullDate, Conversion.ToDate(DBNull.Value))
        Assert.Null(Conversion.ToNullableDate(DateExtensions.NullDate))
        ' Text that is not a value gives no value (NaN for a Double), or the type's zero where the result cannot be empty.
        Assert.True(Double.IsNaN(Conversion.ToDouble("n/a")))
        Assert.Null(Conversion.ToNullableBoolean("maybe"))
        Assert.Null(Conversion.ToNullableDouble("n/a"))
        Assert.Equal(0, Conversion.ToInteger("n/a"))
    End Sub

    <Fact>
    Public Sub DatesAreClippedFormattedAndRounded()
        Dim d = #3/5/2024 2:20:00 PM#
        ' Clip keeps an ordinary date, but maps both early values tried here (Date.MinValue and
        ' the year-1800 start) to NullDate.
        Assert.Equal({d, DateExtensions.NullDate, DateExtensions.NullDate}, {d.Clip(), #1/1/1800#.Clip(), Date.MinValue.Clip()})
        ' Unclip turns NullDate into a year-9999 date and leaves other dates alone.
        Assert.Equal({#9/9/9999#, d}, {DateExtensions.NullDate.Unclip(), d.Unclip()})
        ' RoundToDay gives midnight, or with True the last millisecond of the same day.
        Assert.Equal({#3/5/2024#, #3/5/2024 11:59:59 PM#.AddMilliseconds(999)}, {d.RoundToDay(), d.RoundToDay(True)})
        ' Format with no pattern gives the month/day/year form without leading zeros; a pattern
        ' argument is applied as given.
        Assert.Equal({"3/5/2024", "2024-03"}, {d.Format(), d.Format("yyyy-MM")})
        Assert.Equal({"2024-03-05", ""}, {d.FormatForHtml5(), DateExtensions.NullDate.FormatForHtml5()})
        ' FormatForHtml and FormatForHtmlTime give year-month-day and 24-hour time; NullDate and
        ' Nothing both give empty text.
        Assert.Equal({"2024-03-05", "14:20", "", "", ""}, {CType(d, Date?).FormatForHtml(), CType(d, Date?).FormatForHtmlTime(),
                     CType(DateExtensions.NullDate, Date?).FormatForHtml(), CType(Nothing, Date?).FormatForHtml(), CType(Nothing, Date?).FormatForHtmlTime()})
        ' A Double? gets two decimals, and Nothing gives empty text.
        Assert.Equal({"7.50", ""}, {CType(7.5, Double?).FormatForHtml(), CType(Nothing, Double?).FormatForHtml()})
    End Sub

    <Fact>
    Public Sub StringsAreMaskedRotatedAndTurnedIntoBytes()
        ' MaskSocial keeps the last four characters; shorter input is right-aligned in those four
        ' places, so "12" becomes two spaces then "12".
        Assert.Equal({"***-**-6789", "***-**-  12"}, {"123456789".MaskSocial(), "12".MaskSocial()})
        ' Rotate(n) moves the first n characters to the end; a negative n turns the other way. n
        ' is taken modulo the length, so 8 on four characters changes nothing.
        Assert.Equal({"bcda", "dabc", "abcd", "x"}, {"abcd".Rotate(1), "abcd".Rotate(-1), "abcd".Rotate(8), "x".Rotate(3)})
        ' ToBytes gives two bytes per character, low byte first, as in UTF-16 little-endian.
        Assert.Equal(New Byte() {65, 0, 66, 0}, "AB".ToBytes())
    End Sub

    Private Class Stamp
        Public Property Name As String
        Public Property Day As Date
    End Class

    Private Shared Function Same(a As Object, b As Object) As Boolean
        Return ObjectExtensions.IsEqualTo(a, b)
    End Function

    <Fact>
    Public Sub ObjectsAreComparedByValue()
        ' Numbers, strings and dates compare directly.
        Assert.Equal({True, False, True, False, False}, {Same(1, 1), Same(1, 2), Same("TX", "TX"), Same("TX", "VA"), Same(#3/5/2024#, #3/6/2024#)})
        Assert.True(Same(Double.NaN, Double.NaN)) ' two unset values
        ' Lists element by element, in order; dictionaries by keys and values.
        Dim a As New List(Of Integer) From {1, 2}
        ' Order matters: the same elements reversed compare unequal.
        Assert.Equal({True, False, False}, {a.IsEqualTo(New List(Of Integer) From {1, 2}), a.IsEqualTo(New List(Of Integer) From {3, 4}),
                     a.IsEqualTo(New List(Of Integer) From {2, 1})})
        Dim prices As New Dictionary(Of String, Double) From {{"TX", 1.5}, {"VA", 2}}
        ' A changed value or a changed key both make the dictionaries unequal.
        Assert.Equal({True, False, False}, {prices.IsEqualTo(New Dictionary(Of String, Double) From {{"TX", 1.5}, {"VA", 2}}),
                     prices.IsEqualTo(New Dictionary(Of String, Double) From {{"TX", 1.5}, {"VA", 3}}),
                     prices.IsEqualTo(New Dictionary(Of String, Double) From {{"TX", 1.5}, {"OK", 2}})})
        ' Other objects by their public properties, dates out of range counting as equal.
        Dim s As New Stamp With {.Name = "a", .Day = Date.MinValue}
        Assert.Equal({True, False, False}, {Same(s, New Stamp With {.Name = "a", .Day = #1/1/1800#}),
                     Same(s, New Stamp With {.Name = "b", .Day = Date.MinValue}), Same(s, New Stamp With {.Name = "a", .Day = #3/5/2024#})})
    End Sub

    <Fact>
    Public Sub ObjectsAreDumpedPropertyByProperty()
        ' var_dump writes one "Name = value" line per public property, each ending in CRLF,
        ' quoting strings and writing an unset reference as null.
        Dim dump = New QBInvoiceItem With {.ItemName = "Audit", .Quantity = 4}.var_dump()
        Assert.Contains("ItemName = ""Audit""" & vbCrLf, dump)
        Assert.Contains("Quantity = 4" & vbCrLf, dump)
        Assert.Contains("ItemDescription = null" & vbCrLf, dump)
    End Sub
End Class
