''' <summary>
''' Exercises training records and the training-topic pick-list against the test database: a full
''' save, load, update and delete round trip, the in-house variant that also stores driver name and
''' topic text, topic events and list order, and the refusal to delete a topic still in use.
''' NewTraining builds an unsaved record whose topic id is the only thing that varies. Every test
''' calls Connect, directly or through WithInHouseFlagOn, before the library runs, because Save and
''' the constructors read Database.ConnectionString themselves. WithInHouseFlagOn changes the shared
''' Company row around its action and puts the old company code back in a Finally.
''' </summary>
Public Class TrainingTests
    ''' <summary>
    ''' Contract, driver and dates are fixed. Only the topic varies, so the in-use test can point a
    ''' record at a real topic row.
    ''' </summary>
    Private Shared Function NewTraining(topicId As Integer) As Training
        Return New Training() With {
            .contractID = 22001, .driverID = 4201, .topicID = topicId, .trainingDate = #2/20/2020#,
            .notes = "", .driverName = "Lee, Ann", .specificTopic = "Backing", .expires = False,
            .trainingQuiz = True, .trainingQuizDate = #3/1/2020#}
    End Function

    <Fact>
    Public Sub TrainingRecordIsSavedLoadedUpdatedAndDeleted()
        Connect()
        Dim training = NewTraining(31)
        ' Save on a record with no id inserts and sets the id. Later the same call on a loaded
        ' record updates it instead.
        training.Save("tester")
        Assert.True(training.id > 0)
        ' Expires is False, so nothing is written to ExpireDate and the column stays NULL.
        Assert.True(IsDBNull(Scalar("SELECT ExpireDate FROM Training WHERE ID=@id", "id", training.id)))
        Assert.Equal(#3/1/2020#, CDate(Scalar("SELECT TrainingQuizDate FROM Training WHERE ID=@id", "id", training.id)))
        ' With the in-house flag off the driver name and topic text are neither written nor read.
        Assert.Equal("", CStr(Scalar("SELECT DriverName FROM Training WHERE ID=@id", "id", training.id)))

        Dim loaded As New Training(training.id)
        ' The column is NULL, yet the loaded record reports today plus three years. The load
        ' supplies that default rather than leaving the date empty.
        Assert.Equal(Today.AddYears(3), loaded.expireDate)
        Assert.Equal(#2/20/2020#, loaded.trainingDate)
        Assert.Equal(31, loaded.topicID)
        Assert.Equal("tester", loaded.enteredBy)
        ' With the flag off the name is never read, so the field stays Nothing rather than
        ' becoming the "" stored in the row.
        Assert.Null(loaded.driverName)

        loaded.notes = "Refresher"
        loaded.expires = True
        loaded.expireDate = #2/20/2023#
        loaded.trainingQuiz = False
        loaded.Save("rev")
        Dim reloaded As New Training(training.id)
        Assert.Equal("Refresher", reloaded.notes)
        Assert.Equal(#2/20/2023#, reloaded.expireDate)
        Assert.True(IsDBNull(Scalar("SELECT TrainingQuizDate FROM Training WHERE ID=@id", "id", training.id)))
        Assert.Equal("rev", reloaded.editedBy)

        Training.Delete(training.id)
        ' After a delete the constructor refuses the id, and the error names its parameter
        ' trainingId.
        Dim missing = Assert.Throws(Of ArgumentOutOfRangeException)(Function() New Training(training.id))
        Assert.Equal("trainingId", missing.ParamName)
    End Sub

    <Fact>
    Public Sub InHouseTrainingAlsoStoresDriverNameAndSpecificTopic()
        WithInHouseFlagOn(
            Sub()
                Dim training = NewTraining(32)
                ' Create and Update are the explicit forms of Save, and with the flag on they
                ' write both extra columns.
                training.Create("tester")
                Dim loaded As New Training(training.id)
                Assert.Equal("Lee, Ann", loaded.driverName)
                Assert.Equal("Backing", loaded.specificTopic)

                loaded.specificTopic = "Coupling"
                loaded.Update("rev")
                Assert.Equal("Coupling", New Training(training.id).specificTopic)
            End Sub)
    End Sub

    <Fact>
    Public Sub TrainingTopicIsListedCreatedUpdatedAndDeletedWithEvents()
        Connect()
        ' The handlers attach to shared events, so they are removed in Finally. Without that,
        ' every later topic change in the run would keep appending to this list.
        Dim heard As New List(Of String)
        Dim onCreate As TrainingTopic.DataEventing.CreationEventHandler = Sub(id, name) heard.Add("created " & id & " " & name)
        Dim onUpdate As TrainingTopic.DataEventing.UpdateEventHandler = Sub(id, name) heard.Add("updated " & id & " " & name)
        Dim onDelete As TrainingTopic.DataEventing.DeletionEventHandler = Sub(id) heard.Add("deleted " & id)
        AddHandler TrainingTopic.DataEventing.Creation, onCreate
        AddHandler TrainingTopic.DataEventing.Update, onUpdate
        AddHandler TrainingTopic.DataEventing.Deletion, onDelete
        Try
            Dim hazmat As New TrainingTopic() With {.name = "Topic Hazmat", .description = "Annual"}
            hazmat.Save("tester")
            Dim backing As New TrainingTopic() With {.name = "Topic Backing", .description = ""}
            backing.Save("tester")
            Assert.True(hazmat.id > 0)
            Dim ids = TrainingTopic.List().Select(Function(pair) pair.Key).ToList()
            ' Backing is saved second but listed first, so List orders by name ("Topic Backing"
            ' before "Topic Hazmat"), not by insertion.
            Assert.True(ids.IndexOf(backing.id) < ids.IndexOf(hazmat.id))
            Assert.Equal("Topic Hazmat", TrainingTopic.List()(hazmat.id))

            Dim loaded As New TrainingTopic(hazmat.id)
            Assert.Equal("Annual", loaded.description)
            loaded.name = "Topic Hazmat II"
            loaded.Save("rev")
            Assert.Equal(hazmat.id, loaded.id)
            Assert.Equal("Topic Hazmat II", New TrainingTopic(hazmat.id).name)

            loaded.Delete()
            ' Delete resets the instance id to 0. The test saved hazmat.id earlier, so it still
            ' has the old id to check the refusal.
            Assert.Equal(0, loaded.id)
            Dim missing = Assert.Throws(Of ArgumentOutOfRangeException)(Function() New TrainingTopic(hazmat.id))
            Assert.Equal("topicId", missing.ParamName)
            ' The events fire in call order. Update carries the new name, and Deletion carries
            ' only the id.
            Assert.Equal({"created " & hazmat.id & " Topic Hazmat", "created " & backing.id & " Topic Backing",
                          "updated " & hazmat.id & " Topic Hazmat II", "deleted " & hazmat.id}, heard.ToArray())
        Finally
            RemoveHandler TrainingTopic.DataEventing.Creation, onCreate
            RemoveHandler TrainingTopic.DataEventing.Update, onUpdate
            RemoveHandler TrainingTopic.DataEventing.Deletion, onDelete
        End Try
    End Sub

    <Fact>
    Public Sub TrainingTopicInUseCannotBeDeleted()
        Connect()
        Dim topic As New TrainingTopic() With {.name = "Topic In Use", .description = ""}
        topic.Create("tester")
        NewTraining(topic.id).Create("tester")

        Dim refused = Assert.Throws(Of InvalidOperationException)(Sub() topic.Delete())
        Assert.Equal("This item is used in at least one record. It cannot be deleted.", refused.Message)
        Assert.Equal("Topic In Use", New TrainingTopic(topic.id).name)
    End Sub
End Class

''' <summary>Turns the company's in-house flag on around a test and always puts the company code back.</summary>
Friend Module InHouseFlag
    Sub WithInHouseFlagOn(action As Action)
        Connect()
        ' The original code is read first so the Finally can write it back even if the action
        ' fails.
        Dim oldCode = CStr(Scalar("SELECT CompanyCode FROM Company"))
        Scalar("UPDATE Company SET CompanyCode=@code", "code", "stir wiweqi")
        Try
            ' This checks the flag really took effect before the action runs, so an in-house test
            ' cannot pass with the flag off.
            Assert.True(New CompanySettings().isOBDAVIO)
            action()
        Finally
            ' The restore sits in Finally, so a failed assertion inside the action cannot leave
            ' the flag on for other tests sharing the database.
            Scalar("UPDATE Company SET CompanyCode=@code", "code", oldCode)
            Dim restored As New CompanySettings()
        End Try
    End Sub
End Module
