''' <summary>
''' Saves a service contract's billing fields back to its ServiceContract row, using a connection
''' and transaction that the caller owns. Update first runs the change check, which reads the
''' contract's customer name and compares the stored bill period with the new billPeriodID, building
''' a notice text that gives the old and new period names. Only after that does it run the single
''' UPDATE that overwrites the row's billing columns and edit stamp. The properties hold the values
''' to write, and each UPDATE method pairs its SQL with a fill method that adds one parameter per
''' placeholder.
''' </summary>
Public Class ServiceContractBIllingInformation

    ''' <summary>
    ''' The check must run before the UPDATE because it reads the bill period still stored in the
    ''' row; once the row is overwritten, the old and new ids would match and no change would be
    ''' seen.
    ''' </summary>
    Public Sub Update(modifiedBy As String, connection As SqlClient.SqlConnection, transaction As SqlClient.SqlTransaction)
        _EmailImportantChanges(modifiedBy, connection, transaction)
        _UpdateServiceContractBillingInformation(modifiedBy, connection, transaction)
    End Sub

    Private Sub _EmailImportantChanges(modifiedBy As String, connection As SqlClient.SqlConnection, transaction As SqlClient.SqlTransaction)
        ' One command is reused for all three queries, and its parameters accumulate, so the later
        ' queries can still refer to @contractId.
        Dim command As New SqlClient.SqlCommand("", connection, transaction)
        command.Parameters.AddWithValue("contractId", Me.ContractId)
        command.CommandText = "Select CustomerId from ServiceContract where Id=@contractId"
        ' ExecuteScalar returns Nothing when no contract has this id, or DBNull when the
        ' contract's CustomerId is null.
        Dim customerId = command.ExecuteScalar
        command.CommandText = "Select Name from Customer where Id=@CustomerId"
        ' Passing DBNull in either case makes the customer query match no row, so customerName is
        ' Nothing and the header shows no name.
        command.Parameters.AddWithValue("CustomerId", If(customerId, DBNull.Value))
        Dim customerName = command.ExecuteScalar
        Dim emailNeeded = False
        Dim recipients As New HashSet(Of String) From {
            "user1@company.example", "user2@company.example", "user3@company.example", "accounting@company.example", "user4@company.example"
        }
        ' {0} is the CRLF that ends the header line, {1} the local time, {3} the customer name and
        ' {4} the contract id; for contract 42 the header ends with " - 42:" and a line break.
        Dim message As New Text.StringBuilder(String.Format("At timestamp {1}, user {2} made these changes to the contract {3} - {4}:{0}",
            vbCrLf, Now, modifiedBy, customerName, Me.ContractId))

        ' Both periods use LEFT JOIN, so an unknown old or new period id still returns the
        ' contract row, with that name as DBNull.
        command.CommandText = "SELECT sc.BillPeriodID oldId, obp.Name oldName, nbp.Name newName
            FROM ServiceContract sc
            LEFT JOIN ServiceContractBillPeriod obp ON obp.ID=sc.BillPeriodID
            LEFT JOIN ServiceContractBillPeriod nbp ON nbp.ID=@billPeriodId
            WHERE sc.ID=@contractId"
        command.Parameters.AddWithValue("billPeriodId", Me.billPeriodID)
        ' The Using block closes the reader before returning; the billing UPDATE runs on the same
        ' connection and cannot execute while a reader on it is open, unless multiple active
        ' result sets are enabled.
        Using rdr = command.ExecuteReader
            ' No row means the contract id does not exist, so no change is recorded.
            If rdr.Read Then
                ' Only a different period id counts as a change: stored 2 and new 3 appends one
                ' line naming both periods, while equal ids leave emailNeeded False.
                If rdr("oldId") <> Me.billPeriodID Then
                    emailNeeded = True
                    message.AppendFormat(" Bill Period changed from '{0}' to '{1}'", rdr("oldName"), rdr("newName"))
                    message.AppendLine()
                End If
            End If
        End Using


    End Sub

    Public Property ContractId As Integer
    Public Property billTo As String = ""
    Public Property address1 As String = ""
    Public Property address2 As String = ""
    Public Property city As String = ""
    Public Property state As String = ""
    Public Property zip As String = ""
    Public Property phone1 As String = ""
    Public Property phone2 As String = ""
    Public Property fax As String = ""
    Public Property email As String = ""
    Public Property Contact As String = ""
    ''' <summary>
    ''' Dates default to 9/9/9998 rather than Nothing, so an unassigned date still reaches the
    ''' update parameters with that value.
    ''' </summary>
    Public Property contractDate As Date = #9/9/9998#
    Public Property hourlyRate As Double
    Public Property paidAmountAtSigning As Double
    Public Property percentDiscountEarlyPay As Double
    Public Property qbClass As String = ""
    Public Property sourceID As Integer
    Public Property referredBy As String = ""
    Public Property soldByID As Integer
    ''' <summary>
    ''' Unlike the other string fields, creditCardAuth and SafetyRating have no default and stay
    ''' Nothing until assigned.
    ''' </summary>
    Public Property creditCardAuth As String
    Public Property PartnerAgreementID As Long
    ''' <summary>
    ''' Assigning Nothing to an Integer gives 0, and AddWithValue later sends that 0, not NULL.
    ''' </summary>
    Public Property billToContractID As Integer = Nothing
    Public Property billPeriodID As Integer
    Public Property billAmount As Double
    Public Property contractEndDate As Date = #9/9/9998#
    Public Property contractEndReason As String = ""
    Public Property contractEndReasonID As Integer
    ''' <summary>
    ''' phone3Type, ProjectedMileage and SafetyRating are written only by the new-contract-setup
    ''' UPDATE, not by the one Update runs.
    ''' </summary>
    Public Property phone3Type As String = ""
    Public Property ProjectedMileage As Double
    Public Property SafetyRating As String

    ''' <summary>
    ''' Overwrites every listed column in one statement, whether or not it changed, and stamps
    ''' EditedBy and the server's GETDATE() time. The row count from ExecuteNonQuery is ignored, so
    ''' an unknown ContractId updates nothing and raises no error.
    ''' </summary>
    Private Sub _UpdateServiceContractBillingInformation(modifiedBy As String, connection As SqlClient.SqlConnection, transaction As SqlClient.SqlTransaction)
        Dim updateQuery As String = "
            UPDATE ServiceContract
            SET billTo=@billTo, address1=@address1,
                address2=@address2, city=@city, state=@state, zip=@zip,
                phone1=@phone1, phone2=@phone2, fax=@fax, 
				email=@email, Contact=@Contact, contractDate=@contractDate,
                hourlyRate=@hourlyRate, paidAmountAtSigning=@paidAmountAtSigning, percentDiscountEarlyPay=@percentDiscountEarlyPay,
                qbClass=@qbClass, sourceID=@sourceID, referredBy=@referredBy, 
                soldByID=@soldByID, creditCardAuth=@creditCardAuth,  
				PartnerAgreementID=@PartnerAgreementID, billToContractID=@billToContractID, billPeriodID=@billPeriodID,
                billAmount=@billAmount, contractEndDate=@contractEndDate, contractEndReason=@contractEndReason, contractEndReasonID=@contractEndReasonID,
                EditedBy=@modifiedBy,
				EditedDate=GETDATE()  
            WHERE ID=@contractId;"

        Dim command As New SqlClient.SqlCommand(updateQuery, connection, transaction)
        _FillParamsBillingInformation(command.Parameters, modifiedBy)
        command.ExecuteNonQuery()
    End Sub

    Private Sub _FillParamsBillingInformation(params As SqlClient.SqlParameterCollection, modifiedBy As String)
        With params
            .AddWithSafeValue("ContractId", Me.ContractId)
            .AddWithSafeValue("billTo", Me.billTo)
            .AddWithSafeValue("address1", Me.address1)
            .AddWithSafeValue("address2", Me.address2)
            .AddWithSafeValue("city", Me.city)
            .AddWithValue("state", Me.state)
            .AddWithSafeValue("zip", Me.zip)
            .AddWithSafeValue("phone1", Me.phone1)
            .AddWithSafeValue("phone2", Me.phone2)
            .AddWithSafeValue("fax", Me.fax)
            .AddWithSafeValue("email", Me.email)
            .AddWithSafeValue("Contact", Me.Contact)
            .AddWithSafeValue("contractDate", Me.contractDate)
            .AddWithSafeValue("hourlyRate", Me.hourlyRate)
            .AddWithSafeValue("paidAmountAtSigning", Me.paidAmountAtSigning)
            .AddWithSafeValue("percentDiscountEarlyPay", Me.percentDiscountEarlyPay)
            .AddWithSafeValue("qbClass", Me.qbClass)
            .AddWithValue("sourceID", Me.sourceID)
            .AddWithSafeValue("referredBy", Me.referredBy)
            .AddWithValue("soldByID", Me.soldByID)
            .AddWithSafeValue("creditCardAuth", Me.creditCardAuth)
            .AddWithValue("PartnerAgreementID", Me.PartnerAgreementID)
            .AddWithValue("billToContractID", Me.billToContractID)
            .AddWithValue("billPeriodID", Me.billPeriodID)
            .AddWithSafeValue("billAmount", Me.billAmount)
            .AddWithSafeValue("contractEndDate", Me.contractEndDate)
            .AddWithSafeValue("contractEndReason", Me.contractEndReason)

            .AddWithValue("contractEndReasonID", Me.contractEndReasonID)
            .AddWithSafeValue("modifiedBy", modifiedBy)
        End With
    End Sub

    ''' <summary>
    ''' Same UPDATE as the billing one, plus phone3Type, ProjectedMileage and SafetyRating; Update
    ''' does not call it.
    ''' </summary>
    Private Sub _UpdateServiceContractNewContractSetup(modifiedBy As String, connection As SqlClient.SqlConnection, transaction As SqlClient.SqlTransaction)
        Dim updateQuery As String = "
            UPDATE ServiceContract
            SET billTo=@billTo, address1=@address1,
                address2=@address2, city=@city, state=@state, zip=@zip,
                phone1=@phone1, phone2=@phone2, fax=@fax, 
                phone3Type=@phone3Type, email=@email, Contact=@Contact, contractDate=@contractDate,
                hourlyRate=@hourlyRate, paidAmountAtSigning=@paidAmountAtSigning, percentDiscountEarlyPay=@percentDiscountEarlyPay,
                qbClass=@qbClass, sourceID=@sourceID, referredBy=@referredBy, 
                soldByID=@soldByID, creditCardAuth=@creditCardAuth,  
				PartnerAgreementID=@PartnerAgreementID, billToContractID=@billToContractID, billPeriodID=@billPeriodID,
                billAmount=@billAmount, contractEndDate=@contractEndDate, contractEndReason=@contractEndReason, contractEndReasonID=@contractEndReasonID,
                ProjectedMileage=@projectedMileage, SafetyRating=@SafetyRating,  EditedBy=@modifiedBy,
				EditedDate=GETDATE()  
            WHERE ID=@contractId;"

        Dim command As New SqlClient.SqlCommand(updateQuery, connection, transaction)
        _FillParamsNewContractSetup(command.Parameters, modifiedBy)
        command.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Mirrors the billing list with the three extra columns, using AddWithSafeValue for every
    ''' parameter; its names must match this UPDATE's placeholders.
    ''' </summary>
    Private Sub _FillParamsNewContractSetup(params As SqlClient.SqlParameterCollection, modifiedBy As String)
        With params
            .AddWithSafeValue("contractId", Me.ContractId)
            .AddWithSafeValue("billTo", Me.billTo)
            .AddWithSafeValue("address1", Me.address1)
            .AddWithSafeValue("address2", Me.address2)
            .AddWithSafeValue("city", Me.city)
            .AddWithSafeValue("state", Me.state)
            .AddWithSafeValue("zip", Me.zip)
            .AddWithSafeValue("phone1", Me.phone1)
            .AddWithSafeValue("phone2", Me.phone2)
            .AddWithSafeValue("fax", Me.fax)
            .AddWithSafeValue("phone3Type", Me.phone3Type)
            .AddWithSafeValue("email", Me.email)
            .AddWithSafeValue("Contact", Me.Contact)
            .AddWithSafeValue("contractDate", Me.contractDate)
            .AddWithSafeValue("hourlyRate", Me.hourlyRate)
            .AddWithSafeValue("paidAmountAtSigning", Me.paidAmountAtSigning)
            .AddWithSafeValue("percentDiscountEarlyPay", Me.percentDiscountEarlyPay)
            .AddWithSafeValue("qbClass", Me.qbClass)
            .AddWithSafeValue("sourceID", Me.sourceID)
            .AddWithSafeValue("referredBy", Me.referredBy)
            .AddWithSafeValue("soldByID", Me.soldByID)
            .AddWithSafeValue("creditCardAuth", Me.creditCardAuth)
            .AddWithSafeValue("PartnerAgreementID", Me.PartnerAgreementID)
            .AddWithSafeValue("billToContractID", Me.billToContractID)
            .AddWithSafeValue("billPeriodID", Me.billPeriodID)
            .AddWithSafeValue("billAmount", Me.billAmount)
            .AddWithSafeValue("contractEndDate", Me.contractEndDate)
            .AddWithSafeValue("contractEndReason", Me.contractEndReason)
            .AddWithSafeValue("contractEndReasonID", Me.contractEndReasonID)
            .AddWithSafeValue("projectedMileage", Me.ProjectedMileage)
            .AddWithSafeValue("SafetyRating", Me.SafetyRating)
            .AddWithSafeValue("modifiedBy", modifiedBy)
        End With
    End Sub

End Class
