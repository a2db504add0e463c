''' <summary>
''' Holds the connection strings the program uses and picks one for document storage.
''' ConnectionString is what Vendor's queries open, and CSLive and CSTest hold live and test
''' variants of the main database. IsTestDB chooses between two parallel tables of document
''' catalogs: DocumentMannagerConnectionString maps a document category name to its own catalog in
''' the test or live set. Any other name falls back to a main catalog. Test and live strings differ
''' in catalog suffix, login and whether Persist Security Info is set.
''' </summary>
Public Module Database

    ''' <summary>
    ''' Starts with the same text as CSTest, so the main queries use that catalog until something
    ''' assigns another string. Changing IsTestDB does not change it.
    ''' </summary>
    Public ConnectionString As String = "Data Source=203.0.113.10,2433;Initial Catalog=OBDAVIO_Software_TEST_2;User ID=obdavio_test;Password=<password>;Persist Security Info=True"
    ''' <summary>
    ''' Read on every DocumentMannagerConnectionString call, so changing it switches the document
    ''' catalogs at once but leaves ConnectionString as it is.
    ''' </summary>
    Public IsTestDB As Boolean = True
    ''' <summary>
    ''' Points at the live main catalog with the live login.
    ''' </summary>
    Public CSLive As String = "Data Source=203.0.113.10,2433;Initial Catalog=OBDAVIO_Software;User ID=obdavio;Password=<password>;Persist Security Info=True"
    Public CSTest As String = "Data Source=203.0.113.10,2433;Initial Catalog=OBDAVIO_Software_TEST_2;User ID=obdavio_test;Password=<password>;Persist Security Info=True"
    ''' <summary>
    ''' Declared without an As clause, so it returns Object and callers receive the string as
    ''' Object. The category must match a Case label, spaces and ampersand included, or the fallback
    ''' catalog is returned.
    ''' </summary>
    Public Function DocumentMannagerConnectionString(InputString As String)
        ' In the test branch every string uses the test login and sets Persist Security Info=True.
        If IsTestDB Then
            'It's Test
            Select Case InputString
                Case "Accident"
                    Return "Data Source=203.0.113.10,2433;Initial Catalog=OBDAVIODocumentsAccident_Test;User ID=obdavio_test;Password=<password>;Persist Security Info=True"
                Case "Billing"
                    Return "Data Source=203.0.113.10,2433;Initial Catalog=OBDAVIODocumentsBilling_Test;User ID=obdavio_test;Password=<password>;Persist Security Info=True"
                Case "Driver"
                    Return "Data Source=203.0.113.10,2433;Initial Catalog=OBDAVIODocumentsDriver_Test;User ID=obdavio_test;Password=<password>;Persist Security Info=True"
                Case "Drug And Alcohol"
                    Return "Data Source=203.0.113.10,2433;Initial Catalog=OBDAVIODocumentsDrugAndAlcohol_Test;User ID=obdavio_test;Password=<password>;Persist Security Info=True"
                ' Category labels and catalog names do not match word for word; here Carrier
                ' Registration & Permits maps to the Registration catalog.
                Case "Carrier Registration & Permits"
                    Return "Data Source=203.0.113.10,2433;Initial Catalog=OBDAVIODocumentsRegistration_Test;User ID=obdavio_test;Password=<password>;Persist Security Info=True"
                Case "Roadside Inspection"
                    Return "Data Source=203.0.113.10,2433;Initial Catalog=OBDAVIODocumentsRoadSideInspection_Test;User ID=obdavio_test;Password=<password>;Persist Security Info=True"
                Case "Training"
                    Return "Data Source=203.0.113.10,2433;Initial Catalog=OBDAVIODocumentsTraining_Test;User ID=obdavio_test;Password=<password>;Persist Security Info=True"
                Case "Vehicle"
                    Return "Data Source=203.0.113.10,2433;Initial Catalog=OBDAVIODocumentsVehicle_Test;User ID=obdavio_test;Password=<password>;Persist Security Info=True"
                Case "Client Contact"
                    Return "Data Source=203.0.113.10,2433;Initial Catalog=OBDAVIODocumentsClientContact_Test;User ID=obdavio_test;Password=<password>;Persist Security Info=True"
                Case "Contract Note"
                    Return "Data Source=203.0.113.10,2433;Initial Catalog=OBDAVIODocumentsContractNote_Test;User ID=obdavio_test;Password=<password>;Persist Security Info=True"
                ' Staff review documents go to the ToBeSorted catalog, not to one named after the
                ' category.
                Case "OBDAVIO Staff Review"
                    Return "Data Source=203.0.113.10,2433;Initial Catalog=OBDAVIODocumentsToBeSorted_Test;User ID=obdavio_test;Password=<password>;Persist Security Info=True"
                Case "Other"
                    Return "Data Source=203.0.113.10,2433;Initial Catalog=OBDAVIODocumentsOther_Test;User ID=obdavio_test;Password=<password>;Persist Security Info=True"
                Case "Company Policies & Forms"
                    Return "Data Source=203.0.113.10,2433;Initial Catalog=OBDAVIODocumentsCompanyPolices_Test;User ID=obdavio_test;Password=<password>;Persist Security Info=True"
                ' An unrecognized category name falls back to a main test catalog rather than a
                ' documents catalog, so a misspelled category raises no error.
                Case Else
                    Return "Data Source=203.0.113.10,2433;Initial Catalog=OBDAVIO_Software_Test;User ID=obdavio_test;Password=<password>;Persist Security Info=True"
            End Select

        Else
            'It's Live
            Select Case InputString
                ' Live strings omit Persist Security Info, so it keeps its ADO.NET default of
                ' False and the password is dropped from the connection's ConnectionString once it
                ' is opened.
                Case "Accident"
                    Return "Data Source=203.0.113.10,2433;Initial Catalog=OBDAVIODocumentsAccident;User ID=obdavio;Password=<password>;"
                Case "Billing"
                    Return "Data Source=203.0.113.10,2433;Initial Catalog=OBDAVIODocumentsBilling;User ID=obdavio;Password=<password>;"
                Case "Driver"
                    Return "Data Source=203.0.113.10,2433;Initial Catalog=OBDAVIODocumentsDriver;User ID=obdavio;Password=<password>;"
                Case "Drug And Alcohol"
                    Return "Data Source=203.0.113.10,2433;Initial Catalog=OBDAVIODocumentsDrugAndAlcohol;User ID=obdavio;Password=<password>;"
                Case "Carrier Registration & Permits"
                    Return "Data Source=203.0.113.10,2433;Initial Catalog=OBDAVIODocumentsRegistration;User ID=obdavio;Password=<password>;"
                Case "Roadside Inspection"
                    Return "Data Source=203.0.113.10,2433;Initial Catalog=OBDAVIODocumentsRoadSideInspection;User ID=obdavio;Password=<password>;"
                Case "Training"
                    Return "Data Source=203.0.113.10,2433;Initial Catalog=OBDAVIODocumentsTraining;User ID=obdavio;Password=<password>;"
                Case "Vehicle"
                    Return "Data Source=203.0.113.10,2433;Initial Catalog=OBDAVIODocumentsVehicle;User ID=obdavio;Password=<password>;"
                Case "Client Contact"
                    Return "Data Source=203.0.113.10,2433;Initial Catalog=OBDAVIODocumentsClientContact;User ID=obdavio;Password=<password>;"
                Case "Contract Note"
                    Return "Data Source=203.0.113.10,2433;Initial Catalog=OBDAVIODocumentsContractNote;User ID=obdavio;Password=<password>;"
                Case "OBDAVIO Staff Review"
                    Return "Data Source=203.0.113.10,2433;Initial Catalog=OBDAVIODocumentsToBeSorted;User ID=obdavio;Password=<password>;"
                Case "Other"
                    Return "Data Source=203.0.113.10,2433;Initial Catalog=OBDAVIODocumentsOther;User ID=obdavio;Password=<password>;"
                Case "Company Policies & Forms"
                    Return "Data Source=203.0.113.10,2433;Initial Catalog=OBDAVIODocumentsCompanyPolicies;User ID=obdavio;Password=<password>;"
                ' The live fallback is the same main catalog that CSLive names.
                Case Else
                    Return "Data Source=203.0.113.10,2433;Initial Catalog=OBDAVIO_Software;User ID=obdavio;Password=<password>;"
            End Select

        End If
    End Function


End Module
