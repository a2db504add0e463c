''' <summary>
''' Writes EditLog rows for one item: the item's class name and id, who edited it, the field and
''' the old and new values as text. Each call writes its row at once, on a connection of its own.
''' </summary>
Public Class EditLogger
    Implements IDisposable

    Private ReadOnly _item As Object
    Private ReadOnly _editBy As String

    Public Sub New(item As Object, editBy As String)
        _item = item
        _editBy = editBy
    End Sub

    ''' <summary>
    ''' Logs the field when the values differ. Lists are compared by content, in order.
    ''' </summary>
    Public Sub LogIfChanged(fieldName As String, oldValue As Object, newValue As Object)
        If _AsText(oldValue) <> _AsText(newValue) Then LogChange(fieldName, oldValue, newValue)
    End Sub

    ''' <summary>Logs the field whether or not the values differ.</summary>
    Public Sub LogChange(fieldName As String, oldValue As Object, newValue As Object)
        Using cn As New SqlConnection(Database.ConnectionString)
            cn.Open()
            Dim cmd As New SqlCommand("
                INSERT INTO EditLog (EditDate, EditBy, Item, FieldName, ItemID, OldValue, NewValue)
                VALUES (GETDATE(), @editBy, @item, @fieldName, @itemId, @oldValue, @newValue)", cn)
            With cmd.Parameters
                .AddWithValue("editBy", _editBy)
                .AddWithValue("item", _item.GetType.Name)
                .AddWithValue("fieldName", fieldName)
                .AddWithValue("itemId", _item.id)
                .AddWithValue("oldValue", _AsText(oldValue))
                .AddWithValue("newValue", _AsText(newValue))
            End With
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>A value as the text stored in the log; a list becomes its items joined by ",".</summary>
    Private Shared Function _AsText(value As Object) As String
        If TypeOf value Is String Then Return value
        If TypeOf value Is IEnumerable Then Return String.Join(",", CType(value, IEnumerable).Cast(Of Object))
        Return Convert.ToString(value)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class
