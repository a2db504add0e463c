''' <summary>
''' Holds one stored document as a plain data record, with no behavior attached: contract, driver
''' and vehicle ids, file type, name, contents and size, plus audit fields for entry, edit and soft
''' deletion.
''' </summary>
Public Class Documents

    Public Property DocumentId As Long
    Public Property ContractId As Long
    Public Property DriverId As Long
    Public Property VehicleId As Long
    Public Property FileType As String
    Public Property DocName As String
    Public Property DocBlob As Object
    Public Property DocSize As Long
    Public Property EnteredDate As Date
    Public Property EnteredBy As String
    Public Property EditedDate As Date
    Public Property EditedBy As String
    Public Property Deleted As Boolean
    Public Property DateDeleted As Date
    Public Property DeletedBy As String


End Class
