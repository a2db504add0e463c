''' <summary>
''' Tests employee time types and time entries against the database: types are saved, listed,
''' changed and deleted while their shared creation, update and deletion events are recorded, and
''' entries are saved under the employee that SignIn last set. A type that an entry refers to cannot
''' be deleted. Deleted or missing rows fail to open with ArgumentOutOfRangeException, which names
''' the ID parameter.
''' </summary>
Public Class EmployeeTimeTests
    ''' <summary>
    ''' Save on a new type inserts it and sets its id.
    ''' </summary>
    Private Shared Function NewType(name As String) As EmployeeTimeType
        Dim type As New EmployeeTimeType() With {.name = name, .description = ""}
        type.Save("tester")
        Return type
    End Function

    <Fact>
    Public Sub TimeTypeIsListedCreatedUpdatedAndDeletedWithEvents()
        Connect()
        Dim heard As New List(Of String)
        Dim onCreate As EmployeeTimeType.DataEventing.CreationEventHandler = Sub(id, name) heard.Add("created " & id & " " & name)
        Dim onUpdate As EmployeeTimeType.DataEventing.UpdateEventHandler = Sub(id, name) heard.Add("updated " & id & " " & name)
        Dim onDelete As EmployeeTimeType.DataEventing.DeletionEventHandler = Sub(id) heard.Add("deleted " & id)
        AddHandler EmployeeTimeType.DataEventing.Creation, onCreate
        AddHandler EmployeeTimeType.DataEventing.Update, onUpdate
        AddHandler EmployeeTimeType.DataEventing.Deletion, onDelete
        Try
            Dim travel = NewType("Type Travel")
            Dim audit = NewType("Type Audit")
            Assert.True(travel.id > 0)
            Dim ids = EmployeeTimeType.List().Select(Function(pair) pair.Key).ToList()
            ' The list is ordered by name, so Type Audit comes before Type Travel.
            Assert.True(ids.IndexOf(audit.id) < ids.IndexOf(travel.id))
            Assert.Equal("Type Travel", EmployeeTimeType.List()(travel.id))

            Dim loaded As New EmployeeTimeType(travel.id)
            Assert.Equal("Type Travel", loaded.name)
            Assert.Equal("tester", loaded.enteredBy)
            loaded.description = "Driving to clients"
            loaded.Save("rev")
            ' Saving a loaded type updates it in place: the id is unchanged and one update event
            ' fires.
            Assert.Equal(travel.id, loaded.id)
            Assert.Equal("Driving to clients", New EmployeeTimeType(travel.id).description)

            loaded.Delete()
            Assert.Equal(0, loaded.id)
            Dim missing = Assert.Throws(Of ArgumentOutOfRangeException)(Function() New EmployeeTimeType(travel.id))
            Assert.Equal("typeId", missing.ParamName)
            ' The events arrive in call order: two creations, one update and one deletion.
            Assert.Equal({"created " & travel.id & " Type Travel", "created " & audit.id & " Type Audit",
                          "updated " & travel.id & " Type Travel", "deleted " & travel.id}, heard.ToArray())
        Finally
            RemoveHandler EmployeeTimeType.DataEventing.Creation, onCreate
            RemoveHandler EmployeeTimeType.DataEventing.Update, onUpdate
            RemoveHandler EmployeeTimeType.DataEventing.Deletion, onDelete
        End Try
    End Sub

    <Fact>
    Public Sub TimeTypeInUseCannotBeDeleted()
        SignIn(25)
        Dim type = NewType("Type In Use")
        ' No date is set; referring to the type is enough to block its deletion.
        Dim entry As New EmployeeTime() With {.TypeId = type.id, .Hours = 1, .Description = ""}
        entry.Save("tester")

        Dim refused = Assert.Throws(Of InvalidOperationException)(Sub() type.Delete())
        Assert.Equal("This item is used in at least one record. It cannot be deleted.", refused.Message)
        Assert.Equal("Type In Use", New EmployeeTimeType(type.id).name)
    End Sub

    <Fact>
    Public Sub TimeEntryIsSavedForTheSignedInUserUpdatedAndDeleted()
        SignIn(23)
        Dim type = NewType("Type Prep")
        Dim entry As New EmployeeTime() With {.TranDate = #3/5/2020#, .Hours = 7.5, .TypeId = type.id, .Description = "Audit prep"}
        entry.Save("tester")
        Assert.True(entry.Id > 0)
        Dim loaded As New EmployeeTime(entry.Id)
        ' EmployeeId comes from the signed-in employee 23, not from the entry.
        Assert.Equal(23, loaded.EmployeeId)
        Assert.Equal(7.5, loaded.Hours)
        Assert.Equal(#3/5/2020#, loaded.TranDate)
        Assert.Equal("tester", loaded.EnteredBy)
        ' A description left unset is saved and read back as "".
        Dim blank As New EmployeeTime() With {.Hours = 1, .TypeId = type.id}
        blank.Save("tester")
        Assert.Equal("", New EmployeeTime(blank.Id).Description)

        ' Saving while signed in as 24 keeps EmployeeId 23; only the hours and EditedBy change.
        SignIn(24)
        loaded.Hours = 8
        loaded.Save("rev")
        Dim reloaded As New EmployeeTime(entry.Id)
        Assert.Equal(8.0, reloaded.Hours)
        Assert.Equal(23, reloaded.EmployeeId)
        Assert.Equal("rev", reloaded.EditedBy)

        Dim id = reloaded.Id
        reloaded.Delete()
        Assert.Equal(0, reloaded.Id)
        Dim missing = Assert.Throws(Of ArgumentOutOfRangeException)(Function() New EmployeeTime(id))
        ' A missing entry is refused, and the exception names timeId.
        Assert.Equal("timeId", missing.ParamName)
    End Sub
End Class
