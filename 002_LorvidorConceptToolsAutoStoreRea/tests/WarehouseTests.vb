Imports Lorvidor.Concept.Tools.AutoStoreReader.Warehouses

Public Class WarehouseTests
    Inherits StandInTest

    <Fact>
    Public Sub CleanSAUAndCleanUbiDeleteTheStoresRowsOnThePrefix()
        Stock("M1", "S01", 1)
        Stock("M1", "S02", 2, automatic:=False)
        Stock("M1", "T01", 3)
        Stock("M2", "S03", 4)
        Run()
        Dim plugin As New Stopa("STOPA1")

        Assert.True(plugin.CleanSAU("01", "M1", prefixUbi:="S"))
        Assert.True(plugin.CleanUbi("01", "M1", "S"))

        Assert.Equal({"S02 S235-3 1000X2000 2", "T01 S235-3 1000X2000 3"}, Stocks("M1"))
        Assert.Equal({"S03 S235-3 1000X2000 4"}, Stocks("M2"))
        Assert.Equal({"S03", "T01"}, Sql("SELECT CDUBI FROM A01_UBI_MAG ORDER BY CDUBI").Rows.Cast(Of DataRow).Select(Function(row) row(0)))
    End Sub

End Class
