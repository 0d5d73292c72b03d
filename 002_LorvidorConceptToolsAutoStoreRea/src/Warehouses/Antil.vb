' Copies stock from an Antil automated-warehouse SQL Server database into this program's articles,
' sheet formats and storage locations. The constructor scans the numbered configuration slots,
' logs each one and records which slots are complete enough to run. Execute walks the same slots
' in the same order and skips invalid ones. For each valid slot it optionally calls
' ReadFromAutomatedWarehouse and then stamps a last-sync time. The validity map built in the
' constructor is the only state that construction and Execute share.
Imports Lorvidor.Concept.Database
Imports Lorvidor.Core.Diagnostics.Log

Namespace Warehouses

    Public Class Antil
        Inherits Warehouse

        Private Const WarehouseName As String = "Antil"

        'Flag indicating if warehouse plugin execution is allowed based on specific configuration values check
        Private ReadOnly _configurationCheck As Dictionary(Of Integer, Boolean)

        Public Sub New(name As String)
            MyBase.New(name)
            _configurationCheck = New Dictionary(Of Integer, Boolean)
            ' The first slot whose AZI is empty ends the scan. If slots 1, 2 and 4 are filled,
            ' slot 4 is never read or checked.
            For configurationIndex As Integer = 1 To 99
                'for configuration compatibility check if only AZI value is empty or not 
                If Me(configurationIndex, "AZI").Length <= 0 Then
                    Exit For
                End If
                Main.Log.Information(New Message($"{WarehouseName} Warehouse Plugin Configuration").
                    Append("warehouse plugin prefix", PluginPrefix).
                    Append("configuration index", configurationIndex.ToString("00")).
                    Append("firm (AZI)", Me(configurationIndex, "AZI")).
                    Append("machine (MAC)", Me(configurationIndex, "MAC")).
                    Append("store (MAG)", Me(configurationIndex, "MAG")).
                    Append("read enable (READ)", Me(configurationIndex, "READ", "0")).
                    Append("Antil database server name (SERVERNAME)", Me(configurationIndex, "SERVERNAME")).
                    Append("Antil database name (DATABASENAME)", Me(configurationIndex, "DATABASENAME")).
                    Append("Antil user name (USERNAME)", Me(configurationIndex, "USERNAME")).
                    Append("Antil use network credential (NETWORKCREDENTIAL)", Me(configurationIndex, "NETWORKCREDENTIAL", "0")))
                ' Each missing key raises its own alert, so one startup log shows every gap in the
                ' slot at once.
                Dim alertFlag As Boolean = False
                If Me(configurationIndex, "AZI").Length = 0 Then
                    Main.Log.Alert(New Message("Firm not configured.").Append("parameter", "AZI"))
                    alertFlag = True
                End If
                If Me(configurationIndex, "MAC").Length = 0 Then
                    Main.Log.Alert(New Message("Warehouse machine not configured.").Append("parameter", "MAC"))
                    alertFlag = True
                End If
                If Me(configurationIndex, "MAG").Length = 0 Then
                    Main.Log.Alert(New Message("Store not configured.").Append("parameter", "MAG"))
                    alertFlag = True
                End If
                If alertFlag Then
                    _configurationCheck.Add(configurationIndex, False)
                Else
                    _configurationCheck.Add(configurationIndex, True)
                End If
            Next
            ' The OR over all values is True if at least one slot is valid. An empty map, where
            ' slot 1 has no AZI, gives False and so raises the alert.
            Dim warningFlag As Boolean = False
            For Each checkResult As KeyValuePair(Of Integer, Boolean) In _configurationCheck
                warningFlag = warningFlag Or checkResult.Value
            Next
            If Not warningFlag Then
                Main.Log.Alert(New Message("No valid configuration found!").Append("warehouse", WarehouseName))
            End If
        End Sub

        Public Overrides Sub Execute()
            Try
                ' TryGetValue first fails at the index just past the last scanned slot, which ends
                ' the loop. When that happens at index 1, nothing was configured.
                For configurationIndex As Integer = 1 To 99
                    Dim configCheck As Boolean = False
                    If _configurationCheck.TryGetValue(configurationIndex, configCheck) Then
                        If Not configCheck Then
                            Main.Log.Alert(New Message($"{WarehouseName} warehouse plugin execution is not allowed for configuration issues.").
                                Append("warehouse plugin prefix", PluginPrefix).
                                Append("configuration index", configurationIndex.ToString("00")))
                            Continue For
                        End If
                        ' This starts as True, so a slot with READ disabled still counts as
                        ' successful and logs "executed".
                        Dim ret As Boolean = True
                        'Read materials from automated warehouse
                        If Convert.ToBoolean(Convert.ToInt32(Me(configurationIndex, "READ", "0"))) Then
                            ' READ is parsed as an integer: "0" is False and any other number is
                            ' True. A non-numeric value throws, and the outer Catch then stops all
                            ' remaining slots.
                            ret = ret And ReadFromAutomatedWarehouse(configurationIndex)
                        End If
                        ' The sync time is saved under the machine code and firm for every valid
                        ' slot, even when the read failed or was disabled.
                        Main.ConceptHelper.SaveConfig("MACHINELINK_LASTSYNC_" & Me(configurationIndex, "MAC"), Me(configurationIndex, "AZI"), Date.Now.ToString("dd/MM/yyyy HH:mm:ss"), Name)
                        If ret Then
                            Main.Log.Information(New Message($"{WarehouseName} warehouse plugin executed.").
                                Append("configuration index", configurationIndex.ToString("00")))
                        End If
                    Else
                        If configurationIndex = 1 Then
                            Main.Log.Alert(New Message($"{WarehouseName} warehouse plugin execution is not allowed. No configurations found.").
                                Append("warehouse plugin prefix", PluginPrefix))
                        End If
                        Exit For
                    End If
                Next
            Catch ex As Exception
                ' Any exception here abandons the slots that have not yet run.
                Main.Log.Error(New Message($"Error executing {WarehouseName} plugin"), ex)
            End Try
        End Sub

        Private Function ReadFromAutomatedWarehouse(configurationIndex As Integer) As Boolean
            Try
                Dim firmCode As String = Me(configurationIndex, "AZI")
                Dim warehouseCode As String = Me(configurationIndex, "MAG")
                ' Collects the location code of every row that gets past the material, article and
                ' format steps, for the cleanup call at the end.
                Dim usedDrawer As New List(Of String)
                Dim dt As DataTable
                'Open Antil database connection
                Dim dbbuilder As New SqlClient.SqlConnectionStringBuilder With {
                    .DataSource = Me(configurationIndex, "SERVERNAME"),
                    .IntegratedSecurity = Convert.ToBoolean(Convert.ToInt32(Me(configurationIndex, "NETWORKCREDENTIAL", "0"))),
                    .InitialCatalog = Me(configurationIndex, "DATABASENAME"),
                    .UserID = Me(configurationIndex, "USERNAME"),
                    .Password = Me(configurationIndex, "PASSWORD")
                }
                ' A non-zero NETWORKCREDENTIAL switches the connection to integrated security. The
                ' connection is disposed once the table is filled, so rows are processed after it
                ' has closed.
                Using cnn As New SqlClient.SqlConnection(dbbuilder.ConnectionString)
                    Try
                        cnn.Open()
                    Catch ex As Exception
                        Main.Log.Error(New Message("Error on connecting to Antil warehouse Database. Read from automated warehouse not executed.").
                                  Append("configuration index", configurationIndex.ToString("00")), ex)
                        ' Returning False suppresses the "executed" log in Execute, but the sync
                        ' time is still stamped.
                        Return False
                    End Try
                    Dim sql As New Text.StringBuilder
                    ' The join adds each drawer's Tipo to every content row, and that value later
                    ' goes into the location description.
                    sql.AppendLine("SELECT SAL.*, UBI.Tipo AS TipoCassetto")
                    sql.AppendLine("FROM ElencoContenutoCassetti SAL")
                    sql.AppendLine("INNER JOIN ElencoCassetti UBI ON UBI.CassettoGUID = SAL.Cassetto")
                    Using cmd As New SqlClient.SqlCommand(sql.ToString, cnn)
                        dt = Main.SqlHandler.FillDataTable(cmd)
                    End Using
                End Using
                ' When the query returns no rows, the cleanup call is skipped, so existing
                ' locations are left unchanged.
                If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                    For Each dr As DataRow In dt.Rows
                        Dim sheetCode As String = ""
                        Dim lato As Double = Convert.ToDouble(dr("Larghezza").ToString)
                        Dim lung As Double = Convert.ToDouble(dr("Profondita").ToString)
                        Dim spessore As Double = Convert.ToDouble(dr("Spessore").ToString)
                        Dim matCode As String = dr("Materiale").ToString
                        Dim matDesc As String = ""
                        Dim density As Double = 0
                        ' The dimension key is built from the two sizes, for example 1000 and 2000
                        ' give "1000X2000". It is reused for format lookup, format creation and
                        ' the location detail.
                        Dim dimensioniCommesse As String = lato & "X" & lung
                        ' Rows with an unknown material are skipped, and their location is not
                        ' added to usedDrawer.
                        If Not GetMaterialInfo("", matCode, matDesc, density) Then
                            Main.Log.Warning(New Message("Material does not exist").Append("material", dr("Materiale").ToString))
                            Continue For
                        End If

                        sheetCode = GetSheetCode(firmCode, matCode, spessore)
                        Dim mdsDescription As String = String.Format("LAMIERA {0} {1} MM", matDesc, spessore)
                        ' The article is created only when it is missing. If creation fails, the
                        ' row is dropped.
                        If Not ArticleExist(firmCode, sheetCode) Then
                            If Not CreateArticleSheet(firmCode, sheetCode, mdsDescription, matCode, spessore, WarehouseName) Then
                                Continue For
                            End If
                        End If

                        ' A sheet format is created only when none matches this sheet code and
                        ' dimension key.
                        If Not GetSheetInfo(firmCode, "", sheetCode, dimensioniCommesse, False) Then
                            ' Millimetres and kg/dm3: 1000 × 2000 × 3 × 7.85 / 1000000 = 47.1 kg.
                            Dim weight As Double = lato * lung * spessore * density / 1000000
                            Dim sheetDescription As String = $"{matCode}-{lato}x{lung}x{spessore}"
                            If Not CreateSheetFormat(firmCode, sheetCode, lato, lung, dimensioniCommesse, matDesc, weight, sheetDescription, WarehouseName, "") Then
                                Continue For
                            End If
                        End If

                        ' With PREFIX_UBI "AS", Cassetto "12" and Locazione "3", the code is
                        ' "AS-12-3".
                        Dim ubiCode As String = $"{Me(configurationIndex, "PREFIX_UBI")}-{dr("Cassetto").ToString}-{dr("Locazione").ToString}"
                        Dim ubiDescription As String = ubiCode & " " & dr("TipoCassetto").ToString
                        Dim promRef As String = dr("Fornitore").ToString
                        ' The separator is added only when both parts are non-empty. Supplier "X"
                        ' with an empty description gives "X", and an empty supplier with
                        ' description "Y" gives "Y".
                        If promRef <> "" AndAlso dr("Descrizione").ToString <> "" Then
                            promRef &= " - "
                        End If
                        promRef &= dr("Descrizione").ToString

                        ' Quantita must be an integer string, since a decimal value throws. The
                        ' quantity is written only when CreateUbi succeeds, but the code is still
                        ' added to usedDrawer on failure.
                        If CreateUbi(firmCode, warehouseCode, ubiCode, ubiDescription, WarehouseName, True) Then
                            WriteDetUbi(firmCode, warehouseCode, ubiCode, sheetCode, Convert.ToInt32(dr("Quantita").ToString), "M", dimensioniCommesse, promRef, "")
                        End If
                        usedDrawer.Add(ubiCode)
                    Next
                    ' Receives every location code seen in this pass, together with the slot's
                    ' firm, store and location prefix.
                    CleanSAUAfter(Me(configurationIndex, "AZI"), Me(configurationIndex, "MAG"), Me(configurationIndex, "PREFIX_UBI"), usedDrawer, "M")
                End If
                Main.Log.Debug(New Message("ReadFromAutomatedWarehouse executed"))
                Return True
            Catch ex As Exception
                Main.Log.Error(New Message($"{WarehouseName} warehouse plugin - Error on reading from automated warehouse"), ex)
                ' Any row that throws, for example on bad numeric data, ends the whole read, and
                ' earlier rows stay written.
                Return False
            End Try
        End Function

    End Class

End Namespace
