''' <summary>
''' A random drug pool profile: the test types that a quarterly selection records its drug and
''' alcohol tests under.
''' </summary>
Public Class DrugRandomizerProfile
    Public ReadOnly Property id As Integer
    Public ReadOnly Property DrugTestTypeId As Integer
    Public ReadOnly Property AlcoholTestTypeId As Integer

    Public Sub New(profileId As Integer, connection As SqlConnection)
        Dim cmd As New SqlCommand("SELECT DrugTestTypeID, AlcoholTestTypeID FROM DrugRandomizerProfile WHERE ID=@profileId", connection)
        cmd.Parameters.AddWithValue("profileId", profileId)
        Using dr As SqlDataReader = cmd.ExecuteReader
            If Not dr.Read Then Throw New ArgumentOutOfRangeException("profileId", "No drug randomizer profile with this id.")
            id = profileId
            DrugTestTypeId = Conversion.ToInteger(dr("DrugTestTypeID"))
            AlcoholTestTypeId = Conversion.ToInteger(dr("AlcoholTestTypeID"))
        End Using
    End Sub
End Class
