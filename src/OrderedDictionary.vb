''' <summary>
''' A dictionary that hands its pairs back in the order they were added, so a list read with
''' ORDER BY keeps that order. Keys are unique: adding a key twice throws.
''' </summary>
Public Class OrderedDictionary(Of TKey, TValue)
    Implements IEnumerable(Of KeyValuePair(Of TKey, TValue))

    Private ReadOnly _pairs As New List(Of KeyValuePair(Of TKey, TValue))
    Private ReadOnly _index As New Dictionary(Of TKey, TValue)

    Public Sub Add(key As TKey, value As TValue)
        _index.Add(key, value)
        _pairs.Add(New KeyValuePair(Of TKey, TValue)(key, value))
    End Sub

    Public Sub Add(pair As KeyValuePair(Of TKey, TValue))
        Add(pair.Key, pair.Value)
    End Sub

    Public Function ContainsKey(key As TKey) As Boolean
        Return _index.ContainsKey(key)
    End Function

    Default Public ReadOnly Property Item(key As TKey) As TValue
        Get
            Return _index(key)
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator(Of KeyValuePair(Of TKey, TValue)) Implements IEnumerable(Of KeyValuePair(Of TKey, TValue)).GetEnumerator
        Return _pairs.GetEnumerator()
    End Function

    Private Function GetUntypedEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function
End Class
