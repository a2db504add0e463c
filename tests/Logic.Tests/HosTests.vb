''' <summary>
''' Exercises HOSError against seeded HOSErrors, Driver and DriverLogBook rows. List must return
''' only active error types, keyed by id and ordered by OrderBy. GetHOS must build one text report
''' per contract and date range: a heading per error type's report description, then one
''' tab-indented line per driver, with consecutive error days joined into ranges. The tests compare
''' the whole string, so spacing, CRLF breaks and the short date format all matter.
''' </summary>
Public Class HosTests
    Private Shared Sub AddErrorType(id As Integer, name As String, report As String, inActive As Boolean, orderBy As Integer)
        Scalar("INSERT INTO HOSErrors (ID, Name, InActive, OrderBy, ReportDescription) VALUES (@id, @name, @inActive, @orderBy, @report)",
               "id", id, "name", name, "inActive", inActive, "orderBy", orderBy, "report", report)
    End Sub

    ''' <summary>
    ''' The hire date doubles as the entered and edited date, and the report drops log days before
    ''' it.
    ''' </summary>
    Private Shared Function AddDriver(contractId As Integer, last As String, first As String, middle As String, suffix As String, hired As Date) As Integer
        Return Insert("Driver", "ContractID", contractId, "FirstName", first, "MiddleName", middle, "LastName", last,
                      "Suffix", suffix, "Email", "", "SSN", "", "HireDate", hired, "EnteredBy", "tester",
                      "EnteredDate", hired, "EditedBy", "tester", "EditedDate", hired)
    End Function

    ''' <summary>One log-book day for a driver with error column Error&lt;errorId&gt; set.</summary>
    Private Shared Sub AddLogDay(driverId As Integer, day As Date, errorId As Integer, Optional location As String = "")
        ' The column name is built from errorId, so the id must match an existing Error column;
        ' the flag is stored as 1.
        Scalar("INSERT INTO DriverLogBook (DriverID, LogDate, Location, Error" & errorId & ") VALUES (@driverId, @day, @location, 1)",
               "driverId", driverId, "day", day, "location", location)
    End Sub

    <Fact>
    Public Sub ListGivesActiveErrorTypesInTheirOrder()
        Connect()
        AddErrorType(8, "Form zz", "", False, 2)
        AddErrorType(7, "Speed zz", "", False, 1)
        AddErrorType(9, "Retired zz", "", True, 0)

        Dim types = HOSError.List()
        Assert.Equal("Form zz", types(8))
        Assert.False(types.ContainsKey(9))
        Dim ids = types.Keys.ToList()
        ' Speed zz has OrderBy 1 and Form zz has 2, so id 7 must come before id 8.
        Assert.True(ids.IndexOf(7) < ids.IndexOf(8))
    End Sub

    <Fact>
    Public Sub ReportCollapsesConsecutiveDaysPerDriver()
        Connect()
        AddErrorType(1, "Form", "Form & Manner:", False, 1)
        Dim lee = AddDriver(29001, "Lee", "Ann", "B", "", #1/1/2020#)
        Dim doe = AddDriver(29001, "Doe", "Jo", "", "Jr", #1/1/2020#)
        For Each logDay In {#3/1/2020#, #3/2/2020#, #3/3/2020#, #3/5/2020#}
            AddLogDay(lee, logDay, 1)
        Next
        AddLogDay(doe, #3/9/2020#, 1)
        AddLogDay(doe, #3/10/2020#, 1)

        ' Lee's days 1, 2, 3 and 5 of the month give one range and one single day, joined by a
        ' comma; Doe's two adjacent days give one range. Doe is listed before Lee though added
        ' later, and an empty middle name leaves two spaces before the suffix.
        Assert.Equal("Form & Manner:" & vbCrLf & vbTab & "Doe, Jo  Jr: 3/9/20-3/10/20" & vbCrLf & vbTab & "Lee, Ann B: 3/1/20-3/3/20, 3/5/20",
                     HOSError.GetHOS(#3/1/2020#, #3/31/2020#, 29001))
    End Sub

    <Fact>
    Public Sub ReportLeavesOutDaysBeforeHireOrOutsideTheRangeAndTypesWithoutDays()
        Connect()
        AddErrorType(2, "Speed", "Speeding:", False, 3)
        AddErrorType(3, "Drive", "Driving time:", False, 4)
        AddErrorType(4, "Rest", "Rest break:", False, 5)
        Dim kim = AddDriver(29002, "Kim", "Sue", "", "", #3/3/2020#)
        ' The hire date is the third, so this day falls before hire and is dropped; the April day
        ' below lies outside the range.
        AddLogDay(kim, #3/2/2020#, 2)
        AddLogDay(kim, #3/4/2020#, 2)
        AddLogDay(kim, #3/5/2020#, 2)
        AddLogDay(kim, #4/2/2020#, 2)
        AddLogDay(kim, #3/20/2020#, 3)

        ' Headings follow OrderBy, 3 before 4; Rest break has no days and gets no heading, and
        ' with no middle name or suffix the name ends in a space before the colon.
        Assert.Equal("Speeding:" & vbCrLf & vbTab & "Kim, Sue : 3/4/20-3/5/20" & vbCrLf & "Driving time:" & vbCrLf & vbTab & "Kim, Sue : 3/20/20",
                     HOSError.GetHOS(#3/1/2020#, #3/31/2020#, 29002))
        ' This range holds only the pre-hire day, so the report is empty rather than bare
        ' headings.
        Assert.Equal("", HOSError.GetHOS(#3/1/2020#, #3/2/2020#, 29002))
    End Sub

    <Fact>
    Public Sub InHouseReportAddsTheLocationOfEveryDay()
        AddErrorType(5, "Log", "Missing log:", False, 6)
        WithInHouseFlagOn(
            Sub()
                Dim ray = AddDriver(29003, "Ray", "Al", "", "", #1/1/2020#)
                AddLogDay(ray, #3/1/2020#, 5, "Omaha")
                AddLogDay(ray, #3/2/2020#, 5, "Boise")
                AddLogDay(ray, #3/4/2020#, 5)
                ' With the in-house flag, the locations of a range's days follow its start date in
                ' parentheses; the day with no location adds nothing.
                Assert.Equal("Missing log:" & vbCrLf & vbTab & "Ray, Al : 3/1/20 (Omaha) (Boise)-3/2/20, 3/4/20",
                             HOSError.GetHOS(#3/1/2020#, #3/31/2020#, 29003))
            End Sub)
    End Sub
End Class
