' Represents one drug and alcohol test type row: it loads a row by ID, saves through a single
' update-or-insert batch, deletes only when no DrugAlcoholTest row references it, and offers
' shared lookups of ID-to-name pairs. Create, Update and Delete each raise a shared event on the
' nested DataEventing class after their database work. The _id field ties the flow together: zero
' means not yet stored, Save routes on it, _Save replaces it with the ID the database returns, and
' Delete sets it back to zero.
Imports System.Text.RegularExpressions

Public Class DrugAlcoholTestType

#Region "Properties"
    ''' <summary>
    ''' Zero marks an instance with no stored row, which makes Save call Create instead of Update.
    ''' </summary>
    Private _id As Integer = 0
    Private _enteredDate As Date
    Private _enteredBy As String
    Private _editedDate As Date
    Private _editedBy As String

    Public ReadOnly Property id As Integer
        Get
            Return _id
        End Get
    End Property

    ''' <summary>
    ''' Audit values are only filled by _Load, so they stay at their defaults on an instance built
    ''' with the parameterless constructor.
    ''' </summary>
    Public ReadOnly Property enteredDate As Date
        Get
            Return _enteredDate
        End Get
    End Property

    Public ReadOnly Property enteredBy As String
        Get
            Return _enteredBy
        End Get
    End Property

    Public ReadOnly Property editedDate As Date
        Get
            Return _editedDate
        End Get
    End Property

    Public ReadOnly Property editedBy As String
        Get
            Return _editedBy
        End Get
    End Property

    Public Property name As String
    Public Property description As String
    Public Property contactTaskTypeId As Integer
#End Region

#Region "Shared"
    ''' <summary>
    ''' Entries are added in the ORDER BY sequence, so callers see types sorted by full name, keyed
    ''' by ID.
    ''' </summary>
    Public Shared Function List() As OrderedDictionary(Of Integer, String)
        Dim result As New OrderedDictionary(Of Integer, String)
        Dim sSQL As String =
            <xml><![CDATA[
            SELECT ID, Name
            FROM DrugAlcoholTestType
            ORDER BY Name
            ]]></xml>.Value
        Using cn As New SqlClient.SqlConnection(ConnectionString)
            cn.Open()
            Dim cmd As New SqlClient.SqlCommand(sSQL, cn)
            Dim dr As SqlClient.SqlDataReader = cmd.ExecuteReader()
            While dr.Read()
                result.Add(dr(0), dr(1))
            End While
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Only names beginning with "Alco"; each value is the part of the name after its leading
    ''' words, not the full name.
    ''' </summary>
    Public Shared Function ListAlcohol() As OrderedDictionary(Of Integer, String)
        Dim list As New OrderedDictionary(Of Integer, String)()
        Dim dr As SqlClient.SqlDataReader
        Using cn As New SqlClient.SqlConnection(ConnectionString)
            cn.Open()
            Dim cmd As New SqlClient.SqlCommand("SELECT ID, [Name] From DrugAlcoholTestType
                WHERE [Name] LIKE 'Alco%' ORDER BY [Name]", cn)
            dr = cmd.ExecuteReader()
            Dim groups As GroupCollection
            Do While dr.Read()
                ' For "Alcohol Test: Breath" the first lazy group takes "Alcohol ", the separator
                ' run matches ": ", and group 1 is "Breath"; a name with only one space, such as
                ' "Alcohol Breath", does not match and leaves an empty label.
                groups = Regex.Match(dr(1), "^.*? .*?[: ]+(.*?)$").Groups
                list.Add(dr(0), groups(1).Value)
            Loop
        End Using
        Return list
    End Function

    ''' <summary>
    ''' Same trimming as ListAlcohol, limited to names beginning with "Drug".
    ''' </summary>
    Public Shared Function ListDrug() As OrderedDictionary(Of Integer, String)
        Dim list As New OrderedDictionary(Of Integer, String)()
        Dim dr As SqlClient.SqlDataReader
        Using cn As New SqlClient.SqlConnection(ConnectionString)
            cn.Open()
            Dim cmd As New SqlClient.SqlCommand("SELECT ID, [Name] From DrugAlcoholTestType
                WHERE [Name] LIKE 'Drug%' ORDER BY [Name]", cn)
            dr = cmd.ExecuteReader()
            Dim groups As GroupCollection
            Do While dr.Read()
                groups = Regex.Match(dr(1), "^.*? .*?[: ]+(.*?)$").Groups
                list.Add(dr(0), groups(1).Value)
            Loop
        End Using
        Return list
    End Function

    ''' <summary>
    ''' Covers every name starting with neither "Drug" nor "Alco", so the three lists together
    ''' partition the table.
    ''' </summary>
    Public Shared Function ListOther() As OrderedDictionary(Of Integer, String)
        Dim list As New OrderedDictionary(Of Integer, String)()
        Dim dr As SqlClient.SqlDataReader
        Using cn As New SqlClient.SqlConnection(ConnectionString)
            cn.Open()
            Dim cmd As New SqlClient.SqlCommand("SELECT ID, [Name] From DrugAlcoholTestType
                WHERE NOT ([Name] LIKE 'Drug%' OR [Name] LIKE 'Alco%') ORDER BY [Name]", cn)
            dr = cmd.ExecuteReader()
            Dim groups As GroupCollection
            Do While dr.Read()
                groups = Regex.Match(dr(1), "^.*? .*?[: ]+(.*?)$").Groups
                list.Add(dr(0), groups(1).Value)
            Loop
        End Using
        Return list
    End Function
#End Region

#Region "Constructors"
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Column names read by _Load must be present in the SELECT * result; an ID with no row throws
    ''' ArgumentOutOfRangeException instead of leaving a blank instance.
    ''' </summary>
    Public Sub New(typeId As Integer)
        Dim sSQL As String =
            <xml><![CDATA[
            SELECT *
            FROM DrugAlcoholTestType
            WHERE ID=@typeId
            ]]></xml>.Value
        Using cn As New SqlClient.SqlConnection(ConnectionString)
            cn.Open()
            Dim cmd As New SqlClient.SqlCommand(sSQL, cn)
            cmd.Parameters.AddWithValue("typeId", typeId)
            Dim dr As SqlClient.SqlDataReader = cmd.ExecuteReader()
            If dr.Read() Then
                _Load(dr)
            Else
                Throw New ArgumentOutOfRangeException("typeId",
                                                      "Cannot find specified drug & alcohol test type.")
            End If
        End Using
    End Sub
#End Region

#Region "Methods"
    ''' <summary>
    ''' Resetting _id to zero points the UPDATE in _Save at ID 0, so when that changes no row the
    ''' INSERT branch runs and _id takes the new identity before the Creation event reports it.
    ''' </summary>
    Public Sub Create(createdBy As String)
        _id = 0
        _Save(createdBy)
        DataEventing.RaiseCreationEvent(_id, name)
    End Sub

    Public Sub Delete()
        ' The usage check runs first so a referenced type is never removed; the
        ' InvalidOperationException stops the method before any delete.
        If _IsUsed() Then
            Dim msg As String = "This item is used in at least one record. It cannot be deleted."
            Throw New InvalidOperationException(msg)
        End If

        Dim sSQL As String = "DELETE FROM DrugAlcoholTestType WHERE ID=@typeId"
        Using cn As New SqlClient.SqlConnection(ConnectionString)
            cn.Open()
            Dim cmd As New SqlClient.SqlCommand(sSQL, cn)
            cmd.Parameters.AddWithValue("typeId", _id)
            cmd.ExecuteNonQuery()
            ' The event carries the old ID, and zeroing _id afterwards means a later Save inserts
            ' this instance as a new row.
            DataEventing.RaiseDeletionEvent(_id)
            _id = 0
        End Using
    End Sub

    Public Sub Save(modifiedBy As String)
        If _id = 0 Then
            [Create](modifiedBy)
        Else
            Update(modifiedBy)
        End If
    End Sub

    ''' <summary>
    ''' If the row has vanished, _Save inserts a new one and _id changes, yet the Update event is
    ''' still the one raised.
    ''' </summary>
    Public Sub Update(modifiedBy As String)
        _Save(modifiedBy)
        DataEventing.RaiseUpdateEvent(_id, name)
    End Sub
#End Region

#Region "Private"
    Private Function _IsUsed() As Boolean
        Dim sSQL As String = "SELECT COUNT(*) FROM DrugAlcoholTest WHERE TestTypeID=@typeId"
        Using cn As New SqlClient.SqlConnection(ConnectionString)
            cn.Open()
            Dim cmd As New SqlClient.SqlCommand(sSQL, cn)
            cmd.Parameters.AddWithValue("typeId", _id)
            ' Any referencing DrugAlcoholTest row, even one, counts as used.
            Return cmd.ExecuteScalar > 0
        End Using
    End Function

    ''' <summary>
    ''' Expects a reader already positioned on a row; a NULL in any of these columns makes its typed
    ''' assignment throw.
    ''' </summary>
    Private Sub _Load(dReader As SqlClient.SqlDataReader)
        _id = dReader("ID")
        name = dReader("Name")
        description = dReader("Description")
        contactTaskTypeId = dReader("ContactTaskTypeID")

        _enteredBy = dReader("EnteredBy")
        _enteredDate = dReader("EnteredDate")
        _editedBy = dReader("EditedBy")
        _editedDate = dReader("EditedDate")
    End Sub

    Private Sub _Save(modifiedBy As String)
        Dim sSQL As String =
            <xml><![CDATA[
            UPDATE DrugAlcoholTestType
            SET
                Name=@name,
                Description=@description,
                ContactTaskTypeID=@contactTaskTypeId,
                EditedBy=@modifiedBy,
                EditedDate=GETDATE()
            WHERE ID=@typeId;
            IF @@ROWCOUNT > 0 BEGIN
                SELECT @typeId;
            END

            ELSE BEGIN
                INSERT INTO DrugAlcoholTestType (
                    Name, 
                    Description,
                    ContactTaskTypeID,
                    EnteredBy, EnteredDate,
                    EditedBy, EditedDate)
                VALUES (
                    @name,
                    @description,
                    @contactTaskTypeId,
                    @modifiedBy, GETDATE(),
                    @modifiedBy, GETDATE());
                SELECT @@IDENTITY;
            END
            ]]></xml>.Value
        Using cn As New SqlClient.SqlConnection(ConnectionString)
            cn.Open()
            Dim cmd As New SqlClient.SqlCommand(sSQL, cn)
            With cmd.Parameters
                .AddWithValue("modifiedBy", modifiedBy)
                .AddWithValue("typeId", _id)
                .AddWithValue("name", name)
                .AddWithValue("description", description)
                .AddWithValue("contactTaskTypeId", contactTaskTypeId)
            End With
            _id = cmd.ExecuteScalar()
        End Using
    End Sub

    ''' <summary>
    ''' The events are Shared, so a handler attached once hears about every instance; the raise
    ''' methods are Friend, so only code in this assembly can fire them.
    ''' </summary>
    Public Class DataEventing
        Public Shared Event Creation(id As Integer, name As String)

        Friend Shared Sub RaiseCreationEvent(id As Integer, name As String)
            RaiseEvent Creation(id, name)
        End Sub

        Public Shared Event Deletion(id As Integer)

        Friend Shared Sub RaiseDeletionEvent(id As Integer)
            RaiseEvent Deletion(id)
        End Sub

        Public Shared Event Update(id As Integer, name As String)

        Friend Shared Sub RaiseUpdateEvent(id As Integer, name As String)
            RaiseEvent Update(id, name)
        End Sub
    End Class
#End Region

End Class
