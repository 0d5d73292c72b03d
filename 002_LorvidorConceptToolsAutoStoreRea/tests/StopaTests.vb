Public Class StopaTests
    Inherits StandInTest

    Private ReadOnly Source As String = Path.Combine(Folder, "in")
    Private ReadOnly Destination As String = Path.Combine(Folder, "out")

    ''' <summary>Configuration 01 of plugin STOPA1: firm 01, store M1, locations prefixed S.</summary>
    Private Sub Stopa(ParamArray settings As String())
        Plugin("STOPA1", "Stopa", {"01_AZI=01", "01_MAC=ST", "01_MAG=M1", "01_PREFIX_UBI=S", "01_FILE_FILTER=*.xml",
                                   $"01_PATH_SRC={Source}", $"01_PATH_DEST={Destination}"}.Concat(settings).ToArray())
    End Sub

    Private Sub StockFile(name As String, ParamArray stocks As String())
        Directory.CreateDirectory(Source)
        File.WriteAllText(Path.Combine(Source, name), "<PPSExport><Store><StorageLocation><Stock>" &
            String.Concat(stocks.Select(Function(stock) stock.Split(" "c)).Select(Function(s) $"<SingleStock StockIdentNo=""{s(0)}""><StorageLocation>{s(1)}</StorageLocation><Quantity>{s(2)}</Quantity><BatchNo> {s(3)} </BatchNo></SingleStock>")) &
            "</Stock></StorageLocation></Store></PPSExport>")
    End Sub

    <Fact>
    Public Sub WriteExportsTheFormatsChangedSinceLastWrite()
        Sheet("SHEET OF STRUCTURAL STEEL S235, 3 MM, HOT ROLLED")
        Stopa("01_WRITE=1")

        Run()

        Dim rawSheet = XDocument.Load(Path.Combine(Destination, "MasterDataImp.xml")).Root.Element("RawSheets").Element("RawSheet")
        Assert.Equal("ID1", rawSheet.Attribute("IdentNo").Value)
        Assert.Equal("SHEET OF STRUCTURAL STEEL S235, 3 MM, HO", rawSheet.Element("Description").Value)
        Assert.Equal({"S235", "7.85", "S235-3", "STEEL S235", "3", "1000", "2000"},
                     {"BasicMaterial", "SpecificWeight", "Material", "MaterialDescription", "MaterialThickness", "Length", "Width"}.Select(Function(name) rawSheet.Element(name).Value))
        Dim lastWrite = Sql("SELECT CFVAL FROM SYS_CFG WHERE KEYCF = 'AUTOSTOREREADER_STOPA1_01_LASTWRITE'").Rows(0)(0)
        Assert.True(Date.Now - Convert.ToDateTime(lastWrite) < TimeSpan.FromMinutes(1))

        File.Delete(Path.Combine(Destination, "MasterDataImp.xml"))
        Run()
        Assert.False(File.Exists(Path.Combine(Destination, "MasterDataImp.xml")))
    End Sub

    <Fact>
    Public Sub ReadArchivesTheStockFileAndSyncsItsStocks()
        Sheet()
        Stock("M1", "SA01", 3)
        Stock("M1", "S99", 5)
        Stock("M1", "T01", 7)
        Stopa("01_READ=1")
        StockFile("stock.xml", "ID1 A01 12.000 LOT1", "UNKNOWN A02 5.000 LOT2")

        Run()

        Assert.Empty(Directory.GetFiles(Source))
        Dim archive = Path.Combine(Source, "_processed", Date.Now.ToString("yyyy"), Date.Now.ToString("yyyyMMdd"))
        Assert.Matches("^stock_\d{8}_\d{6}\.xml$", Path.GetFileName(Assert.Single(Directory.GetFiles(archive))))
        Assert.Equal({"SA01 S235-3 1000X2000 12 LOT1", "T01 S235-3 1000X2000 7"}, Stocks("M1"))
        Assert.Equal(1, CInt(Sql("SELECT COUNT(*) FROM A01_UBI_MAG WHERE CDUBI = 'SA01' AND CDMAG = 'M1'").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub ReadOfAStockFileWithNoStockEmptiesThePrefixedLocations()
        Stock("M1", "SA01", 3)
        Stock("M1", "T01", 7)
        Stopa("01_READ=1")
        StockFile("stock.xml")

        Dim log = Run()

        Assert.DoesNotContain("Error", log)
        Assert.Equal({"T01 S235-3 1000X2000 7"}, Stocks("M1"))
    End Sub

    <Fact>
    Public Sub ReadTakesTheCertificateAsLotWhenAsked()
        Sheet()
        Sql("INSERT INTO A01_COL_ATE (CDCOL, CLCOL) VALUES ('C1', 'LOT1')")
        Stopa("01_READ=1", "01_GET_CPT_CERTIFICATE=1")
        StockFile("stock.xml", "ID1 A01 12.000 LOT1")

        Run()

        Assert.Equal({"SA01 S235-3 1000X2000 12 C1"}, Stocks("M1"))
    End Sub

    <Fact>
    Public Sub CleanupDeletesTheDatedFoldersOlderThanCleanerDays()
        Dim processed = Path.Combine(Source, "_processed")
        Dim old = Date.Now.AddDays(-11), recent = Date.Now.AddDays(-9)
        For Each folderDate In {New Date(2020, 5, 1), old, recent}
            Directory.CreateDirectory(Path.Combine(processed, folderDate.ToString("yyyy"), folderDate.ToString("yyyyMMdd")))
        Next
        Stopa("01_READ=1", "01_CLEANERDAYS=10")

        Run()

        Assert.False(Directory.Exists(Path.Combine(processed, "2020")))
        Assert.False(Directory.Exists(Path.Combine(processed, old.ToString("yyyy"), old.ToString("yyyyMMdd"))))
        Assert.True(Directory.Exists(Path.Combine(processed, recent.ToString("yyyy"), recent.ToString("yyyyMMdd"))))
    End Sub

    <Fact>
    Public Sub AnUnreadableStockFileIsArchivedAndChangesNoStock()
        Sheet()
        Stock("M1", "S99", 5)
        Stopa("01_READ=1")
        Directory.CreateDirectory(Source)
        File.WriteAllText(Path.Combine(Source, "stock.xml"), "<PPSExport><Store>")

        Dim log = Run()

        Assert.Contains("Error on Read File", log)
        Assert.Empty(Directory.GetFiles(Source))
        Assert.Equal({"S99 S235-3 1000X2000 5"}, Stocks("M1"))
    End Sub

    <Fact>
    Public Sub AMissingSourceFolderFailsTheReadButTheSyncIsSaved()
        Stopa("01_READ=1")

        Dim log = Run()

        Assert.Contains("Stopa warehouse plugin - Error on reading from automated warehouse", log)
        Assert.DoesNotContain("Stopa warehouse plugin executed.", log)
        Assert.NotNull(LastSync("01", "ST"))
    End Sub

End Class
