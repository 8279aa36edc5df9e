' Builds report DataTables from a caller-supplied SQL connection and a parameter collection. Each
' public function first copies the parameters into a sorted list with GetArguments and fills in
' defaults for missing dates and scope. It then loads SQL text embedded in the assembly with
' GetResourceText and fills placeholder tokens such as #STARTDATE#, #ELEMENTID# and #ALL#.
' DoUnitReplacements narrows the query to a region, district or unit through the @ReportOn
' parameter. Every function closes the caller's connection once its queries are done and then
' reshapes the rows in memory. The elemental reports pivot one row per element into E/LY/MTD
' columns per date, or per unit and date, and rank units within each date. The P&L reports merge
' several date-range totals into one layout and apply sign, formula and percentage rules.
Option Explicit On
Imports System.Text
Imports System.Collections
Imports System.Data
Imports System.Data.SqlClient
Imports System.Array
Imports System.Exception

Public Class StoredProcedures


	Public Function TestMethod(ByVal Connection As SqlClient.SqlConnection, ByVal Params As DSXParameterCollection) As DataTable

		Dim dt As New DataTable
		Dim Args As SortedList
		dt.Columns.Add("Unit", GetType(String))
		dt.Columns.Add("AutoID", GetType(System.Int32))

		dt.Rows.Add(New Object() {"001", 1})
		dt.Rows.Add(New Object() {"002", 2})
		dt.Rows.Add(New Object() {"003", 3})

		Try

			Dim i As Integer = 0
			' The sorted list sets the order in which the extra rows are appended: alphabetical by
			' parameter name, not the order in which the caller supplied them.
			Args = Me.GetArguments(Params)
			Dim item As String
			For Each item In Args.Keys
				' i counts the appended rows, so AutoID for the nth extra row (zero-based) is n+4.
				dt.Rows.Add(New Object() {Args.Item(item), i + 4})
				i = i + 1
			Next

		Catch ex As Exception

		End Try

		Return dt

	End Function

	''' <summary>
	''' Returns dim_unit rows ordered by Unit_Number, optionally narrowed by a LIKE match on unit
	''' number, district or region. Returns Nothing when no connection is given. The caller's
	''' connection is opened if needed and is closed before the method returns.
	''' </summary>
	Public Function Dim_Unit(ByVal Connection As SqlClient.SqlConnection, ByVal Params As DSXParameterCollection) As DataTable

		Dim dt As New DataTable
		' Arguments are read before the Try, so a failure in GetArguments reaches the caller
		' directly rather than through the rethrow below.
		Dim Args As SortedList = Me.GetArguments(Params)

		Try
			Dim sql As String
			Dim selectsql As String
			Dim SQLDA As SqlClient.SqlDataAdapter
			Dim filter As String = Nothing

			If Not Connection Is Nothing Then
				If Not Connection.State = ConnectionState.Open Then
					Connection.Open()
				End If
				' The trailing space lets a WHERE clause or the ORDER BY be appended directly.
				sql = "Select * from dim_unit "
				selectsql = sql

				' Only one filter can apply. Each matching key overwrites both selectsql and
				' filter, so the last matching key in the list's sorted order wins: with both
				' @DISTRICT and @UNIT present, the Unit_Number filter is used.
				For Each item As String In Args.Keys

					' Parameters whose value is DBNull are ignored, so a null value leaves the
					' query unfiltered on that column.
					If Not Args(item).GetType Is GetType(DBNull) Then
						' UCase makes the key match case-insensitive here, unlike the direct key
						' lookups in the other methods.
						Select Case UCase(item)
							Case "@UNIT"
								selectsql = sql & "where Unit_Number LIKE @Filter"
								' Asterisks become SQL wildcards: a value of "10*" becomes "10%"
								' and matches every unit number starting with 10. The value itself
								' is bound as a parameter, not spliced into the SQL text.
								filter = CType(Args(item), String).Replace("*", "%")
							Case "@DISTRICT"
								selectsql = sql & "where Unit_District LIKE @Filter"
								filter = CType(Args(item), String).Replace("*", "%")
							Case "@REGION"
								selectsql = sql & "where Unit_Region LIKE @Filter"
								filter = CType(Args(item), String).Replace("*", "%")
						End Select
					End If

				Next
				' With no filter the text becomes "Select * from dim_unit  order by Unit_Number".
				selectsql &= " order by Unit_Number"
				SQLDA = New SqlClient.SqlDataAdapter(selectsql, Connection)
				' @Filter is bound only when a filter was chosen, because only the filtered SQL
				' text refers to it.
				If Not filter Is Nothing Then
					SQLDA.SelectCommand.Parameters.Add(New SqlClient.SqlParameter("@Filter", filter))
				End If

				SQLDA.Fill(dt)

				' The connection belongs to the caller but is closed here, so callers must not
				' expect it to stay open after this call.
				Connection.Close()
				SQLDA = Nothing

				Return dt
			Else
				Return Nothing
			End If

		Catch ex As Exception
			' Any failure is rethrown to the caller; the connection is not closed on this path.
			Throw ex
		End Try

	End Function


	''' <summary>
	''' Produces one row per business date with Date, DOW, DOM, DIP and WIM columns. It adds an
	''' E/LY/MTD column triple per requested element, plus an E0/LY0/MTD0 triple. Optional HVE flag
	''' columns mark dates on which a checked element had a positive current or last-year total.
	''' Source rows come from the multi-element SQL resource and are summed into the current date's
	''' row.
	''' </summary>
	Public Function GetElementalReportWithoutUnitsX(ByVal Connection As SqlClient.SqlConnection, ByVal Params As DSXParameterCollection) As DataTable

		Dim Args As SortedList
		Dim dt As DataTable
		Dim dtWork As DataTable
		Dim ElementArray As String()
		Dim CheckElementArray As String()

		Try

			' Argument parsing, the query and the pivot all sit inside this outer Try. Any error
			' therefore reaches the caller as a new Exception whose message starts with "Error"
			' and carries the inner message, stack trace and source.
			Args = GetArguments(Params)
			dt = New DataTable
			dtWork = New DataTable
			If Not Connection Is Nothing Then
				If Not Connection.State = ConnectionState.Open Then
					Connection.Open()
				End If
				' The multi-element SQL takes a #ELEMENTID# token, so the element list can be
				' chosen per call; the fixed-column methods use Elemental_SQL.txt instead.
				Dim sql As String = GetResourceText("Elemental_SQL_MultiElement.txt")
				'#Region " Get All Elements - SQL "

				'If Params contains an ElementID List, Get SQL substitue it with all elementIDs                   

				If Args("@STARTDATE") = "" Then
					' A missing key reads back as Nothing, and Nothing = "" is True in Visual
					' Basic, so this branch covers both an absent and an empty start date. Either
					' way the start date becomes today's short date string.
					If Not Args.Contains("@STARTDATE") Then
						Args.Add("@STARTDATE", Now.ToShortDateString.ToString())
					Else
						Args("@STARTDATE") = Now.ToShortDateString.ToString()
					End If
				End If
				' The list's indexer adds the key when it is absent, so a missing or empty end
				' date becomes the start date, giving a one-day range.
				If Args("@ENDDATE") = "" Then Args("@ENDDATE") = Args("@STARTDATE")

				' Defaults of "ALL" for @REPORTON and @REPORTTYPE guarantee that both keys exist
				' for DoUnitReplacements and for the @ReportOn parameter below.
				If Not Args.Contains("@REPORTON") Then
					Args.Add("@REPORTON", "ALL")
				End If

				If Not Args.Contains("@REPORTTYPE") Then
					Args.Add("@REPORTTYPE", "ALL")
				End If

				'Get the conditional report elements from the parameter list
				Dim reportelements As String = "ElementId"
				' Without @REPORTELEMENTS, reportelements keeps the text "ElementId". That text is
				' both substituted into the SQL and used below as the signal to derive the element
				' columns from the query result.
				If Args.Contains("@REPORTELEMENTS") Then
					reportelements = CType(Args.Item("@REPORTELEMENTS"), String)
					' Normalises the list: spaces and single quotes are dropped and semicolons
					' become commas. For example, "1; 2,'3'" becomes "1,2,3".
					reportelements = reportelements.Replace(" ", "").Replace("'", "").Replace(";", ",")
					ElementArray = reportelements.Split(",")
					For i As Integer = 0 To ElementArray.Length - 1
						ElementArray(i) = String.Format("{0}", ElementArray(i).Trim())
					Next
					' Rebuilds a quoted SQL list: {"1","2","3"} becomes "'1','2','3'", which
					' replaces #ELEMENTID#. The quotes stripped above keep caller text from
					' closing a literal early.
					reportelements = String.Format("'{0}'", String.Join("','", ElementArray))
				End If

				' The check list is parsed like the report list but is not re-quoted, because it
				' is only compared in memory against element IDs, never sent to SQL.
				Dim reportCheckelements As String = "ElementId"
				Dim checkhvelement As Boolean = False
				If Args.Contains("@CHECKELEMENTVALUE") Then
					checkhvelement = True 'If it contain element key, activate check HVE
					reportCheckelements = CType(Args.Item("@CHECKELEMENTVALUE"), String)
					reportCheckelements = reportCheckelements.Replace(" ", "").Replace("'", "").Replace(";", ",")
					CheckElementArray = reportCheckelements.Split(",")
					For i As Integer = 0 To CheckElementArray.Length - 1
						CheckElementArray(i) = String.Format("{0}", CheckElementArray(i).Trim())
					Next
				End If

				Try
					' Each date string is parsed to a Date and reformatted as a short date in the
					' current culture. The SQL text therefore depends on the server's date format
					' settings, and an unparsable date throws here.
					Dim cmdtext As String = sql.Replace("#STARTDATE#", CType(Args.Item("@STARTDATE"), Date).ToShortDateString) _
					 .Replace("#ENDDATE#", CType(Args.Item("@ENDDATE"), Date).ToShortDateString)
					' Both keys always exist by this point because of the defaults above, so both
					' IIf calls take the first branch.
					cmdtext = DoUnitReplacements(cmdtext, IIf(Args.Contains("@REPORTTYPE"), CType(Args("@REPORTTYPE"), String), ""), IIf(Args.Contains("@REPORTON"), CType(Args("@REPORTON"), String), ""))
					cmdtext = cmdtext.Replace("#ELEMENTID#", reportelements)
					Dim sqlCommand1 As SqlClient.SqlCommand = New SqlClient.SqlCommand(cmdtext, Connection)
					' The timeout is in seconds, so the query may run for up to 15 minutes before
					' SqlClient aborts it.
					sqlCommand1.CommandTimeout = 900
					' Concatenating with "" turns a Nothing value into an empty string, so a
					' parameter value is always bound.
					sqlCommand1.Parameters.Add(New SqlClient.SqlParameter("@ReportOn", "" & Args("@REPORTON")))
					Dim sqlDA1 As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter(sqlCommand1)
					sqlDA1.Fill(dt)

					' The connection is closed as soon as the data is loaded; everything after
					' this works only on the in-memory table dt.
					Connection.Close()
					sqlCommand1 = Nothing
					sqlDA1 = Nothing

				Catch ex As Exception
					Throw New Exception(ex.Message.ToString & vbNewLine & _
					ex.StackTrace.ToString & vbNewLine & ex.Source.ToString)
				End Try

				Try
					' Column order matters: newarray below is filled by position. Slots 0 to 4
					' must line up with Date, DOW, DOM, DIP and WIM in exactly this order.
					dtWork.Columns.Add("Date", GetType(Date))
					dtWork.Columns.Add("DOW", GetType(String))
					dtWork.Columns.Add("DOM", GetType(Integer))
					dtWork.Columns.Add("DIP", GetType(Integer))
					dtWork.Columns.Add("WIM", GetType(Integer))

					' When no element list was given, the columns come from the distinct ElementId
					' values actually returned, sorted as SelectDistinctElementToString sorts
					' them.
					If reportelements = "ElementId" Then ElementArray = SelectDistinctElementToString(dt, "ElementId")
					For i As Integer = 0 To ElementArray.Length - 1
						' Columns are interleaved per element (E1, LY1, MTD1, E2, LY2, MTD2...),
						' and names are built from the element ID text, so "5" gives E5, LY5 and
						' MTD5.
						dtWork.Columns.Add("E" & ElementArray(i), GetType(Double))
						dtWork.Columns.Add("LY" & ElementArray(i), GetType(Double))
						dtWork.Columns.Add("MTD" & ElementArray(i), GetType(Double))
					Next
					' The 0 triple is always added after the element triples, so rows with
					' elementid 0 have somewhere to accumulate even when 0 is not in the list.
					dtWork.Columns.Add("E0", GetType(Double))
					dtWork.Columns.Add("LY0", GetType(Double))
					dtWork.Columns.Add("MTD0", GetType(Double))

					' The +1 counts the extra 0 triple: with two elements there are three triples,
					' nine value columns.
					Dim DefaultColumnCount As Integer = ElementArray.Length + 1

					'Add the dynamic columns for check element If it containing
					Dim hveArray As ArrayList = New ArrayList
					' j counts the HVE columns so the row array below can be sized to match the
					' table exactly.
					Dim j As Integer = 0
					If checkhvelement Then
						For i As Integer = 0 To CheckElementArray.Length - 1
							' HVE columns are Int16 flags after all E/LY/MTD columns; they start
							' at 0 from the row initialisation and are set to 1 further down.
							dtWork.Columns.Add("HVE" & CheckElementArray(i), GetType(Int16))
							hveArray.Add(CheckElementArray(i))
						Next
						j = CheckElementArray.Length
					End If

					' WIM is the week-in-range counter written into new rows; newweek lets it
					' advance only once per week even when several source rows share the same
					' date.
					Dim WIM As Integer = 1
					Dim newweek As Boolean = True
					Dim dayofweekstart As DayOfWeek
					' cdr only holds the current last row while an addition is applied; it carries
					' no state between iterations.
					Dim cdr As DataRow = Nothing
					For Each dr As DataRow In dt.Rows
						' Rows with a negative elementid are skipped entirely: they do not create
						' a date row and do not affect WIM.
						If dr("elementid") >= 0 Then
							' VB array bounds are upper bounds, so the length is
							' DefaultColumnCount*3+5+j: five fixed slots plus the value and HVE
							' columns. Example: two elements and one check element give bound
							' 3*3+4+1=14, length 15, which equals 5+9+1 table columns.
							Dim newarray(DefaultColumnCount * 3 + 4 + j) As Object 'DOM+DOW+Businessdate was inserted into Column 0,1, and 2 of this table.
							'Note: ByDefault,DIP calculated in Select statement, build HVE+DIP+WIM column in Getting Dimension Query
							newarray(0) = dr.Item("businessdate")
							' DOW is copied as given by the query; DOM is computed here as the day
							' of the month of businessdate.
							newarray(1) = dr.Item("DOW")
							newarray(2) = CType(dr.Item("businessdate"), Date).Day
							newarray(3) = dr.Item("DayInPeriod")
							newarray(4) = WIM

							'Initialize E+LY+MTD column with 0
							If newarray.Length > 5 Then
								' Every value and HVE slot starts at 0, so sums below never meet
								' DBNull for newly added rows.
								For i As Integer = 5 To newarray.Length - 1
									newarray(i) = 0
								Next
							End If

							' A new work row is added only when the date differs from the last
							' row's date. Source rows must therefore arrive sorted by
							' businessdate; if a date reappears later, it gets a second row rather
							' than merging with the first.
							If dtWork.Rows.Count > 0 Then
								If (dtWork.Rows.Item(dtWork.Rows.Count - 1).Item("Date") <> newarray(0)) Then
									dtWork.Rows.Add(newarray)
								End If
							Else
								' The weekday of the very first date anchors the week numbering
								' used by the WIM logic below.
								dayofweekstart = CType(dr.Item("businessdate"), Date).DayOfWeek
								dtWork.Rows.Add(newarray)
							End If

							' Column names are built from elementid. An ID that has no matching
							' column makes the lookup below throw, and the outer handlers wrap
							' that error.
							Dim Ename As String = String.Format("E{0}", dr.Item("elementid"))
							Dim LYname As String = String.Format("LY{0}", dr.Item("elementid"))
							Dim MTDName As String = String.Format("MTD{0}", dr.Item("elementid"))

							If IsDBNull(dtWork.Rows.Item(dtWork.Rows.Count - 1).Item(Ename)) Then dtWork.Rows.Item(dtWork.Rows.Count - 1).Item(Ename) = 0
							' Sums rather than assigns, so several source rows for the same date
							' and element add together; for example, current values 40 and 60 give
							' E5 = 100.
							If Not IsDBNull(dr.Item("elementid")) And Not IsDBNull(dr.Item("current")) Then cdr = dtWork.Rows.Item(dtWork.Rows.Count - 1) : cdr.Item(Ename) += System.Convert.ToDouble(dr.Item("current"))
							If IsDBNull(dtWork.Rows.Item(dtWork.Rows.Count - 1).Item(LYname)) Then dtWork.Rows.Item(dtWork.Rows.Count - 1).Item(LYname) = 0
							If Not IsDBNull(dr.Item("elementid")) And Not IsDBNull(dr.Item("LY")) Then cdr = dtWork.Rows.Item(dtWork.Rows.Count - 1) : cdr.Item(LYname) += System.Convert.ToDouble(dr.Item("LY"))
							If IsDBNull(dtWork.Rows.Item(dtWork.Rows.Count - 1).Item(MTDName)) Then dtWork.Rows.Item(dtWork.Rows.Count - 1).Item(MTDName) = 0
							If Not IsDBNull(dr.Item("elementid")) And Not IsDBNull(dr.Item("ToDate")) Then cdr = dtWork.Rows.Item(dtWork.Rows.Count - 1) : cdr.Item(MTDName) += System.Convert.ToDouble(dr.Item("ToDate"))

							' WIM advances on the weekday before the starting weekday, wrapping
							' Sunday (0) to Saturday (6). Example: the range starts on a
							' Wednesday, so the first Tuesday row raises WIM from 1 to 2 and the
							' next Wednesday gets WIM 2. The Wednesday rows re-arm newweek.
							If CType(dr.Item("businessdate"), Date).DayOfWeek = IIf(dayofweekstart > 0, dayofweekstart - 1, dayofweekstart - 1 + 7) And newweek Then
								WIM = WIM + 1
								newweek = False
							ElseIf CType(dr.Item("businessdate"), Date).DayOfWeek = dayofweekstart Then
								newweek = True
							End If

							' A checked element sets its HVE flag once the running current or
							' last-year total on that date's row is above zero. The flag is never
							' cleared back to 0 for that row.
							If checkhvelement AndAlso hveArray.Contains(CType(dr.Item("elementid"), String)) AndAlso _
							(dtWork.Rows(dtWork.Rows.Count - 1).Item(Ename) > 0 Or dtWork.Rows(dtWork.Rows.Count - 1).Item(LYname) > 0) Then
								dtWork.Rows(dtWork.Rows.Count - 1).Item("HVE" & CType(dr.Item("elementid"), String)) = CType(1, Int16)
							End If

						End If

					Next

				Catch ex As Exception
					Throw New Exception(ex.Message.ToString & vbNewLine & _
					ex.StackTrace.ToString & vbNewLine & ex.Source.ToString)
				End Try

				' The result is assigned through the function name; the method only returns
				' normally along this path.
				GetElementalReportWithoutUnitsX = dtWork
			Else
				' A missing connection is reported as an exception here; it is caught and wrapped
				' by the outer handler below.
				Throw New Exception("Invalid connection")
			End If
		Catch ex As Exception
			Throw New Exception("Error" & ex.Message.ToString & vbNewLine & _
									ex.StackTrace.ToString & vbNewLine & ex.Source.ToString)
		End Try
	End Function

	''' <summary>
	''' Produces one row per unit and business date, carrying unit descriptors, district and region
	''' names, a comparable-store flag and the close date. For each requested element it adds
	''' E/LY/MTD columns. Rows are ranked within each date by the rank element's daily and
	''' month-to-date values, and a running last-year column feeds the second ranking.
	''' </summary>
	Public Function GetElementalReportWithUnitsX(ByVal Connection As SqlClient.SqlConnection, ByVal Params As DSXParameterCollection) As DataTable

		Dim Args As SortedList = Me.GetArguments(Params)
		Dim dt As New DataTable
		Dim dtWork As New DataTable
		If Not Connection Is Nothing Then
			If Not Connection.State = ConnectionState.Open Then
				Connection.Open()
			End If

			Dim sql As String = GetResourceText("Elemental_SQL_MultiElement.txt")

			' Same default rules as the other methods: a missing or empty start date becomes
			' today, and a missing or empty end date copies the start date.
			If Args("@STARTDATE") = "" Then
				If Not Args.Contains("@STARTDATE") Then
					Args.Add("@STARTDATE", Now.ToShortDateString)
				Else
					Args("@STARTDATE") = Now.ToShortDateString
				End If
			End If

			If Args("@ENDDATE") = "" Then
				If Not Args.Contains("@ENDDATE") Then
					Args.Add("@ENDDATE", Args("@STARTDATE"))
				Else
					Args("@ENDDATE") = Args("@STARTDATE")
				End If
			End If

			If Not Args.Contains("@REPORTON") Then
				Args.Add("@REPORTON", "ALL")
			End If

			If Not Args.Contains("@REPORTTYPE") Then
				Args.Add("@REPORTTYPE", "ALL")
			End If

			Dim elements() As String

			If Args.Contains("@REPORTELEMENTS") Then
				' Unlike the method without units, the parts are not trimmed here and are quoted
				' only when joined into the SQL below.
				elements = DirectCast(Args("@REPORTELEMENTS"), String).Replace(" ", "").Replace("'", "").Replace(";", ",").Split(",")
			End If

			' The default {"1"} applies when the key is absent. Split always returns at least one
			' entry, so an empty @REPORTELEMENTS yields a single empty entry rather than an empty
			' array.
			If elements Is Nothing OrElse elements.Length = 0 Then
				elements = New String() {"1"}
			End If

			' Look for and add the rank element to the list if it does not exist
			Dim rankelement As String
			' The rank element must appear among the element columns so its E, LY and MTD values
			' exist for sorting; it is appended when missing.
			If Args.Contains("@RANKELEMENT") Then
				rankelement = DirectCast(Args("@RANKELEMENT"), String)
				' Only single quotes are removed from the rank element, so it must match an entry
				' in elements exactly, spaces included.
				If Not rankelement Is Nothing Then rankelement = rankelement.Replace("'", "")
				Dim contains As Boolean = False
				For Each e As String In elements
					If e = rankelement Then
						contains = True
						Exit For
					End If
				Next
				If contains = False Then
					' ReDim Preserve with the old length as the new upper bound grows the array by
					' one slot. For example, {"1","3"} plus rank "5" becomes {"1","3","5"}.
					ReDim Preserve elements(elements.Length)
					elements(elements.Length - 1) = rankelement
				End If
			Else
				' Without @RANKELEMENT, the first listed element is used for ranking.
				If elements.Length > 0 Then
					rankelement = elements(0)
				Else
					rankelement = "0"
				End If
			End If

			Dim cmdtext As String = sql.Replace("#STARTDATE#", CType(Args.Item("@STARTDATE"), Date).ToShortDateString) _
			 .Replace("#ENDDATE#", CType(Args.Item("@ENDDATE"), Date).ToShortDateString)
			cmdtext = DoUnitReplacements(cmdtext, IIf(Args.Contains("@REPORTTYPE"), CType(Args("@REPORTTYPE"), String), ""), IIf(Args.Contains("@REPORTON"), CType(Args("@REPORTON"), String), ""))
			' The element list is quoted as a SQL list, for example "'1','3','5'".
			cmdtext = cmdtext.Replace("#ELEMENTID#", String.Format("'{0}'", String.Join("','", elements)))
			Dim sqlCommand1 As SqlClient.SqlCommand = New SqlClient.SqlCommand(cmdtext, Connection)
			sqlCommand1.CommandTimeout = 900
			' @ReportOn is bound whether or not the SQL text refers to it, because
			' DoUnitReplacements may or may not have inserted the reference.
			sqlCommand1.Parameters.Add(New SqlClient.SqlParameter("@ReportOn", "" & Args("@REPORTON")))
			Dim sqlDA1 As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter(sqlCommand1)
			sqlDA1.Fill(dt)

			'-- Assign unit district and region info
			Dim dtDist As New DataTable
			' District and region names come from a second query, against the database named by
			' @PORTALDB; without that key both columns stay DBNull.
			If Args.Contains("@PORTALDB") Then
				' The database name is bracket-quoted with any "]" doubled: a name a]b becomes
				' [a]]b], so it cannot end the identifier early.
				sql = GetResourceText("Unit_District_and_Region.txt").Replace("#PORTALDB#", "[" & CType(Args.Item("@PORTALDB"), String).Replace("]", "]]") & "]")
				sqlCommand1 = New SqlClient.SqlCommand(sql, Connection)
				sqlCommand1.CommandTimeout = 900
				sqlDA1 = New SqlClient.SqlDataAdapter(sqlCommand1)
				sqlDA1.Fill(dtDist)
			End If
			'----
			Connection.Close()
			' The connection was closed just before this, so the in-memory dt and dtDist are all
			' the rest of the method uses.
			sqlDA1 = Nothing
			sqlCommand1 = Nothing

			Try
				' The datatable in which we will return
				dtWork.Columns.Add("Date", GetType(Date))
				' Columns are looked up by name below, so their order here sets only the shape of
				' the output table.
				dtWork.Columns.Add("UnitNum", GetType(String))
				dtWork.Columns.Add("UnitDescription", GetType(String))
				dtWork.Columns.Add("Unit_ShortName", GetType(String))
				dtWork.Columns.Add("Unit_Region", GetType(String))
				dtWork.Columns.Add("Unit_District", GetType(String))
				dtWork.Columns.Add("DOW", GetType(String))
				dtWork.Columns.Add("DOM", GetType(Integer))
				dtWork.Columns.Add("WIM", GetType(Integer))
				' Rank and RankWTD start at 0 for every row and are filled in by the two ranking
				' passes after the build loop.
				dtWork.Columns.Add("Rank", GetType(Integer))
				dtWork.Columns.Add("RankWTD", GetType(Integer))
				dtWork.Columns.Add("Comparable", GetType(Integer))
				' Left DBNull when the source close date is not a date.
				dtWork.Columns.Add("Unit_Close_Date", GetType(Date))
				For Each s As String In elements
					dtWork.Columns.Add(String.Format("E{0}", s), GetType(Double))
					dtWork.Columns.Add(String.Format("LY{0}", s), GetType(Double))
					dtWork.Columns.Add(String.Format("MTD{0}", s), GetType(Double))
				Next
				' The running last-year column exists only when ranking is active, that is, when
				' the rank element is not "0".
				If rankelement <> "0" Then
					dtWork.Columns.Add(String.Format("LYMTD{0}", rankelement), GetType(Double))
				End If

				Dim WIM As Integer = 1
				Dim newweek As Boolean = True
				' This default is overwritten by the first business date, so it matters only when
				' no rows are processed.
				Dim dayofweekstart As DayOfWeek = 1
				Dim currentunit As String = Nothing
				Dim currentrow As DataRow = Nothing
				Dim workrow As DataRow
				For Each dr As DataRow In dt.Rows
					' Rows with unit number "0" are skipped; they neither create rows nor advance
					' WIM.
					If dr("unit_number") <> "0" Then
						' A new output row starts whenever the unit or the date differs from the
						' previous source row. Rows for one unit and date must be consecutive in
						' the query result to be merged into one output row.
						If currentrow Is Nothing OrElse currentrow.Item("unitnum") <> dr.Item("unit_number") OrElse currentrow.Item("date") <> dr.Item("businessdate") Then
							' The weekday of the first date processed anchors week numbering for
							' the whole table.
							If dtWork.Rows.Count = 0 Then
								dayofweekstart = CType(dr.Item("businessdate"), Date).DayOfWeek
							End If
							currentrow = dtWork.NewRow
							currentrow.Item("Date") = dr.Item("businessdate")
							currentrow.Item("UnitNum") = dr.Item("unit_number")
							currentrow.Item("UnitDescription") = dr.Item("unit_description")
							currentrow.Item("Unit_ShortName") = dr.Item("Unit_ShortName")
							currentrow.Item("DOW") = dr.Item("DOW")
							currentrow.Item("DOM") = CType(dr.Item("businessdate"), Date).Day
							currentrow.Item("WIM") = WIM
							currentrow.Item("Rank") = 0
							currentrow.Item("RankWTD") = 0
							If Args.Contains("@PORTALDB") Then
								' The unit number is spliced into a DataTable filter inside
								' quotes, and only the first match is used. Units without a match
								' keep DBNull district and region.
								Dim rows As DataRow() = dtDist.Select(String.Format("Unit_Number = '{0}'", dr.Item("unit_number")))
								If rows.Length > 0 Then
									currentrow.Item("Unit_District") = rows(0).Item("DistrictName")
									currentrow.Item("Unit_Region") = rows(0).Item("RegionName")
								End If
							End If
							' Comparable is 1 only when the unit's comp date is on or before the
							' business date; a missing or non-date comp date gives 0.
							If IsDate(dr.Item("unit_comp_date")) Then
								If CType(dr.Item("unit_comp_date"), Date) <= CType(dr.Item("businessdate"), Date) Then
									currentrow.Item("Comparable") = 1
								Else
									currentrow.Item("Comparable") = 0
								End If
							Else
								currentrow.Item("Comparable") = 0
							End If
							If IsDate(dr.Item("unit_close_date")) Then
								currentrow.Item("Unit_Close_Date") = dr.Item("unit_close_date")
							End If
							' Each element column starts at zero so the += accumulation below has
							' a number to add to.
							For Each s As String In elements
								currentrow.Item(String.Format("E{0}", s)) = 0D
								currentrow.Item(String.Format("LY{0}", s)) = 0D
								currentrow.Item(String.Format("MTD{0}", s)) = 0D
							Next
							If rankelement <> "0" Then
								currentrow.Item(String.Format("LYMTD{0}", rankelement)) = 0D
							End If
							' The row is added to the table before any values accumulate; later
							' additions change it in place through currentrow.
							dtWork.Rows.Add(currentrow)
						End If

						' Source rows for elements without a column are ignored rather than
						' raising an error.
						If dtWork.Columns.Contains(String.Format("E{0}", dr.Item("elementid"))) Then
							workrow = currentrow
							' Values are added, not assigned, so several source rows for the same
							' unit, date and element sum together.
							workrow(String.Format("E{0}", dr.Item("elementid"))) += dr.Item("current")
							workrow(String.Format("LY{0}", dr.Item("elementid"))) += dr.Item("LY")
							workrow(String.Format("MTD{0}", dr.Item("elementid"))) += dr.Item("ToDate")

							'Calculate LY MTD1 based on the ranked element
							If rankelement <> "0" AndAlso dr.Item("elementid") = rankelement Then
								' Adds the unit's last-year total for the rank element over every
								' date up to this row's date, a running total. Example: LY of 10,
								' 20 and 5 on days 1 to 3 gives 35 on day 3. It is added once for
								' each rank-element source row of this unit and date.
								workrow(String.Format("LYMTD{0}", rankelement)) += dt.Compute("SUM(LY)", String.Format("Unit_Number='{0}' AND ElementId='{1}' AND businessdate <='{2}'", currentrow.Item("UnitNum"), rankelement, currentrow.Item("Date")))
							End If

						End If


						' Week numbering uses the same rule as the method without units, but a
						' single counter runs across the whole loop and is not reset when the unit
						' changes.
						If DirectCast(dr.Item("businessdate"), Date).DayOfWeek = IIf(dayofweekstart > 0, dayofweekstart - 1, dayofweekstart - 1 + 7) And newweek Then
							WIM = WIM + 1
							newweek = False
						ElseIf DirectCast(dr.Item("businessdate"), Date).DayOfWeek = dayofweekstart Then
							newweek = True
						End If
					End If
				Next

			Catch ex As Exception
				' The original exception is kept as the inner exception, and its full text is
				' repeated in the message.
				Throw New Exception(String.Format("Build Report Failed: {0}", ex.ToString), ex)
			End Try


			' * * * * *   Daily Rank   * * * * *
			If rankelement <> "0" Then
				' Ranking walks a DataView so rows can be visited in sorted order without
				' reordering the table itself.
				Try
					' Sort order is date, then the rank element's current value descending, then
					' its last-year value descending.
					Dim dv As New DataView(dtWork)
					' The sentinel date makes the first row start a new group; it is parsed with
					' the current culture like the dates below.
					Dim d As String = "1/1/1900"
					Dim r As Integer = 0
					'-- DAILY Ranking
					dv.Sort = String.Format("Date, E{0} Desc, LY{0} Desc", rankelement)

					' Ranks restart at 1 for each date and rise by one per row. Ties on both sort
					' keys still get distinct ranks in view order. Example: B(150, LY 30), C(150,
					' LY 20) and A(100) rank 1, 2 and 3.
					For Each row As DataRowView In dv
						' Rank is not a sort key, so assigning it does not move rows within the
						' view while it is being walked.
						If row("Date") = CDate(d) Then
							r += 1
							row("Rank") = r
						Else
							r = 1
							row("Rank") = r
							' The date is stored as text and parsed back for the next comparison,
							' so the comparison relies on a culture round trip of the same date.
							d = CStr(row.Item("Date"))
						End If
					Next
					dv = Nothing
					' * * * * *  end DAILY Rank   * * * * *
				Catch ex As Exception
					Throw New Exception(String.Format("Daily Rank Failed: {0}", ex.ToString), ex)
				End Try

				' * * * * *   MTD Rank   * * * * *
				Try
					' The second pass uses a fresh view with the same grouping but different keys,
					' and writes RankWTD instead of Rank.
					Dim dv As New DataView(dtWork)
					Dim d As String = "1/1/1900"
					Dim r As Integer = 0
					' Month-to-date ranking orders by the rank element's MTD value, then by its
					' running last-year total computed in the build loop.
					dv.Sort = String.Format("Date, MTD{0} Desc, LYMTD{0} Desc", rankelement)

					For Each row As DataRowView In dv
						If row("Date") = CDate(d) Then
							r += 1
							row("RankWTD") = r
						Else
							r = 1
							row("RankWTD") = r
							d = CStr(row.Item("Date"))
						End If
					Next
					dv = Nothing
					' * * * * *  end MTD Rank   * * * * * 

				Catch ex As Exception
					Throw New Exception(String.Format("Month To Date Rank Failed: {0}", ex.ToString), ex)
				End Try
			End If

		Else

			' A missing connection is reported here; unlike the method without units, no outer
			' handler wraps it.
			Throw New Exception("Invalid Connection Object")

		End If

		Return dtWork

	End Function

	''' <summary>
	''' Produces one row per business date with a fixed set of 16 elements. Values are placed by
	''' column index rather than by name, which ties element IDs 1 to 16 to fixed positions.
	''' </summary>
	Public Function GetElementalReportWithoutUnits(ByVal Connection As SqlClient.SqlConnection, ByVal Params As DSXParameterCollection) As DataTable

		Dim Args As SortedList = Me.GetArguments(Params)
		Dim dt As New DataTable
		Dim dtWork As New DataTable
		If Not Connection Is Nothing Then
			If Not Connection.State = ConnectionState.Open Then
				Connection.Open()
			End If
			' Uses the fixed-element SQL resource; no #ELEMENTID# token is substituted.
			Dim cmdtext As String = GetResourceText("Elemental_SQL.txt")
			'#Region " Get All Elements - SQL "

			'If Params contains an ElementID List, Get SQL substitue it with all elementIDs

			If Args("@STARTDATE") = "" Then
				' A missing start date is added, an empty one is overwritten, and either way it
				' becomes today's short date.
				If Not Args.Contains("@STARTDATE") Then
					Args.Add("@STARTDATE", Now.ToShortDateString.ToString())
				Else
					Args("@STARTDATE") = Now.ToShortDateString.ToString()
				End If
			End If
			If Args("@ENDDATE") = "" Then Args("@ENDDATE") = Args("@STARTDATE")

			If Not Args.Contains("@REPORTON") Then
				Args.Add("@REPORTON", "ALL")
			End If

			If Not Args.Contains("@REPORTTYPE") Then
				Args.Add("@REPORTTYPE", "ALL")
			End If
			Dim strSQL As String
			Dim sqlCommand1 As SqlClient.SqlCommand
			Dim sqlDA1 As SqlClient.SqlDataAdapter
			Try

				''' NOTE: RUN this IF.  Pass the parameters 
				strSQL = cmdtext.Replace("#STARTDATE#", CType(Args.Item("@STARTDATE"), Date).ToShortDateString) _
					.Replace("#ENDDATE#", CType(Args.Item("@ENDDATE"), Date).ToShortDateString)
				' ReportType and ReportOn default to "ALL" above, so this call takes
				' DoUnitReplacements' parameter branch only when a region, district or unit type
				' is given.
				strSQL = DoUnitReplacements(strSQL, IIf(Args.Contains("@REPORTTYPE"), CType(Args("@REPORTTYPE"), String), ""), IIf(Args.Contains("@REPORTON"), CType(Args("@REPORTON"), String), ""))

				sqlCommand1 = New SqlClient.SqlCommand(strSQL, Connection)
				' The timeout is 900 seconds, as in the other report queries.
				sqlCommand1.CommandTimeout = 900
				sqlCommand1.Parameters.Add(New SqlClient.SqlParameter("@ReportOn", "" & Args("@REPORTON")))
				sqlDA1 = New SqlClient.SqlDataAdapter(sqlCommand1)
				sqlDA1.Fill(dt)

				' The connection closes before the pivot; no later step reads from the database.
				Connection.Close()
				sqlCommand1 = Nothing
				sqlDA1 = Nothing
			Catch ex As Exception
				Throw New Exception(ex.Message.ToString & vbNewLine & ex.StackTrace.ToString & vbNewLine & ex.Source.ToString)
			End Try


			Try
				' The datatable in which we will return
				dtWork.Columns.Add("Date", GetType(Date))
				' Layout by index: Date 0, DOW 1, DOM 2, WIM 3, E1 to E16 at 4 to 19, LY1 to LY16
				' at 20 to 35, MTD1 to MTD16 at 36 to 51.
				dtWork.Columns.Add("DOW", GetType(String))
				dtWork.Columns.Add("DOM", GetType(Integer))
				dtWork.Columns.Add("WIM", GetType(Integer))


				' BUSINESS RULE: WE know this report will only produce 16 elements.
				Dim cnt As Integer = 16
				' The three groups are added one after another rather than interleaved, which is
				' what makes the +3, +3+cnt and +3+2*cnt offsets below valid.
				For i As Integer = 1 To cnt
					dtWork.Columns.Add("E" & i, GetType(Double))
				Next
				For i As Integer = 1 To cnt
					dtWork.Columns.Add("LY" & i, GetType(Double))
				Next
				For i As Integer = 1 To cnt
					dtWork.Columns.Add("MTD" & i, GetType(Double))
				Next

				Dim WIM As Integer = 1
				Dim newweek As Boolean = True
				Dim dayofweekstart As DayOfWeek
				Dim cdr As DataRow
				For Each dr As DataRow In dt.Rows
					' Only element IDs 1 to 16 are used; anything else neither creates a date row
					' nor advances WIM.
					If dr.Item("elementid") > 0 And dr.Item("elementid") < 17 Then
						' Upper bound cnt*3+3 gives length 52, exactly the number of columns, so
						' every slot maps to one column.
						Dim newarray(cnt * 3 + 3) As Object 'DOM+DOW+Businessdate was inserted into Column 0,1, and 2 of this table.
						'Note: ByDefault,DIP calculated in Select statement, build HVE+DIP+WIM column in Getting Dimension Query

						newarray(0) = dr.Item("businessdate")
						newarray(1) = dr.Item("DOW")
						newarray(2) = CType(dr.Item("businessdate"), Date).Day
						' WIM is captured when a date's first row is built; increments later in
						' the same date affect only later dates.
						newarray(3) = WIM

						'Initialize E+LY+MTD column with 0
						If newarray.Length > 4 Then
							' Every value slot starts at 0 so the additions below always have a
							' number to add to.
							For i As Integer = 4 To newarray.Length - 1
								newarray(i) = 0
							Next
						End If

						' A new date row is added only when the date changes, so the query must
						' return rows grouped by date.
						If dtWork.Rows.Count > 0 Then
							If dtWork.Rows.Item(dtWork.Rows.Count - 1).Item("Date") <> newarray(0) Then
								dtWork.Rows.Add(newarray)
							End If
						Else
							' The first date's weekday anchors the week numbering.
							dayofweekstart = CType(dr.Item("businessdate"), Date).DayOfWeek
							dtWork.Rows.Add(newarray)
						End If

						' Element k's current value sits at column k+3: element 5 maps to column 8
						' (E5).
						If IsDBNull(dtWork.Rows.Item(dtWork.Rows.Count - 1).Item(CType(dr.Item("elementid"), Integer) + 3)) Then dtWork.Rows.Item(dtWork.Rows.Count - 1).Item(CType(dr.Item("elementid"), Integer) + 3) = 0
						If Not IsDBNull(dr.Item("elementid")) And Not IsDBNull(dr.Item("current")) Then cdr = dtWork.Rows.Item(dtWork.Rows.Count - 1) : cdr.Item(CType(dr.Item("elementid"), Integer) + 3) += CType(dr.Item("current"), Double)
						' Last-year values sit one group further on: element 5 maps to column
						' 5+3+16 = 24 (LY5).
						If IsDBNull(dtWork.Rows.Item(dtWork.Rows.Count - 1).Item(CType(dr.Item("elementid"), Integer) + 3 + cnt)) Then dtWork.Rows.Item(dtWork.Rows.Count - 1).Item(CType(dr.Item("elementid"), Integer) + 3 + cnt) = 0
						If Not IsDBNull(dr.Item("elementid")) And Not IsDBNull(dr.Item("LY")) Then cdr = dtWork.Rows.Item(dtWork.Rows.Count - 1) : cdr.Item(CType(dr.Item("elementid"), Integer) + 3 + cnt) += CType(dr.Item("LY"), Double)
						' Month-to-date values sit two groups further on: element 5 maps to column
						' 5+3+32 = 40 (MTD5).
						If IsDBNull(dtWork.Rows.Item(dtWork.Rows.Count - 1).Item(CType(dr.Item("elementid"), Integer) + 3 + cnt + cnt)) Then dtWork.Rows.Item(dtWork.Rows.Count - 1).Item(CType(dr.Item("elementid"), Integer) + 3 + cnt + cnt) = 0
						If Not IsDBNull(dr.Item("elementid")) And Not IsDBNull(dr.Item("ToDate")) Then cdr = dtWork.Rows.Item(dtWork.Rows.Count - 1) : cdr.Item(CType(dr.Item("elementid"), Integer) + 3 + cnt + cnt) += CType(dr.Item("ToDate"), Double)

						' WIM advances once on the weekday before the starting weekday and is
						' re-armed on the starting weekday itself; with a Sunday start, Saturday
						' is the advancing day.
						If CType(dr.Item("businessdate"), Date).DayOfWeek = IIf(dayofweekstart > 0, dayofweekstart - 1, dayofweekstart - 1 + 7) And newweek Then
							WIM = WIM + 1
							newweek = False
						ElseIf CType(dr.Item("businessdate"), Date).DayOfWeek = dayofweekstart Then
							newweek = True
						End If

					End If
				Next

			Catch ex As Exception
				Throw New Exception(ex.Message.ToString & vbNewLine & ex.StackTrace.ToString & vbNewLine & ex.Source.ToString)
			End Try

			' The return sits inside the connection check, so every successful path returns the
			' built table.
			Return dtWork

		Else
			Throw New Exception("Invalid connection")
		End If

	End Function

	''' <summary>
	''' Produces one row per unit and business date for the fixed 16 elements, with a comparable
	''' flag, a close date and a running last-year total for element 1. Units are ranked within each
	''' date on E1 and on MTD1.
	''' </summary>
	Public Function GetElementalReportWithUnits(ByVal Connection As SqlClient.SqlConnection, ByVal Params As DSXParameterCollection) As DataTable

		Dim Args As SortedList = Me.GetArguments(Params)
		Dim dt As New DataTable
		Dim dtWork As New DataTable
		If Not Connection Is Nothing Then
			If Not Connection.State = ConnectionState.Open Then
				Connection.Open()
			End If
			Dim cmdtext As String = GetResourceText("Elemental_SQL.txt")
			'#Region " Get All Elements - SQL "

			'If Params contains an ElementID List, Get SQL substitue it with all elementIDs

			If Args("@STARTDATE") = "" Then
				If Not Args.Contains("@STARTDATE") Then
					Args.Add("@STARTDATE", Now.ToShortDateString)
				Else
					Args("@STARTDATE") = Now.ToShortDateString
				End If
			End If
			' The indexer adds @ENDDATE when it is missing, so a missing or empty end date becomes
			' the start date.
			If Args("@ENDDATE") = "" Then Args("@ENDDATE") = Args("@STARTDATE")

			If Not Args.Contains("@REPORTON") Then
				Args.Add("@REPORTON", "ALL")
			End If

			If Not Args.Contains("@REPORTTYPE") Then
				Args.Add("@REPORTTYPE", "ALL")
			End If
			Dim strSQL As String
			Dim sqlCommand1 As SqlClient.SqlCommand
			Dim sqlDA1 As SqlClient.SqlDataAdapter
			' Substitution, the query and the close run in one Try, so a failure while building
			' the SQL text is reported the same way as a database error.
			Try

				'' NOTE: RUN this IF.  Pass the parameters 
				strSQL = cmdtext.Replace("#STARTDATE#", CType(Args.Item("@STARTDATE"), Date).ToShortDateString) _
				 .Replace("#ENDDATE#", CType(Args.Item("@ENDDATE"), Date).ToShortDateString)
				strSQL = DoUnitReplacements(strSQL, IIf(Args.Contains("@REPORTTYPE"), CType(Args("@REPORTTYPE"), String), ""), IIf(Args.Contains("@REPORTON"), CType(Args("@REPORTON"), String), ""))

				sqlCommand1 = New SqlClient.SqlCommand(strSQL, Connection)
				sqlCommand1.CommandTimeout = 900
				' The parameter is bound even when the substituted SQL does not use it.
				sqlCommand1.Parameters.Add(New SqlClient.SqlParameter("@ReportOn", "" & Args("@REPORTON")))
				sqlDA1 = New SqlClient.SqlDataAdapter(sqlCommand1)
				sqlDA1.Fill(dt)

				' The connection is closed before the pivot and ranking, which work only on the
				' in-memory tables.
				Connection.Close()
				sqlDA1 = Nothing
				sqlCommand1 = Nothing
			Catch ex As Exception
				Throw New Exception(ex.Message.ToString & vbNewLine & ex.StackTrace.ToString)
			End Try

			Try
				' The datatable in which we will return
				dtWork.Columns.Add("Date", GetType(Date))
				' Layout by index: 0 Date, 1 UnitNum, 2 DOW, 3 DOM, 4 WIM, 5 Rank, 6 RankWTD, 7
				' Comparable, 8 Unit_Close_Date, then E1 to E16 at 9 to 24, LY at 25 to 40 and MTD
				' at 41 to 56.
				dtWork.Columns.Add("UnitNum", GetType(String))
				dtWork.Columns.Add("DOW", GetType(String))
				dtWork.Columns.Add("DOM", GetType(Integer))
				dtWork.Columns.Add("WIM", GetType(Integer))
				dtWork.Columns.Add("Rank", GetType(Integer))
				dtWork.Columns.Add("RankWTD", GetType(Integer))
				dtWork.Columns.Add("Comparable", GetType(Integer))
				dtWork.Columns.Add("Unit_Close_Date", GetType(Date))


				' BUSINESS RULE: WE know this report will only produce 16 elements.
				Dim cnt As Integer = 16
				' Groups are added one after another so the offsets +8, +8+cnt and +8+2*cnt below
				' address them.
				For i As Integer = 1 To cnt
					dtWork.Columns.Add("E" & i, GetType(Double))
				Next
				For i As Integer = 1 To cnt
					dtWork.Columns.Add("LY" & i, GetType(Double))
				Next
				For i As Integer = 1 To cnt
					dtWork.Columns.Add("MTD" & i, GetType(Double))
				Next
				' LYMTD1 is the last column, 57. It is beyond the row array's reach and is
				' initialised separately after the row is added.
				dtWork.Columns.Add("LYMTD1", GetType(Double))

				' AggLYMTD1 holds only the latest computed running sum; it is recomputed each time
				' rather than carried between rows.
				Dim AggLYMTD1 As Double = 0.0
				Dim WIM As Integer = 1
				Dim newweek As Boolean = True
				Dim dayofweekstart As DayOfWeek
				Dim cdr As DataRow
				For Each dr As DataRow In dt.Rows
					' Only element IDs 1 to 16 contribute and create rows.
					If dr.Item("elementid") > 0 And dr.Item("elementid") < 17 Then
						' Upper bound cnt*3+7 gives length 56, covering columns 0 to 55. Columns
						' past the end of the array, including LYMTD1, get their default DBNull
						' when the row is added.
						Dim newarray(cnt * 3 + 7) As Object 'DOM+DOW+Businessdate was inserted into Column 0,1, and 2 of this table.
						'Note: ByDefault,DIP calculated in Select statement, build HVE+DIP+WIM column in Getting Dimension Query

						newarray(0) = dr.Item("businessdate")
						' Slot order must match the column order above, since the row is added
						' from this array by position.
						newarray(1) = dr.Item("unit_number")
						newarray(2) = dr.Item("DOW")
						newarray(3) = CType(dr.Item("businessdate"), Date).Day
						newarray(4) = WIM
						' Rank and RankWTD start at 0 and are overwritten by the ranking passes.
						newarray(5) = 0
						newarray(6) = 0
						' Comparable is 1 when the unit's comp date is on or before the business
						' date, otherwise 0, including when no comp date exists.
						If IsDate(dr.Item("unit_comp_date")) Then
							If CType(dr.Item("unit_comp_date"), Date) <= CType(dr.Item("businessdate"), Date) Then
								newarray(7) = 1
							Else
								newarray(7) = 0
							End If
						Else
							newarray(7) = 0
						End If
						' Slot 8 stays Nothing when the close date is not a date, which the table
						' stores as DBNull.
						If IsDate(dr.Item("unit_close_date")) Then
							newarray(8) = dr.Item("unit_close_date")
						End If

						'Initialize E+LY+MTD column with 0
						If newarray.Length > 9 Then
							' Slots 9 onward are the element values and start at 0 so later
							' additions work.
							For i As Integer = 9 To newarray.Length - 1
								newarray(i) = 0
							Next
						End If


						' The first row fixes the starting weekday for week numbering across all
						' units.
						If dtWork.Rows.Count > 0 Then
							' A new row starts when either the unit or the date changes from the
							' last output row. Rows for one unit and date must be consecutive in
							' the query result.
							If Not dtWork.Rows.Item(dtWork.Rows.Count - 1).Item("UnitNum") = newarray(1) _
							 Or Not dtWork.Rows.Item(dtWork.Rows.Count - 1).Item("Date") = newarray(0) Then
								dtWork.Rows.Add(newarray)
							End If
						Else
							' Week numbering runs over the whole result in arrival order and is
							' not reset per unit.
							dayofweekstart = CType(dr.Item("businessdate"), Date).DayOfWeek
							dtWork.Rows.Add(newarray)
						End If

						' Element k's current value goes to column k+8: element 1 lands in column
						' 9 (E1).
						If IsDBNull(dtWork.Rows.Item(dtWork.Rows.Count - 1).Item(CType(dr.Item("elementid"), Integer) + 8)) Then dtWork.Rows.Item(dtWork.Rows.Count - 1).Item(CType(dr.Item("elementid"), Integer) + 8) = 0
						If Not IsDBNull(dr.Item("elementid")) And Not IsDBNull(dr.Item("current")) Then cdr = dtWork.Rows.Item(dtWork.Rows.Count - 1) : cdr.Item(CType(dr.Item("elementid"), Integer) + 8) += CType(dr.Item("current"), Double)
						' Last-year values go to k+8+16: element 1 lands in column 25 (LY1).
						If IsDBNull(dtWork.Rows.Item(dtWork.Rows.Count - 1).Item(CType(dr.Item("elementid"), Integer) + 8 + cnt)) Then dtWork.Rows.Item(dtWork.Rows.Count - 1).Item(CType(dr.Item("elementid"), Integer) + 8 + cnt) = 0
						If Not IsDBNull(dr.Item("elementid")) And Not IsDBNull(dr.Item("LY")) Then cdr = dtWork.Rows.Item(dtWork.Rows.Count - 1) : cdr.Item(CType(dr.Item("elementid"), Integer) + 8 + cnt) += CType(dr.Item("LY"), Double)
						' Month-to-date values go to k+8+32: element 1 lands in column 41 (MTD1).
						If IsDBNull(dtWork.Rows.Item(dtWork.Rows.Count - 1).Item(CType(dr.Item("elementid"), Integer) + 8 + cnt + cnt)) Then dtWork.Rows.Item(dtWork.Rows.Count - 1).Item(CType(dr.Item("elementid"), Integer) + 8 + cnt + cnt) = 0
						If Not IsDBNull(dr.Item("elementid")) And Not IsDBNull(dr.Item("ToDate")) Then cdr = dtWork.Rows.Item(dtWork.Rows.Count - 1) : cdr.Item(CType(dr.Item("elementid"), Integer) + 8 + cnt + cnt) += CType(dr.Item("ToDate"), Double)

						' Additional Rule to LYMTD1
						If IsDBNull(dtWork.Rows.Item(dtWork.Rows.Count - 1).Item("LYMTD1")) Then dtWork.Rows.Item(dtWork.Rows.Count - 1).Item("LYMTD1") = 0 : AggLYMTD1 = 0
						' For element 1 rows, the unit's LY is summed over all dates up to this
						' business date and added to LYMTD1. Example: LY values 10, 20 and 5 give
						' 35 on the third date. The filter text carries the date in the current
						' culture's string form.
						If Not IsDBNull(dr.Item("elementid")) And Not IsDBNull(dr.Item("ToDate")) Then
							If dr.Item("elementid") = 1 Then
								AggLYMTD1 = dt.Compute("SUM(LY)", "Unit_Number=" & "'" & dr.Item("unit_number") & "'" _
								 & " AND ElementID=" & CStr(1) & " AND businessdate <=" & "'" & dr.Item("businessdate") & "'")
								cdr = dtWork.Rows.Item(dtWork.Rows.Count - 1) : cdr.Item("LYMTD1") += AggLYMTD1
							End If
						End If

						' The weekday before the starting one advances WIM; the starting weekday
						' re-arms it, so each week advances it once.
						If CType(dr.Item("businessdate"), Date).DayOfWeek = IIf(dayofweekstart > 0, dayofweekstart - 1, dayofweekstart - 1 + 7) And newweek Then
							WIM = WIM + 1
							newweek = False
						ElseIf CType(dr.Item("businessdate"), Date).DayOfWeek = dayofweekstart Then
							newweek = True
						End If

					End If
				Next

			Catch ex As Exception
				Throw New Exception("Build Report Failed: " & ex.Message.ToString & vbNewLine & ex.StackTrace.ToString)
			End Try


			' * * * * *   RANK   * * * * *

			Try
				' Ranks are assigned through a sorted view so the table's own row order is left as
				' built.
				Dim dv As New DataView(dtWork)
				' The sentinel date forces the first view row to start a new group with rank 1.
				Dim d As String = "1/1/1900"
				Dim r As Integer = 0
				'-- DAILY Ranking
				dv.Sort = "Date,E1 Desc,LY1 Desc" 'Rank Order

				' Within each date, units are numbered 1, 2, 3... in order of E1 descending, with
				' LY1 descending as the tie breaker. Units still tied keep distinct ranks in view
				' order.
				For Each dr As DataRowView In dv
					' Comparing against the last seen date detects the start of each date group;
					' the view is sorted by Date first, so each date forms one contiguous block.
					If dr("Date") = CDate(d) Then
						r += 1
						dr("Rank") = r
					Else
						' A new date resets the counter, so ranks never carry over from one date
						' to the next.
						r = 1
						dr("Rank") = r
						d = CStr(dr.Item("Date"))
					End If
				Next
				dv = Nothing
				' * * * * *   end RANK   * * * * * 

			Catch ex As Exception
				Throw New Exception("Daily Rank Failed" & vbNewLine & ex.Message.ToString & vbNewLine & ex.Source.ToString & vbNewLine & ex.StackTrace.ToString)
			End Try

			' * * * * *   Rank MTD   * * * * *

			Try
				' A second view ranks month-to-date values into RankWTD, independent of the daily
				' Rank.
				Dim dv As New DataView(dtWork)
				Dim d As String = "1/1/1900"
				Dim r As Integer = 0
				' Ties on MTD1 are broken by the running last-year total computed in the build
				' loop.
				dv.Sort = "Date,MTD1 Desc,LYMTD1 Desc" 'Rank Order

				For Each dr As DataRowView In dv
					If dr("Date") = CDate(d) Then
						r += 1
						dr("RankWTD") = r
					Else
						r = 1
						dr("RankWTD") = r
						d = CStr(dr.Item("Date"))
					End If
				Next
				dv = Nothing
				' * * * * *   end RANK   * * * * * 

			Catch ex As Exception
				Throw New Exception("MTD Rank Failed" & vbNewLine & ex.Message.ToString & vbNewLine & ex.Source.ToString & vbNewLine & ex.StackTrace.ToString)
			End Try

		Else
			' Thrown directly to the caller; it is not wrapped.
			Throw New Exception("Invalid Connection Object")
		End If

		Return dtWork

	End Function

	''' <summary>
	''' Same build as the 16-element report without units, widened to element IDs 1 to 60. Element
	''' k's E, LY and MTD values sit at columns k+3, k+63 and k+123.
	''' </summary>
	Public Function GetElementalReportWithoutUnits60(ByVal Connection As SqlClient.SqlConnection, ByVal Params As DSXParameterCollection) As DataTable

		Dim Args As SortedList = Me.GetArguments(Params)
		Dim dt As New DataTable
		Dim dtWork As New DataTable
		If Not Connection Is Nothing Then
			If Not Connection.State = ConnectionState.Open Then
				Connection.Open()
			End If
			Dim cmdtext As String = GetResourceText("Elemental_SQL.txt")
			'#Region " Get All Elements - SQL "

			'If Params contains an ElementID List, Get SQL substitue it with all elementIDs

			If Args("@STARTDATE") = "" Then
				If Not Args.Contains("@STARTDATE") Then
					Args.Add("@STARTDATE", Now.ToShortDateString.ToString())
				Else
					Args("@STARTDATE") = Now.ToShortDateString.ToString()
				End If
			End If
			If Args("@ENDDATE") = "" Then Args("@ENDDATE") = Args("@STARTDATE")

			If Not Args.Contains("@REPORTON") Then
				Args.Add("@REPORTON", "ALL")
			End If

			If Not Args.Contains("@REPORTTYPE") Then
				Args.Add("@REPORTTYPE", "ALL")
			End If
			Dim strSQL As String
			Dim sqlCommand1 As SqlClient.SqlCommand
			Dim sqlDA1 As SqlClient.SqlDataAdapter
			Try

				'' NOTE: RUN this IF.  Pass the parameters 
				strSQL = cmdtext.Replace("#STARTDATE#", CType(Args.Item("@STARTDATE"), Date).ToShortDateString) _
					.Replace("#ENDDATE#", CType(Args.Item("@ENDDATE"), Date).ToShortDateString)
				strSQL = DoUnitReplacements(strSQL, IIf(Args.Contains("@REPORTTYPE"), CType(Args("@REPORTTYPE"), String), ""), IIf(Args.Contains("@REPORTON"), CType(Args("@REPORTON"), String), ""))

				sqlCommand1 = New SqlClient.SqlCommand(strSQL, Connection)
				sqlCommand1.CommandTimeout = 900
				sqlCommand1.Parameters.Add(New SqlClient.SqlParameter("@ReportOn", "" & Args("@REPORTON")))
				sqlDA1 = New SqlClient.SqlDataAdapter(sqlCommand1)
				sqlDA1.Fill(dt)

				Connection.Close()
				sqlCommand1 = Nothing
				sqlDA1 = Nothing
			Catch ex As Exception
				Throw New Exception(ex.Message.ToString & vbNewLine & ex.StackTrace.ToString & vbNewLine & ex.Source.ToString)
			End Try


			Try
				' The datatable in which we will return
				dtWork.Columns.Add("Date", GetType(Date))
				dtWork.Columns.Add("DOW", GetType(String))
				dtWork.Columns.Add("DOM", GetType(Integer))
				dtWork.Columns.Add("WIM", GetType(Integer))

				' cnt sets both the number of columns in each group and the offset between groups
				' in the index arithmetic below.
				Dim cnt As Integer = 60
				For i As Integer = 1 To cnt
					dtWork.Columns.Add("E" & i, GetType(Double))
				Next
				For i As Integer = 1 To cnt
					dtWork.Columns.Add("LY" & i, GetType(Double))
				Next
				For i As Integer = 1 To cnt
					dtWork.Columns.Add("MTD" & i, GetType(Double))
				Next

				Dim WIM As Integer = 1
				Dim newweek As Boolean = True
				Dim dayofweekstart As DayOfWeek
				Dim cdr As DataRow
				For Each dr As DataRow In dt.Rows
					' The upper limit 61 must stay in step with cnt, or out-of-range IDs would
					' index past the added columns.
					If dr.Item("elementid") > 0 And dr.Item("elementid") < 61 Then
						' Upper bound 183 gives length 184: four fixed columns plus 3*60 value
						' columns.
						Dim newarray(cnt * 3 + 3) As Object 'DOM+DOW+Businessdate was inserted into Column 0,1, and 2 of this table.
						'Note: ByDefault,DIP calculated in Select statement, build HVE+DIP+WIM column in Getting Dimension Query

						newarray(0) = dr.Item("businessdate")
						newarray(1) = dr.Item("DOW")
						newarray(2) = CType(dr.Item("businessdate"), Date).Day
						newarray(3) = WIM

						'Initialize E+LY+MTD column with 0
						If newarray.Length > 4 Then
							For i As Integer = 4 To newarray.Length - 1
								newarray(i) = 0
							Next
						End If

						If dtWork.Rows.Count > 0 Then
							If dtWork.Rows.Item(dtWork.Rows.Count - 1).Item("Date") <> newarray(0) Then
								dtWork.Rows.Add(newarray)
							End If
						Else
							dayofweekstart = CType(dr.Item("businessdate"), Date).DayOfWeek
							dtWork.Rows.Add(newarray)
						End If

						' Example: element 60 maps to columns 63, 123 and 183, the last three
						' value slots.
						If IsDBNull(dtWork.Rows.Item(dtWork.Rows.Count - 1).Item(CType(dr.Item("elementid"), Integer) + 3)) Then dtWork.Rows.Item(dtWork.Rows.Count - 1).Item(CType(dr.Item("elementid"), Integer) + 3) = 0
						If Not IsDBNull(dr.Item("elementid")) And Not IsDBNull(dr.Item("current")) Then cdr = dtWork.Rows.Item(dtWork.Rows.Count - 1) : cdr.Item(CType(dr.Item("elementid"), Integer) + 3) += CType(dr.Item("current"), Double)
						If IsDBNull(dtWork.Rows.Item(dtWork.Rows.Count - 1).Item(CType(dr.Item("elementid"), Integer) + 3 + cnt)) Then dtWork.Rows.Item(dtWork.Rows.Count - 1).Item(CType(dr.Item("elementid"), Integer) + 3 + cnt) = 0
						If Not IsDBNull(dr.Item("elementid")) And Not IsDBNull(dr.Item("LY")) Then cdr = dtWork.Rows.Item(dtWork.Rows.Count - 1) : cdr.Item(CType(dr.Item("elementid"), Integer) + 3 + cnt) += CType(dr.Item("LY"), Double)
						If IsDBNull(dtWork.Rows.Item(dtWork.Rows.Count - 1).Item(CType(dr.Item("elementid"), Integer) + 3 + cnt + cnt)) Then dtWork.Rows.Item(dtWork.Rows.Count - 1).Item(CType(dr.Item("elementid"), Integer) + 3 + cnt + cnt) = 0
						If Not IsDBNull(dr.Item("elementid")) And Not IsDBNull(dr.Item("ToDate")) Then cdr = dtWork.Rows.Item(dtWork.Rows.Count - 1) : cdr.Item(CType(dr.Item("elementid"), Integer) + 3 + cnt + cnt) += CType(dr.Item("ToDate"), Double)

						If CType(dr.Item("businessdate"), Date).DayOfWeek = IIf(dayofweekstart > 0, dayofweekstart - 1, dayofweekstart - 1 + 7) And newweek Then
							WIM = WIM + 1
							newweek = False
						ElseIf CType(dr.Item("businessdate"), Date).DayOfWeek = dayofweekstart Then
							newweek = True
						End If

					End If
				Next

			Catch ex As Exception
				Throw New Exception(ex.Message.ToString & vbNewLine & ex.StackTrace.ToString & vbNewLine & ex.Source.ToString)
			End Try

			Return dtWork

		Else
			Throw New Exception("Invalid connection")
		End If

	End Function

	''' <summary>
	''' Same build and ranking as the 16-element report with units, widened to element IDs 1 to 60,
	''' with LYMTD1 as the last column.
	''' </summary>
	Public Function GetElementalReportWithUnits60(ByVal Connection As SqlClient.SqlConnection, ByVal Params As DSXParameterCollection) As DataTable

		Dim Args As SortedList = Me.GetArguments(Params)
		Dim dt As New DataTable
		Dim dtWork As New DataTable
		If Not Connection Is Nothing Then
			If Not Connection.State = ConnectionState.Open Then
				Connection.Open()
			End If
			Dim cmdtext As String = GetResourceText("Elemental_SQL.txt")
			'#Region " Get All Elements - SQL "

			'If Params contains an ElementID List, Get SQL substitue it with all elementIDs

			If Args("@STARTDATE") = "" Then
				If Not Args.Contains("@STARTDATE") Then
					Args.Add("@STARTDATE", Now.ToShortDateString.ToString())
				Else
					Args("@STARTDATE") = Now.ToShortDateString.ToString()
				End If
			End If
			If Args("@ENDDATE") = "" Then Args("@ENDDATE") = Args("@STARTDATE")

			If Not Args.Contains("@REPORTON") Then
				Args.Add("@REPORTON", "ALL")
			End If

			If Not Args.Contains("@REPORTTYPE") Then
				Args.Add("@REPORTTYPE", "ALL")
			End If
			Dim strSQL As String
			Dim sqlDA1 As SqlClient.SqlDataAdapter
			Try

				'' NOTE: RUN this IF.  Pass the parameters 
				strSQL = cmdtext.Replace("#STARTDATE#", CType(Args.Item("@STARTDATE"), Date).ToShortDateString) _
				 .Replace("#ENDDATE#", CType(Args.Item("@ENDDATE"), Date).ToShortDateString)
				strSQL = DoUnitReplacements(strSQL, IIf(Args.Contains("@REPORTTYPE"), CType(Args("@REPORTTYPE"), String), ""), IIf(Args.Contains("@REPORTON"), CType(Args("@REPORTON"), String), ""))

				' No CommandTimeout is set on this adapter's command, so it keeps the SqlCommand
				' default rather than the 900 seconds used elsewhere.
				sqlDA1 = New SqlClient.SqlDataAdapter(strSQL, Connection)
				' The parameter is added through the adapter's SelectCommand, which the
				' string-and-connection constructor creates.
				sqlDA1.SelectCommand.Parameters.Add(New SqlClient.SqlParameter("@ReportOn", "" & Args("@REPORTON")))
				sqlDA1.Fill(dt)

				Connection.Close()
				sqlDA1 = Nothing
			Catch ex As Exception
				Throw New Exception(ex.Message.ToString & vbNewLine & ex.StackTrace.ToString)
			End Try

			Try
				' The datatable in which we will return
				dtWork.Columns.Add("Date", GetType(Date))
				dtWork.Columns.Add("UnitNum", GetType(String))
				dtWork.Columns.Add("DOW", GetType(String))
				dtWork.Columns.Add("DOM", GetType(Integer))
				dtWork.Columns.Add("WIM", GetType(Integer))
				dtWork.Columns.Add("Rank", GetType(Integer))
				dtWork.Columns.Add("RankWTD", GetType(Integer))
				dtWork.Columns.Add("Comparable", GetType(Integer))
				dtWork.Columns.Add("Unit_Close_Date", GetType(Date))

				' cnt fixes the column groups; element k lands at k+8, k+68 and k+128.
				Dim cnt As Integer = 60
				For i As Integer = 1 To cnt
					dtWork.Columns.Add("E" & i, GetType(Double))
				Next
				For i As Integer = 1 To cnt
					dtWork.Columns.Add("LY" & i, GetType(Double))
				Next
				For i As Integer = 1 To cnt
					dtWork.Columns.Add("MTD" & i, GetType(Double))
				Next
				' LYMTD1 follows the 180 value columns; the row array does not reach it, so it
				' starts as DBNull.
				dtWork.Columns.Add("LYMTD1", GetType(Double))

				Dim AggLYMTD1 As Double = 0.0
				Dim WIM As Integer = 1
				Dim newweek As Boolean = True
				Dim dayofweekstart As DayOfWeek
				Dim cdr As DataRow
				For Each dr As DataRow In dt.Rows
					' The upper limit 61 must match cnt, since the index arithmetic assumes IDs 1
					' to 60.
					If dr.Item("elementid") > 0 And dr.Item("elementid") < 61 Then
						' Upper bound 187 gives length 188, covering every column except LYMTD1.
						Dim newarray(cnt * 3 + 7) As Object 'DOM+DOW+Businessdate was inserted into Column 0,1, and 2 of this table.
						'Note: ByDefault,DIP calculated in Select statement, build HVE+DIP+WIM column in Getting Dimension Query

						newarray(0) = dr.Item("businessdate")
						newarray(1) = dr.Item("unit_number")
						newarray(2) = dr.Item("DOW")
						newarray(3) = CType(dr.Item("businessdate"), Date).Day
						newarray(4) = WIM
						newarray(5) = 0
						newarray(6) = 0

						If IsDate(dr.Item("unit_comp_date")) Then
							If CType(dr.Item("unit_comp_date"), Date) <= CType(dr.Item("businessdate"), Date) Then
								newarray(7) = 1
							Else
								newarray(7) = 0
							End If
						Else
							newarray(7) = 0
						End If
						If IsDate(dr.Item("unit_close_date")) Then
							newarray(8) = dr.Item("unit_close_date")
						End If
						'Initialize E+LY+MTD column with 0
						If newarray.Length > 9 Then
							For i As Integer = 9 To newarray.Length - 1
								newarray(i) = 0
							Next
						End If

						If dtWork.Rows.Count > 0 Then
							If Not dtWork.Rows.Item(dtWork.Rows.Count - 1).Item("UnitNum") = newarray(1) _
							Or Not dtWork.Rows.Item(dtWork.Rows.Count - 1).Item("Date") = newarray(0) Then
								dtWork.Rows.Add(newarray)
							End If
						Else
							dayofweekstart = CType(dr.Item("businessdate"), Date).DayOfWeek
							dtWork.Rows.Add(newarray)
						End If

						' Example: element 60 adds to columns 68, 128 and 188: E60, LY60 and
						' MTD60.
						If IsDBNull(dtWork.Rows.Item(dtWork.Rows.Count - 1).Item(CType(dr.Item("elementid"), Integer) + 8)) Then dtWork.Rows.Item(dtWork.Rows.Count - 1).Item(CType(dr.Item("elementid"), Integer) + 8) = 0
						If Not IsDBNull(dr.Item("elementid")) And Not IsDBNull(dr.Item("current")) Then cdr = dtWork.Rows.Item(dtWork.Rows.Count - 1) : cdr.Item(CType(dr.Item("elementid"), Integer) + 8) += CType(dr.Item("current"), Double)
						If IsDBNull(dtWork.Rows.Item(dtWork.Rows.Count - 1).Item(CType(dr.Item("elementid"), Integer) + 8 + cnt)) Then dtWork.Rows.Item(dtWork.Rows.Count - 1).Item(CType(dr.Item("elementid"), Integer) + 8 + cnt) = 0
						If Not IsDBNull(dr.Item("elementid")) And Not IsDBNull(dr.Item("LY")) Then cdr = dtWork.Rows.Item(dtWork.Rows.Count - 1) : cdr.Item(CType(dr.Item("elementid"), Integer) + 8 + cnt) += CType(dr.Item("LY"), Double)
						If IsDBNull(dtWork.Rows.Item(dtWork.Rows.Count - 1).Item(CType(dr.Item("elementid"), Integer) + 8 + cnt + cnt)) Then dtWork.Rows.Item(dtWork.Rows.Count - 1).Item(CType(dr.Item("elementid"), Integer) + 8 + cnt + cnt) = 0
						If Not IsDBNull(dr.Item("elementid")) And Not IsDBNull(dr.Item("ToDate")) Then cdr = dtWork.Rows.Item(dtWork.Rows.Count - 1) : cdr.Item(CType(dr.Item("elementid"), Integer) + 8 + cnt + cnt) += CType(dr.Item("ToDate"), Double)

						' Additional Rule to LYMTD1
						If IsDBNull(dtWork.Rows.Item(dtWork.Rows.Count - 1).Item("LYMTD1")) Then dtWork.Rows.Item(dtWork.Rows.Count - 1).Item("LYMTD1") = 0 : AggLYMTD1 = 0
						If Not IsDBNull(dr.Item("elementid")) And Not IsDBNull(dr.Item("ToDate")) Then
							If dr.Item("elementid") = 1 Then
								' Only element 1 feeds the running last-year total, matching the
								' ranking on E1 and MTD1 below.
								AggLYMTD1 = dt.Compute("SUM(LY)", "Unit_Number=" & "'" & dr.Item("unit_number") & "'" _
								 & " AND ElementID=" & CStr(1) & " AND businessdate <=" & "'" & dr.Item("businessdate") & "'")
								cdr = dtWork.Rows.Item(dtWork.Rows.Count - 1) : cdr.Item("LYMTD1") += AggLYMTD1
							End If
						End If

						If CType(dr.Item("businessdate"), Date).DayOfWeek = IIf(dayofweekstart > 0, dayofweekstart - 1, dayofweekstart - 1 + 7) And newweek Then
							WIM = WIM + 1
							newweek = False
						ElseIf CType(dr.Item("businessdate"), Date).DayOfWeek = dayofweekstart Then
							newweek = True
						End If

					End If
				Next
			Catch ex As Exception
				Throw New Exception(ex.Message.ToString & vbNewLine & ex.StackTrace.ToString)
			End Try

			' * * * * *   RANK   * * * * *

			Try
				Dim dv As New DataView(dtWork)
				Dim d As String = "1/1/1900"
				Dim r As Integer = 0
				'-- DAILY Ranking
				dv.Sort = "Date,E1 Desc,LY1 Desc" 'Rank Order

				' Ranks are numbered per date by E1 descending, then LY1 descending; each date
				' block restarts at 1.
				For Each dr As DataRowView In dv
					If dr("Date") = CDate(d) Then
						r += 1
						dr("Rank") = r
					Else
						r = 1
						dr("Rank") = r
						d = CStr(dr.Item("Date"))
					End If
				Next
				dv = Nothing
				' * * * * *   end RANK   * * * * * 

			Catch ex As Exception
				Throw New Exception("Daily Rank Failed" & vbNewLine & ex.Message.ToString & vbNewLine & ex.Source.ToString & vbNewLine & ex.StackTrace.ToString)
			End Try

			' * * * * *   Rank MTD   * * * * *

			Try
				Dim dv As New DataView(dtWork)
				Dim d As String = "1/1/1900"
				Dim r As Integer = 0
				' RankWTD orders each date by MTD1 descending, then by the running LYMTD1 total.
				dv.Sort = "Date,MTD1 Desc,LYMTD1 Desc" 'Rank Order

				For Each dr As DataRowView In dv
					If dr("Date") = CDate(d) Then
						r += 1
						dr("RankWTD") = r
					Else
						r = 1
						dr("RankWTD") = r
						d = CStr(dr.Item("Date"))
					End If
				Next
				dv = Nothing
				' * * * * *   end RANK   * * * * *  

			Catch ex As Exception
				Throw New Exception("MTD Rank Failed" & vbNewLine & ex.Message.ToString & vbNewLine & ex.Source.ToString & vbNewLine & ex.StackTrace.ToString)
			End Try

		Else
			Throw New Exception("Invalid Connection")
		End If

		Return dtWork

	End Function

	''' <summary>
	''' Pivots the elemental query into one row per date for element IDs 1 to 27. Unlike the other
	''' fixed-element builds, a date row is created for every source row, whatever its elementid.
	''' </summary>
	Public Function GetSalesProductivityLog(ByVal Connection As SqlClient.SqlConnection, ByVal Params As DSXParameterCollection) As DataTable

		Dim Args As SortedList = Me.GetArguments(Params)
		Dim dt As New DataTable
		Dim dtWork As New DataTable
		If Not Connection Is Nothing Then
			If Not Connection.State = ConnectionState.Open Then
				Connection.Open()
			End If
			Dim cmdtext As String = GetResourceText("Elemental_SQL.txt")
			'#Region " Get All Elements - SQL "

			'If Params contains an ElementID List, Get SQL substitue it with all elementIDs

			If Args("@STARTDATE") = "" Then
				If Not Args.Contains("@STARTDATE") Then
					Args.Add("@STARTDATE", Now.ToShortDateString.ToString())
				Else
					Args("@STARTDATE") = Now.ToShortDateString.ToString()
				End If
			End If
			If Args("@ENDDATE") = "" Then Args("@ENDDATE") = Args("@STARTDATE")

			If Not Args.Contains("@REPORTON") Then
				Args.Add("@REPORTON", "ALL")
			End If

			If Not Args.Contains("@REPORTTYPE") Then
				Args.Add("@REPORTTYPE", "ALL")
			End If
			Dim strSQL As String
			Dim sqlCommand1 As SqlClient.SqlCommand
			Dim sqlDA1 As SqlClient.SqlDataAdapter
			Try

				'' NOTE: RUN this IF.  Pass the parameters 
				strSQL = cmdtext.Replace("#STARTDATE#", CType(Args.Item("@STARTDATE"), Date).ToShortDateString) _
				 .Replace("#ENDDATE#", CType(Args.Item("@ENDDATE"), Date).ToShortDateString)
				strSQL = DoUnitReplacements(strSQL, IIf(Args.Contains("@REPORTTYPE"), CType(Args("@REPORTTYPE"), String), ""), IIf(Args.Contains("@REPORTON"), CType(Args("@REPORTON"), String), ""))

				sqlCommand1 = New SqlClient.SqlCommand(strSQL, Connection)
				sqlCommand1.CommandTimeout = 900
				sqlCommand1.Parameters.Add(New SqlClient.SqlParameter("@ReportOn", "" & Args("@REPORTON")))
				sqlDA1 = New SqlClient.SqlDataAdapter(sqlCommand1)
				sqlDA1.Fill(dt)

				Connection.Close()
				sqlCommand1 = Nothing
				sqlDA1 = Nothing
			Catch ex As Exception
				Throw New Exception(ex.Message.ToString & vbNewLine & ex.StackTrace.ToString & vbNewLine & ex.Source.ToString)
			End Try


			Try
				' The datatable in which we will return
				dtWork.Columns.Add("Date", GetType(Date))
				dtWork.Columns.Add("DOW", GetType(String))
				dtWork.Columns.Add("DOM", GetType(Integer))
				dtWork.Columns.Add("WIM", GetType(Integer))

				' 27 elements give E at columns 4 to 30, LY at 31 to 57 and MTD at 58 to 84.
				Dim cnt As Integer = 27
				' These columns are added without a type, so the DataTable stores them as strings;
				' zeros and sums end up as their text form.
				For i As Integer = 1 To cnt
					dtWork.Columns.Add("E" & i)
				Next
				For i As Integer = 1 To cnt
					dtWork.Columns.Add("LY" & i)
				Next
				For i As Integer = 1 To cnt
					dtWork.Columns.Add("MTD" & i)
				Next

				Dim WIM As Integer = 1
				Dim newweek As Boolean = True
				Dim dayofweekstart As DayOfWeek
				Dim cdr As DataRow
				For Each dr As DataRow In dt.Rows
					' Upper bound 84 gives length 85, matching the column count exactly.
					Dim newarray(cnt * 3 + 3) As Object 'DOM+DOW+Businessdate was inserted into Column 0,1, and 2 of this table.
					'Note: ByDefault,DIP calculated in Select statement, build HVE+DIP+WIM column in Getting Dimension Query

					newarray(0) = dr.Item("businessdate")
					newarray(1) = dr.Item("DOW")
					newarray(2) = CType(dr.Item("businessdate"), Date).Day
					newarray(3) = WIM

					'Initialize E+LY+MTD column with 0
					If newarray.Length > 4 Then
						For i As Integer = 4 To newarray.Length - 1
							newarray(i) = 0
						Next
					End If

					' Rows are created before the element range check, so a date whose rows all
					' fall outside 1 to 27 still appears, with all values zero.
					If dtWork.Rows.Count > 0 Then
						If dtWork.Rows.Item(dtWork.Rows.Count - 1).Item("Date") <> newarray(0) Then
							dtWork.Rows.Add(newarray)
						End If
					Else
						dayofweekstart = CType(dr.Item("businessdate"), Date).DayOfWeek
						dtWork.Rows.Add(newarray)
					End If

					' Only IDs 1 to 27 accumulate; element k maps to k+3, k+30 and k+57.
					If dr.Item("elementid") > 0 And dr.Item("elementid") < 28 Then
						' The 0.0# literal is a Double zero.
						If IsDBNull(dtWork.Rows.Item(dtWork.Rows.Count - 1).Item(CType(dr.Item("elementid"), Integer) + 3)) Then dtWork.Rows.Item(dtWork.Rows.Count - 1).Item(CType(dr.Item("elementid"), Integer) + 3) = 0.0#
						If Not IsDBNull(dr.Item("elementid")) And Not IsDBNull(dr.Item("current")) Then cdr = dtWork.Rows.Item(dtWork.Rows.Count - 1) : cdr.Item(CType(dr.Item("elementid"), Integer) + 3) += CType(dr.Item("current"), Double)
						If IsDBNull(dtWork.Rows.Item(dtWork.Rows.Count - 1).Item(CType(dr.Item("elementid"), Integer) + 3 + cnt)) Then dtWork.Rows.Item(dtWork.Rows.Count - 1).Item(CType(dr.Item("elementid"), Integer) + 3 + cnt) = 0.0#
						If Not IsDBNull(dr.Item("elementid")) And Not IsDBNull(dr.Item("LY")) Then cdr = dtWork.Rows.Item(dtWork.Rows.Count - 1) : cdr.Item(CType(dr.Item("elementid"), Integer) + 3 + cnt) += CType(dr.Item("LY"), Double)
						If IsDBNull(dtWork.Rows.Item(dtWork.Rows.Count - 1).Item(CType(dr.Item("elementid"), Integer) + 3 + cnt + cnt)) Then dtWork.Rows.Item(dtWork.Rows.Count - 1).Item(CType(dr.Item("elementid"), Integer) + 3 + cnt + cnt) = 0.0#
						If Not IsDBNull(dr.Item("elementid")) And Not IsDBNull(dr.Item("ToDate")) Then cdr = dtWork.Rows.Item(dtWork.Rows.Count - 1) : cdr.Item(CType(dr.Item("elementid"), Integer) + 3 + cnt + cnt) += CType(dr.Item("ToDate"), Double)
					End If

					' WIM advances even for rows outside the element range, since this check sits
					' outside the range test.
					If CType(dr.Item("businessdate"), Date).DayOfWeek = IIf(dayofweekstart > 0, dayofweekstart - 1, dayofweekstart - 1 + 7) And newweek Then
						WIM = WIM + 1
						newweek = False
					ElseIf CType(dr.Item("businessdate"), Date).DayOfWeek = dayofweekstart Then
						newweek = True
					End If

				Next

			Catch ex As Exception
				Throw New Exception(ex.Message.ToString & vbNewLine & ex.StackTrace.ToString & vbNewLine & ex.Source.ToString)
			End Try
			Return dtWork
		Else
			Throw New Exception("Invalid connection")
		End If

	End Function

	''' <summary>
	''' Builds a P&amp;L table from the layout query and fills WTD, PTD, LYPTD and Budget for each
	''' detail line from separate queries. The period bounds come from a fiscal lookup on the end
	''' date. It then reverses signs, applies add and subtract formulas between lines, and derives
	''' percentage columns. In summary mode only formula lines are returned.
	''' </summary>
	Public Function GetSRCPNLReport(ByVal Connection As SqlClient.SqlConnection, ByVal Params As DSXParameterCollection) As DataTable
		Dim formatsql As String, budgetsql As String, fsql As String
		Dim daterangesql As String
		Dim Args As SortedList = Me.GetArguments(Params)
		Dim dtD As DataTable
		Dim dtBudget As DataTable
		Dim dtWTD As DataTable
		Dim dtLYPTD As DataTable
		Dim dtPTD As DataTable
		Dim dtFiscal As DataTable
		' Report layout 1 is used when @REPORTID is absent.
		Dim ReportID As Integer = IIf(Args.Contains("@REPORTID"), Args("@REPORTID"), 1)
		dtD = New DataTable
		dtBudget = New DataTable
		dtWTD = New DataTable
		dtPTD = New DataTable
		dtLYPTD = New DataTable
		dtFiscal = New DataTable

		If Not Connection Is Nothing Then
			If Not Connection.State = ConnectionState.Open Then
				Connection.Open()
			End If

			' The layout SQL is redirected to the tblGLReportDetailLayout1 table by a text
			' replacement, so it depends on that exact FROM clause appearing in the resource.
			formatsql = GetResourceText("PNLFormat_SQL.txt")
			formatsql = formatsql.Replace("FROM dbo.tblGLReportDetailLayout as Layout", "FROM dbo.tblGLReportDetailLayout1 as Layout")
			' All four SQL texts are loaded before any query runs, so a missing resource fails
			' before the database is touched.
			budgetsql = GetResourceText("PNLBudget_SQL.txt")
			fsql = GetResourceText("PNLFiscal_SQL.txt")
			daterangesql = GetResourceText("PNLDateRange_SQL.txt")

			' Only the start and end dates get defaults here; @REPORTON and @REPORTTYPE may be
			' absent, and the IIf calls below then pass "".
			If Args("@STARTDATE") = "" Then
				If Not Args.Contains("@STARTDATE") Then
					Args.Add("@STARTDATE", Now.ToShortDateString.ToString())
				Else
					Args("@STARTDATE") = Now.ToShortDateString.ToString()
				End If
			End If
			If Args("@ENDDATE") = "" Then Args("@ENDDATE") = Args("@STARTDATE")

			Dim fsqlText As String
			fsqlText = ""

			Dim fsqlCommand As SqlClient.SqlCommand
			Dim fsqlDA As SqlClient.SqlDataAdapter
			Try
				' The fiscal lookup is keyed on the end date only; its first row supplies every
				' period bound used below.
				fsqlText = fsql.Replace("#DATETOPROC#", CType(Args.Item("@ENDDATE"), Date).ToShortDateString)
				fsqlCommand = New SqlClient.SqlCommand(fsqlText, Connection)
				fsqlCommand.CommandTimeout = 900
				fsqlDA = New SqlClient.SqlDataAdapter(fsqlCommand)
				' Row 0 of dtFiscal is read without a count check, so an empty fiscal result
				' throws in the next steps and is reported by the catch.
				fsqlDA.Fill(dtFiscal)

				Dim cmd As String

				' The layout query covers the requested dates and supplies DateTotal for each line
				' plus the columns filled in below.
				cmd = formatsql.Replace("#STARTDATE#", CType(Args.Item("@STARTDATE"), Date).ToShortDateString) _
				 .Replace("#ENDDATE#", CType(Args.Item("@ENDDATE"), Date).ToShortDateString) _
				 .Replace("#REPORTID#", CStr(ReportID))
				' The unit scope is applied identically to every query in this method, so all
				' totals cover the same units.
				cmd = DoUnitReplacements(cmd, IIf(Args.Contains("@REPORTTYPE"), CType(Args("@REPORTTYPE"), String), ""), IIf(Args.Contains("@REPORTON"), CType(Args("@REPORTON"), String), ""))
				Dim sqlCommand1 As SqlClient.SqlCommand = New SqlClient.SqlCommand(cmd, Connection)
				sqlCommand1.CommandTimeout = 900
				sqlCommand1.Parameters.Add(New SqlClient.SqlParameter("@ReportOn", "" & Args("@REPORTON")))
				Dim sqlDA1 As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter(sqlCommand1)
				sqlDA1.Fill(dtD)

				' The budget is looked up by fiscal year and period rather than by date range.
				cmd = budgetsql.Replace("#FISCALYEAR#", CType(dtFiscal.Rows(0).Item("FiscalYear"), String)) _
				.Replace("#FISCALPERIOD#", CType(dtFiscal.Rows(0).Item("FiscalPeriod"), String))
				cmd = DoUnitReplacements(cmd, IIf(Args.Contains("@REPORTTYPE"), CType(Args("@REPORTTYPE"), String), ""), IIf(Args.Contains("@REPORTON"), CType(Args("@REPORTON"), String), ""))

				sqlCommand1 = New SqlClient.SqlCommand(cmd, Connection)
				sqlCommand1.CommandTimeout = 900
				sqlCommand1.Parameters.Add(New SqlClient.SqlParameter("@ReportOn", "" & Args("@REPORTON")))
				sqlDA1 = New SqlClient.SqlDataAdapter(sqlCommand1)
				sqlDA1.Fill(dtBudget)

				' Week to date runs from the fiscal week's first day to the processing date.
				cmd = daterangesql.Replace("#STARTDATE#", CType(dtFiscal.Rows(0).Item("FirstDayOfWeek"), Date).ToShortDateString) _
				 .Replace("#ENDDATE#", CType(dtFiscal.Rows(0).Item("DateToProc"), Date).ToShortDateString)
				cmd = DoUnitReplacements(cmd, IIf(Args.Contains("@REPORTTYPE"), CType(Args("@REPORTTYPE"), String), ""), IIf(Args.Contains("@REPORTON"), CType(Args("@REPORTON"), String), ""))

				sqlCommand1 = New SqlClient.SqlCommand(cmd, Connection)
				sqlCommand1.CommandTimeout = 900
				sqlCommand1.Parameters.Add(New SqlClient.SqlParameter("@ReportOn", "" & Args("@REPORTON")))
				sqlDA1 = New SqlClient.SqlDataAdapter(sqlCommand1)
				sqlDA1.Fill(dtWTD)

				' Period to date runs from the fiscal period's first day to the processing date.
				cmd = daterangesql.Replace("#STARTDATE#", CType(dtFiscal.Rows(0).Item("FirstDayOfPeriod"), Date).ToShortDateString) _
				 .Replace("#ENDDATE#", CType(dtFiscal.Rows(0).Item("DateToProc"), Date).ToShortDateString)
				cmd = DoUnitReplacements(cmd, IIf(Args.Contains("@REPORTTYPE"), CType(Args("@REPORTTYPE"), String), ""), IIf(Args.Contains("@REPORTON"), CType(Args("@REPORTON"), String), ""))

				sqlCommand1 = New SqlClient.SqlCommand(cmd, Connection)
				sqlCommand1.CommandTimeout = 900
				sqlCommand1.Parameters.Add(New SqlClient.SqlParameter("@ReportOn", "" & Args("@REPORTON")))
				sqlDA1 = New SqlClient.SqlDataAdapter(sqlCommand1)
				sqlDA1.Fill(dtPTD)

				' A last-year processing date of 1/1/1900 means no comparable period exists. The
				' LY query is then skipped, dtLYPTD stays empty, and LYPTD keeps whatever the
				' layout query returned.
				If CType(dtFiscal.Rows(0).Item("DateToProcLY"), Date) <> CDate("1/1/1900") Then
					cmd = daterangesql.Replace("#STARTDATE#", CType(dtFiscal.Rows(0).Item("FirstDayOfPeriodLY"), Date).ToShortDateString) _
					 .Replace("#ENDDATE#", CType(dtFiscal.Rows(0).Item("DateToProcLY"), Date).ToShortDateString)
					cmd = DoUnitReplacements(cmd, IIf(Args.Contains("@REPORTTYPE"), CType(Args("@REPORTTYPE"), String), ""), IIf(Args.Contains("@REPORTON"), CType(Args("@REPORTON"), String), ""))

					sqlCommand1 = New SqlClient.SqlCommand(cmd, Connection)
					sqlCommand1.CommandTimeout = 900
					sqlCommand1.Parameters.Add(New SqlClient.SqlParameter("@ReportOn", "" & Args("@REPORTON")))
					sqlDA1 = New SqlClient.SqlDataAdapter(sqlCommand1)
					sqlDA1.Fill(dtLYPTD)
				End If
				' All database work is finished here; the rest of the method manipulates dtD in
				' memory.
				Connection.Close()
				sqlCommand1 = Nothing
				sqlDA1 = Nothing
			Catch ex As Exception
				Throw New Exception(ex.Message.ToString & vbNewLine & ex.StackTrace.ToString & vbNewLine & ex.Source.ToString)
			End Try

			Try
				Dim ind As Integer = 0
				For Each row As DataRow In dtD.Rows
					' Rows with DetailID 0 are left as the layout query returned them; they are
					' the rows that formulas fill below.
					If row.Item("DetailID") <> 0 Then
						Try
							' ind follows the enumeration position, so dtD.Rows(ind) is the
							' current row. A missing match makes (0) throw, which the empty Catch
							' absorbs, leaving the layout value.
							dtD.Rows(ind).Item("WTD") = dtWTD.Select("DetailID=" & row.Item("DetailID"))(0).Item("DateTotal")
						Catch

						End Try
						Try
							' The same lookup pattern fills PTD, LYPTD and Budget, each from the
							' DateTotal column of its own result.
							dtD.Rows(ind).Item("PTD") = dtPTD.Select("DetailID=" & row.Item("DetailID"))(0).Item("DateTotal")
						Catch

						End Try

						Try
							dtD.Rows(ind).Item("LYPTD") = dtLYPTD.Select("DetailID=" & row.Item("DetailID"))(0).Item("DateTotal")
						Catch

						End Try

						Try
							dtD.Rows(ind).Item("Budget") = dtBudget.Select("DetailID=" & row.Item("DetailID"))(0).Item("DateTotal")
						Catch

						End Try
					End If
					ind += 1

				Next

				Dim lastFilter As String = ""

				Try
					'Fix ReverseSign
					ind = 0
					' Sign reversal runs before the formulas, so the additions and subtractions
					' combine values whose signs are already corrected.
					For Each row As DataRow In dtD.Rows
						' All five measures of a flagged row are negated together so they stay
						' comparable.
						If row.Item("ReverseSign") = True Then
							dtD.Rows(ind).Item("DateTotal") *= -1
							dtD.Rows(ind).Item("WTD") *= -1
							dtD.Rows(ind).Item("PTD") *= -1
							dtD.Rows(ind).Item("LYPTD") *= -1
							dtD.Rows(ind).Item("Budget") *= -1
						End If
						ind += 1
					Next


					ind = 0
					Dim selectSQL As String = ""
					' Rows are processed top to bottom and write into dtD immediately. A formula
					' that refers to a row above sees that row's finished value, while a row below
					' is seen before its own formula runs.
					For Each row As DataRow In dtD.Rows
						selectSQL = ""
						' The add list is comma-separated IDs. CalcReportAmt makes them match
						' ReportID, otherwise CalcDetailAmt makes them match DetailID.
						If Not IsDBNull(row.Item("AddIDs")) AndAlso row.Item("AddIDs") <> "" Then
							' Each ID is spliced into the filter as is, so list entries must be
							' plain numbers.
							Dim addlist() As String = CStr(row.Item("AddIDs")).Split(",")
							For Each item As String In addlist
								If row.Item("CalcReportAmt") = True Then
									selectSQL += "ReportID=" & item & " OR "
								ElseIf row.Item("CalcDetailAmt") = True Then
									selectSQL += "DetailID=" & item & " OR "
								End If
							Next
							' Dropping the last three characters removes the trailing "OR ".
							' Example: "3,7" builds "ReportID=3 OR ReportID=7 OR " and becomes
							' "ReportID=3 OR ReportID=7 ".
							selectSQL = selectSQL.Substring(0, selectSQL.Length - 3)
							lastFilter = "Add:" & selectSQL
							Dim drd As DataRow
							' Every matching row contributes all five measures to the current row.
							For Each drd In dtD.Select(selectSQL)
								dtD.Rows(ind).Item("DateTotal") += drd.Item("DateTotal")
								dtD.Rows(ind).Item("WTD") += drd.Item("WTD")
								dtD.Rows(ind).Item("PTD") += drd.Item("PTD")
								dtD.Rows(ind).Item("LYPTD") += drd.Item("LYPTD")
								dtD.Rows(ind).Item("Budget") += drd.Item("Budget")
							Next
						End If
						selectSQL = ""
						' Subtraction follows the same rules as addition and runs after it, on the
						' already-added totals.
						If Not IsDBNull(row.Item("SubtractIDs")) AndAlso row.Item("SubtractIDs") <> "" Then
							Dim sublist() As String = CStr(row.Item("SubtractIDs")).Split(",")
							For Each item As String In sublist
								If row.Item("CalcReportAmt") = True Then
									selectSQL += "ReportID=" & item & " OR "
								ElseIf row.Item("CalcDetailAmt") = True Then
									selectSQL += "DetailID=" & item & " OR "
								End If
							Next
							' The same trim removes the trailing "OR " from the subtraction
							' filter.
							selectSQL = selectSQL.Substring(0, selectSQL.Length - 3)
							lastFilter = "Subtract:" & selectSQL
							Dim drd As DataRow
							For Each drd In dtD.Select(selectSQL)
								dtD.Rows(ind).Item("DateTotal") -= drd.Item("DateTotal")
								dtD.Rows(ind).Item("WTD") -= drd.Item("WTD")
								dtD.Rows(ind).Item("PTD") -= drd.Item("PTD")
								dtD.Rows(ind).Item("LYPTD") -= drd.Item("LYPTD")
								dtD.Rows(ind).Item("Budget") -= drd.Item("Budget")
							Next
						End If

						ind += 1
					Next
				Catch ex As Exception
					Throw New Exception(ex.Message.ToString & vbNewLine & ex.StackTrace.ToString & vbNewLine & ex.Source.ToString)
				End Try

				' Percentages are stored as Single values and start as DBNull.
				dtD.Columns.Add("DateTotalPerc", GetType(Single))
				dtD.Columns.Add("WTDPerc", GetType(Single))
				dtD.Columns.Add("PTDPerc", GetType(Single))
				dtD.Columns.Add("LYPTDPerc", GetType(Single))
				dtD.Columns.Add("BudgetPerc", GetType(Single))

				Dim cnt As Integer = 0
				For Each row As DataRow In dtD.Rows
					' Each percentage divides the row's measure by the same measure on the first
					' row whose ReportID equals PercDivReportID. Example: a DateTotal of 250 over
					' 1000 gives 0.25.
					If row.Item("PercDivReportID") <> 0 Then
						' With no row matching the divisor ID, all five percentages stay DBNull.
						If dtD.Select("ReportID=" & row.Item("PercDivReportID")).Length > 0 Then
							' A zero divisor skips only that measure, leaving its percentage
							' DBNull while the others are still computed.
							If dtD.Select("ReportID=" & row.Item("PercDivReportID"))(0).Item("DateTotal") <> 0 Then
								dtD.Rows(cnt).Item("DateTotalPerc") = (dtD.Rows(cnt).Item("DateTotal") / dtD.Select("ReportID=" & row.Item("PercDivReportID"))(0).Item("DateTotal"))
							End If
							If dtD.Select("ReportID=" & row.Item("PercDivReportID"))(0).Item("WTD") <> 0 Then
								dtD.Rows(cnt).Item("WTDPerc") = (dtD.Rows(cnt).Item("WTD") / dtD.Select("ReportID=" & row.Item("PercDivReportID"))(0).Item("WTD"))
							End If
							If dtD.Select("ReportID=" & row.Item("PercDivReportID"))(0).Item("PTD") <> 0 Then
								dtD.Rows(cnt).Item("PTDPerc") = (dtD.Rows(cnt).Item("PTD") / dtD.Select("ReportID=" & row.Item("PercDivReportID"))(0).Item("PTD"))
							End If
							If dtD.Select("ReportID=" & row.Item("PercDivReportID"))(0).Item("LYPTD") <> 0 Then
								dtD.Rows(cnt).Item("LYPTDPerc") = (dtD.Rows(cnt).Item("LYPTD") / dtD.Select("ReportID=" & row.Item("PercDivReportID"))(0).Item("LYPTD"))
							End If
							If dtD.Select("ReportID=" & row.Item("PercDivReportID"))(0).Item("Budget") <> 0 Then
								dtD.Rows(cnt).Item("BudgetPerc") = (dtD.Rows(cnt).Item("Budget") / dtD.Select("ReportID=" & row.Item("PercDivReportID"))(0).Item("Budget"))
							End If
						End If
					Else
						' Rows without a divisor get explicit zeros rather than DBNull.
						dtD.Rows(cnt).Item("DateTotalPerc") = 0
						dtD.Rows(cnt).Item("WTDPerc") = 0
						dtD.Rows(cnt).Item("PTDPerc") = 0
						dtD.Rows(cnt).Item("LYPTDPerc") = 0
						dtD.Rows(cnt).Item("BudgetPerc") = 0
					End If
					cnt += 1
				Next

				' "summary", in any letter case, keeps only formula rows; every row with both calc
				' flags 0 is removed.
				If Args.Contains("@REPORTDETAIL") AndAlso CType(Args("@REPORTDETAIL"), String).ToLower = "summary" Then
					Dim drcd As DataRow
					' Select returns a separate array, so removing rows while looping over it does
					' not disturb the loop.
					For Each drcd In dtD.Select("CalcDetailAmt = 0 AND CalcReportAmt=0")
						dtD.Rows.Remove(drcd)
					Next
				End If
			Catch ex As Exception
				Throw New Exception(ex.Message.ToString & vbNewLine & ex.StackTrace.ToString & vbNewLine & ex.Source.ToString)
			End Try

		Else

			Throw New Exception("Invalid connection")

		End If

		' Percentages and formulas are computed before the summary filter, so removed detail rows
		' still contribute to the remaining totals.
		Return dtD

	End Function

	''' <summary>
	''' A reduced P&amp;L that fills a last-year single-day column (LY) in place of WTD, along with
	''' PTD and LYPTD. It then applies the same sign, formula and percentage rules, and removes rows
	''' flagged HideDetail.
	''' </summary>
	Public Function GetSRCPNLMiniReport(ByVal Connection As SqlClient.SqlConnection, ByVal Params As DSXParameterCollection) As DataTable
		Dim formatsql As String, budgetsql As String, fsql As String
		Dim daterangesql As String
		Dim Args As SortedList = Me.GetArguments(Params)
		Dim dtD As DataTable
		Dim dtBudget As DataTable
		Dim dtLYDay As DataTable
		Dim dtLYPTD As DataTable
		Dim dtPTD As DataTable
		Dim dtFiscal As DataTable
		' @REPORTID defaults to layout 1, as in the full report.
		Dim ReportID As Integer = IIf(Args.Contains("@REPORTID"), Args("@REPORTID"), 1)
		dtD = New DataTable
		dtBudget = New DataTable
		dtLYDay = New DataTable
		dtPTD = New DataTable
		dtLYPTD = New DataTable
		dtFiscal = New DataTable

		If Not Connection Is Nothing Then
			If Not Connection.State = ConnectionState.Open Then
				Connection.Open()
			End If

			' The mini layout SQL is a separate resource from the full report's layout.
			formatsql = GetResourceText("PNLMiniFormat_SQL.txt")

			budgetsql = GetResourceText("PNLBudget_SQL.txt")

			fsql = GetResourceText("PNLFiscal_SQL.txt")

			daterangesql = GetResourceText("PNLDateRange_SQL.txt")

			If Args("@STARTDATE") = "" Then
				If Not Args.Contains("@STARTDATE") Then
					Args.Add("@STARTDATE", Now.ToShortDateString.ToString())
				Else
					Args("@STARTDATE") = Now.ToShortDateString.ToString()
				End If
			End If
			If Args("@ENDDATE") = "" Then Args("@ENDDATE") = Args("@STARTDATE")

			Dim fsqlText As String
			fsqlText = ""

			Dim fsqlCommand As SqlClient.SqlCommand
			Dim fsqlDA As SqlClient.SqlDataAdapter
			Try
				' As in the full report, row 0 of the fiscal lookup on the end date supplies every
				' date bound below.
				fsqlText = fsql.Replace("#DATETOPROC#", CType(Args.Item("@ENDDATE"), Date).ToShortDateString)
				fsqlCommand = New SqlClient.SqlCommand(fsqlText, Connection)
				fsqlCommand.CommandTimeout = 900
				fsqlDA = New SqlClient.SqlDataAdapter(fsqlCommand)
				fsqlDA.Fill(dtFiscal)

				Dim cmd As String

				' Renaming "WTD = 0," to "[LY] = 0," makes the layout produce an LY column, which
				' is filled below from the last-year single-day query.
				cmd = formatsql.Replace("#STARTDATE#", CType(Args.Item("@STARTDATE"), Date).ToShortDateString) _
				 .Replace("#ENDDATE#", CType(Args.Item("@ENDDATE"), Date).ToShortDateString) _
				 .Replace("#REPORTID#", CStr(ReportID)) _
				.Replace("WTD = 0,", "[LY] = 0,")
				cmd = DoUnitReplacements(cmd, IIf(Args.Contains("@REPORTTYPE"), CType(Args("@REPORTTYPE"), String), ""), IIf(Args.Contains("@REPORTON"), CType(Args("@REPORTON"), String), ""))
				Dim sqlCommand1 As SqlClient.SqlCommand = New SqlClient.SqlCommand(cmd, Connection)
				sqlCommand1.CommandTimeout = 900
				sqlCommand1.Parameters.Add(New SqlClient.SqlParameter("@ReportOn", "" & Args("@REPORTON")))
				Dim sqlDA1 As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter(sqlCommand1)
				sqlDA1.Fill(dtD)

				' Period to date runs from the fiscal period's first day to the processing date.
				cmd = daterangesql.Replace("#STARTDATE#", CType(dtFiscal.Rows(0).Item("FirstDayOfPeriod"), Date).ToShortDateString) _
				 .Replace("#ENDDATE#", CType(dtFiscal.Rows(0).Item("DateToProc"), Date).ToShortDateString)
				cmd = DoUnitReplacements(cmd, IIf(Args.Contains("@REPORTTYPE"), CType(Args("@REPORTTYPE"), String), ""), IIf(Args.Contains("@REPORTON"), CType(Args("@REPORTON"), String), ""))

				sqlCommand1 = New SqlClient.SqlCommand(cmd, Connection)
				sqlCommand1.CommandTimeout = 900
				sqlCommand1.Parameters.Add(New SqlClient.SqlParameter("@ReportOn", "" & Args("@REPORTON")))
				sqlDA1 = New SqlClient.SqlDataAdapter(sqlCommand1)
				sqlDA1.Fill(dtPTD)

				' With a 1/1/1900 last-year date, both last-year queries are skipped and the LY
				' and LYPTD lookups find nothing.
				If CType(dtFiscal.Rows(0).Item("DateToProcLY"), Date) <> CDate("1/1/1900") Then
					cmd = daterangesql.Replace("#STARTDATE#", CType(dtFiscal.Rows(0).Item("FirstDayOfPeriodLY"), Date).ToShortDateString) _
					 .Replace("#ENDDATE#", CType(dtFiscal.Rows(0).Item("DateToProcLY"), Date).ToShortDateString)
					cmd = DoUnitReplacements(cmd, IIf(Args.Contains("@REPORTTYPE"), CType(Args("@REPORTTYPE"), String), ""), IIf(Args.Contains("@REPORTON"), CType(Args("@REPORTON"), String), ""))

					sqlCommand1 = New SqlClient.SqlCommand(cmd, Connection)
					sqlCommand1.CommandTimeout = 900
					sqlCommand1.Parameters.Add(New SqlClient.SqlParameter("@ReportOn", "" & Args("@REPORTON")))
					sqlDA1 = New SqlClient.SqlDataAdapter(sqlCommand1)
					sqlDA1.Fill(dtLYPTD)

					' Start and end are both the last-year processing date, so this range covers
					' exactly one day.
					cmd = daterangesql.Replace("#STARTDATE#", CType(dtFiscal.Rows(0).Item("DateToProcLY"), Date).ToShortDateString) _
						.Replace("#ENDDATE#", CType(dtFiscal.Rows(0).Item("DateToProcLY"), Date).ToShortDateString)
					cmd = DoUnitReplacements(cmd, IIf(Args.Contains("@REPORTTYPE"), CType(Args("@REPORTTYPE"), String), ""), IIf(Args.Contains("@REPORTON"), CType(Args("@REPORTON"), String), ""))

					sqlCommand1 = New SqlClient.SqlCommand(cmd, Connection)
					sqlCommand1.CommandTimeout = 900
					sqlCommand1.Parameters.Add(New SqlClient.SqlParameter("@ReportOn", "" & Args("@REPORTON")))
					sqlDA1 = New SqlClient.SqlDataAdapter(sqlCommand1)
					sqlDA1.Fill(dtLYDay)
				End If


				' The connection closes after the last query; the rest works in memory.
				Connection.Close()
				sqlCommand1 = Nothing
				sqlDA1 = Nothing
			Catch ex As Exception
				Throw New Exception(ex.Message.ToString & vbNewLine & ex.StackTrace.ToString & vbNewLine & ex.Source.ToString)
			End Try

			' Untyped, so the column holds the last-year date as text.
			dtD.Columns.Add("DateLY")

			Try
				Dim ind As Integer = 0
				' Same lookup pattern as the full report: detail rows take DateTotal from each
				' period table, and missing matches leave the layout value.
				For Each row As DataRow In dtD.Rows
					If row.Item("DetailID") <> 0 Then
						Try
							' LY comes from the one-day last-year query, filling the column
							' created by the WTD replacement above.
							dtD.Rows(ind).Item("LY") = dtLYDay.Select("DetailID=" & row.Item("DetailID"))(0).Item("DateTotal")
						Catch

						End Try
						Try
							dtD.Rows(ind).Item("PTD") = dtPTD.Select("DetailID=" & row.Item("DetailID"))(0).Item("DateTotal")
						Catch

						End Try

						Try
							dtD.Rows(ind).Item("LYPTD") = dtLYPTD.Select("DetailID=" & row.Item("DetailID"))(0).Item("DateTotal")
						Catch

						End Try
					End If
					' Every row, formula rows included, carries the last-year date as short date
					' text. This reads dtFiscal row 0 even when the last-year queries were
					' skipped.
					dtD.Rows(ind).Item("DateLY") = CType(dtFiscal.Rows(0).Item("DateToProcLY"), Date).ToShortDateString
					ind += 1
				Next

				Dim lastFilter As String = ""

				Try
					'Fix ReverseSign
					ind = 0
					' Sign reversal here covers the four measures this report carries, and runs
					' before the formulas as in the full report.
					For Each row As DataRow In dtD.Rows
						If row.Item("ReverseSign") = True Then
							dtD.Rows(ind).Item("DateTotal") *= -1
							dtD.Rows(ind).Item("LY") *= -1
							dtD.Rows(ind).Item("PTD") *= -1
							dtD.Rows(ind).Item("LYPTD") *= -1
						End If
						ind += 1
					Next


					ind = 0
					Dim selectSQL As String = ""
					' Formulas run top to bottom with the same ReportID/DetailID choice and
					' trailing "OR " trim as the full report, updating rows in place.
					For Each row As DataRow In dtD.Rows
						selectSQL = ""
						If Not IsDBNull(row.Item("AddIDs")) AndAlso row.Item("AddIDs") <> "" Then
							Dim addlist() As String = CStr(row.Item("AddIDs")).Split(",")
							For Each item As String In addlist
								If row.Item("CalcReportAmt") = True Then
									selectSQL += "ReportID=" & item & " OR "
								ElseIf row.Item("CalcDetailAmt") = True Then
									selectSQL += "DetailID=" & item & " OR "
								End If
							Next
							selectSQL = selectSQL.Substring(0, selectSQL.Length - 3)
							lastFilter = "Add:" & selectSQL
							Dim drd As DataRow
							' Each matching row adds its four measures to the current row.
							For Each drd In dtD.Select(selectSQL)
								dtD.Rows(ind).Item("DateTotal") += drd.Item("DateTotal")
								dtD.Rows(ind).Item("LY") += drd.Item("LY")
								dtD.Rows(ind).Item("PTD") += drd.Item("PTD")
								dtD.Rows(ind).Item("LYPTD") += drd.Item("LYPTD")
							Next
						End If
						selectSQL = ""
						If Not IsDBNull(row.Item("SubtractIDs")) AndAlso row.Item("SubtractIDs") <> "" Then
							Dim sublist() As String = CStr(row.Item("SubtractIDs")).Split(",")
							For Each item As String In sublist
								If row.Item("CalcReportAmt") = True Then
									selectSQL += "ReportID=" & item & " OR "
								ElseIf row.Item("CalcDetailAmt") = True Then
									selectSQL += "DetailID=" & item & " OR "
								End If
							Next
							selectSQL = selectSQL.Substring(0, selectSQL.Length - 3)
							lastFilter = "Subtract:" & selectSQL
							Dim drd As DataRow
							For Each drd In dtD.Select(selectSQL)
								dtD.Rows(ind).Item("DateTotal") -= drd.Item("DateTotal")
								dtD.Rows(ind).Item("LY") -= drd.Item("LY")
								dtD.Rows(ind).Item("PTD") -= drd.Item("PTD")
								dtD.Rows(ind).Item("LYPTD") -= drd.Item("LYPTD")
							Next
						End If

						ind += 1
					Next
				Catch ex As Exception
					Throw New Exception(ex.Message.ToString & vbNewLine & ex.StackTrace.ToString & vbNewLine & ex.Source.ToString)
				End Try


				' Only period percentages are derived here; there is no DateTotal or Budget
				' percentage.
				dtD.Columns.Add("PTDPerc", GetType(Single))
				dtD.Columns.Add("LYPTDPerc", GetType(Single))
				Dim cnt As Integer = 0
				For Each row As DataRow In dtD.Rows
					' A zero divisor ID gives explicit zeros; a missing divisor row or a zero
					' divisor value leaves the percentage DBNull.
					If row.Item("PercDivReportID") <> 0 Then
						If dtD.Select("ReportID=" & row.Item("PercDivReportID")).Length > 0 Then
							If dtD.Select("ReportID=" & row.Item("PercDivReportID"))(0).Item("PTD") <> 0 Then
								dtD.Rows(cnt).Item("PTDPerc") = (dtD.Rows(cnt).Item("PTD") / dtD.Select("ReportID=" & row.Item("PercDivReportID"))(0).Item("PTD"))
							End If
							If dtD.Select("ReportID=" & row.Item("PercDivReportID"))(0).Item("LYPTD") <> 0 Then
								dtD.Rows(cnt).Item("LYPTDPerc") = (dtD.Rows(cnt).Item("LYPTD") / dtD.Select("ReportID=" & row.Item("PercDivReportID"))(0).Item("LYPTD"))
							End If
						End If
					Else
						dtD.Rows(cnt).Item("PTDPerc") = 0
						dtD.Rows(cnt).Item("LYPTDPerc") = 0
					End If
					cnt += 1
				Next
				' Hidden rows are removed last, after formulas and percentages, so they can still
				' feed totals on visible rows.
				Dim drcd As DataRow
				' Select returns an array, so removing rows inside the loop does not disturb it.
				For Each drcd In dtD.Select("HideDetail=1")
					dtD.Rows.Remove(drcd)
				Next
			Catch ex As Exception
				Throw New Exception(ex.Message.ToString & vbNewLine & ex.StackTrace.ToString & vbNewLine & ex.Source.ToString)
			End Try
		Else
			Throw New Exception("Invalid connection")
		End If

		Return dtD

	End Function

	Shared Function GetArguments(ByVal Params As DSXParameterCollection) As SortedList

		' A SortedList keeps keys in sorted order, which sets the iteration order seen by
		' TestMethod and Dim_Unit.
		Dim output As New SortedList
		Dim name As String
		For Each name In Params.Keys

			' The check avoids the error Add raises on an existing key, turning a duplicate into
			' an overwrite.
			If Not output.Contains(name) Then
				output.Add(name, Params.Item(name))
			Else
				output.Item(name) = Params.Item(name)
			End If
		Next

		Return output

	End Function

	'#Region " Local "

	' MACRO to Select and Return an array of strings
	Private Function SelectDistinctElementToString(ByVal sourceTable As DataTable, ByVal fieldName As String) As String()
		' Returns the distinct non-null values of one column as strings, in sorted order. Sorting
		' first means equal values are adjacent, so comparing each value with the last one kept is
		' enough. Example: 3, 1, 3, 2 gives {"1","2","3"}.
		Dim values As New ArrayList
		Dim lastValue As Object = Nothing

		' An empty filter selects every row; the second argument sorts them by the field.
		For Each Row As DataRow In sourceTable.Select("", fieldName)

			' The first row always passes because lastValue starts as Nothing.
			Dim test As Boolean = lastValue Is Nothing
			If ((test) _
			 Or Not ColumnEqual(lastValue, Row(fieldName))) Then
				lastValue = Row(fieldName)

				' DBNull values update lastValue but are never added, so nulls do not appear in
				' the result.
				If Not ((lastValue Is Nothing) Or (lastValue Is DBNull.Value)) Then
					values.Add(Convert.ToString(lastValue))
				End If
			End If
		Next

		' The ArrayList is converted to a typed String array for the caller's indexing.
		Return values.ToArray(System.Type.GetType("System.String"))
	End Function


	''' <summary>
	''' Equality test used to collapse runs of equal sorted values: two DBNulls count as equal, and
	''' one DBNull never equals a value.
	''' </summary>
	Private Function ColumnEqual(ByRef A As Object, ByRef B As Object) As Boolean

		' Compares two values to see if they are equal. 
		' Also compares DBNULL.Value.
		' Note: If your DataTable contains object fields, you then should make 
		' sure that this function suits your needs.

		If A Is DBNull.Value And B Is DBNull.Value Then
			' Both are DBNull.Value.
			Return True
		End If
		' Reaching this point with either side DBNull means exactly one is null, because the
		' both-null case already returned.
		If A Is DBNull.Value Or B Is DBNull.Value Then
			' Only one is DBNull.Value.
			Return False
		End If
		' Both values are plain Objects here, so Visual Basic compares them by their runtime
		' types.
		Return (A = B)  ' Value type standard comparison
	End Function

	''' <summary>
	''' Reads an embedded SQL resource as text. The name must exactly match a resource under the
	''' CyvoFen.DataExtension.Reports prefix; otherwise the stream is Nothing, the reader
	''' constructor throws, and the error is rethrown with the file name.
	''' </summary>
	Private Function GetResourceText(ByVal FileName As String) As String
		Dim sr As IO.StreamReader
		Try
			' The prefix and file name together form the manifest resource name, so renaming or
			' moving a resource file changes the name this lookup needs.
			sr = New IO.StreamReader(Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("CyvoFen.DataExtension.Reports." & FileName))
			Dim sqlString As String = sr.ReadToEnd
			sr.Close()
			Return sqlString
		Catch ex As Exception
			' The original exception is kept as the inner exception for diagnosis.
			Throw New Exception("Unable to read the resource " & FileName, ex)
		Finally
			sr = Nothing
		End Try
	End Function
	' Legacy Units SQL Report Replacements
	Private Function DoUnitReplacements(ByVal SQL As String, ByVal ReportType As String, ByVal ReportOn As String) As String
		' Scopes a SQL text to all units or to one region, district or unit. Without a usable
		' scope, the #REGION#, #DISTRICT# and #UNIT# tokens are blanked and #ALL# becomes 1. With
		' a scope and a value, the quoted token for that level becomes the @ReportOn parameter and
		' #ALL# becomes 0. Callers always bind @ReportOn.
		Dim CurrentSQL As String = SQL

		' An empty report type means no scope: every unit token is blanked and #ALL# is set to 1.
		If ReportType = "" Then
			CurrentSQL = CurrentSQL.Replace("#REGION#", "").Replace("#DISTRICT#", "").Replace("#UNIT#", "").Replace("#ALL#", 1)
		ElseIf ReportType = "" Then
			CurrentSQL = CurrentSQL.Replace("#REGION#", "").Replace("#DISTRICT#", "").Replace("#UNIT#", "").Replace("#ALL#", 1)
		Else
			' The type match ignores case, so "Region" and "REGION" behave the same.
			Select Case ReportType.ToLower
				Case "region"
					If ReportOn <> "" Then
						' The quotes are part of the match, so '#REGION#' becomes a bare parameter
						' reference. Example: "Region = '#REGION#' OR #ALL# = 1" becomes "Region =
						' @ReportOn OR 0 = 1".
						CurrentSQL = CurrentSQL.Replace("'#REGION#'", "@ReportOn").Replace("#DISTRICT#", "").Replace("#UNIT#", "").Replace("#ALL#", 0)
					Else
						CurrentSQL = CurrentSQL.Replace("#REGION#", "").Replace("#DISTRICT#", "").Replace("#UNIT#", "").Replace("#ALL#", 1)
					End If
				Case "district"
					If ReportOn <> "" Then
						' The district scope works the same way; in the elemental methods a
						' missing @REPORTON has already become "ALL" by this point, so it still
						' takes this branch.
						CurrentSQL = CurrentSQL.Replace("#REGION#", "").Replace("'#DISTRICT#'", "@ReportOn").Replace("#UNIT#", "").Replace("#ALL#", 0)
					Else
						CurrentSQL = CurrentSQL.Replace("#REGION#", "").Replace("#DISTRICT#", "").Replace("#UNIT#", "").Replace("#ALL#", 1)

					End If
				Case "unit"
					If ReportOn <> "" Then
						' The unit scope binds @ReportOn in place of the quoted '#UNIT#' token.
						CurrentSQL = CurrentSQL.Replace("#REGION#", "").Replace("#DISTRICT#", "").Replace("'#UNIT#'", "@ReportOn").Replace("#ALL#", 0)
					Else
						CurrentSQL = CurrentSQL.Replace("#REGION#", "").Replace("#DISTRICT#", "").Replace("#UNIT#", "").Replace("#ALL#", 1)
					End If
				Case Else
					' Any other type, including the "ALL" default set by the elemental methods,
					' gives the unscoped text with #ALL# set to 1.
					CurrentSQL = CurrentSQL.Replace("#REGION#", "").Replace("#DISTRICT#", "").Replace("#UNIT#", "").Replace("#ALL#", 1)
					' Ignore any bogus values
			End Select
		End If
		' Tokens that do not appear in the SQL leave it unchanged, so one routine serves every
		' resource file.
		Return CurrentSQL
	End Function
	'#End Region

End Class
