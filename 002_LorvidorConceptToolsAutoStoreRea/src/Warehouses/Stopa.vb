' Checks and runs up to 99 numbered settings groups, each tying a firm, machine and store to a
' sheet-storage exchange over XML files. The constructor validates each group once and records the
' outcome in _configurationCheck, which Execute reads to skip invalid groups. For a valid group,
' Execute may export articles changed since LASTWRITE from the database to MasterDataImp.xml in
' PATH_DEST. It may also import stock XML files from PATH_SRC, archive each under _processed and
' write its stock lines to storage locations. LASTWRITE is advanced after each successful export,
' so the next run selects only newer changes.
Imports System.Data.SqlClient
Imports System.Text
Imports System.Xml
Imports System.IO
Imports Lorvidor.Concept.Database
Imports Lorvidor.Concept.Database.SqlBuilder
Imports Lorvidor.Concept.Tools.AutoStoreReader.DataProvider
Imports Lorvidor.Core.Diagnostics.Log

Namespace Warehouses

    ''' <summary>
    ''' Stopa Warehouse plugin
    ''' </summary>
    Partial Public Class Stopa
        Inherits Warehouse

#Region " Class members "

        ''' <summary>
        ''' Used in log messages and as the source name passed to CreateUbi when importing stock.
        ''' </summary>
        Private Const WarehouseName = "Stopa"

        ''' <summary>
        ''' Base name of the export file; ".xml" is appended when it is written to PATH_DEST\tmp.
        ''' </summary>
        Private Const MasterDataFileName = "MasterDataImp"

        ''' <summary>
        ''' Maps a group index to whether it passed validation. Keys run from 1 without gaps,
        ''' because the constructor stops at the first group with no AZI.
        ''' </summary>
        Private ReadOnly _configurationCheck As Dictionary(Of Integer, Boolean)

#End Region

#Region " Class constructor "

        ''' <summary>
        ''' Validates each settings group at construction, so Execute never re-checks required
        ''' parameters; it only reads the stored result.
        ''' </summary>
        Public Sub New(name As String)

            MyBase.New(name)

            Me._configurationCheck = New Dictionary(Of Integer, Boolean)

            ' Groups are found by scanning upward. If groups 1 and 2 are set and 3 has no AZI,
            ' group 4 is never read even if it is filled in.
            For configurationIndex As Integer = 1 To 99

                If Me(configurationIndex, "AZI").Length <= 0 Then Exit For

                Log.Information(New Message($"{WarehouseName} Warehouse Plugin Configuration") _
                                            .Append("warehouse plugin prefix", Me.PluginPrefix) _
                                            .Append("configuration index", configurationIndex.ToString("00")) _
                                            .Append("firm (AZI)", Me(configurationIndex, "AZI")) _
                                            .Append("machine (MAC)", Me(configurationIndex, "MAC")) _
                                            .Append("store (MAG)", Me(configurationIndex, "MAG")) _
                                            .Append("write enable (WRITE)", Me(configurationIndex, "WRITE", "0")) _
                                            .Append("read enable (READ)", Me(configurationIndex, "READ", "0")) _
                                            .Append("filter on article class (CLASS_FILTER)", Me(configurationIndex, "CLASS_FILTER")) _
                                            .Append("Stopa source folder (PATH_SRC)", Me(configurationIndex, "PATH_SRC")) _
                                            .Append("Stopa stock file filter (FILE_FILTER)", Me(configurationIndex, "FILE_FILTER")) _
                                            .Append("Stopa destination folder (PATH_DEST)", Me(configurationIndex, "PATH_DEST")))

                Dim errors As Boolean = False

                If Me(configurationIndex, "AZI").Length = 0 Then
                    Log.Alert(New Message("Firm not configured.").Append("parameter", "AZI"))
                    errors = True
                End If


                If Me(configurationIndex, "MAC").Length = 0 Then
                    Log.Alert(New Message("Warehouse machine not configured.").Append("parameter", "MAC"))
                    errors = True
                End If


                If Me(configurationIndex, "MAG").Length = 0 Then
                    Log.Alert(New Message("Store not configured.").Append("parameter", "MAG"))
                    errors = True
                End If

                ' WRITE is parsed as an integer, and any non-zero value means enabled: "1" gives
                ' True, and "0" or an absent value (default "0") gives False. PATH_DEST is
                ' required only when writing is enabled.
                If Convert.ToBoolean(Convert.ToInt32(Me(configurationIndex, "WRITE", "0"))) AndAlso Me(configurationIndex, "PATH_DEST").Length = 0 Then
                    Log.Alert(New Message("Destination folder not configured.").Append("parameter", "PATH_DEST"))
                    errors = True
                End If

                ' Reading needs both a source folder and a file filter; neither is checked when
                ' READ is off.
                If Convert.ToBoolean(Convert.ToInt32(Me(configurationIndex, "READ", "0"))) Then
                    If Me(configurationIndex, "PATH_SRC").Length = 0 Then
                        Log.Alert(New Message("Source folder not configured.").Append("parameter", "PATH_SRC"))
                        errors = True
                    End If

                    If Me(configurationIndex, "FILE_FILTER").Length = 0 Then
                        Log.Alert(New Message("File filter not configured.").Append("parameter", "FILE_FILTER"))
                        errors = True
                    End If
                End If

                ' Invalid groups are also stored, as False, so Execute can tell "configured but
                ' broken" from "not configured" and keep scanning later indices.
                If errors Then
                    Me._configurationCheck.Add(configurationIndex, False)
                Else
                    Me._configurationCheck.Add(configurationIndex, True)
                End If
            Next configurationIndex

            ' OR-ing every stored result means one valid group is enough to avoid the alert below.
            Dim configurationFound = False
            For Each row In Me._configurationCheck
                configurationFound = configurationFound Or row.Value
            Next

            If Not configurationFound Then Log.Alert(New Message("No valid configuration found!").Append("warehouse", WarehouseName))

        End Sub

#End Region

#Region " Class methods "

        ''' <summary>
        ''' Processes the groups in index order. A failure in one step is logged but does not stop
        ''' later groups, except for an exception thrown outside the helper functions.
        ''' </summary>
        Public Overrides Sub Execute()
            Try

                For configurationIndex = 1 To 99
                    Dim configurationOk = False

                    ' A missing key marks the end of the configured groups, because the keys have
                    ' no gaps. A missing index 1 means nothing was configured, so the alert is
                    ' logged only in that case.
                    If Not Me._configurationCheck.TryGetValue(configurationIndex, configurationOk) Then
                        ' No configuration found
                        If configurationIndex = 1 Then Log.Alert(New Message($"{WarehouseName} warehouse plugin execution is not allowed. No configurations found.").Append("warehouse plugin prefix", Me.PluginPrefix))
                        Exit For
                    End If

                    ' Skips only this group; later indices are still processed.
                    If Not configurationOk Then
                        Log.Alert(New Message($"{WarehouseName} warehouse plugin execution is not allowed for configuration issues.").Append("warehouse plugin prefix", Me.PluginPrefix).Append("configuration index", configurationIndex.ToString("00")))
                        Continue For
                    End If

                    ' The non-short-circuit And lets reading run even when writing failed. The
                    ' result stays True only if every enabled step returned True.
                    Dim readWriteSuccess As Boolean = True

                    If Convert.ToBoolean(Convert.ToInt32(Me(configurationIndex, "WRITE", "0"))) Then
                        readWriteSuccess = readWriteSuccess And Me.WriteToAutomatedWarehouse(configurationIndex)
                    End If

                    If Convert.ToBoolean(Convert.ToInt32(Me(configurationIndex, "READ", "0"))) Then
                        readWriteSuccess = readWriteSuccess And Me.ReadFromAutomatedWarehouse(configurationIndex)
                        ' After the import, passes a cutoff of now minus CLEANERDAYS days (30 by
                        ' default) for the archive folder that ReadFromAutomatedWarehouse fills.
                        Me.CleanDirectory(Path.Combine(Me(configurationIndex, "PATH_SRC"), "_processed"), Date.Now.AddDays(-Convert.ToInt32(Me(configurationIndex, "CLEANERDAYS", "30"))))
                    End If

                    'set this firm mapping link as synchronized
                    Main.ConceptHelper.SaveConfig($"MACHINELINK_LASTSYNC_{Me(configurationIndex, "MAC")}", Me(configurationIndex, "AZI"), Date.Now.ToString("dd/MM/yyyy HH:mm:ss"), Me.Name)

                    ' The last-sync timestamp above is saved even when a step failed; only this
                    ' information message depends on success.
                    If readWriteSuccess Then
                        Log.Information(New Message($"{WarehouseName} warehouse plugin executed.").Append("configuration index", configurationIndex.ToString("00")))
                    End If

                Next configurationIndex

            Catch ex As Exception
                ' An exception here ends the loop, so any remaining groups wait until the next
                ' Execute.
                Log.Error(New Message($"Error executing {WarehouseName} plugin"), ex)

            End Try
        End Sub

        ' Write to automated warehouse destination files
        Private Function WriteToAutomatedWarehouse(configurationIndex As Integer) As Boolean

            Try

                Dim lastUpdateDate As Date '       Date from which consider changes
                Dim updateCounter As Integer = 0 ' Counter for updated articles

                ' Captured before the query, so rows changed while the export runs have dates at
                ' or after the stored LASTWRITE and are selected again next time.
                Dim currentDateTime = Now '         Cache current date and time

                ' Store file into TMP folder
                Dim masterDataFilename = Path.Combine(Me(configurationIndex, "PATH_DEST"), "tmp", $"{Stopa.MasterDataFileName}.xml")

                'if the last write date is configured, take that date
                If Me(configurationIndex, "LASTWRITE").Trim.Length > 0 Then
                    ' LASTWRITE is parsed with the current culture, matching the
                    ' currentDateTime.ToString used when it is saved.
                    lastUpdateDate = Convert.ToDateTime(Me(configurationIndex, "LASTWRITE"))
                Else
                    '  Default date in order to select all
                    lastUpdateDate = New Date(2000, 1, 1)
                End If

                ' Read new articles modified from last run
                Dim dbTable As DataTable = Nothing
                Using sqlConnection As New SqlConnection(Main.ConnectionString)
                    ' Open database connection
                    Try
                        sqlConnection.Open()
                    Catch ex As Exception
                        Log.Error(New Message($"{WarehouseName} warehouse plugin - Error on open database"), ex)
                        ' A database that cannot be opened counts as a failed write for Execute,
                        ' and LASTWRITE is left unchanged.
                        Return False
                    End Try

                    Dim sqlQuery As New SqlBuilder.Query(Main.SqlHandler)
                    sqlQuery.Sql.AppendLine("SELECT * FROM A01_ART_ICO ART")
                    sqlQuery.Sql.AppendLine("INNER JOIN A01_ART_FMT FMT ON ART.CDART = FMT.CDART AND ART.ARLAM = 1")
                    sqlQuery.Sql.AppendLine("INNER JOIN TAB_MAT MAT ON ART.ARMAT = MAT.CDMAT")
                    ' Rows qualify when their format was inserted or modified on or after
                    ' LASTDATE. With no LASTWRITE, the 2000-01-01 default selects every format,
                    ' and the ARLAM = 1 join condition filters every run.
                    sqlQuery.Sql.AppendLine("WHERE FMT.DTINS >= @LASTDATE")
                    sqlQuery.Sql.AppendLine("OR FMT.DTMDF >= @LASTDATE")
                    sqlQuery.Parameters.Add("LASTDATE", lastUpdateDate)

                    ' The query runs for this group's firm (AZI).
                    dbTable = sqlQuery.Execute(Me(configurationIndex, "AZI"))
                End Using

                ' Cycle over all found articles ...
                If Not dbTable Is Nothing AndAlso dbTable.Rows.Count > 0 Then

                    ' The file is built in a tmp subfolder, so a partly written file never sits in
                    ' PATH_DEST itself.
                    If Not Directory.Exists(Path.Combine(Me(configurationIndex, "PATH_DEST"), "tmp")) Then
                        Directory.CreateDirectory(Path.Combine(Me(configurationIndex, "PATH_DEST"), "tmp"))
                    End If

                    ' The XML literal builds a new document on each access, so rows from earlier
                    ' runs never carry over.
                    Dim xmlMasterData As XDocument = Me.MasterDataHeader

                    For Each R As DataRow In dbTable.Rows

                        ' A fresh element per row; reusing one element would move it instead of
                        ' adding a new sheet.
                        Dim detailElement = Me.MasterDataDetail
                        ' Values are cut to fixed widths by MaxLength; for example, a 25-character
                        ' LMCOE keeps its first 21 characters.
                        detailElement.Attribute("IdentNo").Value = Me.MaxLength(R("LMCOE").ToString(), 21)
                        ' The description joins ARDES and CDFMT with a space. A 38-character
                        ' description plus " A1" is 41 characters, so the last character is
                        ' dropped.
                        detailElement.<Description>.Value = Me.MaxLength($"{R("ARDES")} {R("CDFMT")}", 40)
                        detailElement.<BasicMaterial>.Value = Me.MaxLength(R("ARMAT").ToString(), 20)
                        ' Decimal commas become dots, so "7,85" is written as "7.85" whatever the
                        ' machine culture.
                        detailElement.<SpecificWeight>.Value = R("MAPSP").ToString().Replace(",", ".")
                        detailElement.<UnitOfSpecificWeight>.Value = "kg/dm3"
                        ' Joins material and thickness; ARMAT "S235" with ARDMZ "2,5" gives
                        ' "S235-2.5", at most 16 characters.
                        detailElement.<Material>.Value = Me.MaxLength($"{R("ARMAT")}-{R("ARDMZ").ToString().Replace(",", ".")}", 16)
                        detailElement.<MaterialDescription>.Value = Me.MaxLength($"{R("MADES")}", 40)
                        detailElement.<MaterialThickness>.Value = R("ARDMZ").ToString().Replace(",", ".")
                        detailElement.<Length>.Value = R("LMDMX").ToString().Replace(",", ".")
                        detailElement.<Width>.Value = R("LMDMY").ToString().Replace(",", ".")
                        xmlMasterData.Element("PPSImport").Element("RawSheets").Add(detailElement)

                        updateCounter += 1
                    Next

                    xmlMasterData.Save(masterDataFilename)

                    ' Load current file
                    Dim loadedDocument = New XmlDocument()
                    ' Reloading parses the saved file. A parse error throws into the catch before
                    ' the move, so the file stays in tmp and LASTWRITE does not advance.
                    loadedDocument.Load(masterDataFilename)

                    ' Move file to parent folder
                    File.Move(masterDataFilename, Path.Combine(Me(configurationIndex, "PATH_DEST"), Path.GetFileName(masterDataFilename)))

                    ' Reached only after the move succeeds, so a failed save, reload or move means
                    ' the same rows are exported again next run. When no rows are found, this line
                    ' is skipped and LASTWRITE keeps its old value.
                    Me.UpdateConfig(configurationIndex, "LASTWRITE", currentDateTime.ToString)

                End If

                ' updateCounter stays 0 when the query returns no rows, so that case logs only at
                ' debug level.
                If updateCounter > 0 Then
                    Log.Information(New Message($"WriteToAutomatedWarehouse executed").Append("art updated", updateCounter.ToString()))
                Else
                    Log.Debug(New Message($"WriteToAutomatedWarehouse executed"))
                End If

                Return True

            Catch ex As Exception
                Log.Error(New Message($"{WarehouseName} warehouse plugin - Error on writing to automated warehouse"), ex)
                Return False

            End Try

        End Function

        ' Read from automated warehouse source files
        Private Function ReadFromAutomatedWarehouse(configurationIndex As Integer) As Boolean

            Try

                Dim sourcePath = Me(configurationIndex, "PATH_SRC")

                Dim fileCounter = 0

                ' Read each file matching the file filter in the folder ...
                For Each entry In Directory.GetFiles(sourcePath, Me(configurationIndex, "FILE_FILTER", "*.xml"), SearchOption.TopDirectoryOnly)

                    ' Archive folder layout is _processed\yyyy\yyyyMMdd under the source folder.
                    ' CreateDirectory does nothing when the folder already exists.
                    Dim filename = Path.Combine(Path.Combine(Path.Combine(sourcePath, "_processed"), Date.Now.ToString("yyyy")), Date.Now.ToString("yyyyMMdd"))
                    Directory.CreateDirectory(filename)
                    ' The archived name adds a time stamp before the extension: "stock.xml"
                    ' becomes "stock_<yyyyMMdd_HHmmss>.xml", so repeated names in one day stay
                    ' apart.
                    filename = Path.Combine(filename, $"{Path.GetFileNameWithoutExtension(entry)}_{Date.Now.ToString("yyyyMMdd_HHmmss")}{Path.GetExtension(entry)}")

                    ' The source is deleted only after the copy helper reports success, and then
                    ' the archived copy is parsed. A failed copy leaves the file in place for the
                    ' next run.
                    If Lorvidor.Core.IO.File.Copy(Log, entry, filename, 5) Then
                        File.Delete(entry)

                        ' ReadFile catches its own errors and returns 0, so one bad file does not
                        ' stop the files after it.
                        fileCounter += Me.ReadFile(configurationIndex, filename)
                    Else
                        Log.Warning(New Message("Problems copying the file to be processed at the destination").Append("source file", entry).Append("destination", filename))
                    End If

                Next

                ' Returns True even when some copies failed; those failures are only logged as
                ' warnings.
                Return True

            Catch ex As Exception
                Log.Error(New Message($"{WarehouseName} warehouse plugin - Error on reading from automated warehouse"), ex)
                Return False

            End Try

        End Function

        ''' <summary>
        ''' Imports one stock file and returns how many stock entries were matched to an article.
        ''' Each matched entry is written to a storage location, and the list of locations seen is
        ''' passed on to CleanSAUAfter.
        ''' </summary>
        Private Function ReadFile(configurationIndex As Integer, inputFile As String) As Integer

            Try

                Dim xmlDoc As XmlDocument = New XmlDocument()
                Dim contatore As Integer = 0
                Dim listMagUbicazioni As List(Of String) = New List(Of String)()
                Dim firm As String = Me(configurationIndex, "AZI")
                Dim store As String = Me(configurationIndex, "MAG")
                Dim ubiPrefix = Me(configurationIndex, "PREFIX_UBI")
                ' The whole file is read into memory and parsed in one step.
                xmlDoc.LoadXml(File.ReadAllText(inputFile))

                For Each node As XmlNode In xmlDoc.SelectNodes("PPSExport/Store/StorageLocation")

                    For Each singleAreaNode As XmlNode In node.SelectNodes("Stock")

                        For Each singleStockNode As XmlNode In singleAreaNode.SelectNodes("SingleStock")
                            Dim articleCode As String = ""
                            Dim formatCode As String = ""

                            ' Entries whose StockIdentNo is not resolved by GetSheetInfo are
                            ' skipped entirely: no location is written, it is not added to the
                            ' list and it is not counted.
                            If GetSheetInfo(firm, singleStockNode.Attributes("StockIdentNo").Value, articleCode, formatCode, True) Then
                                ' Location codes get the PREFIX_UBI prefix, which is also passed
                                ' to CleanSAUAfter below.
                                Dim ubicazione As String = ubiPrefix & singleStockNode("StorageLocation").InnerText
                                ' Only a ".000" fraction is stripped: "12.000" becomes 12. A value
                                ' like "12.500" fails conversion, so the catch returns 0 and
                                ' CleanSAUAfter is not reached for this file.
                                Dim qty As Integer = Convert.ToInt32(singleStockNode("Quantity").InnerText.Replace(".000", ""))
                                Dim lot As String = singleStockNode("BatchNo").InnerText.Trim()

                                ' When GET_CPT_CERTIFICATE is enabled, the batch number is
                                ' replaced by the value GetCertificate returns for it.
                                If Convert.ToBoolean(Convert.ToInt32(Me(configurationIndex, "GET_CPT_CERTIFICATE", "0"))) Then
                                    lot = GetCertificate(firm, lot)
                                End If

                                ' The stock line is written only if CreateUbi returns True. The
                                ' location is still added to the list below either way.
                                If CreateUbi(firm, store, ubicazione, ubicazione, WarehouseName, True) Then WriteDetUbi(firm, store, ubicazione, articleCode, qty, "M", formatCode, lot, "C")

                                listMagUbicazioni.Add(ubicazione)
                                contatore += 1
                            End If

                        Next
                    Next
                Next

                ' Runs once, after all entries are written, with every location seen in this file,
                ' together with the firm, store and prefix.
                CleanSAUAfter(firm, store, ubiPrefix, listMagUbicazioni, "M")

                Return contatore

            Catch ex As Exception
                Log.Error(New Message($"{WarehouseName} warehouse plugin - Error on Read File"), ex)
                Return 0
            End Try
        End Function

