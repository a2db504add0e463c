Imports System.Data.SqlClient

''' <summary>
''' One row of CustomerType. This class lists and loads rows but has no save or delete.
''' </summary>
Public Class CustomerType
    Public ReadOnly Property id As Integer
    Public ReadOnly Property enteredDate As Date
    Public ReadOnly Property enteredBy As String
    Public ReadOnly Property editedDate As Date
    Public ReadOnly Property editedBy As String

    Public Property name As String
    Public Property description As String

    ''' <summary>
    ''' Gets the List of all customer types.
    ''' </summary>
    ''' <returns>The dictionary of customer types.</returns>
    Public Shared Function List() As OrderedDictionary(Of Integer, String)
        ' Initialize the list object.
        Dim custTypes As New OrderedDictionary(Of Integer, String)()
        ' Sorting by ID after Name gives rows with the same name a fixed order.
        Dim SQL As String =
            <![CDATA[
            SELECT ID, Name
            FROM CustomerType
            ORDER BY Name, ID
            ]]>.Value

        ' Connect to the database.
        Using conn As New SqlConnection(Database.ConnectionString)
            conn.Open()
            Dim cmd As New SqlCommand(SQL, conn)
            Dim dReader As SqlDataReader = cmd.ExecuteReader()

            ' Add items to the dictionary.
            While dReader.Read()
                custTypes.Add(CInt(dReader(0)), CStr(dReader(1)))
            End While
        End Using

        Return custTypes
    End Function


    ''' <summary>
    ''' Initializes a new instance of this class.
    ''' </summary>
    Public Sub New()
        ' Set the ID to zero to
        ' denote a new customer type.
        _id = 0
    End Sub


    ''' <summary>
    ''' Initializes a new instance of this class.
    ''' </summary>
    ''' <param name="typeId">The ID of the customer type to be loaded.</param>
    Public Sub New(typeId As Integer)
        ' Set the ID to zero to
        ' denote a new customer type.
        _id = 0
        ' Throws if no row has this ID, so no half-filled instance is returned. The Using closes
        ' the connection on that throw.
        Dim SQL As String =
            <![CDATA[
            SELECT *
            FROM CustomerType
            WHERE ID=@typeId
            ]]>.Value

        ' Connect to the database.
        Using conn As New SqlConnection(Database.ConnectionString)
            conn.Open()
            Dim cmd As New SqlCommand(SQL, conn)
            cmd.Parameters.AddWithValue("typeId", typeId)
            Dim dReader As SqlDataReader = cmd.ExecuteReader()

            ' Load data if record found.
            If dReader.Read() Then
                _Load(dReader)
            Else
                ' Throw exception if record not found.
                Throw New ArgumentOutOfRangeException("typeId", "Cannot find specified customer type.")
            End If
        End Using
    End Sub


    ''' <summary>
    ''' Loads data into the current instance of this class with
    ''' data from the provided data reader.
    ''' </summary>
    ''' <param name="dReader">The data reader from which data is loaded.</param>
    Private Sub _Load(dReader As SqlDataReader)
        _id = CInt(dReader("ID"))
        name = CStr(dReader("Name"))
        ' CStr throws on a NULL column value, so Description, EnteredBy and EditedBy must hold
        ' text in every loaded row.
        description = CStr(dReader("Description"))

        _enteredDate = CDate(dReader("EnteredDate"))
        _enteredBy = CStr(dReader("EnteredBy"))
        _editedDate = CDate(dReader("EditedDate"))
        _editedBy = CStr(dReader("EditedBy"))
    End Sub
End Class
