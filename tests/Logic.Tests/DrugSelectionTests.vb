Imports Logic.Tests.DrugTestingTests

''' <summary>
''' DA5: the quarterly random drug and alcohol selection (DrugSelection_Old) on pools of drivers made here.
''' Profiles record under test types 3 and 4, the ids the selection's exclusions name.
''' </summary>
Public Class DrugSelectionTests
    ''' <summary>
    ''' Returns the new profile's id, with its drug and alcohol types set to 3 and 4. The loop adds
    ''' nothing once the highest id is already 4 or more. NextOccurence is set far ahead, so a test
    ''' can see whether SavePool moved it.
    ''' </summary>
    Private Shared Function NewProfile() As Integer
        ' The random drug and alcohol types are 3 and 4: make sure ids up to 4 are taken.
        While CInt(Scalar("SELECT ISNULL(MAX(ID), 0) FROM DrugAlcoholTestType")) < 4
            NewTestType("Drug Test: Random")
        End While
        Return InsertWithId("DrugRandomizerProfile", "DrugTestTypeID", 3, "AlcoholTestTypeID", 4, "NextOccurence", #1/1/2030#)
    End Function

    ''' <summary>
    ''' Every setting BuildQuarterlyPool checks is filled in. DueDate is two months after testDate,
    ''' and Notes is the text the saved tests are later matched on.
    ''' </summary>
    Private Shared Function NewSelection(profileId As Integer, drugRate As Double, alcoholRate As Double, drugAlternates As Integer,
                                         alcoholAlternates As Integer, testDate As Date) As DrugSelection_Old
        Return New DrugSelection_Old With {.ProfileId = profileId, .ProfileName = "Pool " & profileId, .TargetDrugRate = drugRate,
            .TargetAlcoholRate = alcoholRate, .TargetDrugAlternatesCount = drugAlternates, .TargetAlcoholAlternatesCount = alcoholAlternates,
            .TestDate = testDate, .DueDate = testDate.AddMonths(2), .DrugTestName = "Drug Test: Random",
            .AlcoholTestName = "Alcohol Test: Random", .Notes = "Quarterly random"}
    End Function

    ''' <summary>
    ''' Keeps order and duplicates, so tests can check uniqueness with Distinct.
    ''' </summary>
    Private Shared Function Ids(tests As List(Of DrugSelection_Old.TestInformation)) As List(Of Integer)
        Return tests.Select(Function(t) t.DriverId).ToList()
    End Function

    ''' <summary>
    ''' Callers pass the table and WHERE clause, and this puts "SELECT COUNT(*) FROM " in front of
    ''' them.
    ''' </summary>
    Private Shared Function Count(sql As String, ParamArray nameValues() As Object) As Integer
        Return CInt(Scalar("SELECT COUNT(*) FROM " & sql, nameValues))
    End Function

    <Fact>
    Public Sub QuarterlyPoolIsBuiltAndSavedAsTestsAndReportRows()
        Connect()
        Dim profile = NewProfile()
        Dim contractA = NewContract(profile)
        Dim contractB = NewContract(profile)
        Dim drivers As New List(Of Integer)
        ' Six drivers on contract A and four on contract B give a pool of 10, with per-contract
        ' sizes 6 and 4.
        For i = 1 To 6 : drivers.Add(NewDriver(contractA, "Able" & i)) : Next
        For i = 1 To 4 : drivers.Add(NewDriver(contractB, "Baker" & i)) : Next

        ' By the formula in the counts test, January is quarter 1. Drug is 1/4 × 0.5 × 10 + 0.49 =
        ' 1.74, rounded to 2; alcohol is 1/4 × 0.1 × 10 + 0.49 = 0.74, rounded to 1.
        Dim pool = NewSelection(profile, 0.5, 0.1, 1, 1, #1/15/2024#)
        pool.BuildQuarterlyPool()
        Assert.True(pool.PoolBuilt)
        Assert.Equal(10, pool.CurrentPoolSize)
        Assert.Equal(2, pool.CurrentSelectionDrug)
        Assert.Equal(1, pool.CurrentSelectionAlcohol)
        Dim picks = Ids(pool.DrugSelections)
        Assert.Equal(2, picks.Distinct().Count())
        Assert.All(picks, Sub(id) Assert.Contains(id, drivers))
        ' The single alcohol pick is expected to be one of the drug picks.
        Dim alcoholPick = pool.AlcoholSelections.Single()
        Assert.Contains(alcoholPick.DriverId, picks)
        Dim alternates = Ids(pool.DrugAlternateSelections)
        ' One drug alternate was requested, yet two come back, one from each contract, and neither
        ' is a drug pick.
        Assert.Equal({contractA, contractB}, pool.DrugAlternateSelections.Select(Function(t) t.ContractId).OrderBy(Function(c) c))
        Assert.Empty(alternates.Intersect(picks))
        Dim alcoholAlternate = pool.AlcoholAlternateSelections.Single()
        Assert.Contains(alcoholAlternate.DriverId, alternates)
        ' Field 3 of a selection's ToArray holds the SSN with "***-**-" in front.
        Assert.StartsWith("***-**-", CStr(pool.DrugSelections(0).ToArray()(3)))

        Dim testId = pool.SavePool("alice")
        Assert.Equal(1, Count("DrugRandomizerTest WHERE ID=@t AND ProfileID=@p AND Occurence='Quarterly' AND DrugPoolSize=10 AND DrugSelected=2 " &
                              "AND AlcoholSelected=1 AND DrugAlternateSelected=2 AND AlcoholAlternateSelected=1 AND EnteredBy='alice'", "t", testId, "p", profile))
        ' A quarterly save sets NextOccurence to three months after TestDate, so 1/15/2024 becomes
        ' 4/15/2024.
        Assert.Equal(#4/15/2024#, CDate(Scalar("SELECT NextOccurence FROM DrugRandomizerProfile WHERE ID=@p", "p", profile)))

        ' Six empty names are appended so testNames(0) exists even if List() returns none. Each
        ' saved test is expected to store that first name as Test1 with result Negative.
        Dim testNames = DrugAlcoholTestResultName.List().Concat({"", "", "", "", "", ""}).ToList()
        Dim tests = "DrugAlcoholTest WHERE ContractID IN (@a, @b) AND Status='Awaiting Test' AND Completed=0 AND Result1='Negative' AND Test1=@test1 AND Notes='Quarterly random' AND TestTypeID="
        ' Only selections become DrugAlcoholTest rows: two of type 3, plus one of type 4 for the
        ' alcohol pick.
        Assert.Equal(2, Count(tests & "3", "a", contractA, "b", contractB, "test1", testNames(0)))
        Assert.Equal(1, Count(tests & "4 AND DriverID=@d", "a", contractA, "b", contractB, "test1", testNames(0), "d", alcoholPick.DriverId))
        ' There are six detail rows: 2 drug and 1 alcohol selections, plus 2 drug and 1 alcohol
        ' alternates. Only the 3 selections link to a test for the same driver.
        Assert.Equal(6, Count("DrugRandomizerTestDetail WHERE TestID=@t", "t", testId))
        Assert.Equal(3, Count("DrugRandomizerTestDetail d JOIN DrugAlcoholTest a ON a.ID=d.DrugAlcoholTestID WHERE d.TestID=@t AND a.DriverID=d.DriverID", "t", testId))

        Dim report = "DrugRandomizerTestReportDetail WHERE TestID=@t AND "
        ' The report lists the pool of 10 as group 1, the selections as group 2 and the alternates
        ' as group 3.
        Assert.Equal(10, Count(report & "GroupOrder=1 AND GroupName='Random Selection - Eligible Pool'", "t", testId))
        Assert.Equal(2, Count(report & "GroupOrder=2 AND DrugSelection=1", "t", testId))
        Assert.Equal(1, Count(report & "GroupOrder=2 AND AlcoholSelection=1 AND DriverID=@d", "t", testId, "d", alcoholPick.DriverId))
        Assert.Equal(2, Count(report & "GroupOrder=3 AND DrugSelection=1", "t", testId))
        Assert.Equal(1, Count(report & "GroupOrder=3 AND AlcoholSelection=1 AND DriverID=@d", "t", testId, "d", alcoholAlternate.DriverId))
        Assert.Equal(0, Count(report & "(DriverLocation IS NULL OR DriverLocation<>'Depot')", "t", testId))
        For Each c In {contractA, contractB}
            Dim contract = c
            ' A count of 0 under NOT means each row of the contract carries its pool size (6 or
            ' 4), its share of drug picks, one drug alternate, and 0 or 1 alcohol pick and
            ' alternate, depending on where they fell.
            Assert.Equal(0, Count(report & "ContractID=@c AND NOT (DrugPoolSizeContract=@n AND AlcoholPoolSizeContract=@n AND DrugSelectedContract=@ds " &
                                  "AND AlcoholSelectedContract=@als AND DrugAlternateSelectedContract=1 AND AlcoholAlternateSelectedContract=@ala)",
                                  "t", testId, "c", contract, "n", If(contract = contractA, 6, 4),
                                  "ds", pool.DrugSelections.Where(Function(x) x.ContractId = contract).Count(),
                                  "als", If(alcoholPick.ContractId = contract, 1, 0), "ala", If(alcoholAlternate.ContractId = contract, 1, 0)))
        Next
    End Sub

    <Fact>
    Public Sub PoolSettingsAreCheckedBeforeBuildAndSave()
        Connect()
        Dim profile = NewProfile()
        ' Each lambda spoils one setting of an otherwise valid selection, and any one alone must
        ' make BuildQuarterlyPool throw the same message.
        Dim mistakes As New List(Of Action(Of DrugSelection_Old)) From {
            Sub(p) p.TargetDrugRate = 1.5, Sub(p) p.TargetAlcoholRate = Double.NaN, Sub(p) p.ProfileId = 0,
            Sub(p) p.ProfileName = Nothing, Sub(p) p.TargetAlcoholAlternatesCount = -1, Sub(p) p.TestDate = NullDate}
        For Each mistake In mistakes
            Dim bad = NewSelection(profile, 0.5, 0.1, 1, 1, #1/15/2024#)
            mistake(bad)
            Assert.Equal("Some properties have not been set or are invalid.", Assert.Throws(Of InvalidOperationException)(Sub() bad.BuildQuarterlyPool()).Message)
        Next

        Dim pool = NewSelection(profile, 0.5, 0.1, 1, 1, #1/15/2024#)
        Assert.Equal("Pool has not been built.", Assert.Throws(Of InvalidOperationException)(Function() pool.SavePool("alice")).Message)
        pool.BuildQuarterlyPool()
        ' The profile has no contracts, so the pool builds empty rather than failing.
        Assert.Equal(0, pool.CurrentPoolSize)
        pool.Notes = Nothing
        ' A built pool with Notes missing still cannot be saved, and none of the failed attempts
        ' may leave a DrugRandomizerTest row.
        Assert.Throws(Of InvalidOperationException)(Function() pool.SavePool("alice"))
        Assert.Equal(0, Count("DrugRandomizerTest WHERE ProfileID=@p", "p", profile))
    End Sub

    <Fact>
    Public Sub CountsAllowForThisYearsRunsCompletedTestsAndOverrides()
        Connect()
        Dim profile = NewProfile()
        Dim contract = NewContract(profile)
        Dim drivers As New List(Of Integer)
        For i = 1 To 8 : drivers.Add(NewDriver(contract, "Cole" & i)) : Next
        ' Only the 1/10/2024 run, with pool 16, is both from this year and quarterly; the 2023 run
        ' and the Monthly one are ignored.
        For Each run In {(#1/10/2024#, "Quarterly", 16), (#10/1/2023#, "Quarterly", 100), (#2/1/2024#, "Monthly", 100)}
            Insert("DrugRandomizerTest", "ProfileID", profile, "ProfileName", "earlier", "TestDate", run.Item1, "DueDate", run.Item1, "Occurence", run.Item2,
                   "DrugRate", 0.5, "DrugAlternates", 0, "AlcoholRate", 0.5, "AlcoholAlternates", 0, "DrugPoolSize", run.Item3, "DrugSelected", 1,
                   "AlcoholPoolSize", run.Item3, "AlcoholSelected", 1, "DrugAlternateSelected", 0, "AlcoholAlternateSelected", 0, "EnteredBy", "setup", "EnteredDate", Now)
        Next
        ' Driver 0 has a completed drug test (type 3) and driver 1 a completed alcohol test (type
        ' 4). Driver 2's drug test is not completed, so it does not count.
        For Each done In {(drivers(0), 3, True), (drivers(1), 4, True), (drivers(2), 3, False)}
            Dim blankResults = Enumerable.Range(1, 6).SelectMany(Function(i) New Object() {"Test" & i, "", "Result" & i, ""})
            Insert("DrugAlcoholTest", New Object() {"ContractID", contract, "TestDate", #3/1/2024#, "DriverID", done.Item1, "DriverName", "", "SSN", "",
                   "TestTypeID", done.Item2, "Notes", "", "DueDate", #3/31/2024#, "Completed", done.Item3, "Laboratory", "", "AdministeredBy", "", "Status", "",
                   "EnteredBy", "setup", "EnteredDate", Now, "EditedBy", "setup", "EditedDate", Now}.Concat(blankResults).ToArray())
        Next

        ' Q2: (2/4) * rate * (8 + 16) / (1 run + 1) - 1 completed test + 0.49, rounded.
        Dim pool = NewSelection(profile, 1.0, 0.5, 0, 0, #5/15/2024#)
        pool.BuildQuarterlyPool()
        ' Drug is 0.5 × 1.0 × 24/2 − 1 + 0.49 = 5.49, rounded to 5; alcohol is 0.5 × 0.5 × 12 − 1
        ' + 0.49 = 2.49, rounded to 2. Driver 0, already tested, is left out.
        Assert.Equal(5, pool.CurrentSelectionDrug)
        Assert.Equal(2, pool.CurrentSelectionAlcohol)
        Assert.DoesNotContain(drivers(0), Ids(pool.DrugSelections))

        ' Overrides replace the computed counts. Seven drug picks from the seven drivers other
        ' than driver 0 means all of them, and an override of 0 alcohol picks means none.
        pool.DrugCountOverride = 7
        pool.AlcoholCountOverride = 0
        pool.BuildQuarterlyPool()
        Assert.Equal(7, pool.CurrentSelectionDrug)
        Assert.Equal(drivers.Skip(1).OrderBy(Function(d) d), Ids(pool.DrugSelections).OrderBy(Function(d) d))
        Assert.Empty(pool.AlcoholSelections)
    End Sub

    <Fact>
    Public Sub OnlyEligibleDriversOfActiveContractsArePooled()
        Connect()
        Dim profile = NewProfile()
        Dim active = NewContract(profile)
        ' Three drivers are eligible: a plain one, one with preQual Nothing, and a prequalified
        ' one hired on the test day.
        Dim eligible = {NewDriver(active, "Dale1"), NewDriver(active, "Dale2", preQual:=Nothing),
                        NewDriver(active, "Dale3", preQual:=True, hireDate:=#1/15/2024#)}
        ' Left out are drivers who are terminated, have no CDL, are prequalified with a hire date
        ' before the test day, or sit on an inactive contract or on another profile's contract.
        NewDriver(active, "Gone", terminated:=True)
        NewDriver(active, "NoCdl", cdl:=False)
        NewDriver(active, "Prequalified", preQual:=True, hireDate:=#1/14/2024#)
        NewDriver(NewContract(profile, status:="Inactive"), "Idle")
        NewDriver(NewContract(NewProfile()), "Elsewhere")

        ' The test date has a time of day, yet the driver hired on that same day is still pooled.
        Dim pool = NewSelection(profile, 0.5, 0.5, 0, 0, #1/15/2024 2:30:00 PM#)
        ' Asking for 10 from a pool of 3 selects all 3.
        pool.DrugCountOverride = 10
        pool.BuildQuarterlyPool()
        Assert.Equal(3, pool.CurrentPoolSize)
        Assert.Equal(eligible.OrderBy(Function(d) d), Ids(pool.DrugSelections).OrderBy(Function(d) d))
    End Sub

    <Fact>
    Public Sub AlcoholAlternatesAreToppedUpToTheirOwnTarget()
        Connect()
        Dim profile = NewProfile()
        Dim contract = NewContract(profile)
        For i = 1 To 4 : NewDriver(contract, "Drew" & i) : Next

        ' No drug alternates are requested, yet two alcohol alternates must still be found,
        ' distinct from each other and from the alcohol pick.
        Dim pool = NewSelection(profile, 0.5, 0.5, 0, 2, #1/15/2024#)
        pool.DrugCountOverride = 1
        pool.AlcoholCountOverride = 1
        pool.BuildQuarterlyPool()
        Assert.Empty(pool.DrugAlternateSelections)
        Dim alternates = Ids(pool.AlcoholAlternateSelections)
        Assert.Equal(2, alternates.Distinct().Count())
        Assert.DoesNotContain(pool.AlcoholSelections.Single().DriverId, alternates)

        ' A run that is not quarterly leaves the profile's next occurrence alone.
        pool.Occurrence = "Monthly"
        Dim testId = pool.SavePool("alice")
        Assert.Equal(#1/1/2030#, CDate(Scalar("SELECT NextOccurence FROM DrugRandomizerProfile WHERE ID=@p", "p", profile)))
        ' The saved run records the alcohol alternates that were found, even though the drug
        ' alternate target was 0.
        Assert.Equal(1, Count("DrugRandomizerTest WHERE ID=@t AND Occurence='Monthly' AND DrugAlternateSelected=0 AND AlcoholAlternateSelected=2", "t", testId))
        ' Both alternate report rows carry AlcoholSelection 1 with DrugSelection NULL, and the
        ' contract's alternate counts 2 and 0.
        Assert.Equal(2, Count("DrugRandomizerTestReportDetail WHERE TestID=@t AND GroupOrder=3 AND AlcoholSelection=1 AND DrugSelection IS NULL " &
                              "AND AlcoholAlternateSelectedContract=2 AND DrugAlternateSelectedContract=0", "t", testId))
    End Sub
End Class
