' Computes and records one randomized drug and alcohol testing round for a single pool profile.
' BuildQuarterlyPool reads the current eligible pool size and the calendar year's earlier
' quarterly rounds, works out how many drug and alcohol tests are still needed, and fills four
' lists: drug and alcohol selections, plus drug and alcohol alternates drawn from each active
' contract. It sets PoolBuilt only after all four lists are filled. SavePool requires that built
' state plus DrugTestName, AlcoholTestName, Notes and Occurrence. It then writes a
' DrugRandomizerTest header, report rows for the eligible pool and for each list, and a pending
' DrugAlcoholTest row for each selected, non-alternate entry. Callers set the profile, rates,
' alternate counts and dates, then build, then save; a rebuild clears and replaces the lists.
Imports System.Data.SqlClient

Public Class DrugSelection_Old

	''' <summary>
	''' Must be nonzero before a build; _IsValidForBuild rejects the default 0.
	''' </summary>
	Public Property ProfileId As Integer = 0
	''' <summary>
	''' Required for a build, since Nothing is rejected, and saved both as the header's ProfileName
	''' and as each report row's PoolName.
	''' </summary>
	Public Property ProfileName As String = Nothing
	''' <summary>
	''' Fraction of the pool to test over the year, at most 1; NaN marks it unset and blocks a
	''' build, and so does any value above 1.
	''' </summary>
	Public Property TargetDrugRate As Double = Double.NaN
	Public Property TargetAlcoholRate As Double = Double.NaN
	''' <summary>
	''' Any value of 0 or more replaces the computed drug count outright, including 0 for no drug
	''' selections; the default -1 keeps the formula in BuildQuarterlyPool.
	''' </summary>
	Public Property DrugCountOverride As Integer = -1
	Public Property AlcoholCountOverride As Integer = -1
	''' <summary>
	''' Number of drug alternates drawn from each active contract, while
	''' TargetAlcoholAlternatesCount is one total across all contracts; both must be set to 0 or
	''' more, because the -1 default fails validation.
	''' </summary>
	Public Property TargetDrugAlternatesCount As Integer = -1
	Public Property TargetAlcoholAlternatesCount As Integer = -1
	''' <summary>
	''' Starts at NullDate so that an unset date fails _IsValidForBuild.
	''' </summary>
	Private _TestDate As Date = NullDate
	Public Property TestDate As Date
		Get
			Return _TestDate
		End Get
		Set(value As Date)
			' Keeps only the calendar date, so a value carrying 3:45 PM is stored as midnight of
			' that day; SavePool writes this date-only value and adds three months to it for the
			' next occurrence.
			_TestDate = New Date(value.Year, value.Month, value.Day)
		End Set
	End Property
	Private _DueDate As Date = NullDate
	Public Property DueDate As Date
		Get
			Return _DueDate
		End Get
		Set(value As Date)
			_DueDate = New Date(value.Year, value.Month, value.Day)
		End Set
	End Property

	''' <summary>
	''' Set by BuildQuarterlyPool from the eligible-driver count and reused by SavePool as both the
	''' drug and the alcohol pool size.
	''' </summary>
	Public Property CurrentPoolSize As Integer
	''' <summary>
	''' Computed or overridden selection counts that set the TOP sizes of the selection queries;
	''' SavePool records the actual list counts instead of these.
	''' </summary>
	Public Property CurrentSelectionDrug As Integer
	Public Property CurrentSelectionAlcohol As Integer

	''' <summary>
	''' Filled by BuildQuarterlyPool, cleared at the start of every build, and read by SavePool;
	''' alcohol selections normally come out of the drug selections, so one driver can sit in both
	''' lists.
	''' </summary>
	Public Property DrugSelections As New List(Of TestInformation)
	Public Property AlcoholSelections As New List(Of TestInformation)
	Public Property DrugAlternateSelections As New List(Of TestInformation)
	Public Property AlcoholAlternateSelections As New List(Of TestInformation)

	''' <summary>
	''' One picked driver as read from the database, carried from the build queries into the save
	''' inserts.
	''' </summary>
	Public Class TestInformation
		Public Property CustomerName As String
		Public Property ContractId As Integer
		Public Property DriverName As String
		Public Property DriverSSN As String
		Public Property DriverId As Integer

		Public Function ToArray() As Object()
			' Returns the five fields in a fixed order with the SSN passed through MaskSocial,
			' leaving the DriverSSN string itself as read for the save inserts.
			Return {CustomerName, ContractId, DriverName, DriverSSN.MaskSocial(), DriverId}
		End Function
	End Class

	''' <summary>
	''' Set False at the start of each build and True only at its end, so a build that throws leaves
	''' SavePool refusing to run.
	''' </summary>
	Public Property PoolBuilt As Boolean = False

	Public Sub BuildQuarterlyPool()
		' Opens its own connection and transaction; if the inner build throws, the transaction is
		' disposed without Commit and so rolled back.
		Using cn As New SqlConnection(ConnectionString)
			cn.Open()

			Using xn = cn.BeginTransaction()
				BuildQuarterlyPool(cn, xn)

				xn.Commit()
			End Using
		End Using
	End Sub

	''' <summary>
	''' Takes a caller-owned connection and transaction so that the build's reads share the caller's
	''' unit of work; every command here is enlisted in that transaction.
	''' </summary>
	Public Sub BuildQuarterlyPool(connection As SqlConnection, transaction As SqlTransaction)
		If Not _IsValidForBuild() Then Throw New InvalidOperationException("Some properties have not been set or are invalid.")

		' Reset before any query runs, so that a failed rebuild cannot leave stale lists marked as
		' built.
		PoolBuilt = False
		DrugSelections.Clear()
		AlcoholSelections.Clear()
		DrugAlternateSelections.Clear()
		AlcoholAlternateSelections.Clear()

		' One command carries the three shared parameters through the next five queries, which
		' only swap CommandText; TestDateYear is passed separately so that YEAR(TestDate) compares
		' against an integer.
		Dim cm As New SqlCommand("", connection, transaction)
		cm.Parameters.AddWithValue("ProfileId", ProfileId)
		cm.Parameters.AddWithValue("TestDate", TestDate.Unclip())
		cm.Parameters.AddWithValue("TestDateYear", TestDate.Unclip.Year)

		'all possible test selections for the period (both drug and alcohol as applicable to the pool)
		cm.CommandText = "
			SELECT COUNT(Driver.ID) AS PoolSize 
			FROM Driver LEFT JOIN ServiceContract ON Driver.ContractID=ServiceContract.ID 
			WHERE ServiceContract.RandomDrugPoolProfileID=@ProfileId AND ServiceContract.Status='Active' 
			AND Driver.CDL=1 AND (ISNULL(Driver.PreQual,0)=0 OR Driver.HireDate>=@TestDate)
			AND Driver.Terminated=0"

		' Eligible means a CDL driver on an active contract of this profile who is not terminated
		' and is either not prequalified or was hired on or after the test date; COUNT always
		' yields a row, so this result is never null.
		CurrentPoolSize = cm.ExecuteScalar

		' Year-to-date history; all of these stay 0 when the profile has no earlier quarterly
		' rounds this year.
		Dim drugPossibleTestsQuarter As Integer = 0
		Dim alcoholPossibleTestsQuarter As Integer = 0
		Dim drugPossibleTestsYear As Integer = 0
		Dim alcoholPossibleTestsYear As Integer = 0
		Dim drugActualTestsYear As Integer = 0
		Dim alcoholActualTestsYear As Integer = 0

		'get historical actual/potential tests data for the year up to the current quarter
		cm.CommandText = "
			SELECT COUNT(ID) Tests, 
                ISNULL(SUM(DrugPoolSize),0) DrugPoolSize, ISNULL(SUM(DrugSelected),0) DrugSelected, 
                ISNULL(SUM(AlcoholPoolSize),0) AlcoholPoolSize, ISNULL(SUM(AlcoholSelected),0) AlcoholSelected 
			FROM DrugRandomizerTest DR
			WHERE Occurence='Quarterly' AND DR.ProfileID=@ProfileId AND YEAR(TestDate)=@TestDateYear"
		' The aggregate has no GROUP BY, so it returns exactly one row even when nothing matches:
		' Tests is 0 and the ISNULL sums are 0, which later makes the divisor 1 and the average
		' pool equal to CurrentPoolSize.
		Using dr = cm.ExecuteReader
			If dr.Read Then
				' The number of earlier rounds serves for both drug and alcohol, since each round
				' row stores both pool sizes.
				drugPossibleTestsQuarter = dr("Tests")
				alcoholPossibleTestsQuarter = dr("Tests")
				drugPossibleTestsYear = dr("DrugPoolSize")
				alcoholPossibleTestsYear = dr("AlcoholPoolSize")
				drugActualTestsYear = dr("DrugSelected")
				alcoholActualTestsYear = dr("AlcoholSelected")
			End If
		End Using

		'find pre-existing drug tests completed/authorized for the pool this year
		cm.CommandText = "
			SELECT COUNT(DrugAlcoholTest.ID) AS Tests FROM DrugRandomizerProfile LEFT JOIN ServiceContract ON DrugRandomizerProfile.ID=ServiceContract.RandomDrugPoolProfileID
			LEFT JOIN DrugAlcoholTest ON ServiceContract.ID=DrugAlcoholTest.ContractID AND DrugRandomizerProfile.DrugTestTypeID=DrugAlcoholTest.TestTypeID
			LEFT JOIN Driver ON DrugAlcoholTest.DriverID=Driver.ID
			WHERE DrugRandomizerProfile.ID = @ProfileId
			AND YEAR(DrugAlcoholTest.TestDate)=@TestDateYear AND DrugAlcoholTest.TestDate<=@TestDate
			AND DrugAlcoholTest.Completed=1"
		' Counts completed tests of the profile's drug test type for any contract on this profile,
		' dated in the test year up to and including TestDate; the formula subtracts these from
		' the year's target.
		Dim testsAlreadyTakenYearDrug As Integer = cm.ExecuteScalar

		'find pre-existing alcohol tests completed/authorized for the pool this year
		cm.CommandText = "
            SELECT COUNT(DrugAlcoholTest.ID) AS Tests FROM DrugRandomizerProfile LEFT JOIN ServiceContract ON DrugRandomizerProfile.ID=ServiceContract.RandomDrugPoolProfileID
            LEFT JOIN DrugAlcoholTest ON ServiceContract.ID=DrugAlcoholTest.ContractID AND DrugRandomizerProfile.AlcoholTestTypeID=DrugAlcoholTest.TestTypeID
            LEFT JOIN Driver ON DrugAlcoholTest.DriverID=Driver.ID
            WHERE DrugRandomizerProfile.ID = @ProfileId
            AND YEAR(DrugAlcoholTest.TestDate)=@TestDateYear AND DrugAlcoholTest.TestDate<=@TestDate
            AND DrugAlcoholTest.Completed=1"
		' Same count, taken against the profile's alcohol test type.
		Dim testsAlreadyTakenYearAlcohol As Integer = cm.ExecuteScalar

		'find the current quarter
		Dim quarter As Integer = Math.Floor((TestDate.Unclip.Month - 1) / 3) + 1

		'counts assume drug and alcohol pool sizes are identical.
		CurrentSelectionDrug = If(DrugCountOverride >= 0, DrugCountOverride, Math.Max(0, Math.Round((((quarter / 4) * TargetDrugRate) * ((CurrentPoolSize + drugPossibleTestsYear) / (drugPossibleTestsQuarter + 1))) - testsAlreadyTakenYearDrug + 0.49, 0)))
		' quarter maps months 1-3 to 1, months 4-6 to 2, and so on. Each count is (quarter/4 ×
		' rate) × the average pool size over this round and the earlier ones, minus tests already
		' taken, plus 0.49, then rounded and floored at 0. Example: quarter 2, rate 0.5, pool 100,
		' earlier pool sizes summing to 95 over 1 round, and 10 tests taken. That gives 0.25 ×
		' (195/2) = 24.375; minus 10 is 14.375; plus 0.49 is 14.865, which rounds to 15. An
		' override of 0 or more skips all of this.
		CurrentSelectionAlcohol = If(AlcoholCountOverride >= 0, AlcoholCountOverride, Math.Max(0, Math.Round((((quarter / 4) * TargetAlcoholRate) * ((CurrentPoolSize + alcoholPossibleTestsYear) / (alcoholPossibleTestsQuarter + 1))) - testsAlreadyTakenYearAlcohol + 0.49, 0)))

		' Driver ids already placed in each list, used to build NOT IN exclusions for the
		' follow-up queries.
		Dim drugSelectionIds As New List(Of Integer)
		Dim alcoholSelectionIds As New List(Of Integer)
		Dim alternateSelectionIds As New List(Of Integer)

		'controlled factor in test selection
		cm.CommandText = "
            SELECT * FROM (SELECT TOP " & CurrentSelectionDrug & " Driver.ID,Driver.FirstName,Driver.MiddleName,Driver.LastName,Driver.SSN,ServiceContract.ID AS ContractID,Customer.Name AS CustomerName 
                FROM Driver LEFT JOIN ServiceContract ON Driver.ContractID=ServiceContract.ID LEFT JOIN Customer ON ServiceContract.CustomerID=Customer.ID 
                WHERE ServiceContract.RandomDrugPoolProfileID=@ProfileId AND ServiceContract.Status='Active' 
                AND Driver.CDL=1 AND (ISNULL(Driver.PreQual,0)=0 OR Driver.HireDate>=@TestDate) AND Driver.Terminated=0
            AND Driver.ID NOT IN (SELECT DISTINCT DrugAlcoholTest.DriverID FROM DrugAlcoholTest Where YEAR(DrugAlcoholTest.TestDate)=@TestDateYear AND DrugAlcoholTest.TestTypeID=3 AND DrugAlcoholTest.Completed=1)
            ORDER BY NEWID()) RES ORDER BY CustomerName,ContractID,LastName,FirstName,MiddleName,SSN"
		' The inner TOP with ORDER BY NEWID() draws the random drug picks and skips drivers with a
		' completed type-3 test this year; the outer ORDER BY only sorts them by customer,
		' contract and name. A count of 0 yields TOP 0 and no rows.
		Using dr = cm.ExecuteReader
			While dr.Read
				DrugSelections.Add(New TestInformation() With {
				.CustomerName = dr("CustomerName"),
				.ContractId = dr("ContractID"),
				.DriverName = dr("LastName") & ", " & dr("FirstName") & " " & dr("MiddleName"),
				.DriverSSN = dr("SSN"),
				.DriverId = dr("ID")
				})
				drugSelectionIds.Add(dr("ID"))

				' Alcohol picks are taken from the drug picks as the rows stream in, so while the
				' alcohol count is at most the drug count they are just the first rows in customer
				' order; the shuffle near the end replaces them with a random subset.
				If alcoholSelectionIds.Count < CurrentSelectionAlcohol Then
					AlcoholSelections.Add(New TestInformation() With {
						.CustomerName = dr("CustomerName"),
						.ContractId = dr("ContractID"),
						.DriverName = dr("LastName") & ", " & dr("FirstName") & " " & dr("MiddleName"),
						.DriverSSN = dr("SSN"),
						.DriverId = dr("ID")
					})
					alcoholSelectionIds.Add(dr("ID"))
				End If
			End While
		End Using
		'If Not Break doesn't accurately reflect target alcohol rate, find (target - already selected) additional alcohol tests (pending)
		If alcoholSelectionIds.Count < CurrentSelectionAlcohol Then
			' Runs only when the drug picks ran out before the alcohol count was met, so by this
			' point every drug pick is already an alcohol pick. Example: alcohol needs 8 and 5
			' drug rows came back, so TOP 3 is drawn from drivers without a completed type-4 test
			' this year, excluding those 5. The If drops the NOT IN clause when the id list is
			' empty.
			cm.CommandText = "
                SELECT * FROM (SELECT TOP " & CurrentSelectionAlcohol - alcoholSelectionIds.Count & " Driver.ID,Driver.FirstName,Driver.MiddleName,Driver.LastName,Driver.SSN,ServiceContract.ID AS ContractID,Customer.Name AS CustomerName 
                FROM Driver LEFT JOIN ServiceContract ON Driver.ContractID=ServiceContract.ID LEFT JOIN Customer ON ServiceContract.CustomerID=Customer.ID 
                WHERE ServiceContract.RandomDrugPoolProfileID=@ProfileId AND ServiceContract.Status='Active' 
                AND Driver.CDL=1 AND (ISNULL(Driver.PreQual,0)=0 OR Driver.HireDate>=@TestDate) AND Driver.Terminated=0
                AND Driver.ID NOT IN (SELECT DISTINCT DrugAlcoholTest.DriverID FROM DrugAlcoholTest Where YEAR(DrugAlcoholTest.TestDate)=@TestDateYear AND DrugAlcoholTest.TestTypeID=4 AND DrugAlcoholTest.Completed=1)" & If(alcoholSelectionIds.Count, " AND Driver.ID NOT IN (" & String.Join(",", alcoholSelectionIds) & ")", "") & " ORDER BY NEWID()) RES ORDER BY CustomerName,ContractID,LastName,FirstName,MiddleName,SSN"
			Using dr = cm.ExecuteReader
				While dr.Read
					AlcoholSelections.Add(New TestInformation() With {
						.CustomerName = dr("CustomerName"),
						.ContractId = dr("ContractID"),
						.DriverName = dr("LastName") & ", " & dr("FirstName") & " " & dr("MiddleName"),
						.DriverSSN = dr("SSN"),
						.DriverId = dr("ID")
					})
					alcoholSelectionIds.Add(dr("ID"))
				End While
			End Using
		End If

		'find contract IDs for all contracts associated with profile
		Dim contractIds As New OrderedDictionary(Of Integer, String) 'contract id, contract customer name
		' Active contracts of the profile with their customer names, read once so that each
		' contract can be queried for its own alternates.
		cm.CommandText = "
            SELECT ServiceContract.ID,Customer.Name AS CustomerName 
            FROM ServiceContract LEFT JOIN Customer ON ServiceContract.CustomerID=Customer.ID 
            WHERE ServiceContract.RandomDrugPoolProfileID=@ProfileId AND ServiceContract.Status='Active' 
            ORDER BY Customer.Name,ServiceContract.ID"
		Using dr = cm.ExecuteReader
			While dr.Read
				contractIds.Add(dr(0), dr(1))
			End While
		End Using

		For Each kv In contractIds 'find alternates for the pool's contracts
			' A fresh command is made for each contract because the TOP size, exclusion list and
			' parameters differ from the shared command. It draws up to TargetDrugAlternatesCount
			' random eligible drivers of that contract who are not drug selections, so every
			' contract yields its own set of alternates.
			cm = New SqlCommand("SELECT * FROM (SELECT TOP " & TargetDrugAlternatesCount & " Driver.ID,Driver.FirstName,Driver.MiddleName,Driver.LastName,Driver.SSN 
                FROM Driver WHERE " & If(drugSelectionIds.Count, "Driver.ID NOT IN (" & String.Join(",", drugSelectionIds) & ") AND", "") & " Driver.ContractID=@ContractId 
                    AND Driver.CDL=1 AND (ISNULL(Driver.PreQual,0)=0 OR Driver.HireDate>=@TestDate)
                    AND Driver.Terminated=0
                ORDER BY NEWID()) RES ORDER BY LastName,FirstName,MiddleName,SSN", connection, transaction)
			cm.Parameters.AddWithValue("TestDate", TestDate.Unclip)
			cm.Parameters.AddWithValue("ContractId", kv.Key)

			Using dr = cm.ExecuteReader
				While dr.Read
					' Customer name and contract id come from the outer loop rather than from the
					' query.
					DrugAlternateSelections.Add(New TestInformation() With {
						.CustomerName = kv.Value,
						.ContractId = kv.Key,
						.DriverName = dr("LastName") & ", " & dr("FirstName") & " " & dr("MiddleName"),
						.DriverSSN = dr("SSN"),
						.DriverId = dr("ID")
					})
					' The alcohol alternate cap is a running total across all contracts: with a
					' target of 2, a first contract that returns 2 or more drivers supplies both,
					' and later contracts add only drug alternates.
					If AlcoholAlternateSelections.Count < TargetAlcoholAlternatesCount Then
						AlcoholAlternateSelections.Add(New TestInformation() With {
							.CustomerName = kv.Value,
							.ContractId = kv.Key,
							.DriverName = dr("LastName") & ", " & dr("FirstName") & " " & dr("MiddleName"),
							.DriverSSN = dr("SSN"),
							.DriverId = dr("ID")
						})
						alternateSelectionIds.Add(dr("ID"))
					End If
				End While
			End Using
		Next
		'If Not Break doesn't accurately reflect target alcohol rate, find (target - already selected) additional alcohol alternate tests
		If AlcoholAlternateSelections.Count < TargetAlcoholAlternatesCount Then
			For Each kv In contractIds
				' Top-up pass, reached only when the drug alternates could not supply enough
				' alcohol alternates. The TOP size is recomputed for each contract from the
				' current shortfall, so once the target is met, later contracts get TOP 0. Alcohol
				' selections and first-pass alcohol alternates are excluded.
				cm = New SqlCommand("SELECT * FROM (SELECT TOP " & TargetAlcoholAlternatesCount - AlcoholAlternateSelections.Count & " Driver.ID,Driver.FirstName,Driver.MiddleName,Driver.LastName,Driver.SSN
                    FROM Driver WHERE Driver.ContractID=@ContractId AND Driver.CDL=1 AND (ISNULL(Driver.PreQual,0)=0 OR Driver.HireDate>=@TestDate) AND Driver.Terminated=0 " & If(alcoholSelectionIds.Count, "AND Driver.ID NOT IN (" & String.Join(",", alcoholSelectionIds) & ") ", "") & If(alternateSelectionIds.Count, "AND Driver.ID NOT IN (" & String.Join(",", alternateSelectionIds) & ") ", "") & "ORDER BY NEWID()) RES ORDER BY LastName,FirstName,MiddleName,SSN", connection, transaction)
				cm.Parameters.AddWithValue("TestDate", TestDate.Unclip)
				cm.Parameters.AddWithValue("ContractId", kv.Key)

				Using dr = cm.ExecuteReader
					While dr.Read
						AlcoholAlternateSelections.Add(New TestInformation() With {
							.CustomerName = kv.Value,
							.ContractId = kv.Key,
							.DriverName = dr("LastName") & ", " & dr("FirstName") & " " & dr("MiddleName"),
						.DriverSSN = dr("SSN"),
						.DriverId = dr("ID")
					})
					End While
				End Using
			Next
		End If

		'change selection sets from the existing "ordered by customer" to random (exclude alternate sets)
		Dim rng = New Random
		' Alcohol is shorter than drug only when no top-up ran, so every alcohol pick is one of
		' the drug picks in customer order. The list is then replaced by a random subset of the
		' drug picks of the same size, sorted by customer, name and SSN. When alcohol is equal or
		' longer, the list stays as built.
		If AlcoholSelections.Count < DrugSelections.Count Then
			Dim alcoholCount = AlcoholSelections.Count
			' OrderBy evaluates rng.Next once per item, which shuffles the list; Take then keeps
			' the first alcoholCount items.
			Dim randomSelections = DrugSelections.Select(Function(test) test).OrderBy(Function(test) rng.Next).Take(alcoholCount).Select(Function(test) test).OrderBy(Function(test) test.CustomerName).ThenBy(Function(test) test.DriverName).ThenBy(Function(test) test.DriverSSN)
			AlcoholSelections.Clear()
			AlcoholSelections.AddRange(randomSelections.ToArray)
		End If
		' Same replacement for alternates: a shorter alcohol alternate list becomes a same-sized
		' random subset of all drug alternates, instead of coming mostly from the contracts
		' queried first.
		If AlcoholAlternateSelections.Count < DrugAlternateSelections.Count Then
			Dim alcoholAlternateCount = AlcoholAlternateSelections.Count
			Dim randomAlternates = DrugAlternateSelections.Select(Function(test) test).OrderBy(Function(test) rng.Next).Take(alcoholAlternateCount).Select(Function(test) test).OrderBy(Function(test) test.CustomerName).ThenBy(Function(test) test.DriverName).ThenBy(Function(test) test.DriverSSN)
			AlcoholAlternateSelections.Clear()
			AlcoholAlternateSelections.AddRange(randomAlternates.ToArray)
		End If

		' Reached only when every query above has succeeded; SavePool checks this flag.
		PoolBuilt = True
	End Sub

	Public Function SavePool(createdBy As String) As Integer
		' Opens a connection but no transaction, so each statement in SavePool commits on its own,
		' and a failure partway leaves in place the rows written before it.
		Using cn As New SqlConnection(ConnectionString)
			cn.Open()

			Return SavePool(createdBy, cn)
		End Using
	End Function

	Public Function SavePool(createdBy As String, connection As SqlConnection) As Integer
		' Saving needs a completed build plus non-null Occurrence, DrugTestName, AlcoholTestName
		' and Notes; empty strings pass.
		If Not _IsValidForSave() Then Throw New InvalidOperationException("Pool has not been built.")

		Dim testNames = DrugAlcoholTestResultName.List

		' Pads the result names to six entries so that testNames(0) through testNames(5) exist for
		' the Test1 to Test6 parameters; any names beyond six are not used.
		While testNames.Count < 6
			testNames.Add("")
		End While

		' Loaded for its drug and alcohol test type ids, which tag the test and detail rows below.
		Dim pool = New DrugRandomizerProfile(ProfileId, connection)

		Dim contractIds As New List(Of Integer)
		' Same active-contract list and order as in the build, used here to write the
		' eligible-pool report rows.
		Dim cm = New SqlCommand("SELECT ServiceContract.ID
            FROM ServiceContract
            LEFT JOIN Customer ON ServiceContract.CustomerID = Customer.ID
            WHERE ServiceContract.RandomDrugPoolProfileID=@ProfileID AND ServiceContract.Status='Active'
            ORDER BY Customer.Name, ServiceContract.ID", connection)
		cm.Parameters.AddWithValue("ProfileId", ProfileId)
		Using dr = cm.ExecuteReader
			While dr.Read
				contractIds.Add(dr(0))
			End While
		End Using

		' Writes the round header using the actual list sizes rather than CurrentSelectionDrug or
		' CurrentSelectionAlcohol. SELECT @@IDENTITY returns the new id as testId, which every
		' later row uses. Headers saved with Occurrence 'Quarterly' are the rows a later build in
		' the same year reads as earlier rounds.
		cm = New SqlCommand("INSERT INTO DrugRandomizerTest (ProfileID, ProfileName, TestDate, DueDate, Occurence, DrugRate, DrugAlternates, AlcoholRate, AlcoholAlternates, DrugPoolSize, DrugSelected, AlcoholPoolSize, AlcoholSelected, DrugAlternateSelected, AlcoholAlternateSelected, EnteredBy, EnteredDate)
            VALUES (@ProfileId, @ProfileName, @TestDate, @DueDate, @Occurrence, @DrugRate, @DrugAlternates, @AlcoholRate, @AlcoholAlternates, @DrugPoolSize, @DrugSelected, @AlcoholPoolSize, @AlcoholSelected, @DrugAlternateSelected, @AlcoholAlternateSelected, @EnteredBy, GETDATE());
            SELECT @@IDENTITY;", connection)
		With cm.Parameters
			.AddWithValue("ProfileId", ProfileId)
			.AddWithValue("ProfileName", ProfileName)
			.AddWithValue("TestDate", TestDate)
			.AddWithValue("DueDate", DueDate)
			.AddWithValue("Occurrence", Occurrence)
			.AddWithValue("DrugRate", TargetDrugRate)
			.AddWithValue("DrugAlternates", TargetDrugAlternatesCount)
			.AddWithValue("AlcoholRate", TargetAlcoholRate)
			.AddWithValue("AlcoholAlternates", TargetAlcoholAlternatesCount)
			.AddWithValue("DrugPoolSize", CurrentPoolSize)
			.AddWithValue("DrugSelected", DrugSelections.Count)
			.AddWithValue("AlcoholPoolSize", CurrentPoolSize)
			.AddWithValue("AlcoholSelected", AlcoholSelections.Count)
			.AddWithValue("DrugAlternateSelected", DrugAlternateSelections.Count)
			.AddWithValue("AlcoholAlternateSelected", AlcoholAlternateSelections.Count)
			.AddWithValue("EnteredBy", createdBy)
		End With
		Dim testId = cm.ExecuteScalar

		' Only a quarterly round moves the profile's next occurrence, to three months after
		' TestDate.
		If Occurrence = "Quarterly" Then
			cm = New SqlCommand("UPDATE DrugRandomizerProfile 
                SET NextOccurence=@NextOccurrence WHERE ID=@ProfileId", connection)
			cm.Parameters.AddWithValue("NextOccurrence", TestDate.AddMonths(3))
			cm.Parameters.AddWithValue("ProfileId", ProfileId)
			cm.ExecuteNonQuery()
		End If

		' INSERT ... SELECT copies every eligible driver of one contract into the report as the
		' 'Eligible Pool' group with order 1; ContractId is the only parameter that changes from
		' one contract to the next.
		cm = New SqlCommand("INSERT INTO DrugRandomizerTestReportDetail (
                TestID, PoolName, ContractID, GroupName, GroupOrder, 
                DrugPoolSize, DrugSelected, AlcoholPoolSize, AlcoholSelected, DrugAlternateSelected, AlcoholAlternateSelected, 
                DriverID, DriverName, DriverSSN, 
                TestNameDrug, TestNameAlcohol)
            SELECT
                @TestId, @PoolName, @ContractId, 'Random Selection - Eligible Pool', 1,
                @DrugPoolSize, @DrugSelected, @AlcoholPoolSize, @AlcoholSelected, @DrugAlternateSelected, @AlcoholAlternateSelected,
                Driver.ID, LastName + ', ' + FirstName + ' ' + MiddleName, SSN, 
                @TestNameDrug, @TestNameAlcohol
            FROM Driver
            WHERE ContractID=@ContractId AND CDL=1 AND (ISNULL(Driver.PreQual,0)=0 OR Driver.HireDate>=@TestDate) AND Terminated = 0
            ORDER BY LastName, FirstName, MiddleName, SSN", connection)
		With cm.Parameters
			.Add(New SqlParameter("ContractId", SqlDbType.BigInt))
			.AddWithValue("TestDate", TestDate)
			.AddWithValue("TestId", testId)
			.AddWithValue("PoolName", ProfileName)
			.AddWithValue("DrugPoolSize", CurrentPoolSize)
			.AddWithValue("DrugSelected", DrugSelections.Count)
			.AddWithValue("AlcoholPoolSize", CurrentPoolSize)
			.AddWithValue("AlcoholSelected", AlcoholSelections.Count)
			.AddWithValue("DrugAlternateSelected", DrugAlternateSelections.Count)
			.AddWithValue("AlcoholAlternateSelected", AlcoholAlternateSelections.Count)
			.AddWithValue("TestNameDrug", DrugTestName)
			.AddWithValue("TestNameAlcohol", AlcoholTestName)
		End With

		For Each id In contractIds
			cm.Parameters("ContractId").Value = id
			cm.ExecuteNonQuery()
		Next


		' c1 creates a pending test record for a selected driver, not completed and with status
		' 'Awaiting Test', listing six test names that each carry a 'Negative' result, and returns
		' the new id. Only selections use it; alternates get no test record.
		Dim c1 As New SqlCommand("INSERT INTO DrugAlcoholTest (
                ContractID, TestDate, DriverID, DriverName, SSN, TestTypeID, TestPositive,
                Billable, Notes, EnteredBy, EnteredDate, EditedBy, EditedDate,
                DueDate, Completed, Laboratory, AdministeredBy, Status,
                Test1, Result1, Test2, Result2, Test3, Result3, Test4, Result4, Test5, Result5, Test6, Result6)
            VALUES (
                @ContractID, @TestDate, @DriverId, @DriverName, @DriverSSN, @TestTypeId, 0,
                0, @Notes, @EnteredBy, GETDATE(), @EnteredBy, GETDATE(),
                @DueDate, 0, '', '', 'Awaiting Test',
                @Test1, 'Negative', @Test2, 'Negative', @Test3, 'Negative', @Test4, 'Negative', @Test5, 'Negative', @Test6, 'Negative');
            SELECT @@IDENTITY;", connection)
		With c1.Parameters
			.Add(New SqlParameter("ContractId", SqlDbType.BigInt))
			.Add(New SqlParameter("DriverId", SqlDbType.BigInt))
			.Add(New SqlParameter("DriverName", SqlDbType.VarChar))
			.Add(New SqlParameter("DriverSSN", SqlDbType.VarChar))
			.Add(New SqlParameter("TestTypeId", SqlDbType.BigInt))
			.AddWithValue("TestDate", TestDate)
			.AddWithValue("Notes", Notes)
			.AddWithValue("EnteredBy", createdBy)
			.AddWithValue("DueDate", DueDate)
			.AddWithValue("Test1", testNames(0))
			.AddWithValue("Test2", testNames(1))
			.AddWithValue("Test3", testNames(2))
			.AddWithValue("Test4", testNames(3))
			.AddWithValue("Test5", testNames(4))
			.AddWithValue("Test6", testNames(5))
		End With
		' c2 writes one detail row per list entry, and each section sets exactly one of the four
		' flags; DrugAlcoholTestId links the row to the c1 record for selections and is null for
		' alternates.
		Dim c2 As New SqlCommand("INSERT INTO DrugRandomizerTestDetail (
                TestID, DriverID, ContractID, TestTypeID, DriverName, TestName,
                DrugSelection, DrugAlternate, AlcoholSelection, AlcoholAlternate, DrugAlcoholTestID)
            VALUES (
                @TestId, @DriverId, @ContractId, @TestTypeId, @DriverName, @TestName, 
                @DrugSelection, @DrugAlternate, @AlcoholSelection, @AlcoholAlternate, @DrugAlcoholTestId);", connection)
		With c2.Parameters
			.AddWithValue("TestId", testId)
			.Add(New SqlParameter("DriverId", SqlDbType.BigInt))
			.Add(New SqlParameter("ContractId", SqlDbType.BigInt))
			.Add(New SqlParameter("TestTypeId", SqlDbType.BigInt))
			.Add(New SqlParameter("DriverName", SqlDbType.VarChar))
			.Add(New SqlParameter("TestName", SqlDbType.VarChar))
			.Add(New SqlParameter("DrugSelection", SqlDbType.Bit))
			.Add(New SqlParameter("DrugAlternate", SqlDbType.Bit))
			.Add(New SqlParameter("AlcoholSelection", SqlDbType.Bit))
			.Add(New SqlParameter("AlcoholAlternate", SqlDbType.Bit))
			.Add(New SqlParameter("DrugAlcoholTestId", SqlDbType.BigInt)).IsNullable = True
		End With

		' c3 upserts a report row keyed by TestId, GroupName and DriverID, and a null selection
		' parameter keeps the stored flag through ISNULL. So a driver in both the drug and alcohol
		' selections ends up with one row flagged for both. The drug pass inserts it with
		' DrugSelection 1, then the alcohol pass updates it to AlcoholSelection 1 and keeps the
		' drug flag.
		Dim c3 As New SqlCommand("UPDATE DrugRandomizerTestReportDetail
            SET
                TestID=@TestId, PoolName=@PoolName, ContractID=@ContractId, GroupName=@GroupName, GroupOrder=@GroupOrder,
                DrugPoolSize=@DrugPoolSize, DrugSelected=@DrugSelected, AlcoholPoolSize=@AlcoholPoolSize, AlcoholSelected=@AlcoholSelected, DrugAlternateSelected=@DrugAlternateSelected, AlcoholAlternateSelected=@AlcoholAlternateSelected,
                DriverID=@DriverId, DriverName=@DriverName, DriverSSN=@DriverSSN, TestNameDrug=@TestNameDrug, TestNameAlcohol=@TestNameAlcohol, 
                DrugSelection=ISNULL(@DrugSelection, DrugSelection), AlcoholSelection=ISNULL(@AlcoholSelection, AlcoholSelection)
            WHERE TestId=@TestId AND GroupName=@GroupName AND DriverID=@DriverID;
            IF @@ROWCOUNT = 0 BEGIN
                INSERT INTO DrugRandomizerTestReportDetail (
                    TestID, PoolName, ContractID, GroupName, GroupOrder,
                    DrugPoolSize, DrugSelected, AlcoholPoolSize, AlcoholSelected, DrugAlternateSelected, AlcoholAlternateSelected,
                    DriverID, DriverName, DriverSSN, TestNameDrug, TestNameAlcohol, DrugSelection, AlcoholSelection)
                VALUES (
                    @TestId, @PoolName, @ContractId, @GroupName, @GroupOrder,
                    @DrugPoolSize, @DrugSelected, @AlcoholPoolSize, @AlcoholSelected, @DrugAlternateSelected, @AlcoholAlternateSelected,
                    @DriverId, @DriverName, @DriverSSN, @TestNameDrug, @TestNameAlcohol, @DrugSelection, @AlcoholSelection);
            END", connection)
		With c3.Parameters
			.Add(New SqlParameter("ContractId", SqlDbType.BigInt))
			.Add(New SqlParameter("GroupName", SqlDbType.VarChar))
			.Add(New SqlParameter("GroupOrder", SqlDbType.BigInt))
			.Add(New SqlParameter("DriverId", SqlDbType.BigInt))
			.Add(New SqlParameter("DriverName", SqlDbType.VarChar))
			.Add(New SqlParameter("DriverSSN", SqlDbType.VarChar))
			.Add(New SqlParameter("DrugSelection", SqlDbType.Bit)).IsNullable = True
			.Add(New SqlParameter("AlcoholSelection", SqlDbType.Bit)).IsNullable = True
			.AddWithValue("TestId", testId)
			.AddWithValue("PoolName", ProfileName)
			.AddWithValue("DrugPoolSize", CurrentPoolSize)
			.AddWithValue("DrugSelected", DrugSelections.Count)
			.AddWithValue("AlcoholPoolSize", CurrentPoolSize)
			.AddWithValue("AlcoholSelected", AlcoholSelections.Count)
			.AddWithValue("DrugAlternateSelected", DrugAlternateSelections.Count)
			.AddWithValue("AlcoholAlternateSelected", AlcoholAlternateSelections.Count)
			.AddWithValue("TestNameDrug", DrugTestName)
			.AddWithValue("TestNameAlcohol", AlcoholTestName)
		End With

		'record drug selections
		c1.Parameters("TestTypeId").Value = pool.DrugTestTypeId
		' Parameters set outside the loops persist across iterations, so each section first sets
		' its test type, test name and flags, and the loops then change only per-driver values.
		c2.Parameters("TestTypeId").Value = pool.DrugTestTypeId
		c2.Parameters("TestName").Value = DrugTestName
		c2.Parameters("DrugSelection").Value = 1
		c2.Parameters("DrugAlternate").Value = 0
		c2.Parameters("AlcoholSelection").Value = 0
		c2.Parameters("AlcoholAlternate").Value = 0

		c3.Parameters("GroupName").Value = "Random Selection - Selected Participants"
		c3.Parameters("GroupOrder").Value = 2

		For Each t In DrugSelections
			c1.Parameters("ContractId").Value = t.ContractId
			c1.Parameters("DriverId").Value = t.DriverId
			c1.Parameters("DriverName").Value = t.DriverName
			c1.Parameters("DriverSSN").Value = t.DriverSSN
			' The new test id feeds c2 straight after, tying the detail row to this driver's
			' pending test.
			Dim c1Result = c1.ExecuteScalar

			c2.Parameters("ContractId").Value = t.ContractId
			c2.Parameters("DriverId").Value = t.DriverId
			c2.Parameters("DriverName").Value = t.DriverName
			c2.Parameters("DrugAlcoholTestId").Value = c1Result
			c2.ExecuteNonQuery()

			c3.Parameters("ContractId").Value = t.ContractId
			c3.Parameters("DriverId").Value = t.DriverId
			c3.Parameters("DriverName").Value = t.DriverName
			c3.Parameters("DriverSSN").Value = t.DriverSSN
			c3.Parameters("DrugSelection").Value = 1
			c3.Parameters("AlcoholSelection").Value = DBNull.Value
			c3.ExecuteNonQuery()
		Next

		'record alcohol selected
		c1.Parameters("TestTypeId").Value = pool.AlcoholTestTypeId
		c2.Parameters("TestTypeId").Value = pool.AlcoholTestTypeId
		c2.Parameters("TestName").Value = AlcoholTestName
		c2.Parameters("DrugSelection").Value = 0
		c2.Parameters("DrugAlternate").Value = 0
		c2.Parameters("AlcoholSelection").Value = 1
		c2.Parameters("AlcoholAlternate").Value = 0

		c3.Parameters("GroupName").Value = "Random Selection - Selected Participants"
		c3.Parameters("GroupOrder").Value = 2
		For Each t In AlcoholSelections
			c1.Parameters("ContractId").Value = t.ContractId
			c1.Parameters("DriverId").Value = t.DriverId
			c1.Parameters("DriverName").Value = t.DriverName
			c1.Parameters("DriverSSN").Value = t.DriverSSN
			Dim c1Result = c1.ExecuteScalar

			c2.Parameters("ContractId").Value = t.ContractId
			c2.Parameters("DriverId").Value = t.DriverId
			c2.Parameters("DriverName").Value = t.DriverName
			c2.Parameters("DrugAlcoholTestId").Value = c1Result
			c2.ExecuteNonQuery()

			c3.Parameters("ContractId").Value = t.ContractId
			c3.Parameters("DriverId").Value = t.DriverId
			c3.Parameters("DriverName").Value = t.DriverName
			c3.Parameters("DriverSSN").Value = t.DriverSSN
			c3.Parameters("DrugSelection").Value = DBNull.Value
			c3.Parameters("AlcoholSelection").Value = 1
			c3.ExecuteNonQuery()
		Next

		'record drug alternates
		c2.Parameters("TestTypeId").Value = pool.DrugTestTypeId
		c2.Parameters("TestName").Value = DrugTestName
		c2.Parameters("DrugSelection").Value = 0
		c2.Parameters("DrugAlternate").Value = 1
		c2.Parameters("AlcoholSelection").Value = 0
		c2.Parameters("AlcoholAlternate").Value = 0
		' Must be reset to null here, or every alternate detail row would carry the test id of the
		' last alcohol selection.
		c2.Parameters("DrugAlcoholTestId").Value = DBNull.Value

		c3.Parameters("GroupName").Value = "Random Selection - Alternates"
		c3.Parameters("GroupOrder").Value = 3
		For Each t In DrugAlternateSelections
			c2.Parameters("ContractId").Value = t.ContractId
			c2.Parameters("DriverId").Value = t.DriverId
			c2.Parameters("DriverName").Value = t.DriverName
			c2.ExecuteNonQuery()

			c3.Parameters("ContractId").Value = t.ContractId
			c3.Parameters("DriverId").Value = t.DriverId
			c3.Parameters("DriverName").Value = t.DriverName
			c3.Parameters("DriverSSN").Value = t.DriverSSN
			' Alternates are marked with DrugSelection or AlcoholSelection inside the 'Alternates'
			' group; the count query below reads that flag within the group as drug or alcohol
			' alternates.
			c3.Parameters("DrugSelection").Value = 1
			c3.Parameters("AlcoholSelection").Value = DBNull.Value
			c3.ExecuteNonQuery()
		Next

		'record alcohol alternates
		c2.Parameters("TestTypeId").Value = pool.AlcoholTestTypeId
		c2.Parameters("TestName").Value = AlcoholTestName
		c2.Parameters("DrugSelection").Value = 0
		c2.Parameters("DrugAlternate").Value = 0
		c2.Parameters("AlcoholSelection").Value = 0
		c2.Parameters("AlcoholAlternate").Value = 1
		c2.Parameters("DrugAlcoholTestId").Value = DBNull.Value

		c3.Parameters("GroupName").Value = "Random Selection - Alternates"
		c3.Parameters("GroupOrder").Value = 3
		For Each t In AlcoholAlternateSelections
			c2.Parameters("ContractId").Value = t.ContractId
			c2.Parameters("DriverId").Value = t.DriverId
			c2.Parameters("DriverName").Value = t.DriverName
			c2.ExecuteNonQuery()

			c3.Parameters("ContractId").Value = t.ContractId
			c3.Parameters("DriverId").Value = t.DriverId
			c3.Parameters("DriverName").Value = t.DriverName
			c3.Parameters("DriverSSN").Value = t.DriverSSN
			c3.Parameters("DrugSelection").Value = DBNull.Value
			c3.Parameters("AlcoholSelection").Value = 1
			c3.ExecuteNonQuery()
		Next

		'update selected/alternate fields
		cm = New SqlCommand("
            UPDATE DrugRandomizerTestReportDetail SET DrugPoolSizeContract=ISNULL(DPSC1.DriverCount,0),AlcoholPoolSizeContract=ISNULL(DPSC1.DriverCount,0),
            DrugSelectedContract=ISNULL(DPSC2.DriverCount,0),AlcoholSelectedContract=ISNULL(DPSC3.DriverCount,0),
            DrugAlternateSelectedContract=ISNULL(DPSC4.DriverCount,0),AlcoholAlternateSelectedContract=ISNULL(DPSC5.DriverCount,0)
            From DrugRandomizerTestReportDetail
            LEFT JOIN (SELECT ContractID,TestID,ISNULL(COUNT(ID),0) AS DriverCount FROM DrugRandomizerTestReportDetail WHERE GroupName='Random Selection - Eligible Pool' GROUP BY ContractID,TestID) DPSC1 ON DrugRandomizerTestReportDetail.ContractID=DPSC1.ContractID AND DrugRandomizerTestReportDetail.TestID=DPSC1.TestID
            LEFT JOIN (SELECT ContractID,TestID,ISNULL(COUNT(ID),0) AS DriverCount FROM DrugRandomizerTestReportDetail WHERE GroupName='Random Selection - Selected Participants' AND DrugSelection=1 GROUP BY ContractID,TestID) DPSC2 ON DrugRandomizerTestReportDetail.ContractID=DPSC2.ContractID AND DrugRandomizerTestReportDetail.TestID=DPSC2.TestID
            LEFT JOIN (SELECT ContractID,TestID,ISNULL(COUNT(ID),0) AS DriverCount FROM DrugRandomizerTestReportDetail WHERE GroupName='Random Selection - Selected Participants' AND AlcoholSelection=1 GROUP BY ContractID,TestID) DPSC3 ON DrugRandomizerTestReportDetail.ContractID=DPSC3.ContractID AND DrugRandomizerTestReportDetail.TestID=DPSC3.TestID
            LEFT JOIN (SELECT ContractID,TestID,ISNULL(COUNT(ID),0) AS DriverCount FROM DrugRandomizerTestReportDetail WHERE GroupName='Random Selection - Alternates' AND DrugSelection=1 GROUP BY ContractID,TestID) DPSC4 ON DrugRandomizerTestReportDetail.ContractID=DPSC4.ContractID AND DrugRandomizerTestReportDetail.TestID=DPSC4.TestID
            LEFT JOIN (SELECT ContractID,TestID,ISNULL(COUNT(ID),0) AS DriverCount FROM DrugRandomizerTestReportDetail WHERE GroupName='Random Selection - Alternates' AND AlcoholSelection=1 GROUP BY ContractID,TestID) DPSC5 ON DrugRandomizerTestReportDetail.ContractID=DPSC5.ContractID AND DrugRandomizerTestReportDetail.TestID=DPSC5.TestID
            WHERE DrugRandomizerTestReportDetail.TestID=@TestId
            ", connection)
		' Fills per-contract totals on every report row of this test. The eligible count serves as
		' both the drug and alcohol pool size, and the other four count selected and alternate
		' rows by group and flag. ISNULL turns a contract with no matching rows into 0.
		cm.Parameters.AddWithValue("TestId", testId)
		cm.ExecuteNonQuery()

		'add driver location from the drivers table
		cm = New SqlCommand("UPDATE DrugRandomizerTestReportDetail SET DriverLocation=D.Location
            FROM DrugRandomizerTestReportDetail
            LEFT JOIN Driver D ON D.ID=DrugRandomizerTestReportDetail.DriverID
            WHERE DrugRandomizerTestReportDetail.TestID=@TestId", connection)
		' Copies each driver's Location onto this test's report rows; the LEFT JOIN leaves the
		' location null when no driver row matches.
		cm.Parameters.AddWithValue("TestId", testId)
		cm.ExecuteNonQuery()

		' testId holds the object returned by @@IDENTITY and is converted to Integer on return.
		Return testId
	End Function

	''' <summary>
	''' Defaults to 'Quarterly'; only that value advances the profile's next occurrence, and the
	''' build reads its history from 'Quarterly' rounds whatever this is set to.
	''' </summary>
	Public Property Occurrence As String = "Quarterly"
	''' <summary>
	''' Required for saving; written to the detail and report rows as the drug test name, while
	''' AlcoholTestName plays the same part for alcohol rows.
	''' </summary>
	Public Property DrugTestName As String
	Public Property AlcoholTestName As String
	Public Property Notes As String

	Private Function _IsValidForBuild() As Boolean
		' A NaN rate passes these greater-than-1 checks, because any comparison with NaN is False,
		' so it is the separate IsNaN checks below that reject unset rates.
		If TargetDrugRate > 1 Then
			Return False
		ElseIf TargetAlcoholRate > 1 Then
			Return False
		ElseIf ProfileId = 0 Then
			Return False
		ElseIf ProfileName Is Nothing Then
			Return False
		ElseIf Double.IsNaN(TargetDrugRate) Then
			Return False
		ElseIf Double.IsNaN(TargetAlcoholRate) Then
			Return False
		ElseIf TargetDrugAlternatesCount < 0 Then
			Return False
		ElseIf TargetAlcoholAlternatesCount < 0 Then
			Return False
		ElseIf TestDate = NullDate Then
			Return False
		ElseIf DueDate = NullDate Then
			Return False
		End If

		Return True
	End Function

	Private Function _IsValidForSave() As Boolean
		If Not PoolBuilt Then
			Return False
		ElseIf Occurrence Is Nothing Then
			Return False
		ElseIf DrugTestName Is Nothing Then
			Return False
		ElseIf AlcoholTestName Is Nothing Then
			Return False
		ElseIf Notes Is Nothing Then
			Return False
		End If

		Return True
	End Function
End Class
