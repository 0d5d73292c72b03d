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

    Protected Function LastSync(firm As String, machine As String) As String
        Dim rows = Sql("SELECT CFVAL FROM SYS_CFG WHERE KEYCF = @p0 AND CDAZI = @p1", "MACHINELINK_LASTSYNC_" & machine, firm).Rows
        Return If(rows.Count = 0, Nothing, rows(0)(0).ToString())
    End Function

End Class