#End Region

#Region " Private helpers - XML templates "

        ''' <summary>
        ''' Cuts a string to at most length characters; shorter strings come back whole, so ("abc",
        ''' 2) gives "ab" and ("ab", 5) gives "ab".
        ''' </summary>
        Private Function MaxLength(str As String, length As Integer) As String
            Return str.Substring(0, Math.Min(str.Length, length))
        End Function

        ''' <summary>
        ''' Each access builds a new document holding an empty RawSheets element, which the export
        ''' fills with one RawSheet per article.
        ''' </summary>
        Private ReadOnly Property MasterDataHeader As XDocument
            Get
                Return <?xml version="1.0" encoding="UTF-8" standalone="yes"?>
                       <PPSImport xmlns:xsi="http://www.w3.org/2001/XMLSchema-instance">
                           <RawSheets></RawSheets>
                       </PPSImport>
            End Get
        End Property

        ''' <summary>
        ''' Master Data detail line
        ''' </summary>
        Private ReadOnly Property MasterDataDetail As XElement
            Get
                ' UnitOfDimension and StockUnit are fixed here. The other children and the IdentNo
                ' attribute start empty and are filled for each row by WriteToAutomatedWarehouse.
                Return <RawSheet IdentNo="">
                           <Description></Description>
                           <BasicMaterial></BasicMaterial>
                           <SpecificWeight></SpecificWeight>
                           <UnitOfSpecificWeight></UnitOfSpecificWeight>
                           <Material></Material>
                           <MaterialDescription></MaterialDescription>
                           <MaterialThickness></MaterialThickness>
                           <Length></Length>
                           <Width></Width>
                           <UnitOfDimension>mm</UnitOfDimension>
                           <StockUnit>Stk</StockUnit>
                       </RawSheet>
            End Get
        End Property

#End Region

    End Class

End Namespace
