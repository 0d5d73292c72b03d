<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test gets a stand-in SQL Server of its own, with new databases, and a folder for files.
''' </summary>
Public MustInherit Class StandInTest

    Protected ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "autostorereader-" & Guid.NewGuid().ToString("N"))
    Protected ReadOnly Port As Integer
    Protected ReadOnly ErpConnection As String

    Protected Sub New()
        Port = SqlServerStandIn.Program.Start(0, Path.Combine(Folder, "data"))
        ErpConnection = $"Server=127.0.0.1,{Port};Database=ERP;User ID=sa;Password=x;Encrypt=False"
    End Sub

    Private Function Execute(database As String, text As String, values As Object()) As DataTable
        Using connection As New SqlConnection(ErpConnection.Replace("Database=ERP", "Database=" & database))
            connection.Open()
            Using command As New SqlCommand(text, connection)
                For index = 0 To values.Length - 1
                    command.Parameters.AddWithValue("@p" & index, values(index))
                Next
                Dim table As New DataTable
                table.Load(command.ExecuteReader())
                Return table
            End Using
        End Using
    End Function

    ''' <summary>Runs the SQL on the ERP database, with the values as @p0, @p1, ...</summary>
    Protected Function Sql(text As String, ParamArray values As Object()) As DataTable
        Return Execute("ERP", text, values)
    End Function

    ''' <summary>Runs the SQL on the Antil tower's database.</summary>
    Protected Function TowerSql(text As String, ParamArray values As Object()) As DataTable
        Return Execute("ANTIL", text, values)
    End Function

    ''' <summary>Lists a plugin in SYS_CFG, with settings written as "NN_SETTING=value".</summary>
    Protected Sub Plugin(name As String, className As String, ParamArray settings As String())
        Sql("INSERT INTO SYS_CFG (KEYCF, CFVAL) VALUES (@p0, @p1)", "AUTOSTOREREADER_WAREHOUSE_" & name, className)
        For Each setting In settings
            Dim parts = setting.Split("="c, 2)
            Sql("INSERT INTO SYS_CFG (KEYCF, CFVAL) VALUES (@p0, @p1)", $"AUTOSTOREREADER_{name}_{parts(0)}", parts(1))
        Next
    End Sub

    ''' <summary>Runs the program as its users do, and returns what it logged.</summary>
    Protected Function Run() As String
        Dim output As New StringWriter
        Dim console = System.Console.Out
        System.Console.SetOut(output)
        Try
            Lorvidor.Concept.Tools.AutoStoreReader.Main.Main({ErpConnection})
        Finally
            System.Console.SetOut(console)
        End Try
        Return output.ToString()
    End Function

    ''' <summary>The material S235 (7.85 kg/dm3) and its 3 mm sheet S235-3 in format 1000X2000, external code ID1.</summary>
    Protected Sub Sheet(Optional description As String = "SHEET S235 3 MM")
        Sql("INSERT INTO TAB_MAT (CDMAT, MADES, MAPSP) VALUES ('S235', 'STEEL S235', 7.85)")
        Sql("INSERT INTO A01_ART_ICO (CDART, ARDES, ARMAT, ARDMZ, ARLAM) VALUES ('S235-3', @p0, 'S235', 3, 1)", description)
        Sql("INSERT INTO A01_ART_FMT (CDART, CDFMT, LMDMX, LMDMY, LMCOE, DTINS) VALUES ('S235-3', '1000X2000', 1000, 2000, 'ID1', '2026-01-01 00:00:00')")
    End Sub

    ''' <summary>A location of the store, and a stock row of the sheet S235-3 on it.</summary>
    Protected Sub Stock(store As String, location As String, quantity As Integer, Optional automatic As Boolean = True)
        Sql("INSERT OR IGNORE INTO A01_UBI_MAG (CDUBI, CDMAG, UBAUT) VALUES (@p0, @p1, @p2)", location, store, automatic)
        Sql("INSERT INTO A01_ART_SAU (TPMAG, CDMAG, CDART, CDFMT, CDUBI, SQLAV, SUGIA) VALUES ('M', @p0, 'S235-3', '1000X2000', @p1, -1, @p2)", store, location, quantity)
    End Sub

    ''' <summary>The store's stock rows as "location article format quantity lot", by location.</summary>
    Protected Function Stocks(store As String) As String()
        Return Sql("SELECT CDUBI, CDART, CDFMT, SUGIA, CDDET FROM A01_ART_SAU WHERE CDMAG = @p0 ORDER BY CDUBI", store).
            Rows.Cast(Of DataRow).Select(Function(row) String.Join(" ", row.ItemArray).TrimEnd()).ToArray()
    End Function

    Protected Function LastSync(firm As String, machine As String) As String
        Dim rows = Sql("SELECT CFVAL FROM SYS_CFG WHERE KEYCF = @p0 AND CDAZI = @p1", "MACHINELINK_LASTSYNC_" & machine, firm).Rows
        Return If(rows.Count = 0, Nothing, rows(0)(0).ToString())
    End Function

End Class
