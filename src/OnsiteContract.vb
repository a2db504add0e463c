' Reads, creates, updates and deletes one OnsiteContract report row, and can build the report's
' RTF text from a template filled with the contract's open issues and contact details. An id of 0
' marks an unsaved report. Save inserts such a report through Create, which stores the new
' identity, and otherwise updates the row by id. Create and Update share their parameters through
' _AddParams. The reading constructor copies a row through _Load, which also sets the read-only
' audit fields.
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions

Public Class OnsiteContract
    Public ReadOnly Property id As Integer
    Public ReadOnly Property enteredDate As Date
    Public ReadOnly Property enteredBy As String
    Public ReadOnly Property editedDate As Date
    Public ReadOnly Property editedBy As String

    Public Property contractId As Integer
    Public Property reportDate As Date
    Public Property reportData As String
    Public Property notes As String

    ''' <summary>
    ''' Deletes by id without loading the row, and raises no error if nothing matches.
    ''' </summary>
    Public Shared Sub Delete(reportId As Integer)
        Dim cmdText As String = "DELETE FROM OnsiteContract WHERE ID=@reportId"

        Using sqlConnection As New SqlConnection(Database.ConnectionString)
            sqlConnection.Open()

            Dim sqlCommand As New SqlCommand(cmdText, sqlConnection)
            sqlCommand.Parameters.AddWithValue("reportId", reportId)
            sqlCommand.ExecuteNonQuery()
        End Using
    End Sub
    Public Sub New()
        reportDate = Today
        id = 0
    End Sub
    ''' <summary>
    ''' Throws ArgumentOutOfRangeException when no row has this ID, so an object built here always
    ''' holds a loaded row.
    ''' </summary>
    Public Sub New(reportId As Integer)
        reportDate = Today
        id = 0

        Dim cmdText As String = "SELECT * FROM OnsiteContract WHERE ID=@reportId"

        Using sqlConnection As New SqlConnection(Database.ConnectionString)
            sqlConnection.Open()

            Dim sqlCommand As New SqlCommand(cmdText, sqlConnection)
            sqlCommand.Parameters.AddWithValue("reportId", reportId)

            Dim dReader As SqlDataReader = sqlCommand.ExecuteReader()

            If dReader.Read() Then
                _Load(dReader)
            Else
                Throw New ArgumentOutOfRangeException("reportId", "Cannot find specified report.")
            End If
        End Using
    End Sub
    Public Sub Create(createdBy As String)
        Dim cmdText As String =
        "
            INSERT INTO OnsiteContract (
                ContractID, ReportDate, ReportData, Notes,
                EnteredDate, EnteredBy, EditedDate, EditedBy)
            VALUES (
                @contractId, @reportDate, @reportData, @notes,
                GETDATE(), @modifiedBy, GETDATE(), @modifiedBy);
            SELECT @@IDENTITY;"

        Using sqlConnection As New SqlConnection(Database.ConnectionString)
            sqlConnection.Open()

            Dim sqlCommand As New SqlCommand(cmdText, sqlConnection)

            _AddParams(sqlCommand.Parameters, createdBy)

            ' SELECT @@IDENTITY returns the ID generated by the insert. Storing it makes a later
            ' Save take the Update path.
            _id = CInt(sqlCommand.ExecuteScalar())
        End Using
    End Sub
    Public Sub Delete()
        Delete(id)
        ' Resetting id means a following Save inserts the report again as a new row.
        _id = 0
    End Sub
    ''' <summary>
    ''' Fills reportData from the user's template, falling back to the template of UserID 1.
    ''' Bracketed placeholders are then replaced. rtfLineBreak is the RTF line-break control word.
    ''' </summary>
    Public Sub FillFromTemplateFor(userId As Integer, hos As String)
        Dim rtfLineBreak As String = "{\line}"

        Using sqlConnection As New SqlConnection(Database.ConnectionString)
            sqlConnection.Open()
            ' One command serves every query below. The three parameters are created up front, and
            ' only CommandText and the category value change.
            Dim cmd As New SqlCommand("", sqlConnection)
            cmd.Parameters.AddWithValue("contractId", contractId)
            cmd.Parameters.AddWithValue("userId", userId)
            cmd.Parameters.AddWithValue("category", "")

            cmd.CommandText = "SELECT TOP 1 ReportData FROM OnsiteContractTemplate WHERE UserID=@userId"
            ' With no template row, ExecuteScalar returns Nothing and CStr keeps it Nothing, so
            ' the UserID 1 query runs.
            reportData = CStr(cmd.ExecuteScalar())
            If reportData Is Nothing Then
                cmd.CommandText = "SELECT TOP 1 ReportData FROM OnsiteContractTemplate WHERE UserID=1"
                reportData = CStr(cmd.ExecuteScalar())
            End If

            Dim replacements As New Dictionary(Of String, String)
            ' Adds one placeholder per issue category. Each open issue becomes "* ItemDesc -
            ' Description" with "(auto added)" or "(auto issue)" removed in any letter case,
            ' followed by an RTF line break. Example: item "Truck 12" with description "Brake
            ' light out (auto added)" gives "* Truck 12 - Brake light out {\line}". A category
            ' with no open issues maps to an empty string.
            Dim addIssues As New Action(Of String, String)(
                Sub(target As String, category As String)
                    cmd.CommandText = "SELECT * FROM Issues WHERE ContractID=@contractId AND Category=@category AND Status = 'Open' ORDER BY ItemDesc,IssueDate,Priority"
                    cmd.Parameters("category").Value = category

                    Using dReader As SqlDataReader = cmd.ExecuteReader()
                        Dim newValue As String = ""
                        While dReader.Read()
                            newValue &= "* " & dReader.Item("ItemDesc") & " - " & Regex.Replace(CStr(dReader.Item("Description")), "\(auto (added|issue)\)", "", RegexOptions.IgnoreCase) & rtfLineBreak
                        End While
                        ' Add throws on a repeated key, so each target may be passed only once.
                        replacements.Add(target, newValue)
                    End Using
                End Sub)

            addIssues("[ACCIDENT_ISSUES]", "Accident")
            addIssues("[DRUG_AND_ALCOHOL_ISSUES]", "Drug & Alcohol Test")
            addIssues("[REGISTRATION_DOCUMENT_ISSUES]", "Registration Document")
            addIssues("[ROADSIDE_INSPECTION_ISSUES]", "Roadside Inspection")
            addIssues("[SAFETY_SCORE_ISSUES]", "Safety Score")
            addIssues("[VEHICLE_ISSUES]", "Vehicle")

            ' Driver issues are built separately because a description containing "MC MVR Expire"
            ' gets an extra note about the Medical Card appended.
            cmd.CommandText = "SELECT * FROM Issues WHERE ContractID=@contractId AND Category = 'Driver' AND Status = 'Open' ORDER BY ItemDesc,IssueDate, Priority"
            Using dReader As SqlDataReader = cmd.ExecuteReader()
                Dim newValue As String = ""
                While dReader.Read()
                    newValue &= "* " & dReader.Item("ItemDesc") & " - " & Regex.Replace(CStr(dReader.Item("Description")), "\(auto (added|issue)\)", "", RegexOptions.IgnoreCase) & If(InStr(CStr(dReader.Item("Description")), "MC MVR Expire") > 0, " (MVR needs to be completed after the Medical Card has been submitted to the State.)", "") & rtfLineBreak
                End While
                replacements.Add("[DRIVER_ISSUES]", newValue)
            End Using

            cmd.CommandText = "SELECT Customer.Name,ServiceContract.PrimaryContact,ServiceContract.PrimaryContactAddress,ServiceContract.PrimaryContactCity,ServiceContract.PrimaryContactState,ServiceContract.PrimaryContactZip,ServiceContract.DERName FROM ServiceContract LEFT JOIN Customer ON ServiceContract.CustomerID=Customer.ID WHERE ServiceContract.ID=@contractId"
            Using dReader As SqlDataReader = cmd.ExecuteReader()
                ' If the contract has no row, the placeholder becomes empty. Otherwise the name,
                ' the street, and "city, state zip" are each followed by an RTF line break.
                replacements.Add("[CLIENT_NAME_AND_ADDRESS]", If(dReader.Read(), dReader.Item("Name") & rtfLineBreak & dReader.Item("PrimaryContactAddress") & rtfLineBreak & dReader.Item("PrimaryContactCity") & ", " & dReader.Item("PrimaryContactState") & " " & dReader.Item("PrimaryContactZip") & rtfLineBreak, ""))
            End Using

            Dim comp As CompanySettings = CompanySettings.LoadCached()
            replacements.Add("[COMP_CONTACT_INFO]", comp.name & rtfLineBreak & comp.address1 & rtfLineBreak & comp.city & ", " & comp.state & " " & comp.zip & rtfLineBreak)
            replacements.Add("[HOS]", hos)
            replacements.Add("[CURRENT_DATE]", Now.Format("M/d/yy"))


            ' The lazy ".*?" makes each bracketed token match on its own, so "[HOS] and [X]" gives
            ' two matches, not one spanning both. Known tokens are replaced from the dictionary,
            ' and any other bracketed text, such as "[X]", is removed.
            reportData = Regex.Replace(reportData, "\[.*?\]", Function(m As Match) (If(replacements.ContainsKey(m.Value), replacements.Item(m.Value), "")))
        End Using
    End Sub
    Public Sub Save(modifiedBy As String)
        ' id is 0 for a report never inserted or for one deleted through this object.
        If id = 0 Then
            Create(modifiedBy)
        Else
            Update(modifiedBy)
        End If
    End Sub
    Public Sub Update(modifiedBy As String)
        Dim cmdText As String =
        "
            UPDATE OnsiteContract
            SET ContractID=@contractId, ReportDate=@reportDate,
                ReportData=@reportData, Notes=@notes,
                EditedDate=GETDATE(), EditedBy=@modifiedBy
            WHERE ID=@reportId"

        Using sqlConnection As New SqlConnection(Database.ConnectionString)
            sqlConnection.Open()

            Dim sqlCommand As New SqlCommand(cmdText, sqlConnection)

            _AddParams(sqlCommand.Parameters, modifiedBy)

            sqlCommand.ExecuteNonQuery()
        End Using
    End Sub
    ''' <summary>
    ''' reportId is added for both statements, although the INSERT text does not use it.
    ''' </summary>
    Private Sub _AddParams(params As SqlParameterCollection, modifiedBy As String)
        With params
            .AddWithValue("reportId", _id)
            .AddWithValue("contractId", contractId)
            .AddWithValue("reportDate", reportDate)
            .AddWithValue("reportData", reportData)
            .AddWithValue("notes", notes)
            .AddWithValue("modifiedBy", modifiedBy)
        End With
    End Sub
    ''' <summary>
    ''' Writes the backing fields of the read-only properties directly, since those properties have
    ''' no setters.
    ''' </summary>
    Private Sub _Load(dReader As SqlDataReader)
        _id = CInt(dReader.Item("ID"))
        contractId = CInt(dReader.Item("ContractID"))
        reportDate = CDate(dReader.Item("ReportDate"))
        reportData = CStr(dReader.Item("ReportData"))
        notes = CStr(dReader.Item("Notes"))

        _enteredBy = CStr(dReader.Item("EnteredBy"))
        _enteredDate = CDate(dReader.Item("EnteredDate"))
        _editedBy = CStr(dReader.Item("EditedBy"))
        _editedDate = CDate(dReader.Item("EditedDate"))
    End Sub
End Class
