' Reads the HOSErrors lookup table and builds a plain-text report of driver log entries flagged
' with each active error. GetHOS walks the active error types on one connection and queries
' DriverLogBook for each on a second connection, because the first reader stays open throughout.
' Each error type's log rows arrive sorted by driver and date, and each driver's consecutive days
' are collapsed into ranges. List separately returns active error IDs and names.
Imports System.Data.SqlClient

Public Class HOSError
    ''' <summary>
    ''' Only rows with InActive = 0 are returned, keyed by ID.
    ''' </summary>
    Public Shared Function List() As Dictionary(Of Integer, String)
        Dim items As New Dictionary(Of Integer, String)
        Dim sql As String = <sql>
            SELECT ID, Name
            FROM HOSErrors
            WHERE InActive = 0
            ORDER BY OrderBy, Name, ReportDescription
            </sql>.Value

        Using sqlConnect As New SqlConnection(Database.ConnectionString)
            sqlConnect.Open()

            Dim sqlComm As New SqlCommand(sql, sqlConnect)
            Dim reader As SqlDataReader = sqlComm.ExecuteReader
            While reader.Read
                items.Add(CInt(reader(0)), CStr(reader(1)))
            End While
        End Using

        Return items
    End Function
    Public Shared Function GetHOS(ByVal startDate As Date, ByVal endDate As Date, contractId As Integer) As String
        Dim rangeInProgress As Boolean = False
        Dim message As String = ""
        ' Chooses the query that also returns Location, which is then printed after each date.
        Dim isOBDAVIO As Boolean = CompanySettings.LoadCached.isOBDAVIO
        Using sqlConnect1 As New SqlClient.SqlConnection(Database.ConnectionString)
            Using sqlConnect2 As New SqlClient.SqlConnection(Database.ConnectionString)
                sqlConnect1.Open()
                sqlConnect2.Open()
                Dim sqlComm1 As New SqlClient.SqlCommand("SELECT * FROM HOSErrors WHERE InActive=0 ORDER BY OrderBy,ReportDescription", sqlConnect1)
                ' One command serves every error type: the three parameters are bound once, and
                ' only CommandText changes on each loop pass.
                Dim sqlComm2 As New SqlClient.SqlCommand("", sqlConnect2)
                sqlComm2.Parameters.AddWithValue("contractId", contractId)
                sqlComm2.Parameters.AddWithValue("dateStart", startDate)
                sqlComm2.Parameters.AddWithValue("dateEnd", endDate)
                Dim reader1 As SqlClient.SqlDataReader = sqlComm1.ExecuteReader
                While reader1.Read
                    ' These reset for each error type, so each type's block starts fresh.
                    Dim hosLine As String = ""
                    Dim rangeLastDriverName As String = ""
                    Dim rangeLastLogDate As String = ""
                    If isOBDAVIO Then
                        ' The flag column name comes from the error's ID, so ID 3 reads
                        ' DriverLogBook.Error3. Only logs on or after the driver's hire date
                        ' count, and they are sorted by driver and then date, as the range logic
                        ' below requires.
                        sqlComm2.CommandText = "SELECT Driver.LastName + ', ' + Driver.FirstName + ' ' + Driver.MiddleName + CASE WHEN ISNULL(Driver.Suffix,'') <> '' THEN ' ' + Driver.Suffix ELSE '' END AS DriverName,DriverLogBook.LogDate,ISNULL(DriverLogBook.Location,'') AS Location FROM DriverLogBook LEFT JOIN Driver ON DriverLogBook.DriverID=Driver.ID WHERE DriverLogBook.DriverID IN (SELECT ID FROM Driver WHERE ContractID=@contractId) AND DriverLogBook.LogDate BETWEEN @dateStart AND @dateEnd AND DriverLogBook.Error" & CInt(reader1("ID")) & "=1 AND Driver.HireDate<=DriverLogBook.LogDate ORDER BY Driver.LastName + ', ' + Driver.FirstName + ' ' + Driver.MiddleName + CASE WHEN ISNULL(Driver.Suffix,'') <> '' THEN ' ' + Driver.Suffix ELSE '' END,DriverLogBook.LogDate"
                    Else
                        sqlComm2.CommandText = "SELECT Driver.LastName + ', ' + Driver.FirstName + ' ' + Driver.MiddleName + CASE WHEN ISNULL(Driver.Suffix,'') <> '' THEN ' ' + Driver.Suffix ELSE '' END AS DriverName,DriverLogBook.LogDate FROM DriverLogBook LEFT JOIN Driver ON DriverLogBook.DriverID=Driver.ID WHERE DriverLogBook.DriverID IN (SELECT ID FROM Driver WHERE ContractID=@contractId) AND DriverLogBook.LogDate BETWEEN @dateStart AND @dateEnd AND DriverLogBook.Error" & CInt(reader1("ID")) & "=1 AND Driver.HireDate<=DriverLogBook.LogDate ORDER BY Driver.LastName + ', ' + Driver.FirstName + ' ' + Driver.MiddleName + CASE WHEN ISNULL(Driver.Suffix,'') <> '' THEN ' ' + Driver.Suffix ELSE '' END,DriverLogBook.LogDate"
                    End If
                    Dim reader2 As SqlClient.SqlDataReader = sqlComm2.ExecuteReader
                    While reader2.Read
                        'Driver name changed?
                        If rangeLastDriverName <> reader2("DriverName") Then
                            ' Closes the previous driver's open range before starting a new driver
                            ' line.
                            If rangeInProgress = True Then
                                hosLine &= "-" & Format(CDate(rangeLastLogDate), "M/d/yy")
                                rangeInProgress = False
                            End If
                            hosLine &= vbNewLine & vbTab & reader2("DriverName") & ": "
                            ' Clearing the last date makes the next check treat this row as the
                            ' driver's first date.
                            rangeLastLogDate = ""
                        End If
                        'Is this the first date in the range?
                        If rangeLastLogDate = "" Then
                            hosLine &= Format(reader2("LogDate"), "M/d/yy")
                            rangeInProgress = False
                        Else
                            'Was the last log date one day earlier?
                            If DateDiff("d", rangeLastLogDate, reader2("LogDate")) = 1 Then
                                'If so, continue the range.
                                rangeInProgress = True
                            Else
                                'Otherwise close the current range if it's in progress and begin a new one.
                                If rangeInProgress = True Then
                                    ' For days 1, 2, 3 and 5 of a month, day 1 is written and days
                                    ' 2 and 3 only extend the range. Day 5 then closes it as
                                    ' day1-day3 before adding a comma and day 5.
                                    hosLine &= "-" & Format(CDate(rangeLastLogDate), "M/d/yy")
                                    rangeInProgress = False
                                End If
                                'Start a new range
                                hosLine &= ", " & Format(reader2("LogDate"), "M/d/yy")
                            End If
                        End If
                        ' Location is appended for every row, including rows that only extend a
                        ' range. The locations of continuing days therefore pile up after the
                        ' range's start date, before the closing date is added.
                        If isOBDAVIO AndAlso reader2("Location") <> "" Then
                            hosLine &= " (" & reader2("Location") & ")"
                        End If
                        rangeLastDriverName = reader2("DriverName")
                        ' The date is kept as a string, and DateDiff and CDate convert it back.
                        rangeLastLogDate = reader2("LogDate")
                    End While
                    ' The reader must be closed before sqlComm2 runs again on the same connection.
                    reader2.Close()
                    ' Closes a range still open after the last row.
                    If rangeInProgress = True Then
                        hosLine &= "-" & Format(CDate(rangeLastLogDate), "M/d/yy")
                        rangeInProgress = False
                    End If
                    ' Error types with no matching logs add nothing, and blocks are separated by a
                    ' newline. An empty result means no flagged logs were found.
                    If hosLine <> "" Then
                        If message = "" Then
                            message = reader1("ReportDescription") & hosLine
                        Else
                            message &= vbNewLine & reader1("ReportDescription") & hosLine
                        End If
                    End If
                End While
                Return message
            End Using
        End Using
    End Function
End Class
