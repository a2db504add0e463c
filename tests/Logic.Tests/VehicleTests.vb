''' <summary>
''' Vehicles and their catalogues (DA6-DA11): each test works on contract numbers of its own (91xxx),
''' so other tests' rows never count.
''' </summary>
Public Class VehicleTests
    ''' <summary>
    ''' Follows one vehicle through its whole life: schedule links, generated issues, the edit log,
    ''' the contract list, copying to another contract and deletion.
    ''' </summary>
    <Fact>
    Public Sub VehicleRecordLinksSchedulesRaisesIssuesAndIsListedCopiedAndDeleted()
        SignIn(1)
        ' The schedule belongs to the same contract as the truck, which is what lets the truck
        ' link to it.
        Dim schedule As New MaintenanceSchedule With {.contractId = 91006, .label = "PM-A", .description = "every 90 days", .daySchedule = 90}
        schedule.Create("alice")
        ' CountAll spans every contract, so the test compares against the count taken now rather
        ' than a fixed number.
        Dim before = Vehicle.CountAll()
        Dim truck = NewVehicle(91006, "12", "1HGCM82633A004352")
        truck.ownedLeased = "Leased" : truck.tireSize1 = "11R22.5" : truck.tireSize2 = "22.5"
        truck.selectedMaintenanceScheduleIds = New List(Of Integer) From {schedule.id}
        truck.Create("alice")
        Dim trailer = NewVehicle(91006, "07", "TRL9")
        trailer.Create("alice")

        Assert.Equal(before + 2, Vehicle.CountAll())
        Assert.Equal(1, Count("SELECT COUNT(*) FROM VehicleMaintenanceSchedules WHERE vehicleId=@v AND scheduleId=@s", "v", truck.id, "s", schedule.id))
        ' The truck is leased and the trailer is not, and the truck gets one issue more (four
        ' against three). ItemDesc joins unit, the last six characters of the VIN, the year and
        ' the make with " | ".
        Assert.Equal(4, Count("SELECT COUNT(*) FROM Issues WHERE Category='Vehicle' AND ContractID=91006 AND ItemID=@id AND ItemDesc='12 | 004352 | 2003 Ford'", "id", truck.id))
        Assert.Equal(3, IssueCount(trailer))

        Dim loaded As New Vehicle(truck.id)
        ' tireSize3 was never set and reads back as "", not Nothing.
        Assert.Equal({"11R22.5", "22.5", ""}, {loaded.tireSize1, loaded.tireSize2, loaded.tireSize3})
        Assert.Equal({schedule.id}, loaded.selectedMaintenanceScheduleIds)
        loaded.docPAI = True
        loaded.Update("bob")
        ' The count still reads four after PAI is marked present. The query counts every issue row
        ' of the vehicle whatever its state, so this checks that the update adds no rows.
        Assert.Equal(4, IssueCount(truck))
        ' The change is logged under field name PAI, with the old and new Boolean values stored as
        ' the strings False and True.
        Assert.Equal(1, Count("SELECT COUNT(*) FROM EditLog WHERE Item='Vehicle' AND ItemID=@id AND EditBy='bob' AND FieldName='PAI' AND OldValue='False' AND NewValue='True'", "id", truck.id))
        Assert.True(New Vehicle(truck.id).docPAI)

        ' The result is keyed by vehicle id and holds only this contract's vehicles, so other
        ' tests' rows cannot change the count of two.
        Dim listed = Vehicle.ListForContract(91006)
        Assert.Equal(2, listed.Count)
        Assert.Equal("1HGCM82633A004352", listed(truck.id).vin)

        ' CopyToContract returns the new vehicle's id. The copy keeps unit and VIN but none of the
        ' schedule links.
        Dim copy As New Vehicle(loaded.CopyToContract(91016))
        Assert.Equal({"91016", "12", "1HGCM82633A004352"}, {CStr(copy.contractID), copy.unit, copy.vin})
        Assert.Empty(copy.selectedMaintenanceScheduleIds)
        Vehicle.Delete(copy.id)
        Assert.Equal("vehicleId", Assert.Throws(Of ArgumentOutOfRangeException)(Function() New Vehicle(copy.id)).ParamName)
        ' Updating the deleted copy is refused before anything is written.
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() copy.Update("bob"))
        ' Back to before + 2: the copy was deleted, and the refused update wrote nothing.
        Assert.Equal(before + 2, Vehicle.CountAll())
    End Sub

    <Fact>
    Public Sub VehicleKeepsItsScheduleLinksWhenTheCallerNeverTouchesThemAndLogsAChange()
        SignIn(1)
        Dim schedule As New MaintenanceSchedule With {.contractId = 91106, .label = "PM-B", .description = "", .mileageSchedule = 25000}
        schedule.Create("alice")
        Dim truck = NewVehicle(91106, "21", "VIN000021")
        truck.Create("alice")
        Assert.Equal(0, LinkCount(truck.id))

        ' Two separately loaded instances. The first sets the links and the second never touches
        ' selectedMaintenanceScheduleIds, so the second update must not wipe what the first wrote.
        Dim linking As New Vehicle(truck.id)
        linking.selectedMaintenanceScheduleIds = New List(Of Integer) From {schedule.id}
        linking.Update("bob")
        Dim editing As New Vehicle(truck.id)
        editing.notes = "new notes"
        editing.Update("carol")

        Assert.Equal(1, LinkCount(truck.id))
        Assert.Equal("new notes", New Vehicle(truck.id).notes)
        ' Linking a schedule is logged under field name Maintenance Schedule, with an empty old
        ' value and the schedule id as text.
        Assert.Equal(CStr(schedule.id), CStr(Scalar("SELECT NewValue FROM EditLog WHERE ItemID=@id AND Item='Vehicle' AND FieldName='Maintenance Schedule' AND OldValue='' AND EditBy='bob'", "id", truck.id)))
        ' The test expects the notes-only update to leave no EditLog row under its editor.
        Assert.Equal(0, Count("SELECT COUNT(*) FROM EditLog WHERE ItemID=@id AND Item='Vehicle' AND EditBy='carol'", "id", truck.id))
    End Sub

    <Fact>
    Public Sub DocumentIssuesFollowTheVehiclesFlags()
        SignIn(1)
        Dim suspended = NewVehicle(91206, "31", "VIN000031")
        suspended.suspended = True
        suspended.Create("alice")
        Dim parked = NewVehicle(91206, "32", "VIN000032")
        parked.notInService = True
        parked.Create("alice")
        Dim leased = NewVehicle(91206, "33", "VIN000033")
        ' Lease agreement, cab card and maintenance schedule are marked present, so PAI is the
        ' only missing document and the single issue left carries that AUTO_Item.
        leased.ownedLeased = "Leased" : leased.docLeaseAgreement = True : leased.docCabCard = True : leased.docPreventativeMaintSchedule = True
        leased.Create("alice")

        Assert.Equal(0, IssueCount(suspended))
        Assert.Equal(0, IssueCount(parked))
        Assert.Equal("Document:PAI", CStr(Scalar("SELECT AUTO_Item FROM Issues WHERE Category='Vehicle' AND ContractID=91206 AND ItemID=@id", "id", leased.id)))
        Assert.Equal(1, IssueCount(leased))
    End Sub

    <Fact>
    Public Sub TireSizesAreCreatedListedRenamedAndDeletedWithTheirEvents()
        ' The handlers attach to shared events, so they are removed in Finally, and the bare size
        ' created afterwards fires nothing into this list.
        Dim events As New List(Of String)
        Dim onCreate As VehicleTireSize.DataEventing.CreationEventHandler = Sub(id, name) events.Add("created " & name)
        Dim onUpdate As VehicleTireSize.DataEventing.UpdateEventHandler = Sub(id, name) events.Add("updated " & name)
        Dim onDelete As VehicleTireSize.DataEventing.DeletionEventHandler = Sub(id) events.Add("deleted " & id)
        AddHandler VehicleTireSize.DataEventing.Creation, onCreate
        AddHandler VehicleTireSize.DataEventing.Update, onUpdate
        AddHandler VehicleTireSize.DataEventing.Deletion, onDelete
        Try
            Dim steer As New VehicleTireSize With {.name = "11R22.5 DA7", .description = "Steer"}
            steer.Create("alice")
            Dim drive As New VehicleTireSize With {.name = "11R24.5 DA7", .description = "Drive"}
            drive.Create("alice")
            Dim id = steer.id
            ' Mine keeps only names containing DA7, which hides other tests' sizes. List sorts by
            ' name, so "11R22.5 DA7" comes before "11R24.5 DA7".
            Assert.Equal({steer.id, drive.id}, Mine(VehicleTireSize.List(), "DA7"))

            steer.name = "295/75R22.5 DA7"
            steer.Update("bob")
            Dim reloaded As New VehicleTireSize(id)
            Assert.Equal({"295/75R22.5 DA7", "Steer", "bob"}, {reloaded.name, reloaded.description, reloaded.editedBy})
            ' After the rename "295/75R22.5 DA7" sorts after "11R24.5 DA7" because "2" follows
            ' "1", which swaps the order.
            Assert.Equal({drive.id, id}, Mine(VehicleTireSize.List(), "DA7"))

            steer.Delete()
            Assert.Equal({drive.id}, Mine(VehicleTireSize.List(), "DA7"))
            Assert.Equal({"created 11R22.5 DA7", "created 11R24.5 DA7", "updated 295/75R22.5 DA7", "deleted " & id}, events)
        Finally
            RemoveHandler VehicleTireSize.DataEventing.Creation, onCreate
            RemoveHandler VehicleTireSize.DataEventing.Update, onUpdate
            RemoveHandler VehicleTireSize.DataEventing.Deletion, onDelete
        End Try
        ' A size saved without a description reads back with an empty one.
        Dim bare As New VehicleTireSize With {.name = "22.5 DA7 bare"}
        bare.Create("alice")
        ' The description was never assigned and reads back as "", not Nothing.
        Assert.Equal("", New VehicleTireSize(bare.id).description)
    End Sub

    <Fact>
    Public Sub VehicleTypesListActiveOnlyWithTheCompanyFlag()
        Dim tractor As New VehicleType With {.name = "DA8 Tractor", .description = "", .tractor = True}
        tractor.Create("alice")
        Dim oldTrailer As New VehicleType With {.name = "DA8 Old Trailer", .description = "", .trailer = True, .active = False}
        oldTrailer.Create("alice")
        Dim tanker As New VehicleType With {.name = "DA8 Tanker", .description = "bulk", .tankTruck = True}
        tanker.Create("alice")

        Dim loaded As New VehicleType(tanker.id)
        Assert.Equal({True, False, True}, {loaded.tankTruck, loaded.tractor, loaded.active})
        Assert.False(New VehicleType(oldTrailer.id).active)
        ' Lists sort by name: "DA8 Old Trailer", then "DA8 Tanker", then "DA8 Tractor".
        Dim all = {oldTrailer.id, tanker.id, tractor.id}
        Assert.Equal(all, Mine(VehicleType.ListAll(), "DA8"))
        Assert.Equal(all, Mine(VehicleType.ListActive(), "DA8"))
        WithCompanyFlag(Sub() Assert.Equal({tanker.id, tractor.id}, Mine(VehicleType.ListActive(), "DA8")))
        ' Run after the restore, this checks that the flag's effect went away with the company
        ' code.
        Assert.Equal(all, Mine(VehicleType.ListActive(), "DA8"))
        tanker.Delete()
        Assert.Equal({oldTrailer.id, tractor.id}, Mine(VehicleType.ListAll(), "DA8"))
        Dim bare As New VehicleType With {.name = "DA8 Bobtail", .bobtail = True}
        bare.Create("alice")
        Assert.Equal("", New VehicleType(bare.id).description)
    End Sub

    <Fact>
    Public Sub VehicleMakesAndTheFreeTextMakesOfVehicles()
        SignIn(1)
        Dim freightliner As New VehicleMake With {.name = "DA9 Freightliner", .description = "OEM"}
        freightliner.Create("alice")
        Dim kenworth As New VehicleMake With {.name = "DA9 Kenworth", .description = ""}
        kenworth.Create("alice")
        Assert.Equal({freightliner.id, kenworth.id}, Mine(VehicleMake.List(), "DA9"))
        kenworth.name = "DA9 Autocar"
        kenworth.Update("bob")
        ' The renamed make now sorts before the other one by name, which swaps their order.
        Assert.Equal({kenworth.id, freightliner.id}, Mine(VehicleMake.List(), "DA9"))
        Assert.Equal("OEM", New VehicleMake(freightliner.id).description)

        ' Three vehicles on one contract store free-text makes, and two of them differ only in
        ' case.
        For Each make In {"zz da9 ford", "ZZ DA9 FORD", "ZZ DA9 Kenworth"}
            Dim v = NewVehicle(91009, "41", "VIN000041")
            v.make = make
            v.Create("alice")
        Next
        ' ListCustom folds the two case variants into one entry. The test lowercases entry 0
        ' because it does not pin which spelling is kept.
        Dim custom = VehicleMake.ListCustom().Where(Function(m) m.StartsWith("zz da9", StringComparison.OrdinalIgnoreCase)).ToList()
        Assert.Equal(2, custom.Count)
        Assert.Equal("zz da9 ford", custom(0).ToLower())
        Assert.Equal("ZZ DA9 Kenworth", custom(1))

        kenworth.Delete()
        Assert.Equal({freightliner.id}, Mine(VehicleMake.List(), "DA9"))
    End Sub

    <Fact>
    Public Sub VehicleCataloguesRefuseToDeleteWhatAVehicleUses()
        SignIn(1)
        Dim size As New VehicleTireSize With {.name = "In-use size", .description = ""}
        size.Create("alice")
        Dim type As New VehicleType With {.name = "In-use type", .description = ""}
        type.Create("alice")
        Dim make As New VehicleMake With {.name = "In-use make", .description = ""}
        make.Create("alice")
        Dim truck = NewVehicle(91107, "51", "VIN000051")
        truck.tireSizeID = size.id : truck.typeID = type.id : truck.makeID = make.id
        truck.Create("alice")

        Assert.Throws(Of InvalidOperationException)(Sub() size.Delete())
        Assert.Throws(Of InvalidOperationException)(Sub() type.Delete())
        Assert.Equal("This item is used in at least one record. It cannot be deleted.", Assert.Throws(Of InvalidOperationException)(Sub() make.Delete()).Message)
        Assert.True(VehicleTireSize.List().ContainsKey(size.id))
        Assert.True(VehicleType.ListAll().ContainsKey(type.id))
        Assert.True(VehicleMake.List().ContainsKey(make.id))
        Dim loaded As New Vehicle(truck.id)
        Assert.Equal({size.id, type.id, make.id}, {loaded.tireSizeID, loaded.typeID, loaded.makeID})
    End Sub

    <Fact>
    Public Sub UnknownCatalogueAndScheduleIdsAreRefusedNamingTheirParameter()
        ' Unknown ids make each constructor throw with its own parameter name. For makes the
        ' message also starts with a fixed sentence.
        Assert.Equal("sizeId", Assert.Throws(Of ArgumentOutOfRangeException)(Function() New VehicleTireSize(999999)).ParamName)
        Assert.Equal("typeId", Assert.Throws(Of ArgumentOutOfRangeException)(Function() New VehicleType(999999)).ParamName)
        Dim makeError = Assert.Throws(Of ArgumentOutOfRangeException)(Function() New VehicleMake(999999))
        Assert.Equal("makeId", makeError.ParamName)
        Assert.StartsWith("Cannot find specified vehicle make.", makeError.Message)
        Assert.Equal("scheduleId", Assert.Throws(Of ArgumentOutOfRangeException)(Function() New MaintenanceSchedule(999999)).ParamName)
    End Sub

    <Fact>
    Public Sub ServiceRecordsKeepUnsetValuesAsNullAndAreUpdatedAndDeleted()
        SignIn(1)
        Dim truck = NewVehicle(91010, "61", "VIN000061")
        truck.Create("alice")
        Dim oil As New VehicleServiceItem With {.vehicleId = truck.id, .contractId = 91010, .label = "Oil change", .description = "5W-30", .serviceDate = #3/1/2024#, .miles = 120000}
        oil.Create("alice")
        Dim yard As New VehicleServiceItem With {.vehicleId = 0, .contractId = 91010, .label = "Yard check", .description = "", .mechanic = "Sam", .cost = 49.5, .nextServiceDate = #6/1/2024#}
        yard.Create("alice")

        ' Values never set are stored as NULL, not as 0 or "", so cost, mechanic, next date and
        ' schedule are NULL for the oil change.
        Assert.Equal(1, Count("SELECT COUNT(*) FROM VehicleServiceItems WHERE id=@id AND cost IS NULL AND mechanic IS NULL AND nextServiceDate IS NULL AND scheduleId IS NULL", "id", oil.id))
        Assert.Equal(1, Count("SELECT COUNT(*) FROM VehicleServiceItems WHERE id=@id AND vehicleId IS NULL AND miles IS NULL", "id", yard.id))
        Dim loadedOil As New VehicleServiceItem(oil.id)
        ' For the unset cost and mechanic the loaded fields are Nothing, not 0 or "".
        Assert.Equal(New Object() {truck.id, 120000, Nothing, Nothing, #3/1/2024#, "alice"}, New Object() {loadedOil.vehicleId, loadedOil.miles, loadedOil.cost, loadedOil.mechanic, loadedOil.serviceDate, loadedOil.enteredBy})
        Dim loadedYard As New VehicleServiceItem(yard.id)
        Assert.Equal(New Object() {0, "Sam", 49.5, #6/1/2024#}, New Object() {loadedYard.vehicleId, loadedYard.mechanic, loadedYard.cost, loadedYard.nextServiceDate})

        loadedOil.cost = 89.99
        loadedOil.Update("bob")
        Dim updated As New VehicleServiceItem(oil.id)
        ' Update keeps the label and records the editor.
        Assert.Equal(New Object() {89.99, "bob", "Oil change"}, New Object() {updated.cost, updated.editedBy, updated.label})

        VehicleServiceItem.Delete(yard.id)
        ' Deleting an id with no row does not throw.
        VehicleServiceItem.Delete(999999)
        Assert.Equal("itemId", Assert.Throws(Of ArgumentOutOfRangeException)(Function() New VehicleServiceItem(yard.id)).ParamName)
    End Sub

    <Fact>
    Public Sub MaintenanceSchedulesAreOfferedToTheContractsVehiclesWhileActive()
        SignIn(1)
        Dim pmA As New MaintenanceSchedule With {.contractId = 91011, .label = "PM-A", .description = "every 90 days", .daySchedule = 90}
        pmA.Create("alice")
        Dim pmB As New MaintenanceSchedule With {.contractId = 91011, .label = "PM-B", .description = "every 15000 miles", .mileageSchedule = 15000}
        pmB.Create("alice")

        Dim loaded As New MaintenanceSchedule(pmA.id)
        Assert.Equal(New Object() {90, Nothing, True, "PM-A", "alice"}, New Object() {loaded.daySchedule, loaded.mileageSchedule, loaded.isActive, loaded.label, loaded.enteredBy})
        ' A new, unsaved vehicle already offers the active schedules of its contract, keyed by
        ' schedule id with the label as the value.
        Assert.Equal({pmA.id, pmB.id}, NewVehicle(91011, "71", "").availableMaintenanceSchedules.Keys.ToArray())
        Assert.Equal("PM-B", NewVehicle(91011, "71", "").availableMaintenanceSchedules(pmB.id))

        loaded.isActive = False
        loaded.Update("bob")
        ' A schedule turned inactive disappears from the offer but stays loadable.
        Assert.Equal({pmB.id}, NewVehicle(91011, "71", "").availableMaintenanceSchedules.Keys.ToArray())
        Assert.Equal("bob", New MaintenanceSchedule(pmA.id).editedBy)

        MaintenanceSchedule.Delete(pmB.id)
        Assert.Empty(NewVehicle(91011, "71", "").availableMaintenanceSchedules)
    End Sub
End Class

''' <summary>Small helpers of the vehicle and issue tests.</summary>
Friend Module VehicleTestHelpers
    ''' <summary>An unsaved vehicle of the contract: year 2003, make Ford, every document missing.</summary>
    Function NewVehicle(contractId As Integer, unit As String, vin As String) As Vehicle
        ' Sets no document flags, so every document starts out missing, and the leased or
        ' suspended flags are left to the caller.
        Return New Vehicle With {.contractID = contractId, .unit = unit, .vin = vin, .unitYear = "2003", .make = "Ford"}
    End Function

    Function IssueCount(v As Vehicle) As Integer
        ' Filters by contract as well as item id, so issues of other categories or contracts never
        ' count.
        Return Count("SELECT COUNT(*) FROM Issues WHERE Category='Vehicle' AND ContractID=@c AND ItemID=@id", "c", v.contractID, "id", v.id)
    End Function

    Function LinkCount(vehicleId As Integer) As Integer
        Return Count("SELECT COUNT(*) FROM VehicleMaintenanceSchedules WHERE vehicleId=@id", "id", vehicleId)
    End Function

    ''' <summary>The ids of a pick-list whose names contain the marker, in the list's order.</summary>
    Function Mine(list As OrderedDictionary(Of Integer, String), marker As String) As Integer()
        ' Where and Select keep the list's own order, which is what the ordering assertions rely
        ' on.
        Return list.Where(Function(kv) kv.Value.Contains(marker)).Select(Function(kv) kv.Key).ToArray()
    End Function

    ''' <summary>Runs the action with the company flag on (Company.CompanyCode), then puts the code back.</summary>
    Sub WithCompanyFlag(action As Action)
        ' Scalar calls Connect itself, so this works even in a test that has not connected yet.
        Dim code = Scalar("SELECT CompanyCode FROM Company")
        Scalar("UPDATE Company SET CompanyCode=@code", "code", "stir wiweqi")
        Try
            ' This checks the flag is on before the action runs, so the assertions inside cannot
            ' pass by accident.
            Assert.True(New CompanySettings().isOBDAVIO)
            action()
        Finally
            Scalar("UPDATE Company SET CompanyCode=@code", "code", code)
            ' Checking after the restore confirms the old code really turned the flag off again.
            Assert.False(New CompanySettings().isOBDAVIO)
        End Try
    End Sub
End Module
