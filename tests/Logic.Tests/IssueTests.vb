''' <summary>
''' Issues, automatic issues and safety scores (DA12-DA14), on contract numbers of their own (91xxx).
''' </summary>
Public Class IssueTests
    <Fact>
    Public Sub IssueIsCreatedClosedAndDeleted()
        Dim flat = NewIssue("Flat tire", "High")
        flat.Create("alice")
        Dim lamp = NewIssue("Brake lamp out", "Low")
        lamp.Create("alice")
        ' Both issues were made through Create, which stores its argument as EnteredBy and leaves
        ' the AUTO_ columns null, unlike the auto issues below.
        Assert.Equal(2, Count("SELECT COUNT(*) FROM Issues WHERE ContractID=91012 AND EnteredBy='alice' AND AUTO_Item IS NULL AND AUTO_Date IS NULL"))

        ' Loading by id and calling Update writes the new status and edited-by name, while the
        ' entered-by name, description and priority from creation survive.
        Dim loaded As New Issue(flat.id)
        loaded.status = "Closed"
        loaded.Update("bob")
        Dim closed As New Issue(flat.id)
        Assert.Equal({"Closed", "bob", "alice", "Flat tire", "High"}, {closed.status, closed.editedBy, closed.enteredBy, closed.description, closed.priority})
        ' The due date given at creation reads back unchanged after the update.
        Assert.Equal(Today.AddDays(30), closed.dueDate)

        ' Delete sets the instance's id back to zero, and loading the deleted id afterwards throws
        ' with issueId as the parameter name.
        closed.Delete()
        Assert.Equal(0, closed.id)
        Dim missing = Assert.Throws(Of ArgumentOutOfRangeException)(Function() New Issue(flat.id))
        Assert.Equal("issueId", missing.ParamName)
        ' Deleting one issue leaves the other issue in the same contract open.
        Assert.Equal("Open", New Issue(lamp.id).status)
    End Sub

    <Fact>
    Public Sub IssuePickListsOrderCategoriesAndPrioritiesByIdAndStatusesByName()
        ' Each list gets its rows in the reverse of the order it must give them back.
        Dim categories = AddPickListRows("IssueCategory", "Driver DA12", "Vehicle DA12")
        Dim priorities = AddPickListRows("IssuePriority", "Low DA12", "Urgent DA12")
        Dim statuses = AddPickListRows("IssueStatus", "Closed DA12", "Open DA12")

        ' AddPickListRows returns the ids lower first, so equality here means categories and
        ' priorities come back by ascending id, the reverse of their insertion order.
        Assert.Equal(categories, Mine(IssueCategory.List(), "DA12"))
        Assert.Equal(priorities, Mine(IssuePriority.List(), "DA12"))
        ' Statuses are expected by name: "Closed DA12" sorts before "Open DA12", so the higher id
        ' comes first.
        Assert.Equal({statuses(1), statuses(0)}, Mine(IssueStatus.List(), "DA12"))
        ' categories(1) is the higher id, which AddPickListRows gave to the first name passed in.
        Assert.Equal("Driver DA12", IssueCategory.List()(categories(1)))
    End Sub

    <Fact>
    Public Sub AutoIssueIsRaisedOnceWhileOpen()
        ' A second open auto issue with the same title and item is not written, so its id stays
        ' zero; item 8 is a different item and gets its own row.
        Dim first = NewAutoIssue("Document:PAI", 7)
        first.CreateUnique()
        Dim repeat = NewAutoIssue("Document:PAI", 7)
        repeat.CreateUnique()
        NewAutoIssue("Document:PAI", 8).CreateUnique()

        Assert.Equal(0, repeat.id)
        ' Auto issues are stored with AUTO_Date set, the server user as EnteredBy, Medium priority
        ' and Open status.
        Assert.Equal(1, Count("SELECT COUNT(*) FROM Issues WHERE ContractID=91013 AND ItemID=7 AND AUTO_Item='Document:PAI' AND AUTO_Date IS NOT NULL AND EnteredBy='AUTO SERVER' AND Priority='Medium' AND Status='Open' AND ID=@id", "id", first.id))
        Assert.Equal(2, Count("SELECT COUNT(*) FROM Issues WHERE ContractID=91013 AND AUTO_Item='Document:PAI'"))

        ' Closing the first issue straight in the table frees item 7, so CreateUnique writes a new
        ' row and gives it a nonzero id.
        Scalar("UPDATE Issues SET Status='Closed' WHERE ID=@id", "id", first.id)
        Dim reopened = NewAutoIssue("Document:PAI", 7)
        reopened.CreateUnique()
        Assert.NotEqual(0, reopened.id)
        ' Item 7 now has two rows: the closed one and the reopened one.
        Assert.Equal(2, Count("SELECT COUNT(*) FROM Issues WHERE ContractID=91013 AND ItemID=7"))
    End Sub

    <Fact>
    Public Sub EditedOrNonResolvableAutoIssueStillSuppressesADuplicate()
        Dim lease = NewAutoIssue("Document:Lease Agreement", 9)
        lease.CreateUnique()
        Dim edited As New Issue(lease.id)
        edited.priority = "High"
        ' An edit through Update keeps the AUTO_Item and AUTO_Date markers, so the edited issue
        ' still blocks the duplicate raised next.
        edited.Update("bob")
        Assert.Equal("Document:Lease Agreement", CStr(Scalar("SELECT AUTO_Item FROM Issues WHERE ID=@id AND AUTO_Date IS NOT NULL", "id", lease.id)))
        NewAutoIssue("Document:Lease Agreement", 9).CreateUnique()

        ' A Non-Resolvable status also blocks a new auto issue for the item, unlike Closed, so one
        ' row remains after both attempts.
        edited.status = "Non-Resolvable"
        edited.Update("bob")
        NewAutoIssue("Document:Lease Agreement", 9).CreateUnique()
        Assert.Equal(1, Count("SELECT COUNT(*) FROM Issues WHERE ContractID=91013 AND ItemID=9"))
    End Sub

    <Fact>
    Public Sub SafetyScoreAboveItsLimitRaisesOneIssue()
        ' A customer with neither flag set is judged against the general limit.
        Dim general As New Customer With {.hasmat = False, .passengerCarrier = False}
        ' Score 1 limits: 65 general, 80 passenger, 60 hazmat; every other score has 1000, so only
        ' score 1 can raise an issue.
        WithScoreLimits(Limits(65, 80, 60),
            Sub()
                Dim q1 As New SafetyScore With {.contractId = 91014, .score1 = 70, .notes = "Q1"}
                q1.Create("alice", general)
                ' q1's 70 is over the general 65; q2's 40 is under it and its score2 of 50 is far
                ' below 1000, so q2 raises nothing.
                Dim q2 As New SafetyScore With {.contractId = 91014, .score1 = 40, .score2 = 50, .notes = "Q2"}
                q2.Create("alice", general)

                ' The description quotes the score and its limit, and ItemDesc is today in
                ' M/d/yyyy followed by the auto item title.
                Assert.Equal("(AUTO ISSUE) Safety Score - Unsafe Driving (70) above Threshold (65).", CStr(Scalar("SELECT Description FROM Issues WHERE Category='Safety Score' AND ItemID=@id AND AUTO_Item='Safety Score: Unsafe Driving' AND EnteredBy='AUTO SERVER' AND ItemDesc=@desc", "id", q1.id, "desc", Today.ToString("M/d/yyyy") & " - Safety Score: Unsafe Driving")))
                Assert.Equal(0, ScoreIssues(q2.id))
                Dim bare As New SafetyScore With {.contractId = 91014, .score1 = 10}
                bare.Create("alice", general)
                ' A score created without notes reads back an empty string.
                Assert.Equal("", New SafetyScore(bare.id).notes)

                Dim loaded As New SafetyScore(q1.id)
                ' Scores never set read back as 0.0, and scoreDate is today's date.
                Assert.Equal(New Object() {70.0, 0.0, "Q1", "alice", Today}, New Object() {loaded.score1, loaded.score2, loaded.notes, loaded.enteredBy, loaded.scoreDate})
                loaded.notes = "Q1 reviewed"
                ' Updating a score that is still over its limit adds no second issue, so the count
                ' stays at one.
                loaded.Update("bob", general)
                Assert.Equal(1, ScoreIssues(q1.id))
                Assert.Equal("Q1 reviewed", New SafetyScore(q1.id).notes)

                ' Delete is shared and takes an id; an id with no row passes without throwing.
                SafetyScore.Delete(q2.id)
                SafetyScore.Delete(999999)
                ' After deletion, loading the id throws with scoreId as the parameter name.
                Assert.Equal("scoreId", Assert.Throws(Of ArgumentOutOfRangeException)(Function() New SafetyScore(q2.id)).ParamName)
            End Sub)
    End Sub

    <Fact>
    Public Sub SafetyScoreLimitFollowsTheCarrierKindAndReachingItCounts()
        WithScoreLimits(Limits(65, 80, 60),
            Sub()
                ' Passenger limit 80 lets 70 pass; hazmat limit 60 flags 70; a customer with both
                ' flags is judged against 80; 64.9 is just under the general 65.
                Dim passenger = ScoreFor(70, New Customer With {.passengerCarrier = True})
                Dim hazmat = ScoreFor(70, New Customer With {.hasmat = True})
                Dim both = ScoreFor(80, New Customer With {.passengerCarrier = True, .hasmat = True})
                Dim general = ScoreFor(64.9, New Customer)

                Assert.Equal(0, ScoreIssues(passenger))
                Assert.Equal(1, Count("SELECT COUNT(*) FROM Issues WHERE Category='Safety Score' AND ItemID=@id AND Description LIKE '%(70) above Threshold (60).'", "id", hazmat))
                ' A score of exactly 80 against a limit of 80 still raises an issue, so reaching
                ' the limit counts.
                Assert.Equal(1, Count("SELECT COUNT(*) FROM Issues WHERE Category='Safety Score' AND ItemID=@id AND Description LIKE '%(80) above Threshold (80).'", "id", both))
                Assert.Equal(0, ScoreIssues(general))
            End Sub)
    End Sub

    <Fact>
    Public Sub SafetyScoresNineAndTenAreStoredOnlyWithTheCompanyFlag()
        Dim customer As New Customer
        ' Limits of 100 keep every value used here below its threshold, so no issues are raised.
        WithScoreLimits(Limits(100, 100, 100),
            Sub()
                Dim plain As New SafetyScore With {.contractId = 91114, .score9 = 70, .score10 = 5, .notes = ""}
                plain.Create("alice", customer)
                ' Without the company flag, score9 and score10 are written as NULL though the
                ' instance holds values.
                Assert.Equal(1, Count("SELECT COUNT(*) FROM SafetyScore WHERE ID=@id AND Score9 IS NULL AND Score10 IS NULL", "id", plain.id))
                Dim flagged As New SafetyScore With {.contractId = 91114, .score9 = 70, .score10 = 5, .notes = ""}
                WithCompanyFlag(
                    Sub()
                        WithScoreLimits(Limits(100, 100, 100),
                            Sub()
                                flagged.Create("alice", customer)
                                Dim loaded As New SafetyScore(flagged.id)
                                ' Inside the flag scope both values round-trip.
                                Assert.Equal({70.0, 5.0}, {loaded.score9, loaded.score10})
                                loaded.score10 = 6
                                loaded.Update("bob", customer)
                            End Sub)
                    End Sub)
                ' The update made under the flag stored 6 in Score10.
                Assert.Equal(6.0, CDbl(Scalar("SELECT Score10 FROM SafetyScore WHERE ID=@id", "id", flagged.id)))
                Dim withoutFlag As New SafetyScore(flagged.id)
                ' Loaded outside the flag scope, both fields read as 0 even though the table holds
                ' values.
                Assert.Equal({0.0, 0.0}, {withoutFlag.score9, withoutFlag.score10})
            End Sub)
    End Sub

    Private Shared Function NewIssue(description As String, priority As String) As Issue
        ' Every issue from this helper uses contract 91012, category Vehicle and item 7, is Open
        ' and falls due in 30 days.
        Return New Issue With {.contractID = 91012, .category = "Vehicle", .itemId = 7, .itemDesc = "12 | 004352 | 2003 Ford",
            .issueDate = Today, .dueDate = Today.AddDays(30), .description = description, .status = "Open", .priority = priority}
    End Function

    Private Shared Function NewAutoIssue(title As String, itemId As Integer) As AutoIssue
        ' The title becomes the AUTO_Item value, as the queries on AUTO_Item show; these issues
        ' use contract 91013 and fall due in 60 days.
        Return New AutoIssue(title) With {.contractID = 91013, .category = "Vehicle", .itemId = itemId, .itemDesc = "unit " & itemId,
            .dueDate = Today.AddDays(60), .description = "need " & title}
    End Function

    ''' <summary>
    ''' Adds two rows to a pick-list table (its ids are not generated): the first name gets the higher id
    ''' and is inserted first. Returns the ids, lower first.
    ''' </summary>
    Private Shared Function AddPickListRows(table As String, higher As String, lower As String) As Integer()
        ' The next id is the current maximum plus one, or 1 for an empty table; with a maximum of
        ' 5 the lower name gets 6 and the higher name 7.
        Dim id = CInt(Scalar("SELECT ISNULL(MAX(ID), 0) FROM " & table)) + 1
        Scalar("INSERT INTO " & table & " (ID, Name) VALUES (@id, @name)", "id", id + 1, "name", higher)
        Scalar("INSERT INTO " & table & " (ID, Name) VALUES (@id, @name)", "id", id, "name", lower)
        Return {id, id + 1}
    End Function

    Private Shared Function ScoreIssues(scoreId As Integer) As Integer
        ' Counts issues in the Safety Score category whose ItemID is the score's id.
        Return Count("SELECT COUNT(*) FROM Issues WHERE Category='Safety Score' AND ItemID=@id", "id", scoreId)
    End Function

    ''' <summary>Creates a score whose first value is score1 for the customer and returns its id.</summary>
    Private Shared Function ScoreFor(score1 As Double, customer As Customer) As Integer
        ' Contract 91214 keeps these scores apart from those of the other score tests.
        Dim score As New SafetyScore With {.contractId = 91214, .score1 = score1, .notes = ""}
        score.Create("alice", customer)
        Return score.id
    End Function

    ''' <summary>Score 1 "Unsafe Driving" with the given limits; every other score out of reach.</summary>
    Private Shared Function Limits(general As Double, passenger As Double, hazmat As Double) As CompanySettings.SafetyScore()
        ' scores(9) declares ten slots, indices 0 to 9; the loop names slot i "Score i+1", so slot
        ' 1 becomes "Score 2".
        Dim scores(9) As CompanySettings.SafetyScore
        For i = 1 To 9
            scores(i) = New CompanySettings.SafetyScore With {.name = "Score " & (i + 1), .general = 1000, .passenger = 1000, .hazmat = 1000}
        Next
        ' Slot 0 holds score 1, the only score these tests push over a limit.
        scores(0) = New CompanySettings.SafetyScore With {.name = "Unsafe Driving", .general = general, .passenger = passenger, .hazmat = hazmat}
        Return scores
    End Function

    ''' <summary>Runs the action with these score limits in the loaded company settings, then puts the old ones back.</summary>
    Private Shared Sub WithScoreLimits(scores As CompanySettings.SafetyScore(), action As Action)
        Dim settings = CompanySettings.LoadCached()
        Dim saved = settings.scores
        settings.scores = scores
        ' The Finally restores the saved array even when the action throws, so a failed test
        ' leaves the limits as it found them.
        Try
            action()
        Finally
            settings.scores = saved
        End Try
    End Sub
End Class
