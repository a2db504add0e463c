''' <summary>Basic info about a service contract.</summary>
Public Structure ServiceContractSummary
    ''' <summary>
    ''' A value type, so each copy holds its own id and name.
    ''' </summary>
    Public Property id As Integer
    Public Property name As String
End Structure
