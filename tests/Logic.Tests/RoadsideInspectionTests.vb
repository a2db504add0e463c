''' <summary>
''' Tests how roadside inspection and accident records are saved, loaded and deleted, and how their
''' flags open rows in the Issues table. NewInspection builds a record from three flags, and Save,
''' Create and Update write it. OpenIssues then reads back the open issues for that id in AUTO_Item
''' order, joined with "|", so each test compares them as one string. The accident class checks the
''' same issue rule: a 0 id is stored as NULL, the issue text has a set format, and an update adds
''' no second issue. Each test calls SignIn before touching the data.
''' </summary>
Public Class RoadsideInspectionTests
    ''' <summary>
    ''' Vehicle 1 has id 0 and an empty description, while vehicle 2 is real. One record therefore
    ''' covers both the 0-to-NULL path and a stored vehicle.
    ''' </summary>
    Private Shared Function NewInspection(haveCopy As Boolean, violation As Boolean, repaired As Boolean) As RoadsideInspection
        Return New RoadsideInspection() With {
            .contractID = 26001, .inspectionDate = #3/5/2020#, .driverID = 4201, .driverName = "Lee, Ann",
            .vehicle1ID = 0, .vehicle1Desc = "", .vehicle2ID = 12, .vehicle2Desc = "Unit 12", .vehicle3Desc = "",
            .levelOfInspection = "II", .haveCopy = haveCopy, .violationDiscovered = violation, .evidenceOfRepair = repaired}
    End Function

    ''' <summary>
    ''' Closed issues are filtered out, so a closed issue disappears from the result; no open issues
    ''' gives "".
    ''' </summary>
    Private Shared Function OpenIssues(inspectionId As Integer) As String
        Return String.Join("|", Rows("SELECT AUTO_Item FROM Issues WHERE Category='Roadside Inspection' AND ItemID=@id AND Status='Open' ORDER BY AUTO_Item",
                                     "id", inspectionId).Select(Function(r) r(0)))
    End Function

    <Fact>
    Public Sub InspectionIsSavedWithItsIssuesOnceLoadedUpdatedAndDeleted()
        SignIn(26)
        Dim inspection = NewInspection(haveCopy:=False, violation:=True, repaired:=False)
        ' On a new record, Save inserts it and sets id. Without a copy, and with a violation but
        ' no repair, two issues open.
        inspection.Save("tester")
        Assert.True(inspection.id > 0)
        Assert.Equal("No Copy of Roadside Inspection|No Evidence of Corrective Action", OpenIssues(inspection.id))
        ' A vehicle id of 0 is written as NULL, and loading it turns it back into 0.
        Assert.True(IsDBNull(Scalar("SELECT Vehicle1ID FROM RoadsideInspection WHERE ID=@id", "id", inspection.id)))

        Dim loaded As New RoadsideInspection(inspection.id)
        Assert.Equal(0, loaded.vehicle1ID)
        Assert.Equal(12, loaded.vehicle2ID)
        Assert.Equal("II", loaded.levelOfInspection)
        Assert.True(loaded.violationDiscovered)
        Assert.Equal("tester", loaded.enteredBy)

        loaded.inspectionDesc = "Brake light out"
        ' Saving a loaded record updates the same row. The issue count stays at 2, so saving again
        ' does not duplicate issues.
        loaded.Save("rev")
        Assert.Equal(inspection.id, loaded.id)
        Assert.Equal("Brake light out", New RoadsideInspection(inspection.id).inspectionDesc)
        Assert.Equal(2, CInt(Scalar("SELECT COUNT(*) FROM Issues WHERE Category='Roadside Inspection' AND ItemID=@id", "id", inspection.id)))

        RoadsideInspection.Delete(inspection.id)
        ' Loading a deleted id throws, with the parameter named "inspectionId". The delete leaves
        ' the inspection's issues open.
        Dim missing = Assert.Throws(Of ArgumentOutOfRangeException)(Function() New RoadsideInspection(inspection.id))
        Assert.Equal("inspectionId", missing.ParamName)
        Assert.Equal("No Copy of Roadside Inspection|No Evidence of Corrective Action", OpenIssues(inspection.id))

        ' A driver-only inspection: no vehicle descriptions and no level set.
        Dim bare As New RoadsideInspection() With {.contractID = 26001, .driverID = 4201, .driverName = "Lee, Ann", .haveCopy = True}
        ' String fields that were never set come back as "".
        bare.Save("tester")
        Dim reread As New RoadsideInspection(bare.id)
        Assert.Equal({"", "", "", ""}, {reread.vehicle1Desc, reread.vehicle2Desc, reread.vehicle3Desc, reread.levelOfInspection})
    End Sub

    <Fact>
    Public Sub IssuesFollowTheFlagsOnEverySaveAndAClosedIssueDoesNotBlockANewOne()
        SignIn(26)
        Dim inspection = NewInspection(haveCopy:=True, violation:=True, repaired:=True)
        ' With every flag favourable, no issue opens.
        inspection.Create("tester")
        Assert.Equal("", OpenIssues(inspection.id))

        inspection.haveCopy = False
        inspection.Update("tester")
        ' Update checks the flags again, so clearing haveCopy now opens an issue. Its ItemDesc is
        ' the inspection date text, " - ", then the driver name.
        Assert.Equal("No Copy of Roadside Inspection", OpenIssues(inspection.id))
        Assert.Equal(CStr(#3/5/2020#) & " - Lee, Ann", CStr(Scalar("SELECT ItemDesc FROM Issues WHERE Category='Roadside Inspection' AND ItemID=@id", "id", inspection.id)))

        ' Closing the issue directly proves that the next Update opens a new one: a closed issue
        ' does not block it.
        Scalar("UPDATE Issues SET Status='Closed' WHERE Category='Roadside Inspection' AND ItemID=@id", "id", inspection.id)
        inspection.Update("tester")
        Assert.Equal("No Copy of Roadside Inspection", OpenIssues(inspection.id))
    End Sub
End Class

''' <summary>What AccidentTests does not reach: ids of 0 stored as NULL, the issue's text, no issue on update.</summary>
Public Class AccidentIssueTests
    <Fact>
    Public Sub ZeroIdsAreStoredAsNullAndOnlyCreateOpensTheIssue()
        SignIn(27)
        Dim accident As New Accident() With {
            .contractID = 27001, .driverName = "Lee, Ann", .vehicleDesc = "Unit 12", .cityState = "Omaha, NE",
            .description = "Rear-ended", .vehicle2ID = 14, .vehicle2Desc = "Trailer 14", .vehicle3Desc = "", .accidentDate = #3/5/2020#}
        accident.Create("tester")
        ' DriverID and VehicleID were left at 0, and both are stored as NULL.
        Assert.True(IsDBNull(Scalar("SELECT DriverID FROM Accident WHERE ID=@id", "id", accident.id)))
        Assert.True(IsDBNull(Scalar("SELECT VehicleID FROM Accident WHERE ID=@id", "id", accident.id)))
        Dim loaded As New Accident(accident.id)
        Assert.Equal(0, loaded.vehicleID)
        Assert.Equal(14, loaded.vehicle2ID)
        ' ItemDesc is the date text and driver name joined by " - ". The description starts with
        ' "(AUTO ISSUE)" and names the missing police report.
        Assert.Equal("3/5/2020 - Lee, Ann", CStr(Scalar("SELECT ItemDesc FROM Issues WHERE Category='Accident' AND ItemID=@id", "id", accident.id)))
        Assert.Equal("(AUTO ISSUE) No Police Report for DOT Recordable Accident on: 3/5/2020",
                     CStr(Scalar("SELECT Description FROM Issues WHERE Category='Accident' AND ItemID=@id", "id", accident.id)))

        ' Update does not open a second issue; only Create does.
        loaded.Update("rev")
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM Issues WHERE Category='Accident' AND ItemID=@id", "id", accident.id)))
    End Sub
End Class
