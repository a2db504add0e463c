' Saves the drug-and-alcohol settings of a service contract. One UPDATE writes the DER contact,
' lab, testing and pool columns to the ServiceContract row. Then, only if the profile id list was
' reassigned, the contract's ContractProfileMap rows are replaced. _FillParams builds the UPDATE's
' parameters, and the same command and contractId parameter are reused for the mapping statements
' inside the caller's transaction.
Imports System.Data.SqlClient
Public Class ServiceContractDrugAndAlcohol
    Public Property derName As String
    Public Property derTitle As String
    Public Property derPhone As String
    Public Property derFax As String
    Public Property derEmail As String
    Public Property randomDrugPoolProfileID As Integer
    Private _profileIds As List(Of Integer)
    ''' <summary>
    ''' Starts False, unlike the agency flag, so mappings stay untouched until
    ''' randomDrugPoolProfileIds is assigned, and assigning even an identical list causes a full
    ''' rewrite.
    ''' </summary>
    Private _profileIds_Changed As Boolean = False
    Public Property i3OrgId As String
    Public Property i3LocationCode As String
    Public Property nonDOTRequested As String
    Public Property tcsOnSiteTest As String
    Public Property qualifyDA As String
    Public Property tcsHandle As String
    Public Property labToUse As String
    Public Property labAccountNumber As String
    Public Property nonDotLabAccountNumber As String
    Public Property sendCCFsTo As String
    Public Property randomDrugPoolProfileIds As List(Of Integer)
        Get
            Return _profileIds
        End Get
        Set(value As List(Of Integer))
            _profileIds = value
            _profileIds_Changed = True
        End Set
    End Property



    ''' <summary>
    ''' The edit stamp comes from ModifiedBy plus the database server's clock through GETDATE().
    ''' </summary>
    Public Sub _Save(ContractID As Long, ModifiedBy As String, connection As SqlConnection, transaction As SqlTransaction)
        Dim sql As String = "
            UPDATE ServiceContract
            SET DERName=@derName, DERPhone=@derPhone, DERFax=@derFax, DEREmail=@derEmail,DERTitle=@derTitle,
				RandomDrugPoolProfileID=@randomDrugPoolProfileID,  i3ScreenOrgId=@i3OrgId, i3ScreenLocationCode=@i3LocationCode,
				NonDOTRequested=@NonDOTRequested, TCSOnSiteTest=@TCSOnSiteTest, QualifyDA=@QualifyDA, TCSHandle=@TCSHandle, 
				LabToUse=@LabToUse,LabAccountNumber=@LabAccountNumber, SendCCFsTo=@sendCCFsTo,
				NonDotLabAccountNumber=@NonDotLabAccountNumber,
                EditedBy=@modifiedBy,
				EditedDate=GETDATE()  
            WHERE ID=@contractId;"
        Dim cmd As New SqlCommand(sql, connection, transaction)
        ' Must run before the mapping statements, because it adds the contractId parameter that
        ' they reuse.
        _FillParams(cmd.Parameters, ModifiedBy, ContractID)
        cmd.ExecuteNonQuery()
        ' Delete-then-insert replaces the mapping, so an empty list leaves no profile rows and
        ' each duplicate id is inserted once more.
        If _profileIds_Changed Then
            ' remove existing mappings
            cmd.CommandText = "DELETE FROM ContractProfileMap WHERE contractId=@contractId"
            cmd.ExecuteNonQuery()
            ' create new mappings
            cmd.CommandText = "INSERT INTO ContractProfileMap (contractId,profileId) VALUES (@contractId,@profileId)"
            ' Declared BigInt with a placeholder of 0 and overwritten for each id, so the Integer
            ' values are sent as 64-bit and one command serves every insert.
            cmd.Parameters.Add("profileId", SqlDbType.BigInt).Value = 0
            For Each profileId In _profileIds
                cmd.Parameters("profileId").Value = profileId
                cmd.ExecuteNonQuery()
            Next
        End If
    End Sub

    ''' <summary>
    ''' Parameter names match the UPDATE's placeholders, and contractId is also read later by the
    ''' mapping DELETE and INSERT on the same command.
    ''' </summary>
    Private Sub _FillParams(ByVal params As SqlClient.SqlParameterCollection, ByVal modifiedBy As String, ContractID As Long)
        With params
            .AddWithValue("contractId", ContractID)
            .AddWithValue("derName", derName)
            .AddWithValue("derTitle", derTitle)
            .AddWithValue("derPhone", derPhone)
            .AddWithValue("derFax", derFax)
            .AddWithValue("derEmail", derEmail)
            .AddWithSafeValue("randomDrugPoolProfileID", randomDrugPoolProfileID)
            .AddWithSafeValue("i3OrgId", i3OrgId)
            .AddWithSafeValue("i3LocationCode", i3LocationCode)
            .AddWithSafeValue("NonDOTRequested", nonDOTRequested)
            .AddWithSafeValue("TCSOnSiteTest", tcsOnSiteTest)
            .AddWithSafeValue("QualifyDA", qualifyDA)
            .AddWithSafeValue("TCSHandle", tcsHandle)
            .AddWithSafeValue("LabToUse", labToUse)
            .AddWithSafeValue("LabAccountNumber", labAccountNumber)
            .AddWithSafeValue("NonDotLabAccountNumber", nonDotLabAccountNumber)
            .AddWithSafeValue("sendCCFsTo", sendCCFsTo)
            .AddWithSafeValue("modifiedBy", modifiedBy)
        End With
    End Sub

End Class
