' The Reports extension's Dim_Unit against the SQL Server stand-in, as RunReport runs it.
Public Class DimUnitTests

    ''' <summary>
    ''' The rows go in out of unit-number order, so the ordering test can only pass if the report
    ''' sorts them; the filters then pick from these four: East holds 101, 150 and 210, and D1 holds
    ''' 101 and 150.
    ''' </summary>
    Private Const Units As String =
        "INSERT INTO dbo.Dim_Unit (Unit_Number, Unit_ShortName, Unit_District, Unit_Region) VALUES " &
        "('305', 'C', 'D3', 'West'), ('101', 'A', 'D1', 'East'), ('150', 'B', 'D1', 'East'), ('210', 'D', 'D2', 'East');"

    ''' <summary>
    ''' Joining the numbers in row order lets one string comparison check both which units came back
    ''' and their order.
    ''' </summary>
    Private Shared Function UnitNumbers(ByVal Table As System.Data.DataTable) As String
        Dim Numbers As New List(Of String)
        For Each Row As System.Data.DataRow In Table.Rows
            Numbers.Add(CStr(Row("Unit_Number")))
        Next
        Return String.Join(",", Numbers)
    End Function

    <Fact>
    Public Sub EveryUnitInUnitNumberOrder()
        Using Db As New StandIn(Units)
            Dim Table = Run(ReportsType, Db.ConnectionString, StandIn.User, StandIn.Password, "Dim_Unit")
            Assert.Equal("101,150,210,305", UnitNumbers(Table))
            ' After sorting, row 0 is unit 101, whose region is East.
            Assert.Equal("East", Table.Rows(0)("Unit_Region"))
        End Using
    End Sub

    <Theory>
    <InlineData("@REGION=East", "101,150,210")>
    <InlineData("@DISTRICT=D1", "101,150")>
    <InlineData("@UNIT=1*", "101,150")>
    Public Sub FiltersWithWildcards(ByVal Parameter As String, ByVal Expected As String)
        Using Db As New StandIn(Units)
            Assert.Equal(Expected, UnitNumbers(Run(ReportsType, Db.ConnectionString, StandIn.User, StandIn.Password, "Dim_Unit", Parameter)))
        End Using
    End Sub

    <Fact>
    Public Sub WrongPasswordEndsInTheLoginError()
        Using Db As New StandIn(Units)
            ' ThrowsAny accepts any exception type, so the test rests only on the message carrying
            ' the login failure text.
            Dim Failure = Assert.ThrowsAny(Of Exception)(Function() Run(ReportsType, Db.ConnectionString, StandIn.User, "wrong", "Dim_Unit"))
            Assert.Contains("Login failed for user", Failure.Message)
        End Using
    End Sub

End Class
