Public Class StartTests
    Inherits StandInTest

    <Fact>
    Public Sub MainRunsEachListedPluginAndSavesItsLastSync()
        Plugin("STOPA1", "Stopa", "01_AZI=02", "01_MAC=ST1", "01_MAG=M1")

        Dim log = Run()

        Assert.Contains("Stopa warehouse plugin executed. | configuration index: 01", log)
        Assert.Equal(Date.Now.ToString("dd/MM/yyyy"), LastSync("02", "ST1").Substring(0, 10))
    End Sub

    <Fact>
    Public Sub AnInvalidConfigurationIsSkippedAndAGapEndsTheList()
        Plugin("STOPA1", "Stopa",
               "01_AZI=01", "01_MAC=ST1", "01_WRITE=1", "01_MAG=M1",
               "02_AZI=01", "02_MAC=ST2", "02_MAG=M2",
               "04_AZI=01", "04_MAC=ST4", "04_MAG=M4")

        Dim log = Run()

        Assert.Contains("Destination folder not configured. | parameter: PATH_DEST", log)
        Assert.Null(LastSync("01", "ST1"))
        Assert.NotNull(LastSync("01", "ST2"))
        Assert.Null(LastSync("01", "ST4"))
    End Sub

End Class
