Public Class CustomerContactTask

    ''' <summary>
    ''' Nothing in this class sets id, so it stays 0 unless assigned elsewhere.
    ''' </summary>
    Public ReadOnly Property id As Integer
    Public Property ContactID() As Integer
    Public Property TaskID() As Integer
    ''' <summary>
    ''' Records complete, unbilled, quantity of a task.
    ''' If a task is in progress this quantity is the time worked so far. When a task is completed
    ''' the times worked will be summed and then rounded up to the lowest whole unit of time
    ''' (either 15 minutes, 30 minutes, or one hour).
    ''' </summary>
    Public Property Qty() As Double
    ''' <summary>
    ''' String members default to empty rather than Nothing.
    ''' </summary>
    Public Overloads Property Category() As String = ""
    Public Overloads Property ItemDesc() As String = ""
    ''' <summary>
    ''' Notes can only be saved for tasks that are hourly task (Mileage, Accomodation, Meal).
    ''' </summary>
    Public Overloads Property Notes() As String = ""
    ''' <summary>
    ''' Complete=True indicates that this task has been billed or has no associated activity
    ''' indicating that the task should be completed then deleted. Tasks that are in progress
    ''' have a complete value of False.
    ''' </summary>
    Public Overloads Property Complete() As Boolean = False

    ''' <summary>
    ''' Defaults to 0 until the task is tied to an invoice.
    ''' </summary>
    Public Property InvoiceId() As Integer = 0
    ''' <summary>
    ''' The Per-Unit value of this task
    ''' </summary>
    Public Property Price() As Double
    Public Property MVRState() As String = ""
    Public Property ItemId() As Integer = 0
End Class
