' Stand-in for the nsoftware.InQB QuickBooks component, used only to run the library here: no
' QuickBooks is reached. It keeps one company file in memory for the life of the process.

Namespace nsoftware.InQB

    ''' <summary>The in-memory company file: stored copies of each kind of object, keyed by RefId.</summary>
    Friend Module CompanyFile
        Private ReadOnly _objects As New Dictionary(Of String, QBObject)
        Private _lastId As Integer

        Friend Function NextId() As String
            _lastId += 1
            Return _lastId.ToString()
        End Function

        Friend Sub Store(obj As QBObject)
            SyncLock _objects
                _objects(obj.GetType().Name & ":" & obj.RefId) = obj.Copy()
            End SyncLock
        End Sub

        Friend Function Find(kind As Type, refId As String) As QBObject
            SyncLock _objects
                Dim found As QBObject = Nothing
                If refId Is Nothing OrElse Not _objects.TryGetValue(kind.Name & ":" & refId, found) Then
                    Throw New InQBException("No " & kind.Name & " with RefId '" & refId & "' in the company file.")
                End If
                Return found.Copy()
            End SyncLock
        End Function

        Friend Sub Remove(kind As Type, refId As String)
            Find(kind, refId)
            SyncLock _objects
                _objects.Remove(kind.Name & ":" & refId)
            End SyncLock
        End Sub

        Friend Function FindAll(kind As Type) As List(Of QBObject)
            SyncLock _objects
                Return _objects.Values.Where(Function(o) o.GetType() Is kind).Select(Function(o) o.Copy()).ToList()
            End SyncLock
        End Function
    End Module

    Public Class InQBException
        Inherits Exception
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    ''' <summary>What every stored object shares: its RefId and the Add/Get/Update/Delete calls.</summary>
    Public MustInherit Class QBObject
        Implements IDisposable

        Public Property RefId As String

        Friend MustOverride Function Copy() As QBObject
        Protected MustOverride Sub LoadFrom(stored As QBObject)

        Public Overridable Sub Add()
            RefId = NextId()
            Store(Me)
        End Sub

        Public Sub [Get](refId As String)
            LoadFrom(Find(Me.GetType(), refId))
            Me.RefId = refId
        End Sub

        Public Sub Update()
            Find(Me.GetType(), RefId)
            Store(Me)
        End Sub

        Public Sub Delete()
            Remove(Me.GetType(), RefId)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
