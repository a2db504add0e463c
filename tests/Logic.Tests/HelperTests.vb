''' <summary>
''' Checks that DocumentMannagerConnectionString picks the test or live catalog by the shared
''' IsTestDB flag, and falls back to a general catalog for an unknown category.
''' </summary>
Public Class HelperTests
    <Fact>
    Public Sub DocumentConnectionStringFollowsTheTestFlag()
        Dim saved = Database.IsTestDB
        Try
            Database.IsTestDB = True
            Assert.Contains("Initial Catalog=OBDAVIODocumentsDriver_Test;", CStr(Database.DocumentMannagerConnectionString("Driver")))
            Assert.Contains("Initial Catalog=OBDAVIO_Software_Test;", CStr(Database.DocumentMannagerConnectionString("no such category")))
            Database.IsTestDB = False
            Assert.Contains("Initial Catalog=OBDAVIODocumentsDriver;", CStr(Database.DocumentMannagerConnectionString("Driver")))
        Finally
            ' The flag is shared state, so the Finally puts it back for later tests.
            Database.IsTestDB = saved
        End Try
    End Sub
End Class
