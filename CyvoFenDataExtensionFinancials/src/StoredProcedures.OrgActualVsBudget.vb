Imports System
Imports System.Data
Imports System.Data.SqlClient

Partial Public Class StoredProcedures


    Function GetOrgActualVsBudgetPNLReport(ByVal Connection As SqlClient.SqlConnection, ByVal Params As DSXParameterCollection) As System.Data.DataTable
        Dim DT As New System.Data.DataTable
        Dim DTReportData As DataTable
        Dim Result As DataTable = Nothing
        If Not Connection Is Nothing Then
            Dim Com As SqlCommand
            Dim A As SqlDataAdapter
            Dim sQuery As String = ""
            Try
                ' A connection that is already open is reused rather than reopened, but the Close
                ' step near the end closes it whoever opened it.
                If Not Connection.State = ConnectionState.Open Then
                    Connection.Open()
                End If
            Catch ex As Exception
                ' Each stage rethrows with a prefix naming the stage, keeping only the inner
                ' message text.
                Throw New Exception("Connection Open: " & ex.Message.ToString)
            End Try
            Try
                ' A default is added only when the key is absent, so caller-supplied values always
                ' win; both dates default to the same current moment as a string.
                If Not Params.Contains("@STARTDATE") Then
                    Params.Add(New DSXParameter("@STARTDATE", Now.ToString))
                End If

                If Not Params.Contains("@ENDDATE") Then
                    Params.Add(New DSXParameter("@ENDDATE", Now.ToString))
                End If

                If Not Params.Contains("@REPORTID") Then
                    Params.Add(New DSXParameter("@REPORTID", 1))
                End If

                If Not Params.Contains("@REPORTDETAIL") Then
                    Params.Add(New DSXParameter("@REPORTDETAIL", "detail"))
                End If

                If Not Params.Contains("@REPORTTYPE") Then
                    Params.Add(New DSXParameter("@REPORTTYPE", "all"))
                End If

                If Not Params.Contains("@REPORTON") Then
                    Params.Add(New DSXParameter("@REPORTON", "all"))
                End If
            Catch ex As Exception
                Throw New Exception("Params: " & ex.Message.ToString)
            End Try

            'Generate Dataset For each location
            Try

                ' This call uses the caller's own level and target, so its rows are the figures
                ' for the level as a whole. A Nothing result returns Nothing at once, before the
                ' Close step.
                DTReportData = GetActualVsBudgetPNLReport(Connection, Params)
                If Not DTReportData Is Nothing Then
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                Throw New Exception("First Query: " & ex.Message.ToString)
            End Try

            'Put For total columns into place
            Dim R As DataRow
            Try

                ' SortOrder 0 places these overall rows ahead of the per-organisation rows, which
                ' all get SortOrder 1.
                For Each R In DTReportData.Rows
                    R.Item("Org") = "Total"
                    R.Item("SortOrder") = 0
                Next



            Catch ex As Exception
                Throw New Exception("Set Total Columns: " & ex.Message.ToString)
            End Try


            ' ToLower makes the match case-insensitive. "unit" has no children, so it returns the
            ' totals straight away, before the Close step. A type matching no case keeps only the
            ' totals.
            Dim sReportType As String = CType(Params.Item("@REPORTTYPE"), String).ToLower
            Select Case sReportType
                Case "unit"
                    Return DTReportData
                Case "district"
                    Try
                        ' The units in the district, in unit-number order; Org holds the unit
                        ' number used for each child report.
                        sQuery = "Select Unit_Number as Org, Unit_ShortName, Unit_District from Dim_Unit Where Unit_District=@ReportOn Order By Unit_Number"

                        Com = New SqlCommand(sQuery, Connection)
                        Com.CommandTimeout = 60
                        Com.Parameters.Add(New SqlParameter("@ReportOn", "" & Params.Item("@REPORTON")))

                        A = New SqlDataAdapter(Com)
                        ' Only one case runs per call, so DT holds just this query's rows.
                        A.Fill(DT)

                        Dim rOrg As DataRow
                        For Each rOrg In DT.Rows

                            ' Each unit is reported by rewriting the shared Params to unit type
                            ' and that unit's number before the call.
                            Params.Item("@REPORTTYPE") = "unit"
                            Params.Item("@REPORTON") = rOrg.Item("Org")
                            Result = GetActualVsBudgetPNLReport(Connection, Params)
                            If Not Result Is Nothing Then

                                Dim R1 As DataRow
                                For Each R1 In Result.Rows
                                    ' For unit 101 with short name "Main", Org becomes "101:Main".
                                    ' ItemArray copies the values into a new row of DTReportData,
                                    ' because R1 belongs to the Result table.
                                    R1.Item("Org") = rOrg.Item("Org") & ":" & rOrg.Item("Unit_ShortName")
                                    R1.Item("SortOrder") = 1
                                    DTReportData.Rows.Add(R1.ItemArray)
                                Next

                            End If


                        Next

                    Catch ex As Exception
                        Throw New Exception("Districts: " & ex.Message.ToString)
                    End Try
                Case "region"
                    Try
                        ' Grouping lists each district of the region once, however many units it
                        ' has.
                        sQuery = "Select Unit_District as Org, Unit_Region from Dim_Unit Where Unit_Region=@ReportOn Group By Unit_District, Unit_Region"

                        Com = New SqlCommand(sQuery, Connection)
                        Com.CommandTimeout = 60
                        Com.Parameters.Add(New SqlParameter("@ReportOn", "" & Params.Item("@REPORTON")))

                        A = New SqlDataAdapter(Com)
                        A.Fill(DT)

                        Dim r1Org As DataRow
                        For Each r1Org In DT.Rows

                            ' Each district is passed as a district-level call to
                            ' GetActualVsBudgetPNLReport, not back into this function, and is
                            ' labelled with the district alone.
                            Params.Item("@REPORTTYPE") = "district"
                            Params.Item("@REPORTON") = r1Org.Item("Org")

                            Result = GetActualVsBudgetPNLReport(Connection, Params)
                            If Not Result Is Nothing Then

                                Dim R1 As DataRow
                                For Each R1 In Result.Rows
                                    R1.Item("Org") = r1Org.Item("Org")
                                    R1.Item("SortOrder") = 1
                                    DTReportData.Rows.Add(R1.ItemArray)
                                Next

                            End If


                        Next
                    Catch ex As Exception
                        Throw New Exception("Regions: " & ex.Message.ToString)
                    End Try
                Case "all"
                    Try
                        ' The select-list expression only names a column Unit_National holding the
                        ' @ReportOn value, so every region in dim_unit is listed once, unfiltered.
                        sQuery = "Select Unit_Region as Org, Unit_National = @ReportOn from dim_unit Group By Unit_Region"

                        Com = New SqlCommand(sQuery, Connection)
                        Com.CommandTimeout = 60
                        Com.Parameters.Add(New SqlParameter("@ReportOn", "" & Params.Item("@REPORTON")))

                        A = New SqlDataAdapter(Com)
                        A.Fill(DT)

                        Dim r1Org As DataRow
                        For Each r1Org In DT.Rows

                            ' Each region is reported through a region-level call, and its rows
                            ' are labelled with the region value.
                            Params.Item("@REPORTTYPE") = "region"
                            Params.Item("@REPORTON") = r1Org.Item("Org")

                            Result = GetActualVsBudgetPNLReport(Connection, Params)
                            If Not Result Is Nothing Then

                                Dim R1 As DataRow
                                For Each R1 In Result.Rows
                                    R1.Item("Org") = r1Org.Item("Org")
                                    R1.Item("SortOrder") = 1
                                    DTReportData.Rows.Add(R1.ItemArray)
                                Next

                            End If


                        Next
                    Catch ex As Exception
                        Throw New Exception("National: " & ex.Message.ToString)
                    End Try
            End Select

            Try
                ' Only paths that reach this point close the connection; the early returns above
                ' skip it.
                Connection.Close()
            Catch ex As Exception
                Throw New Exception("Connection Close: " & ex.Message.ToString)
            End Try
            Com = Nothing
            A = Nothing
        End If
        ' When Connection is Nothing, DTReportData is never assigned and Nothing is returned.
        Return DTReportData
    End Function



End Class
