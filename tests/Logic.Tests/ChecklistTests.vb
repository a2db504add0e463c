''' <summary>
''' Tests two contract checklists against the test database. NewClientSetupCheckList keeps one
''' NewContractChecklist row per contract. Its tests cover defaults for unset fields, repeated
''' saves, a checklist built without loading, and Save inside a caller's transaction.
''' NewContractSetupCheckList keeps items by number. UpdateItem marks an item done or undone with a
''' comment, and SaveChanges writes those changes. The tests check that unchecking removes an item
''' and that each item keeps a single stored row.
''' </summary>
Public Class ChecklistTests
    Inherits SettingsRows

    Private Shared Function RowCount(contractId As Integer) As Integer
        Return CInt(Scalar("SELECT COUNT(*) FROM NewContractChecklist WHERE ContractId=@c", "c", contractId))
    End Function

    <Fact>
    Public Sub NewClientChecklistIsSavedAndReadBack()
        Dim contractId = NewContract("Checklist Freight")
        Dim checklist As New NewClientSetupCheckList(contractId)
        Assert.Equal(contractId, checklist.ContractId)
        Assert.False(checklist.isDriversEntered)
        ' #9/9/9999# is what an unset date reads as on a fresh checklist. It is checked again
        ' after reload for dateDachSetup, which is never set.
        Assert.Equal(#9/9/9999#, checklist.dateDriversEntered)

        checklist.isDriversEntered = True
        checklist.dateDriversEntered = #3/5/2024#
        checklist.byDriversEntered = "amy"
        checklist.Save()
        checklist.byDriversEntered = "bob"
        ' The second Save must update rather than insert, so RowCount stays 1 and the later name
        ' "bob" is the one read back.
        checklist.Save()

        Assert.Equal(1, RowCount(contractId))
        Dim loaded As New NewClientSetupCheckList(contractId)
        Assert.True(loaded.isDriversEntered)
        Assert.Equal(#3/5/2024#, loaded.dateDriversEntered)
        Assert.Equal("bob", loaded.byDriversEntered)
        Assert.Equal(#9/9/9999#, loaded.dateDachSetup)
    End Sub

    <Fact>
    Public Sub ChecklistSaveUpdatesTheContractsRowAndWritesNothingWhenRefused()
        Dim contractId = NewContract("Checklist Haulage")
        Dim first As New NewClientSetupCheckList(contractId)
        first.Save()
        ' A checklist that was not loaded, for a contract that has a row, updates that row.
        Dim second As New NewClientSetupCheckList() With {.ContractId = contractId, .isDachSetup = True, .byDachSetup = "cy"}
        second.Save()
        Assert.Equal(1, RowCount(contractId))
        Assert.Equal("cy", New NewClientSetupCheckList(contractId).byDachSetup)

        ' In the caller's transaction: a rollback leaves no row; a name left as Nothing is refused.
        Dim otherId = NewContract("Checklist Lines")
        Using cn As New SqlConnection(Database.ConnectionString)
            cn.Open()
            Using tx = cn.BeginTransaction()
                ' Save given an open connection and transaction must write through that
                ' transaction, so the rollback leaves otherId without a row, as the final count
                ' confirms.
                Call New NewClientSetupCheckList(otherId).Save(cn, tx)
                tx.Rollback()
            End Using
        End Using
        Dim unnamed As New NewClientSetupCheckList(otherId) With {.byAccidentsEntered = Nothing}
        ' A name left as Nothing is expected to be refused by the database as a SqlException, and
        ' nothing is stored, so otherId still has 0 rows.
        Assert.Throws(Of SqlException)(Sub() unnamed.Save())
        Assert.Equal(0, RowCount(otherId))
    End Sub

    <Fact>
    Public Sub ContractSetupItemsAreCompletedAndUnchecked()
        SignIn(610301)
        Dim contractId = NewContract("Setup Freight")
        Dim checklist As New NewContractSetupCheckList(contractId)
        checklist.UpdateItem(3, True, "called clinic")
        checklist.UpdateItem(4, True, "sent forms")
        checklist.SaveChanges(contractId)

        Dim loaded As New NewContractSetupCheckList(contractId)
        Assert.True(loaded.HasItem(3))
        Assert.Equal("called clinic", loaded.GetItem(3).comments)
        Assert.Equal("tester610301", loaded.GetItem(4).completedBy)

        loaded.UpdateItem(4, False, "")
        loaded.UpdateItem(5, True, "ticked by mistake")
        ' Checking and then unchecking item 5 before any save must leave no stored item, the same
        ' as unchecking the saved item 4.
        loaded.UpdateItem(5, False, "")
        loaded.SaveChanges(contractId)
        Dim reloaded As New NewContractSetupCheckList(contractId)
        Assert.True(reloaded.HasItem(3))
        Assert.False(reloaded.HasItem(4))
        Assert.False(reloaded.HasItem(5))
    End Sub

    <Fact>
    Public Sub ContractSetupItemsKeepOneRowPerTitle()
        SignIn(610302)
        Dim contractId = NewContract("Setup Haulage")
        Dim checklist As New NewContractSetupCheckList(contractId)
        ' GetItem on a number never updated throws KeyNotFoundException instead of returning
        ' Nothing. HasItem is the check that does not throw.
        Assert.Throws(Of KeyNotFoundException)(Function() checklist.GetItem(3))
        ' Completed twice before saving: the second replaces the first.
        checklist.UpdateItem(3, True, "first")
        checklist.UpdateItem(3, True, "second")
        checklist.SaveChanges(contractId)
        ' Completed again after saving: the stored row is updated, not doubled.
        checklist.UpdateItem(3, True, "third")
        checklist.SaveChanges(contractId)

        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM NewContractSetupCheckList WHERE contractId=@c", "c", contractId)))
        Assert.Equal("third", New NewContractSetupCheckList(contractId).GetItem(3).comments)
    End Sub
End Class
