''' <summary>
''' Reads vendor and client-permission data from the main database, opening a fresh connection for
''' each call and closing it with Using. The price lookup fills a FeeInformation value from a single
''' vendor row and uses the Conversion helpers so that missing numbers come back as NaN. The
''' contract lookup returns matching vendors only when a cached company setting allows it.
''' WebClientPerms lists every permission as id-to-name pairs.
''' </summary>
Public Class Vendor

    Public Shared Function ListPricesForVendor(vendorId As Integer) As FeeInformation
        ' Every fee starts as NaN. If no vendor has this ID, the caller gets NaN fees and a
        ' Nothing Type2, which cannot be mistaken for a real fee of 0.
        Dim fi As New FeeInformation()
        fi.DrugCollectionFee = Double.NaN
        fi.DrugOverageFee = Double.NaN
        fi.AlcoholCollectionFee = Double.NaN
        fi.AlcoholOverageFee = Double.NaN
        fi.DefaultFee = Double.NaN
        Using cn As New SqlClient.SqlConnection(Database.ConnectionString)
            cn.Open()
            Dim cmd As New SqlClient.SqlCommand("SELECT Fee, DrugCollectionFee, DrugOverageFee, AlcoholCollectionFee, AlcoholOverageFee, Type2
                FROM Vendor WHERE ID=@vendorId", cn)
            cmd.Parameters.AddWithValue("vendorId", vendorId)
            Dim dr As SqlClient.SqlDataReader = cmd.ExecuteReader()
            If dr.Read() Then
                fi.DefaultFee = ToDouble(dr(0))
                fi.DrugCollectionFee = ToDouble(dr(1))
                fi.DrugOverageFee = ToDouble(dr(2))
                fi.AlcoholCollectionFee = ToDouble(dr(3))
                fi.AlcoholOverageFee = ToDouble(dr(4))
                fi.Type2 = Conversion.ToString(dr(5))
            End If
        End Using
        Return fi
    End Function

    Public Structure FeeInformation
        Public Property DrugCollectionFee As Double
        Public Property DrugOverageFee As Double
        Public Property AlcoholCollectionFee As Double
        Public Property AlcoholOverageFee As Double
        Public Property DefaultFee As Double
        Public Property Type2 As String
    End Structure
    Public Shared Function ListForTypeForContract(typeName As String, contractId As Integer) As OrderedDictionary(Of Integer, String)
        Dim results As New OrderedDictionary(Of Integer, String)()
        ' When the cached company setting is off, the query is skipped and an empty dictionary is
        ' returned.
        If Not CompanySettings.LoadCached().isOBDAVIO Then
            Return results
        End If
        ' The IN subquery yields each vendor once even if it is linked to the contract several
        ' times. Ordering by Name, then ID, fixes the dictionary's insertion order.
        Dim sql As String = <![CDATA[
            SELECT ID, Name FROM Vendor
            WHERE ID IN (SELECT VendorID FROM VendorClient WHERE ContractID=@contractId)
                AND Type = @typeName
            ORDER BY Name, ID
            ]]>.Value
        Using cn As New SqlClient.SqlConnection(Database.ConnectionString)
            cn.Open()
            Dim cmd As New SqlClient.SqlCommand(sql, cn)
            cmd.Parameters.AddWithValue("contractId", contractId)
            cmd.Parameters.AddWithValue("typeName", typeName)
            Dim dr As SqlClient.SqlDataReader = cmd.ExecuteReader()
            While dr.Read()
                results.Add(dr(0), dr(1))
            End While
        End Using
        Return results
    End Function

End Class
Public Class WebClientPerms

    ''' <summary>
    ''' Returns every row of web_ClientPerms keyed by id, added in name order.
    ''' </summary>
    Public Shared Function ListAll() As OrderedDictionary(Of Integer, String)
        Dim results As New OrderedDictionary(Of Integer, String)()
        Using cn As New SqlClient.SqlConnection(ConnectionString)
            cn.Open()
            Dim cmd As New SqlClient.SqlCommand("SELECT id,[name] FROM web_ClientPerms ORDER BY [name]", cn)
            Dim dr As SqlClient.SqlDataReader = cmd.ExecuteReader()
            While dr.Read()
                results.Add(dr(0), dr(1))
            End While
        End Using
        Return results
    End Function

End Class
