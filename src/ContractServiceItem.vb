' Maps rows of the ContractServiceItems table to objects and writes them back through SQL Server,
' opening a fresh connection for each operation. An instance is either loaded by id through the
' constructor, which fills its fields via _Load, or built empty. Save then picks Create or Update
' depending on whether _id is still 0. Create, Update and Delete build their parameters from the
' current property values and, after writing, announce the change through the shared events on the
' nested DataEventing class.
Imports System.Data.SqlClient

Public Class ContractServiceItem

    ''' <summary>
    ''' Returns id-to-name pairs sorted by name, keeping only items whose CategoryId is non-zero; a
    ''' NULL CategoryId counts as 0, so such items are left out.
    ''' </summary>
    Public Shared Function ListNonCategories() As OrderedDictionary(Of Integer, String)
        Dim results As New OrderedDictionary(Of Integer, String)
        Using conn As New SqlConnection(Database.ConnectionString)
            conn.Open()
            Dim cmd As New SqlCommand("SELECT id,[Name] From ContractServiceItems WHERE ISNULL(CategoryId,0)<>0 ORDER By [Name]", conn)
            Dim dr As SqlDataReader = cmd.ExecuteReader
            While dr.Read
                results.Add(dr(0), dr(1))
            End While
        End Using
        Return results
    End Function

    ''' <summary>
    ''' Zero marks an object with no database row yet. Save relies on this to choose between insert
    ''' and update, and Delete sets it back to zero afterwards.
    ''' </summary>
    Private _id As Integer = 0
    Public ReadOnly Property id() As Integer
        Get
            Return _id
        End Get
    End Property

    ''' <summary>
    ''' The entered and edited fields are set only by _Load, so after Create they keep their default
    ''' values until the item is loaded again by id.
    ''' </summary>
    Private _enteredDate As Date
    Public ReadOnly Property enteredDate() As Date
        Get
            Return _enteredDate
        End Get
    End Property

    Private _enteredBy As String
    Public ReadOnly Property enteredBy() As String
        Get
            Return _enteredBy
        End Get
    End Property

    Private _editedDate As Date
    Public ReadOnly Property editedDate() As Date
        Get
            Return _editedDate
        End Get
    End Property

    Private _editedBy As String
    Public ReadOnly Property editedBy() As String
        Get
            Return _editedBy
        End Get
    End Property

    ''' <summary>
    ''' Nothing is written as DBNull, so the OrderBy column is stored as NULL.
    ''' </summary>
    Public Property orderBy() As Integer? = Nothing
    Public Property code() As String
    Public Property name() As String
    Public Property categoryId() As Integer
    Public Property description() As String
    Public Property customerContactTypeId() As Integer
    Public Property frequencyInDays() As Integer
    Public Property BillableMileageItem() As Boolean = False


    Public Sub New()
    End Sub

    ''' <summary>
    ''' Reads the single row with the given id. If no row matches, an ArgumentOutOfRangeException is
    ''' thrown instead of leaving an empty object.
    ''' </summary>
    Public Sub New(itemId As Integer)
        Dim SQL As String = <![CDATA[
            SELECT *
            FROM ContractServiceItems
            WHERE ID=@itemId
            ]]>.Value
        Using conn As New SqlConnection(Database.ConnectionString)
            conn.Open()
            Dim cmd As New SqlCommand(SQL, conn)
            cmd.Parameters.AddWithValue("@itemId", itemId)
            Dim rdr As SqlDataReader = cmd.ExecuteReader
            If rdr.Read Then
                Me._Load(rdr)
            Else
                Throw New ArgumentOutOfRangeException("itemId", "Cannot find specified client service item.")
            End If
        End Using

    End Sub

    Public Sub Create(createdBy As String)
        Dim SQL As String = "
            INSERT INTO ContractServiceItems (
                Name, Description, InternalCode, CategoryId, OrderBy,
                EnteredBy, EnteredDate, EditedBy, EditedDate,
                CustomerContactTypeID, FrequencyInDays, BillableMileageItem)
            VALUES (
                @name, @description, @code, @categoryId, @orderBy,
                @modifiedBy, GETDATE(), @modifiedBy, GETDATE(),
                @CustomerContactTypeID, @FrequencyInDays, @BillableMileageItem);
            SELECT @@IDENTITY;"
        Using conn As New SqlConnection(Database.ConnectionString)
            conn.Open()
            Dim cmd As New SqlCommand(SQL, conn)
            _AddParams(cmd.Parameters, createdBy)
            ' @@IDENTITY comes back as a Decimal, which CType narrows to Integer.
            _id = CType(cmd.ExecuteScalar, Integer)
        End Using

        ' Fires only after the insert succeeded and the connection has been disposed.
        DataEventing.RaiseCreationEvent(_id, name)
    End Sub

    ''' <summary>
    ''' Refuses to delete an item still referenced from ContractServiceMap, checked by a separate
    ''' query before the DELETE runs.
    ''' </summary>
    Public Sub Delete()
        If _IsUsed() Then
            Dim msg As String = "This item is used in at least one record. It cannot be deleted."
            Throw New InvalidOperationException(msg)
        End If

        Dim SQL As String = "DELETE FROM ContractServiceItems WHERE ID=@itemId"
        Using conn As New SqlConnection(Database.ConnectionString)
            conn.Open()
            Dim cmd As New SqlCommand(SQL, conn)
            cmd.Parameters.AddWithValue("itemId", _id)
            cmd.ExecuteNonQuery()
            DataEventing.RaiseDeletionEvent(_id)
            ' Resetting the id lets a later Save insert this object again as a new row.
            _id = 0
        End Using
    End Sub

    Public Sub Save(modifiedBy As String)
        If _id = 0 Then
            Me.Create(modifiedBy)
        Else
            Me.Update(modifiedBy)
        End If
    End Sub

    Public Sub Update(modifiedBy As String)
        Using conn As New SqlConnection(Database.ConnectionString)
            conn.Open()
            Dim cmd As New SqlCommand("", conn)
            ' One parameter set serves both commands that follow, so the parameters are added only
            ' once.
            _AddParams(cmd.Parameters, modifiedBy)

            ' Counts items whose CategoryId points at this item, but only when the new categoryId
            ' is above 0. For example, if item 5 is the category of item 9, saving item 5 with
            ' categoryId 3 counts 1 and throws. Saving it with categoryId 0 makes the condition
            ' false and the count 0, which keeps categories one level deep.
            cmd.CommandText = "SELECT COUNT(id) FROM ContractServiceItems
                WHERE CategoryId=@itemId AND @categoryId>0"
            If cmd.ExecuteScalar > 0 Then Throw New InvalidOperationException("Cannot create subcategories!")

            cmd.CommandText = "UPDATE ContractServiceItems
                SET Name=@name,Description=@description,InternalCode=@code,CategoryId=@categoryId,
                    EditedBy=@modifiedBy,EditedDate=GETDATE(),
                    CustomerContactTypeID=@customerContactTypeId,FrequencyInDays=@frequencyInDays,
                    BillableMileageItem=@BillableMileageItem, OrderBy=@orderBy
                WHERE ID=@itemId;"
            cmd.ExecuteNonQuery()
        End Using

        DataEventing.RaiseUpdateEvent(_id, name)
    End Sub


#Region "Private"
    ''' <summary>
    ''' Names lack the @ prefix, and SqlClient still matches them to the @ names in the SQL. Every
    ''' parameter is added whether or not the command uses it; Create's INSERT, for instance, never
    ''' references itemId.
    ''' </summary>
    Private Sub _AddParams(params As SqlParameterCollection, modifiedBy As String)
        With params
            .AddWithValue("modifiedBy", modifiedBy)
            .AddWithValue("itemId", _id)
            .AddWithValue("code", code)
            .AddWithValue("name", name)
            .AddWithValue("categoryId", categoryId)
            .AddWithValue("description", description)
            .AddWithSafeValue("customerContactTypeId", customerContactTypeId)
            .AddWithSafeValue("frequencyInDays", frequencyInDays)
            .AddWithValue("BillableMileageItem", BillableMileageItem)
            .AddWithValue("orderBy", If(Me.orderBy.HasValue, CType(Me.orderBy, Object), DBNull.Value))
        End With
    End Sub

    ''' <summary>
    ''' Copies one row into the fields, so the reader must already be positioned on a row by Read.
    ''' </summary>
    Private Sub _Load(dReader As SqlDataReader)
        _id = dReader("ID")
        code = Conversion.ToString(dReader("InternalCode"))
        name = dReader("Name")
        categoryId = Conversion.ToInteger(dReader("CategoryId"))
        description = dReader("Description")
        _enteredBy = dReader("EnteredBy")
        _enteredDate = CDate(dReader("EnteredDate"))
        _editedBy = dReader("EditedBy")
        _editedDate = CDate(dReader("EditedDate"))
        customerContactTypeId = Conversion.ToInteger(dReader("CustomerContactTypeID"))
        frequencyInDays = Conversion.ToInteger(dReader("FrequencyInDays"))
        BillableMileageItem = Conversion.ToBoolean(dReader("BillableMileageItem"))
        'OrderBy can be Null
        orderBy = If(IsDBNull(dReader("OrderBy")), Nothing, dReader("OrderBy"))
    End Sub

    ''' <summary>
    ''' True when at least one ContractServiceMap row references this item's id.
    ''' </summary>
    Private Function _IsUsed() As Boolean
        Dim SQL As String = "SELECT COUNT(*) FROM ContractServiceMap WHERE ServiceItemID=@itemId"
        Using conn As New SqlConnection(Database.ConnectionString)
            conn.Open()
            Dim cmd As New SqlCommand(SQL, conn)
            cmd.Parameters.AddWithValue("itemId", _id)
            Return cmd.ExecuteScalar > 0
        End Using
    End Function
#End Region

    ''' <summary>
    ''' Because the events are Shared, a subscriber attaches once and hears about every item
    ''' created, updated or deleted, whichever instance made the change. The raise methods are
    ''' Friend, so only code in this assembly can fire them, and RaiseEvent does nothing when no
    ''' handler is attached.
    ''' </summary>
    Public Class DataEventing
        Public Delegate Sub CreationEventHandler(id As Integer, name As String)
        Public Delegate Sub DeletionEventHandler(id As Integer)
        Public Delegate Sub UpdateEventHandler(id As Integer, name As String)

        Public Shared Event Creation As CreationEventHandler
        Public Shared Event Deletion As DeletionEventHandler
        Public Shared Event Update As UpdateEventHandler

        Friend Shared Sub RaiseCreationEvent(id As Integer, name As String)
            RaiseEvent Creation(id, name)
        End Sub

        Friend Shared Sub RaiseDeletionEvent(id As Integer)
            RaiseEvent Deletion(id)
        End Sub

        Friend Shared Sub RaiseUpdateEvent(id As Integer, name As String)
            RaiseEvent Update(id, name)
        End Sub
    End Class

End Class
