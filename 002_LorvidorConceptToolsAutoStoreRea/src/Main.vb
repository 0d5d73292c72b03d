Imports Lorvidor.Concept
Imports Lorvidor.Core.Diagnostics

''' <summary>
''' AutoStoreReader's start: runs every warehouse plugin that SYS_CFG lists under Warehouse.Prefix.
''' </summary>
Public Module Main

    Public Property Log As Log
    Public Property SqlHandler As Database.SqlHandler
    Public Property ConceptHelper As ConceptHelper
    Public Property ConnectionString As String

    ''' <summary>
    ''' Takes the ERP connection string. Each key AUTOSTOREREADER_WAREHOUSE_&lt;name&gt; names a
    ''' plugin, and its value is the plugin's class under Warehouses (Stopa, Antil).
    ''' </summary>
    Public Sub Main(args As String())
        If args.Length < 1 Then
            Console.WriteLine("usage: AutoStoreReader ""<ERP connection string>""")
            Return
        End If
        ConnectionString = args(0)
        Log = New Log
        SqlHandler = New Database.SqlHandler(ConnectionString)
        ConceptHelper = New ConceptHelper(SqlHandler)
        Try
            Dim query As New Database.SqlBuilder.Query(SqlHandler)
            query.Sql.AppendLine("SELECT KEYCF, CFVAL FROM SYS_CFG WHERE KEYCF LIKE @KEYCF ESCAPE '\' ORDER BY KEYCF")
            query.Parameters.Add("@KEYCF", Warehouse.Prefix.Replace("_", "\_") & "%")
            For Each row As DataRow In query.Execute("").Rows
                Dim name = row("KEYCF").ToString().Substring(Warehouse.Prefix.Length)
                Try
                    Dim plugin = Type.GetType($"{GetType(Warehouse).Namespace}.Warehouses.{row("CFVAL")}", True, True)
                    CType(Activator.CreateInstance(plugin, name), Warehouse).Execute()
                Catch ex As Exception
                    Log.Error(New Log.Message("Error running the warehouse plugin").Append("name", name).Append("class", row("CFVAL").ToString()), ex)
                End Try
            Next
        Catch ex As Exception
            Log.Error(New Log.Message("Error reading the warehouse plugins"), ex)
        End Try
    End Sub

End Module
