' Gives warehouse plugins a shared base: subclasses supply Execute, and the constructor loads
' their settings from SYS_CFG into an in-memory table keyed by a two-digit index and a setting
' name. ReadConfig reads that table, and UpdateConfig changes it and saves the value under the
' same key layout the constructor reads back. The remaining helpers read and write warehouse rows
' (locations, stock rows, sheet articles and formats, materials, certificates) and prune dated
' folders. Each helper logs any exception and returns False or an empty string instead of
' throwing, so callers must check the return value.
Imports Lorvidor.Concept
Imports Lorvidor.Core

Public MustInherit Class Warehouse

    ''' <summary>
    ''' Outer key is the two-digit index taken from a setting key; inner key is the rest of the key
    ''' after that index. The constructor fills it and UpdateConfig changes it, so reads see values
    ''' saved during this object's lifetime.
    ''' </summary>
    Private ReadOnly _config As Dictionary(Of Integer, Dictionary(Of String, String))
    ''' <summary>
    ''' Set once in the constructor. It forms part of PluginPrefix and of the LIKE pattern used to
    ''' load settings, so both depend on it.
    ''' </summary>
    Private _Name As String = ""

    Public MustOverride Sub Execute()
    Public ReadOnly Property Name As String
        Get
            Return _Name
        End Get
    End Property

    Public Shared ReadOnly Property Prefix As String
        Get
            Return "AUTOSTOREREADER_WAREHOUSE_"
        End Get
    End Property

    ''' <summary>
    ''' With name "A" this gives "AUTOSTOREREADER_A". Full setting keys are this prefix, an
    ''' underscore, a two-digit index, an underscore and the setting name.
    ''' </summary>
    Protected ReadOnly Property PluginPrefix As String
        Get
            Return "AUTOSTOREREADER_" & _Name
        End Get
    End Property
    ''' <summary>
    ''' Default parameterised property, so a subclass can write Me(1, "PATH"). It falls back to the
    ''' default value when either the index or the setting name is missing. Lookups use the
    ''' dictionary's default string comparer, which is case-sensitive.
    ''' </summary>
    Default Protected ReadOnly Property ReadConfig(ByVal index As Integer, ByVal configName As String, Optional ByVal [default] As String = "") As String
        Get
            Dim config As Dictionary(Of String, String) = Nothing
            If _config.TryGetValue(index, config) Then
                Dim value As String = ""
                If config.TryGetValue(configName, value) Then
                    Return value
                End If
            End If
            Return [default]
        End Get
    End Property

    ''' <summary>
    ''' Adds or overwrites the value in memory, creating the inner dictionary for an index not seen
    ''' before, and then persists it. The memory change happens first, so it stays in place even
    ''' when saving throws.
    ''' </summary>
    Protected Sub UpdateConfig(ByVal index As Integer, ByVal configName As String, ByVal value As String)
        Dim config As Dictionary(Of String, String) = Nothing
        If _config.TryGetValue(index, config) Then
            If config.ContainsKey(configName) Then
                config(configName) = value
            Else
                config.Add(configName, value)
            End If
        Else
            config = New Dictionary(Of String, String)
            config.Add(configName, value)
            _config.Add(index, config)
        End If
        ' Index 3 with name "A" and setting "PATH" saves under "AUTOSTOREREADER_A_03_PATH". The
        ' "00" format pads to the two digits the constructor's pattern expects.
        ConceptHelper.SaveConfig(PluginPrefix & "_" & index.ToString("00") & "_" & configName, String.Empty, value)
    End Sub

    ''' <summary>
    ''' Any failure, including a failed connection, is logged and not thrown. The object is still
    ''' created, with _config holding whatever rows were read before the failure, so ReadConfig may
    ''' then return defaults.
    ''' </summary>
    Protected Sub New(ByVal name As String)
        Try
            _Name = name
            _config = New Dictionary(Of Integer, Dictionary(Of String, String))
            ' Starts at -1, which no parsed two-digit index can equal, so the first row always
            ' opens a new inner dictionary.
            Dim index As Integer = -1
            Dim config As Dictionary(Of String, String)
            Using sqlConnection As New SqlClient.SqlConnection(ConnectionString)
                sqlConnection.Open()
                ' ORDER BY KEYCF keeps all keys of one index next to each other, because they
                ' share the same prefix and digits. The loop relies on this: it opens one inner
                ' dictionary when the index changes, and a repeated index out of order would make
                ' _config.Add throw.
                Dim sql As String = "SELECT KEYCF, CFVAL FROM SYS_CFG WHERE KEYCF Like @KEYCF ESCAPE @ESCAPE ORDER BY KEYCF"
                Using sqlCommand As New SqlClient.SqlCommand(sql, sqlConnection)
                    ' The backslashes make each underscore match a literal underscore instead of
                    ' any single character. [0-9][0-9] requires exactly two digits, and the
                    ' trailing % matches any setting name.
                    sqlCommand.Parameters.AddWithValue("@KEYCF", "AUTOSTOREREADER\_" & _Name & "\_[0-9][0-9]\_%")
                    ' Declares backslash as the escape character that the pattern above uses.
                    sqlCommand.Parameters.AddWithValue("@ESCAPE", "\")
                    Using sqlDataReader As SqlClient.SqlDataReader = SqlHandler.ExecuteReader(sqlCommand)
                        ' A reader of Nothing ends the loop at once and leaves _config empty.
                        Do While sqlDataReader IsNot Nothing AndAlso sqlDataReader.Read
                            Dim conf As String = sqlDataReader("KEYCF").ToString
                            ' For name "A", "AUTOSTOREREADER_A_" is 18 characters long, so the two
                            ' characters from position 18 hold the index.
                            ' "AUTOSTOREREADER_A_03_PATH" gives 3.
                            Dim kindex As Integer = Convert.ToInt32(conf.Substring((PluginPrefix & "_").Length, 2))
                            ' "_00_" is used only for its length: it skips the index and both
                            ' underscores. The same example key yields "PATH".
                            Dim key As String = conf.Substring((PluginPrefix & "_00_").Length)
                            ' A new index creates and registers its inner dictionary. A repeated
                            ' index adds to the one created for it, which works because the rows
                            ' are sorted.
                            If kindex <> index Then
                                config = New Dictionary(Of String, String) From {
                                    {key, sqlDataReader("CFVAL").ToString}
                                }
                                Me._config.Add(kindex, config)
                                index = kindex
                            Else
                                Me._config(kindex).Add(key, sqlDataReader("CFVAL").ToString)
                            End If
                        Loop
                    End Using
                End Using
            End Using
            ' Logged only after every row has been read; a failure goes to the Catch block
            ' instead.
            Dim message As New Lorvidor.Core.Diagnostics.Log.Message("Warehouse plugin added")
            message.Append("name", name)
            Log.Log(message, Core.Diagnostics.Log.Types.Information, Core.Diagnostics.Log.Levels.Priority_Two)
        Catch ex As Exception
            Log.Error(New Lorvidor.Core.Diagnostics.Log.Message("Error creating warehouse plugin").Append("name", name), ex)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes A01_ART_SAU rows for the given store and type whose location, joined through
    ''' A01_UBI_MAG, has the given UBAUT flag. A non-empty prefixUbi also limits the deletion to
    ''' location codes that start with it. Because of the inner join, stock rows whose location no
    ''' longer exists in A01_UBI_MAG are not touched.
    ''' </summary>
    Public Function CleanSAU(ByVal azi As String, ByVal cdmag As String, Optional ByVal tpmag As String = "M", Optional ubaut As Boolean = True, Optional ByVal prefixUbi As String = "") As Boolean
        Try
            Dim query As New Database.SqlBuilder.Query(SqlHandler)
            query.Sql.AppendLine("DELETE SAU ")
            query.Sql.AppendLine("FROM   A01_ART_SAU SAU")
            query.Sql.AppendLine("INNER JOIN A01_UBI_MAG UBI ON SAU.CDUBI = UBI.CDUBI")
            query.Sql.AppendLine("WHERE  SAU.CDMAG = @CDMAG")
            query.Sql.AppendLine("AND    SAU.TPMAG = @TPMAG")
            query.Sql.AppendLine("AND    UBI.UBAUT = @UBAUT")
            ' An empty prefix adds no location filter, so every matching row of the store is
            ' deleted. A prefixUbi of Nothing throws here, and the call returns False.
            If prefixUbi.Length > 0 Then
                query.Sql.AppendLine("AND    UBI.CDUBI LIKE @PREFIXUBI")
            End If
            query.Parameters.Add("@TPMAG", tpmag)
            query.Parameters.Add("@CDMAG", cdmag)
            query.Parameters.Add("@UBAUT", ubaut)
            ' Always added, so "A1" becomes "A1%". It only matters when the LIKE clause above was
            ' appended.
            query.Parameters.Add("@PREFIXUBI", prefixUbi & "%")

            query.Execute(azi)

            Return True
        Catch ex As Exception
            Log.Error(New Lorvidor.Core.Diagnostics.Log.Message("Error Clear SAU"), ex)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Deletes location rows of a store, optionally only those whose code starts with prefixUbi.
    ''' There is no UBAUT filter here. Running this before CleanSAU leaves stock rows that
    ''' CleanSAU's join can no longer reach.
    ''' </summary>
    Public Function CleanUbi(ByVal azi As String, ByVal cdmag As String, Optional ByVal prefixUbi As String = "") As Boolean
        Try
            Dim query As New Database.SqlBuilder.Query(SqlHandler)
            query.Sql.AppendLine("DELETE MAG ")
            query.Sql.AppendLine("FROM   A01_UBI_MAG MAG")
            query.Sql.AppendLine("WHERE  MAG.CDMAG = @CDMAG")
            If prefixUbi.Length > 0 Then
                query.Sql.AppendLine("AND    MAG.CDUBI LIKE @PREFIXUBI")
            End If
            query.Parameters.Add("@CDMAG", cdmag)
            query.Parameters.Add("@PREFIXUBI", prefixUbi & "%")

            query.Execute(azi)

            Return True
        Catch ex As Exception
            Log.Error(New Lorvidor.Core.Diagnostics.Log.Message("Error Clear UBI"), ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes stock rows of the store and type, optionally under a location prefix, whose location
    ''' is not in cdubi. This keeps only the listed locations. It does not join A01_UBI_MAG, so
    ''' UBAUT plays no part. A cdubi of Nothing throws, and the call returns False.
    ''' </summary>
    Public Function CleanSAUAfter(ByVal azi As String, ByVal cdmag As String, ByVal prefixUbi As String, ByVal cdubi As List(Of String), Optional ByVal tpmag As String = "M") As Boolean
        Try
            Dim query As New Database.SqlBuilder.Query(SqlHandler)
            Dim ubis As String = ""
            Dim index As Integer = 0
            ' Builds one placeholder per code, @UBI0 to @UBIn, so each code is passed as a
            ' parameter instead of being pasted into the SQL.
            For index = 0 To cdubi.Count - 1
                ubis &= "@UBI" & index.ToString & ","
            Next
            ' This drops the trailing comma, so three codes give "@UBI0,@UBI1,@UBI2". An empty
            ' list gives "", and then no row is kept.
            ubis = ubis.TrimEnd(","c)
            query.Sql.AppendLine("DELETE SAU ")
            query.Sql.AppendLine("FROM   A01_ART_SAU SAU")
            query.Sql.AppendLine("WHERE  SAU.CDMAG = @CDMAG")
            query.Sql.AppendLine("AND  SAU.TPMAG = @TPMAG")
            If prefixUbi.Length > 0 Then
                query.Sql.AppendLine("AND    SAU.CDUBI LIKE @PREFIXUBI")
            End If
            If ubis.Length > 0 Then
                query.Sql.AppendLine("AND  SAU.CDUBI NOT IN (" & ubis & ")")
            End If

            query.Parameters.Add("@CDMAG", cdmag)
            query.Parameters.Add("@TPMAG", tpmag)
            query.Parameters.Add("@PREFIXUBI", prefixUbi & "%")
            ' Reset to 0 so the values are added in the same list order as the placeholders: @UBI0
            ' gets the first code, @UBI1 the second.
            index = 0
            For Each ubi As String In cdubi
                query.Parameters.Add("@UBI" & index, ubi)
                index = index + 1
            Next
            query.Execute(azi)

            Return True
        Catch ex As Exception
            Log.Error(New Lorvidor.Core.Diagnostics.Log.Message("Error Clear SAU After"), ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts a location only when no row with that code exists yet, and returns True in both
    ''' cases. An existing row is left unchanged. The check matches CDUBI alone, so a code already
    ''' stored under another store also counts as present.
    ''' </summary>
    Public Function CreateUbi(ByVal azi As String, ByVal cdmag As String, ByVal cdubi As String, ByVal desubi As String, ByVal usins As String, Optional ubaut As Boolean = True) As Boolean
        Try
            Using sqlConnection As New SqlClient.SqlConnection(ConnectionString)
                sqlConnection.Open()
                Dim tData As DataTable
                Using sqlCommand As New SqlClient.SqlCommand(Database.Helper.ReplaceFirm("SELECT CDUBI FROM A01_UBI_MAG WHERE CDUBI = @CDUBI", azi), sqlConnection)
                    sqlCommand.Parameters.AddWithValue("@CDUBI", cdubi)
                    tData = SqlHandler.FillDataTable(sqlCommand)
                End Using
                ' Both a table of Nothing and an empty table mean the code is absent.
                If tData Is Nothing OrElse tData.Rows.Count <= 0 Then
                    Dim insCommand As New Database.SqlBuilder.Insert("A01_UBI_MAG", SqlHandler, azi)
                    insCommand.Columns.Add("CDUBI", cdubi)
                    insCommand.Columns.Add("UBDES", desubi)
                    insCommand.Columns.Add("CDMAG", cdmag)
                    insCommand.Columns.Add("UBAUT", ubaut)
                    insCommand.Columns.Add("USINS", usins)
                    ' DTINS takes the local time at insert.
                    insCommand.Columns.Add("DTINS", Date.Now)
                    insCommand.Execute()
                End If
            End Using
            Return True
        Catch ex As Exception
            Log.Error(New Lorvidor.Core.Diagnostics.Log.Message("Error Create UBI"), ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Upserts one stock row matched by store, article, type, location, format and SQLAV -1. SUGIA
    ''' is set to qta, replacing any earlier amount rather than adding to it. When cddet is empty,
    ''' TPDET and CDDET are both cleared, whatever tpdet holds.
    ''' </summary>
    Public Function WriteDetUbi(ByVal azi As String, ByVal cdmag As String, ByVal cdubi As String, ByVal cdart As String, ByVal qta As Integer, Optional ByVal tpmag As String = "M", Optional ByVal cdfmt As String = "", Optional ByVal cddet As String = "", Optional ByVal tpdet As String = "C") As Boolean
        Try
            Using sqlConnection As New SqlClient.SqlConnection(ConnectionString)
                sqlConnection.Open()
                Dim id As Integer
                Dim query As New Database.SqlBuilder.Query(SqlHandler)
                query.Sql.AppendLine("SELECT RECORD_ID")
                query.Sql.AppendLine("FROM   A01_ART_SAU")
                query.Sql.AppendLine("WHERE  CDMAG = @CDMAG")
                query.Sql.AppendLine("AND    CDART = @CDART")
                query.Sql.AppendLine("AND    TPMAG = @TPMAG")
                query.Sql.AppendLine("AND    CDUBI = @CDUBI")
                query.Sql.AppendLine("AND    SQLAV = @SQLAV")
                query.Sql.AppendLine("AND    CDFMT = @CDFMT")
                query.Parameters.Add("@CDMAG", cdmag)
                query.Parameters.Add("@CDART", cdart)
                query.Parameters.Add("@TPMAG", tpmag)
                query.Parameters.Add("@CDUBI", cdubi)
                query.Parameters.Add("@CDFMT", cdfmt)
                ' The same -1 is written on insert below, so rows created here are found again by
                ' later calls.
                query.Parameters.Add("@SQLAV", -1)
                ' Convert.ToInt32 turns Nothing into 0, so when no row is found the insert branch
                ' runs. With several matches, only the first row's id is used.
                id = Convert.ToInt32(query.ExecuteScalar(azi))
                If id > 0 Then
                    Dim updCommand As New Database.SqlBuilder.Update("A01_ART_SAU", SqlHandler, azi)
                    updCommand.Columns.Add("SUGIA", qta)
                    If cddet.Length > 0 Then
                        updCommand.Columns.Add("TPDET", tpdet)
                        updCommand.Columns.Add("CDDET", cddet)
                    Else
                        updCommand.Columns.Add("TPDET", "")
                        updCommand.Columns.Add("CDDET", "")
                    End If
                    updCommand.Execute("WHERE RECORD_ID = {0}", id)
                Else
                    Dim insCommand As New Database.SqlBuilder.Insert("A01_ART_SAU", SqlHandler, azi)
                    insCommand.Columns.Add("TPMAG", tpmag)
                    insCommand.Columns.Add("CDMAG", cdmag)
                    insCommand.Columns.Add("CDART", cdart)
                    insCommand.Columns.Add("CDFMT", cdfmt)
                    insCommand.Columns.Add("SQLAV", -1)
                    insCommand.Columns.Add("CDLAV", "")
                    If cddet.Length > 0 Then
                        insCommand.Columns.Add("TPDET", tpdet)
                        insCommand.Columns.Add("CDDET", cddet)
                    Else
                        insCommand.Columns.Add("TPDET", "")
                        insCommand.Columns.Add("CDDET", "")
                    End If
                    insCommand.Columns.Add("CDUBI", cdubi)
                    insCommand.Columns.Add("SUGIA", qta)
                    insCommand.Execute()
                End If
            End Using
            Return True
        Catch ex As Exception
            Log.Error(New Lorvidor.Core.Diagnostics.Log.Message("Error Check DET UBI"), ex)
            Return False
        End Try
    End Function

    Public Function GetSheetCode(ByVal azi As String, ByVal material As String, ByVal thickness As Double) As String
        Try
            GetSheetCode = ""
            Using sqlConnection As New SqlClient.SqlConnection(ConnectionString)
                sqlConnection.Open()
                Dim query As New Database.SqlBuilder.Query(SqlHandler)
                query.Sql.AppendLine("SELECT dbo.A01_XFN_GET_ART_LAM(@ARMAT, @ARDMZ, @GET_DES)")
                query.Parameters.Add("@ARMAT", material)
                query.Parameters.Add("@ARDMZ", thickness)
                query.Parameters.Add("@GET_DES", False)
                GetSheetCode = query.ExecuteScalar(azi).ToString
            End Using
        Catch ex As Exception
            Log.Error(New Lorvidor.Core.Diagnostics.Log.Message("Error Get Sheet Code").
                      Append("Material", material).
                      Append("Thickness", thickness.ToString), ex)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Looks up a sheet format either by external code (LMCOE) or by article plus format. On a
    ''' match it fills all three ByRef values from the first row. With no match it returns False and
    ''' leaves them as they were.
    ''' </summary>
    Public Function GetSheetInfo(ByVal azi As String, ByRef cdext As String, ByRef cdart As String, ByRef cdfmt As String, Optional ByVal getByCodext As Boolean = True) As Boolean
        Try
            Dim data As DataTable
            Using sqlConnection As New SqlClient.SqlConnection(ConnectionString)
                sqlConnection.Open()
                Dim query As New Database.SqlBuilder.Query(SqlHandler)
                If getByCodext Then
                    query.Sql.AppendLine("SELECT *")
                    query.Sql.AppendLine("FROM   A01_ART_FMT")
                    query.Sql.AppendLine("WHERE  LMCOE = @LMCOE")
                    query.Parameters.Add("@LMCOE", cdext)
                Else
                    query.Sql.AppendLine("SELECT *")
                    query.Sql.AppendLine("FROM   A01_ART_FMT")
                    query.Sql.AppendLine("WHERE  CDART = @CDART")
                    query.Sql.AppendLine("AND  CDFMT = @CDFMT")
                    query.Parameters.Add("@CDART", cdart)
                    query.Parameters.Add("@CDFMT", cdfmt)
                End If
                data = query.Execute(azi)
            End Using
            If data IsNot Nothing AndAlso data.Rows.Count > 0 Then
                cdart = data.Rows(0)("CDART").ToString
                cdfmt = data.Rows(0)("CDFMT").ToString
                cdext = data.Rows(0)("LMCOE").ToString
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Log.Error(New Lorvidor.Core.Diagnostics.Log.Message("Error Get Sheet Info").
                      Append("cdext", cdext).
                      Append("cdart", cdart), ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' True when A01_ART_ICO holds at least one row for cdart. cdart is passed ByRef but never
    ''' changed.
    ''' </summary>
    Public Function ArticleExist(ByVal azi As String, ByRef cdart As String) As Boolean
        Try
            Dim data As DataTable
            Using sqlConnection As New SqlClient.SqlConnection(ConnectionString)
                sqlConnection.Open()
                Dim query As New Database.SqlBuilder.Query(SqlHandler)
                query.Sql.AppendLine("SELECT *")
                query.Sql.AppendLine("FROM   A01_ART_ICO")
                query.Sql.AppendLine("WHERE  CDART = @CDART")
                query.Parameters.Add("@CDART", cdart)
                data = query.Execute(azi)
            End Using
            If data IsNot Nothing AndAlso data.Rows.Count > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Log.Error(New Lorvidor.Core.Diagnostics.Log.Message("Error Function Article Exist").
                      Append("cdart", cdart), ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' extMaterial takes precedence over material. When both are empty, no query runs, data stays
    ''' Nothing and the result is False. On a match it overwrites material, description and mapsp
    ''' from the first row.
    ''' </summary>
    Public Function GetMaterialInfo(ByVal extMaterial As String, ByRef material As String, ByRef description As String, ByRef mapsp As Double) As Boolean
        Try
            Dim data As DataTable = Nothing
            Using sqlConnection As New SqlClient.SqlConnection(ConnectionString)
                sqlConnection.Open()
                If extMaterial <> "" Then
                    Dim query As New Database.SqlBuilder.Query(SqlHandler)
                    query.Sql.AppendLine("SELECT *")
                    query.Sql.AppendLine("FROM   TAB_MAT")
                    query.Sql.AppendLine("WHERE  MAEXT = @MAEXT")
                    query.Parameters.Add("@MAEXT", extMaterial)
                    data = query.Execute("")
                ElseIf material <> "" Then
                    Dim query As New Database.SqlBuilder.Query(SqlHandler)
                    query.Sql.AppendLine("SELECT *")
                    query.Sql.AppendLine("FROM   TAB_MAT")
                    query.Sql.AppendLine("WHERE  CDMAT = @CDMAT")
                    query.Parameters.Add("@CDMAT", material)
                    data = query.Execute("")
                End If

                If data IsNot Nothing AndAlso data.Rows.Count > 0 Then
                    material = data.Rows(0)("CDMAT").ToString
                    description = data.Rows(0)("MADES").ToString
                    ' MAPSP is converted from text using the current culture. If the conversion
                    ' fails, the call returns False, but material and description have already
                    ' been overwritten.
                    mapsp = Convert.ToDouble(data.Rows(0)("MAPSP").ToString)
                    Return True
                Else
                    Return False
                End If
            End Using
        Catch ex As Exception
            Log.Error(New Lorvidor.Core.Diagnostics.Log.Message("Error Get Material").
                      Append("extmaterial", extMaterial), ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts a sheet article in A01_ART_ICO with the given code, description, material and
    ''' thickness. Class, units and the other flags are fixed values. No existence check is made
    ''' first. It returns True only when Execute returns a value above zero.
    ''' </summary>
    Public Function CreateArticleSheet(ByVal azi As String, ByVal cdart As String, ByVal desart As String, ByVal material As String, ByVal dimz As Double, ByVal usins As String) As Boolean
        Try
            Using sqlConnection As New SqlClient.SqlConnection(ConnectionString)
                sqlConnection.Open()
                Dim insCommand As New Database.SqlBuilder.Insert("A01_ART_ICO", SqlHandler, azi)
                insCommand.Columns.Add("CDART", cdart)
                insCommand.Columns.Add("USINS", usins)
                insCommand.Columns.Add("DTINS", Date.Now)
                insCommand.Columns.Add("ARANN", False)
                insCommand.Columns.Add("ARINV", Date.Now)
                insCommand.Columns.Add("ARDES", desart)
                ' ARCDR combines code and description as "code - description".
                insCommand.Columns.Add("ARCDR", String.Format("{0} - {1}", cdart, desart).Left(100))
                insCommand.Columns.Add("ARSD2", True)
                insCommand.Columns.Add("ARCLA", "LM")
                insCommand.Columns.Add("ARUMS", "KG")
                insCommand.Columns.Add("ARUM2", "KG")
                insCommand.Columns.Add("ARUMP", "KG")
                insCommand.Columns.Add("ARMAT", material)
                insCommand.Columns.Add("ARDMZ", dimz)
                insCommand.Columns.Add("ARCOE", 1)
                insCommand.Columns.Add("ARCOP", 1)
                insCommand.Columns.Add("ARMAG", 1)
                insCommand.Columns.Add("ARMAA", "D")
                insCommand.Columns.Add("ARTPG", "CO")
                insCommand.Columns.Add("ARIVA", "022")
                If insCommand.Execute > 0 Then
                    Return True
                Else
                    Return False
                End If
            End Using
        Catch ex As Exception
            Log.Error(New Lorvidor.Core.Diagnostics.Log.Message("Error Create Article Sheet").
                      Append("cdart", cdart).
                      Append("desart", desart).
                      Append("material", material).
                      Append("thickness", dimz.ToString), ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts one format row for an article. lmpes is written to both LMPES and LMPSR. The result
    ''' follows the same rule as CreateArticleSheet: True only when Execute returns above zero.
    ''' </summary>
    Public Function CreateSheetFormat(ByVal azi As String, ByVal cdart As String, ByVal dimx As Double, ByVal dimy As Double, ByVal cdfmt As String, ByVal lmdes As String, ByVal lmpes As Double, ByVal lmcoe As String, ByVal usins As String, Optional ByVal lmcol As String = "") As Boolean
        Try
            Using sqlConnection As New SqlClient.SqlConnection(ConnectionString)
                sqlConnection.Open()
                Dim insCommand As New Database.SqlBuilder.Insert("A01_ART_FMT", SqlHandler, azi)
                insCommand.Columns.Add("CDART", cdart)
                insCommand.Columns.Add("LMDMX", dimx)
                insCommand.Columns.Add("LMDMY", dimy)
                insCommand.Columns.Add("LMCOL", lmcol)
                insCommand.Columns.Add("USINS", usins)
                insCommand.Columns.Add("DTINS", Date.Now)
                insCommand.Columns.Add("LMPES", lmpes)
                insCommand.Columns.Add("LMCOE", lmcoe)
                insCommand.Columns.Add("CDFMT", cdfmt)
                insCommand.Columns.Add("LMDES", lmdes)
                insCommand.Columns.Add("LMPSR", lmpes)
                If insCommand.Execute > 0 Then
                    Return True
                Else
                    Return False
                End If
            End Using
        Catch ex As Exception
            Log.Error(New Lorvidor.Core.Diagnostics.Log.Message("Error Create Sheet Format").
                      Append("cdart", cdart).
                      Append("cdfmt", cdfmt), ex)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Returns CDCOL of the first A01_COL_ATE row whose CLCOL equals certificate. It returns ""
    ''' both when nothing matches and on error, so callers cannot tell the two cases apart.
    ''' </summary>
    Public Function GetCertificate(ByVal azi As String, ByVal certificate As String) As String
        Try

            Using sqlConnection As New SqlClient.SqlConnection(ConnectionString)
                sqlConnection.Open()
                Dim query As New Database.SqlBuilder.Query(SqlHandler)
                query.Sql.AppendLine("SELECT CDCOL")
                query.Sql.AppendLine("FROM   A01_COL_ATE")
                query.Sql.AppendLine("WHERE  CLCOL = @CLCOL")
                query.Parameters.Add("@CLCOL", certificate)
                Dim tableCert As DataTable = query.Execute(azi)

                If tableCert IsNot Nothing AndAlso tableCert.Rows.Count > 0 Then
                    Return tableCert.Rows(0)("CDCOL").ToString
                Else
                    Return ""
                End If

            End Using

        Catch ex As Exception
            Log.Error(New Lorvidor.Core.Diagnostics.Log.Message("Error Function Get Certificate").
                      Append("certificate", certificate), ex)
            Return ""
        End Try
    End Function


    ''' <summary>
    ''' Prunes a two-level tree of numeric year folders, each holding numeric day folders named
    ''' yyyyMMdd. Year folders older than cleanDate's year are removed whole. Inside the other
    ''' numeric year folders, day folders up to and including cleanDate are removed. Non-numeric
    ''' folders and files are left alone. A missing sourcePath returns True with nothing done.
    ''' </summary>
    Public Function CleanDirectory(ByVal sourcePath As String, cleanDate As Date) As Boolean
        Dim listYear As New List(Of String)
        ' The yyyyMMdd form lets a day folder's name be compared as a number, and the eight digits
        ' fit in Int32.
        Dim DeleteDate As String = cleanDate.ToString("yyyyMMdd")

        Try
            If IO.Directory.Exists(sourcePath) Then

                ' GetDirectories returns an array, so deleting folders inside this loop does not
                ' disturb the iteration.
                For Each directory As String In IO.Directory.GetDirectories(sourcePath)
                    Dim numberDir As Integer = 1
                    ' GetFileNameWithoutExtension drops any text after the last dot, so a folder
                    ' named "2019.bak" is treated as year 2019.
                    If Integer.TryParse(IO.Path.GetFileNameWithoutExtension(directory), numberDir) AndAlso
                        Convert.ToInt32(IO.Path.GetFileNameWithoutExtension(directory)) < cleanDate.Year Then
                        IO.Directory.Delete(directory, True)
                    Else
                        Dim YearDir As Integer = 1
                        If Integer.TryParse(IO.Path.GetFileNameWithoutExtension(directory), YearDir) Then
                            ' Only numeric year folders from cleanDate's year onward reach the
                            ' second pass.
                            listYear.Add(directory)
                        End If
                    End If
                Next

                For Each year As String In listYear
                    For Each directory As String In IO.Directory.GetDirectories(year)
                        Dim numberDir As Integer = 1
                        If Integer.TryParse(IO.Path.GetFileNameWithoutExtension(directory), numberDir) AndAlso
                            Convert.ToInt32(IO.Path.GetFileNameWithoutExtension(directory)) <= Convert.ToInt32(DeleteDate) Then
                            IO.Directory.Delete(directory, True)
                        End If
                    Next
                Next
            End If
            Return True

        Catch ex As Exception
            ' An error stops the cleanup part way through. Folders already deleted stay deleted,
            ' and the call returns False.
            Log.Error(New Lorvidor.Core.Diagnostics.Log.Message("Error Clean Directory Function").
            Append("Source Path", sourcePath), ex)
            Return False
        End Try

    End Function


End Class
