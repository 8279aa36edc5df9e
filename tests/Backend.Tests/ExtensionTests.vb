' Both extensions through the host's path: DSXConnection -> DSXCommand -> DSXDataReader ->
' DataSetFactory -> StoredProcedures, with no database needed.
Public Class ExtensionTests

    <Theory>
    <InlineData(FinancialsType)>
    <InlineData(ReportsType)>
    Public Sub TestMethodReturnsThreeRowsAndOnePerParameter(ByVal typeName As String)
        ' With @A=x and @B=y, TestMethod gives its three fixed rows and then one row per
        ' parameter, so the count is 5 and rows 3 and 4 hold x and y with AutoID 4 and 5.
        Dim Table = Run(typeName, "", "someone", "secret", "TestMethod", "@A=x", "@B=y")
        Assert.Equal({"Unit", "AutoID"}, {Table.Columns(0).ColumnName, Table.Columns(1).ColumnName})
        Assert.Equal(5, Table.Rows.Count)
        ' Unit is compared as the text 003, so its leading zeros must survive the path through the
        ' reader.
        Assert.Equal("003", Table.Rows(2)(0))
        Assert.Equal("x", Table.Rows(3)(0))
        Assert.Equal(4, Table.Rows(3)(1))
        Assert.Equal("y", Table.Rows(4)(0))
        Assert.Equal(5, Table.Rows(4)(1))
        ' Credentials go into the connection string as values, whatever characters they hold.
        Assert.Equal(3, Run(typeName, "", "some;one", "pass;word", "TestMethod").Rows.Count)
    End Sub

    <Theory>
    <InlineData(FinancialsType)>
    <InlineData(ReportsType)>
    Public Sub UnknownProcedureFails(ByVal typeName As String)
        ' The message has to name the procedure that was asked for, whichever extension type runs
        ' it.
        Dim Failure = Assert.ThrowsAny(Of Exception)(Function() Run(typeName, "", "someone", "secret", "NoSuchReport"))
        Assert.Contains("NoSuchReport is not a supported stored procedure", Failure.Message)
    End Sub

    <Fact>
    Public Sub LocalizedNameIsTheExtensionsName()
        ' Each extension type reports its own display name.
        Assert.Equal("CyvoFen Enterprise Financial Reports", LocalizedName(FinancialsType))
        Assert.Equal("CyvoFen Enterprise Custom Reports", LocalizedName(ReportsType))
    End Sub

End Class
