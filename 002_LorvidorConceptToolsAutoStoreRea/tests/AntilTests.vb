Public Class AntilTests
    Inherits StandInTest

    <Fact>
    Public Sub ReadTurnsTheTowersDrawersIntoSheetsLocationsAndStock()
        Sql("INSERT INTO TAB_MAT (CDMAT, MADES, MAPSP) VALUES ('S235', 'STEEL S235', 7.85)")
        Stock("M2", "A-D9-1", 5)
        TowerSql("INSERT INTO ElencoCassetti (CassettoGUID, Tipo) VALUES ('D1', 'DRAWER'), ('D2', 'DRAWER')")
        TowerSql("INSERT INTO ElencoContenutoCassetti VALUES ('D1', '1', 'S235', 3, 1000, 2000, 4, 'ACME', 'LOT 7'), ('D2', '1', 'X999', 3, 1000, 2000, 1, '', '')")
        Plugin("ANTIL1", "Antil", "01_AZI=01", "01_MAC=ANT", "01_MAG=M2", "01_READ=1", "01_PREFIX_UBI=A",
               $"01_SERVERNAME=127.0.0.1,{Port}", "01_DATABASENAME=ANTIL", "01_USERNAME=sa", "01_PASSWORD=x", "01_NETWORKCREDENTIAL=0")

        Dim log = Run()

        Assert.Contains("Material does not exist | material: X999", log)
        Dim article = Sql("SELECT ARDES, ARCDR, ARMAT, ARDMZ FROM A01_ART_ICO WHERE CDART = 'S235-3'").Rows(0).ItemArray
        Assert.Equal(New Object() {"LAMIERA STEEL S235 3 MM", "S235-3 - LAMIERA STEEL S235 3 MM", "S235", 3.0}, article)
        Dim format = Sql("SELECT LMDMX, LMDMY, LMPES, LMCOE FROM A01_ART_FMT WHERE CDART = 'S235-3' AND CDFMT = '1000X2000'").Rows(0).ItemArray
        Assert.Equal(New Object() {1000.0, 2000.0, 47.1, "S235-1000x2000x3"}, format)
        Assert.Equal("A-D1-1 DRAWER", Sql("SELECT UBDES FROM A01_UBI_MAG WHERE CDUBI = 'A-D1-1'").Rows(0)(0).ToString())
        Assert.Equal({"A-D1-1 S235-3 1000X2000 4 ACME - LOT 7"}, Stocks("M2"))
    End Sub

End Class
