''' <summary>
''' Runs Accident records against the test database. One test takes an accident through Create,
''' loading by id, Save of an edit and Delete, checking the stored fields and the entered-by and
''' edited-by names along the way. The other checks which accidents open an entry in Issues.
''' NewAccident builds accidents with fixed details, and IssueCount counts the Accident-category
''' Issues rows for one accident id, which is how both tests see whether Create raised an issue.
''' </summary>
Public Class AccidentTests
    Private Shared Function NewAccident(contractId As Integer, recordable As Boolean, report As Boolean) As Accident
        Return New Accident() With {
            .contractID = contractId, .driverName = "Lee Park", .vehicleDesc = "Truck 12", .cityState = "Boise, ID",
            .description = "Rear-ended at a light", .vehicle2Desc = "", .vehicle3Desc = "",
            .accidentDate = #3/14/2026#, .numberInjured = 1, .recordable = recordable, .accidentReport = report}
    End Function

    Private Shared Function IssueCount(accidentId As Integer) As Integer
        Return CInt(Scalar("SELECT COUNT(*) FROM Issues WHERE Category='Accident' AND ItemID=@id", "id", accidentId))
    End Function

    <Fact>
    Public Sub AccidentIsCreatedLoadedUpdatedAndDeleted()
        SignIn(42)
        Dim accident = NewAccident(5001, recordable:=True, report:=False)
        accident.Create("tester42")
        Assert.True(accident.id > 0)
        ' A recordable accident created with accidentReport False is expected to open exactly one
        ' issue, worded as the next assert checks.
        Assert.Equal(1, IssueCount(accident.id))
        Assert.Equal("No accident report on file", CStr(Scalar("SELECT AUTO_Item FROM Issues WHERE Category='Accident' AND ItemID=@id", "id", accident.id)))

        Dim loaded As New Accident(accident.id)
        Assert.Equal(5001, loaded.contractID)
        Assert.Equal("Boise, ID", loaded.cityState)
        Assert.Equal(#3/14/2026#, loaded.accidentDate)
        Assert.Equal(1, loaded.numberInjured)
        Assert.True(loaded.recordable)
        Assert.Equal("tester42", loaded.enteredBy)

        loaded.description = "Sideswiped on I-84"
        loaded.Save("tester43")
        Dim reloaded As New Accident(accident.id)
        Assert.Equal("Sideswiped on I-84", reloaded.description)
        Assert.Equal("tester43", reloaded.editedBy)
        Assert.Equal(accident.id, reloaded.id)

        Accident.Delete(accident.id)
        ' After deletion, loading the old id must fail the same way as an id that never existed
        ' (999999), with ArgumentOutOfRangeException.
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() New Accident(accident.id))
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() New Accident(999999))
    End Sub

    <Fact>
    Public Sub OnlyARecordableAccidentWithoutAPoliceReportOpensAnIssue()
        SignIn(42)
        Dim withReport = NewAccident(5002, recordable:=True, report:=True)
        withReport.Create("tester42")
        Dim notRecordable = NewAccident(5002, recordable:=False, report:=False)
        notRecordable.Create("tester42")

        ' Neither the recordable accident with a report nor the unrecordable one without a report
        ' may open an issue. The first test covers the recordable-without-report case that does.
        Assert.Equal(0, IssueCount(withReport.id))
        Assert.Equal(0, IssueCount(notRecordable.id))
    End Sub
End Class
