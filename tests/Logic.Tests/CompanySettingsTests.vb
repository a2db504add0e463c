''' <summary>
''' Checks that company settings are read once and shared: LoadCached returns one instance until a
''' new CompanySettings is constructed, which then becomes the cached one, while a failed
''' construction leaves the cache alone. Each test puts back what it changed in a Finally block,
''' because later tests read the same seeded rows.
''' </summary>
Public Class CompanySettingsTests
    <Fact>
    Public Sub SettingsAreLoadedOnceAndSaved()
        Connect()
        Dim settings = CompanySettings.LoadCached()
        Assert.Equal("Example Company", settings.name)
        Assert.Equal("Score 1", settings.scores(0).name)
        Assert.Same(settings, CompanySettings.LoadCached())

        Try
            settings.name = "Northwind Haulage"
            settings.scores(2).name = "Unsafe Driving"
            settings.Save()
            Dim reloaded As New CompanySettings()
            Assert.Equal("Northwind Haulage", reloaded.name)
            Assert.Equal("Unsafe Driving", reloaded.scores(2).name)
            Assert.Same(reloaded, CompanySettings.LoadCached())
        Finally
            settings.name = "Example Company"
            settings.scores(2).name = "Score 3"
            settings.Save()
        End Try
    End Sub

    <Fact>
    Public Sub SettingsCannotBeLoadedWithoutASafetyScoreSetupRow()
        Dim saved = CompanySettings.LoadCached()
        Scalar("DELETE FROM SafetyScoreSetup")
        Try
            Assert.Throws(Of ApplicationException)(Function() New CompanySettings())
            Assert.Same(saved, CompanySettings.LoadCached())
        Finally
            Dim slots = Enumerable.Range(1, 10)
            ' Rebuilds one setup row covering score slots 1 to 10, so that Update can write the
            ' saved settings back into it.
            Scalar("INSERT INTO SafetyScoreSetup (" &
                   String.Join(", ", slots.Select(Function(i) $"Score{i}Name, Score{i}Passenger, Score{i}Hazmat, Score{i}")) &
                   ") VALUES (" & String.Join(", ", slots.Select(Function(i) "'', 0, 0, 0")) & ")")
            saved.Update()
        End Try
    End Sub
End Class
