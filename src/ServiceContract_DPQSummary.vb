Public Class ServiceContract_DPQSummary
    Inherits ServiceContract

    ''' <summary>
    ''' The base constructor runs first, and then the id is overwritten with -1.
    ''' </summary>
    Public Sub New()
        _id = -1 ' make sure people don't try to save the database entry
    End Sub
End Class
