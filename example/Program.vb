''' <summary>
''' A short tour of the library as a back-office program uses it: connect, sign a staff member in,
''' read the company settings, keep two training topics, record an accident and read it back.
''' </summary>
Module Program
    Sub Main(args As String())
        Database.ConnectionString = args(0)
        User.current = New User With {.id = 1, .username = "dispatch", .email = "dispatch@example.com", .userType = "Admin"}

        Console.WriteLine("Company: " & CompanySettings.LoadCached().name)

        For Each topicName In {"Hours of service", "Defensive driving"}
            Dim topic As New TrainingTopic With {.name = topicName, .description = "Yearly refresher"}
            topic.Create(User.current.username)
        Next
        Console.WriteLine("Training topics:")
        For Each topic In TrainingTopic.List()
            Console.WriteLine("  " & topic.Key & ": " & topic.Value)
        Next

        Dim accident As New Accident With {
            .contractID = 1, .driverName = "Lee Park", .vehicleDesc = "Truck 12", .cityState = "Boise, ID",
            .description = "Rear-ended at a light", .vehicle2Desc = "", .vehicle3Desc = "",
            .accidentDate = #3/14/2026#, .recordable = True, .accidentReport = False}
        accident.Create(User.current.username)
        Dim stored As New Accident(accident.id)
        Console.WriteLine("Accident " & stored.id & " on " & stored.accidentDate.ToString("yyyy-MM-dd") & " in " & stored.cityState &
                          ", entered by " & stored.enteredBy)
    End Sub
End Module
