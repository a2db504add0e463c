Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Text

Public Module ObjectExtensions

    ''' <summary>
    ''' Lists public properties as name = value lines, recursing into values while depth is
    ''' non-zero. Getters that throw are skipped silently.
    ''' </summary>
    <Extension()>
    Public Function var_dump(this As Object, Optional ByVal depth As Integer = 2, Optional ByVal recursion As Integer = 0) As String
        Dim output As New StringBuilder

        ' Hard cap of five nesting levels whatever depth says; a negative depth would otherwise
        ' never stop.
        If recursion < 5 Then 'prevent infinite recursion

            ' Get array of PropertyInfo objects
            Dim _Type As Type = this.GetType
            Dim objProperties() As PropertyInfo = _Type.GetProperties

            ' Loop on all properties for this object 
            For Each objProperty As PropertyInfo In objProperties
                'Get property name and value
                Try
                    Dim propValue As Object = objProperty.GetValue(this, Nothing) 'Nothing means no arguments; property is not an indexer.

                    'formatting
                    Dim propName As String = String.Empty
                    Dim levelIndent = "|   "
                    Dim entryMarker = "|..."
                    ' Indent is recursion-1 copies of "|   " followed by "|...", e.g. recursion 2
                    ' gives "|   |...".
                    If recursion > 0 Then propName = New StringBuilder(entryMarker).Insert(0, levelIndent, recursion - 1).ToString()

                    If propValue IsNot Nothing Then
                        Dim propStr = propValue.ToString
                        If TypeOf propValue Is String Then
                            propStr = """" + propStr + """"
                        End If
                        'display name = value
                        output.AppendFormat("{0}{1} = {2}" & vbCrLf, propName, objProperty.Name, propStr)

                        If depth <> 0 Then
                            'dig deeper
                            Try
                                If TypeOf propValue Is ICollection = False Then
                                    output.Append(var_dump(propValue, depth - 1, recursion + 1))
                                Else
                                    'for collections, we list each element
                                    Dim idx As Integer = 0
                                    For Each o As Object In CType(propValue, ICollection)
                                        Dim itemName As String = String.Format("{0}[{1}]", objProperty.Name, idx)
                                        propName = New StringBuilder(entryMarker).Insert(0, levelIndent, recursion).ToString()
                                        output.AppendFormat("{0}{1} = {2}" & vbCrLf, propName, itemName, o.ToString)
                                        ' Elements sit one level below their list entry, so their
                                        ' properties start at recursion + 2.
                                        output.Append(var_dump(o, depth - 1, recursion + 2))
                                        idx += 1
                                    Next
                                    ' After the elements, the collection object's own properties,
                                    ' such as Count, are dumped too.
                                    output.Append(var_dump(propValue, depth - 1, recursion + 1))
                                End If
                            Catch ex As Exception
                                'do nothing .. 
                            End Try
                        End If
                    Else
                        output.AppendFormat("{0}{1} = {2}" & vbCrLf, propName, objProperty.Name, "null")
                    End If
                Catch ex As Exception
                    'do nothing...
                End Try
            Next
        End If

        Return output.ToString
    End Function

    ''' <summary>
    ''' Values such as numbers, strings and dates are compared directly with Equals (so two NaN
    ''' count as equal), and sequences such as OrderedDictionary element by element. For other
    ''' objects every public property of this object's type is compared. Date properties are
    ''' compared after Clip, so any two out-of-range dates count as equal.
    ''' </summary>
    <Extension()>
    Public Function IsEqualTo(this As Object, other As Object) As Boolean
        If TypeOf this Is IComparable Then Return this.Equals(other)
        If TypeOf this Is IEnumerable Then Return IsEqualTo(CType(this, IEnumerable).Cast(Of Object).ToList, CType(other, IEnumerable).Cast(Of Object).ToList)

        For Each prop In this.GetType.GetProperties
            If prop.PropertyType Is GetType(Date) Then
                If CDate(prop.GetValue(this, Nothing)).Clip <> CDate(prop.GetValue(other, Nothing)).Clip Then Return False
            ElseIf prop.GetValue(this, Nothing) <> prop.GetValue(other, Nothing) Then
                Return False
            End If
        Next
        Return True
    End Function

    <Extension()>
    Public Function IsEqualTo(this As ICollection, other As ICollection) As Boolean
        ' Elements are compared by position, so the same items in a different order compare
        ' unequal.
        If this.Count <> other.Count Then Return False
        For idx = 0 To this.Count - 1
            If Not IsEqualTo(this(idx), other(idx)) Then Return False
        Next
        Return True
    End Function

    <Extension()>
    Public Function IsEqualTo(this As IDictionary, other As IDictionary) As Boolean
        ' Keys and values are compared in enumeration order, so dictionaries with the same pairs
        ' can still compare unequal.
        Return this.Keys.IsEqualTo(other.Keys) AndAlso this.Values.IsEqualTo(other.Values)
    End Function

End Module
