Imports System.ComponentModel
Imports System.IO
Imports System.IO.Compression
Imports System.Linq
Imports Quartz
Imports System.ServiceProcess

Namespace DataSyncService
''' <summary>
''' Shared helpers for deleting files and creating the data folder.
''' </summary>
Public Class clsFiles
    ''' <summary>
    ''' Failures are logged as warnings and not rethrown, so callers cannot tell whether the file
    ''' was removed.
    ''' </summary>
    Public Shared Sub DeleteFile(ByVal _myfile As String)
        Try
            Mitavan.Lib.Files.Delete(_myfile, 5, 500)
        Catch exf As Exception
            WriteToEventLog(exf.ToString, EventLogEntryType.Warning, "CI Library Warehouse", "LanleVel Service", False)
        End Try
    End Sub
    Public Shared Sub DeleteFiles(ByVal _deletefiles As List(Of String))
        Try

            ' DeleteFile logs a failed delete, so the remaining files are still deleted.
            For Each _file As String In _deletefiles
                If System.IO.File.Exists(_file) Then
                    DeleteFile(_file)
                End If
            Next
        Catch ex As Exception
            WriteToEventLog(ex.ToString, EventLogEntryType.Warning, "CI Library Warehouse", "LanleVel Service", False)
        End Try
    End Sub
    Public Shared Sub CreateDataFolder()
        Try
            ' GetDirectoryName gives the parent of the shared Documents folder, so LanleVel sits
            ' beside that folder, not inside it. Where there is none (Linux), the PUBLIC folder.
            Dim _rootpath As String = If(Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments) = "", Environment.GetEnvironmentVariable("PUBLIC"), Path.GetDirectoryName(Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments))) & "\LanleVel"
            Dim _data_path As String = _rootpath & "\Data"
            If Not Directory.Exists(_rootpath) Then Directory.CreateDirectory(_rootpath)
            If Not Directory.Exists(_data_path) Then Directory.CreateDirectory(_data_path)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
End Class

''' <summary>
''' Imports downloaded catalog packages into the master catalog database. It upserts the supplier
''' row, copies the catalog tables, reports progress, deletes used archives, and queues install
''' analytics.
''' </summary>
Public Class clsImport
    Private Events As New EventHandlerList
    Private cancel As Boolean = False
    Public totalfiles As Integer = 0
    Private filesdone As Integer = 0
    Private WithEvents bwImport As New BackgroundWorker
    ''' <summary>
    ''' These hold the catalog currently being processed. StartImportProgress reads them instead of
    ''' taking parameters.
    ''' </summary>
    Private entid, catid, db_file As String

    Public Sub ImportNow(ByVal catalogs As IEnumerable(Of PMCatalog), ByVal enterprises As DataTable)
        cancel = False
        filesdone = 0
        Import(catalogs, enterprises, False)
    End Sub
    Public Sub ImportDataNow(ByVal data As IEnumerable(Of PMCatalog), ByVal enterprises As DataTable)
        cancel = False
        Import(data, enterprises, True)
    End Sub
    ''' <summary>
    ''' Reports progress -1 when a catalog starts; ImportOne reports 100 when it ends. The local
    ''' status row is updated even when the callback is faulted.
    ''' </summary>
    Private Sub StartImportProgress()
        If Not isFaulted() Then
            callback.ImportProgress(entid, catid, -1, db_file)
        End If
        SetImportProgress(-1, entid, catid)
    End Sub
    Private Sub Import(ByVal catalogs As IEnumerable(Of PMCatalog), ByVal enterprises As DataTable, ByVal dataonly As Boolean)
        Try
            totalfiles = catalogs.Count
            For Each cat As PMCatalog In catalogs
                ImportOne(cat, enterprises, dataonly)
                If cancel Then Exit For
            Next
            ' Analytics are submitted once, after the catalogs have been attempted (up to a cancel),
            ' whether or not each import succeeded.
            If myAnalytics.Submit Then
                WriteToEventLog("Submitted Installed Analytics", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
            Else
                WriteToEventLog("Failed to submit Installed Analytics", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
            End If
        Catch ex As Exception
            cancel = True
            WriteToEventLog(ex.ToString, EventLogEntryType.Error, "CI Library Warehouse", "LanleVel Service", False)
        End Try

    End Sub
    Public Sub ImportOne(ByRef cat As PMCatalog, ByRef enterprises As DataTable, ByVal dataonly As Boolean)


        Try
            entid = cat.EntId
            catid = cat.CatId
            Dim ent_rows() As DataRow = enterprises.Select(String.Format("ID='{0}'", entid))
            ' ON CONFLICT(ID) needs a primary key or unique index on ent_info.ID, or SQLite
            ' rejects the statement.
            Dim _enterprise_query As String = "INSERT INTO ent_info (ID,ENT_CODE,ENT_NAME,HasImages,HasFiles,HasLayers,HasSymbols,HasSwatches,HasMaterials,URL,DISABLE) VALUES (@ID,@ENT_CODE,@ENT_NAME,@HasImages,@HasFiles,@HasLayers,@HasSymbols,@HasSwatches,@HasMaterials,@URL,@DISABLE) ON CONFLICT(ID) DO UPDATE SET ENT_CODE=@ENT_CODE,ENT_NAME=@ENT_NAME,HasImages=@HasImages,HasFiles=@HasFiles,HasLayers=@HasLayers,HasSymbols=@HasSymbols,HasSwatches=@HasSwatches,HasMaterials=@HasMaterials,URL=@URL,DISABLE=@DISABLE;"
            Dim ent_data_rows() As DataRow = ds.data_remote.Select(String.Format("ENT_ID='{0}'", entid))
            Dim _enterprise_data_query As String = ""
            ' The ent_data version is only written when the remote listing has a row for this
            ' enterprise.
            If ent_data_rows.Any Then
                _enterprise_data_query = "INSERT INTO ent_data (ENT_ID, VERSION) VALUES (@ENT_ID, @VERSION) ON CONFLICT(ENT_ID) DO UPDATE SET VERSION=@VERSION;"
            End If


            Dim _attach_cat As String = ""
            ' True when the catalog file on disk is an earlier one that this import did not extract.
            Dim _oldfile As Boolean = False
            Dim _catdir As String = String.Format("{0}\{1}\Catalogs", data_path, entid)
            Dim _zipfilename As String = String.Format("{0}.zip", catid)
            Dim _zippath As String = $"{_catdir}\{_zipfilename}"

            If Not dataonly Then
                Dim _dbfilename As String = String.Format("{0}.db", catid)
                db_file = String.Format("{0}\{1}", _catdir, _dbfilename)
                StartImportProgress()
                ' The catalog file is attached to the master connection under the alias CAT plus
                ' the catalog ID. The statements that follow copy its rows into the master tables.
                ' They run as one batch, without a transaction, after the ent_info upsert.
                _attach_cat &= String.Format("ATTACH '{0}' AS CAT{1} KEY 'YOUR_CATALOG_DB_KEY';", db_file.Replace("\"c, Path.DirectorySeparatorChar), catid)
                _attach_cat &= String.Format("INSERT OR IGNORE INTO CAT_INFO SELECT * FROM CAT{0}.CAT_INFO;", catid)

                ' Unlike the INSERT OR IGNORE statements around it, this is a plain INSERT. A
                ' constraint conflict here raises an error, the remaining statements in the batch
                ' are skipped, and the outer handler logs it.
                _attach_cat &= String.Format("INSERT INTO CAT_DESC (CAT_ID,LANG_ID,CAT_NAME,CAT_DESC) SELECT CAT_ID,LANG_ID,CAT_NAME,CAT_DESC FROM CAT{0}.CAT_DESC;", catid)
                _attach_cat &= String.Format("INSERT OR IGNORE INTO CAT_LANG (CAT_ID,LANG_ID) SELECT CAT_ID,LANG_ID FROM CAT{0}.CAT_LANG;", catid)

                _attach_cat &= String.Format("INSERT OR IGNORE INTO PRICE_LIST (CAT_ID,PRICE_ZONE,PRICE_DESC,START_DATE,END_DATE,CUR_ID) SELECT CAT_ID,PRICE_ZONE,PRICE_DESC,START_DATE,END_DATE,CUR_ID FROM CAT{0}.PRICE_LIST;", catid)
                ' Detaching frees the alias, so another catalog can be attached under a new one on
                ' a later connection.
                _attach_cat &= String.Format("DETACH DATABASE CAT{0};", catid)

                ' ZipFile.ExtractToDirectory throws if a target file already exists, so an
                ' earlier .db is removed first, once a downloaded zip is there to replace it.
                If File.Exists(db_file) AndAlso File.Exists(_zippath) Then
                    WriteToEventLog(String.Format("Deleting file before extraction.{0}{0}{1}", vbCrLf, db_file), EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
                    clsFiles.DeleteFile(db_file)
                End If
                _oldfile = File.Exists(db_file)


                WriteToEventLog(String.Format("Starting to extract {0}", _zippath), EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)

                Try
                    If File.Exists(_zippath) Then
                        ' DeleteFile swallows its own failures. If the old file survived,
                        ' extraction is skipped and that old file is neither imported nor synced.
                        If Not File.Exists(db_file) Then
                            WriteToEventLog(String.Format("Extracting {0} to {1}", _zippath, _catdir), EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)

                            ZipFile.ExtractToDirectory(_zippath, _catdir)
                            WriteToEventLog("Done Extracting Zip", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
                        Else
                            WriteToEventLog(String.Format("Extracted file already exists. {0}", db_file), EventLogEntryType.Error, "CI Library Warehouse", "LanleVel Service", False)

                        End If
                    Else
                        WriteToEventLog(String.Format("File Missing: {0}", _zippath), EventLogEntryType.Error, "CI Library Warehouse", "LanleVel Service", False)
                    End If
                Catch ex2 As Exception
                    WriteToEventLog(ex2.ToString, EventLogEntryType.Error, "CI Library Warehouse", "LanleVel Service", False)
                    Mitavan.Lib.Files.Delete(_zippath, 5, 500)
                    ' A partly extracted file is not imported.
                    clsFiles.DeleteFile(db_file)
                End Try


                If Not isFaulted() Then
                    ' filesdone does not yet include this catalog, so this reports e.g. 2 of 5
                    ' while the third catalog is importing.
                    callback.TotalProgress(filesdone, totalfiles, db_file, entid, catid, "Importing")
                End If


                WriteToEventLog(String.Format("Starting to import {0}", db_file), EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
            End If

            ' Or evaluates both sides. File.Exists returns False for a null path, so this does not
            ' throw in data-only mode before db_file has ever been set.
            If dataonly Or (File.Exists(db_file) And Not _oldfile) Then
                ' MasterDBConnection returns Nothing when the master database is unavailable. The
                ' Using block below disposes the connection it returns.
                Dim con_sqlite As SQLite.SQLiteConnection = MasterDBConnection(True)
                If con_sqlite Is Nothing = False Then
                    If Not dataonly Then
                        WriteToEventLog(String.Format("Importing {0}", db_file), EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
                    End If

                    Using _sqlite As SQLite.SQLiteConnection = con_sqlite
                        _sqlite.Open()
                        Using _sqlitecmd As New SQLite.SQLiteCommand(_enterprise_query, _sqlite)
                            ' This assumes enterprises has a row whose ID matches entid. With no
                            ' match, ent_rows(0) throws and the outer Catch logs it. That skips
                            ' progress, zip deletion and the completion check for this catalog.
                            _sqlitecmd.Parameters.AddWithValue("@ID", ent_rows(0)("ID").ToString)
                            _sqlitecmd.Parameters.AddWithValue("@ENT_CODE", ent_rows(0)("ENT_CODE").ToString)
                            _sqlitecmd.Parameters.AddWithValue("@ENT_NAME", ent_rows(0)("ENT_NAME").ToString)
                            ' Convert.ToInt32 turns a Boolean into 1 or 0, which is stored as the
                            ' text "1" or "0".
                            _sqlitecmd.Parameters.AddWithValue("@HasImages", Convert.ToInt32(ent_rows(0)("HasImages")).ToString)
                            _sqlitecmd.Parameters.AddWithValue("@HasFiles", Convert.ToInt32(ent_rows(0)("HasFiles")).ToString)
                            _sqlitecmd.Parameters.AddWithValue("@HasLayers", Convert.ToInt32(ent_rows(0)("HasLayers")).ToString)
                            _sqlitecmd.Parameters.AddWithValue("@HasSymbols", Convert.ToInt32(ent_rows(0)("HasSymbols")).ToString)
                            _sqlitecmd.Parameters.AddWithValue("@HasSwatches", Convert.ToInt32(ent_rows(0)("HasSwatches")).ToString)
                            _sqlitecmd.Parameters.AddWithValue("@HasMaterials", Convert.ToInt32(ent_rows(0)("HasMaterials")).ToString)
                            _sqlitecmd.Parameters.AddWithValue("@URL", ent_rows(0)("URL").ToString)
                            _sqlitecmd.Parameters.AddWithValue("@DISABLE", Convert.ToInt32(ent_rows(0)("DISABLE")).ToString)
                            _sqlitecmd.ExecuteNonQuery()
                        End Using
                        If _enterprise_data_query <> "" Then
                            Using _sqlitecmd As New SQLite.SQLiteCommand(_enterprise_data_query, _sqlite)
                                _sqlitecmd.Parameters.AddWithValue("@ENT_ID", ent_rows(0)("ID"))
                                _sqlitecmd.Parameters.AddWithValue("@VERSION", ent_data_rows(0)("VER").ToString)
                                _sqlitecmd.ExecuteNonQuery()
                            End Using
                        End If
                        If Not dataonly Then
                            Using _sqlitecmd As New SQLite.SQLiteCommand(_attach_cat, _sqlite)

                                _sqlitecmd.ExecuteNonQuery()
                            End Using
                        End If

                    End Using

                    ' This is recorded in data-only mode too. The catalog entry below is written
                    ' only when a catalog file was imported.
                    myXML.AddEnterpriseRecentlyUpdatedXML(cat.EntId, cat.EntCode, cat.EntName, Environment.MachineName)

                    If Not dataonly Then
                        myXML.AddCatalogRecentlyUpdatedXML(cat.EntId, cat.CatId, cat.CatCode, cat.CatName, db_file, DateTime.Now.ToString)
                        WriteToEventLog(String.Format("Done importing {0}", db_file), EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
                    End If
                Else
                    WriteToEventLog("Could not connect to master database", EventLogEntryType.Error, "CI Library Warehouse", "LanleVel Service", False)
                End If
            Else
                WriteToEventLog(String.Format("File Missing: {0}", db_file), EventLogEntryType.Error, "CI Library Warehouse", "LanleVel Service", False)

            End If

            If Not dataonly Then
                If Not isFaulted() Then
                    callback.ImportProgress(entid, catid, 100, db_file)
                End If
                SetImportProgress(100, entid, catid)
                ' This counts every catalog that reaches this point, including ones whose file was
                ' missing. A catalog that throws earlier is never counted.
                filesdone += 1
                If Not isFaulted() Then
                    callback.TotalProgress(filesdone, totalfiles, db_file, entid, catid, "Imported")
                End If
                If File.Exists(_zippath) Then
                    WriteToEventLog(String.Format("Deleting Zip file after import.{0}{0}{1}", vbCrLf, _zippath), EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
                    Try

                        Mitavan.Lib.Files.Delete(_zippath, 5, 500)

                    Catch exnot As Exception
                        WriteToEventLog(String.Format("Cannot delete zip file.{0}{0}{1}", vbCrLf, _zippath), EventLogEntryType.Warning, "CI Library Warehouse", "LanleVel Service", False)
                    End Try

                End If
            End If


            ' Only catalogs that were not installed before are recorded as installs. Updates of
            ' installed catalogs add no analytics entry.
            If cat.Status = "Not Installed" Then
                Dim _dwakinstall As New Mitavan.Lib.Analytics.DataWarehouseAction With {
                    .EnterpriseId = cat.EntId.ToInt32,
                    .EnterpriseCode = cat.EntCode,
                    .EnterpriseName = cat.EntName,
                    .Action = Mitavan.Lib.Analytics.DataWarehouseActionType.Installed
                }
                If myAnalytics.Add(_dwakinstall) Then
                    WriteToEventLog($"Added {_dwakinstall.EnterpriseCode} - {_dwakinstall.EnterpriseName} ({_dwakinstall.EnterpriseId}) to Install Analytics", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
                Else
                    WriteToEventLog("Failed to add Install Analytics", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
                End If
            End If

            ' Cancellation is checked only after the current catalog has been fully processed. It
            ' returns before the remote sync and the completion callback, and ends the import loop.
            If isCancelled Then
                cancel = True
                CancelFinished()
                Exit Sub
            End If
            If Not dataonly And Not _oldfile Then
                SyncCatalogStatus(catid)
            End If

            ' ImportsComplete fires only when filesdone exactly equals totalfiles. With totalfiles
            ' = 3 and one catalog failing before the count, it never fires.
            If dataonly = False And isFaulted() = False And filesdone = totalfiles Then
                callback.ImportsComplete(totalfiles)
            End If
        Catch ex As Exception
            WriteToEventLog(ex.ToString, EventLogEntryType.Error, "CI Library Warehouse", "LanleVel Service", False)
        End Try

    End Sub
    Private Sub SetImportProgress(ByVal progress As Integer, ByVal entid As String, ByVal catid As String)
        Try
            If ds.status.Rows.Count = 0 Then Exit Sub
            ' Rows are matched on both catalog and enterprise ID. When nothing matches, nothing
            ' changes.
            Dim _cat_rows() As DataRow = ds.status.Select(String.Format("CAT_ID='{0}' And ENT_ID='{1}'", catid, entid))
            If _cat_rows.Count Then
                If _cat_rows.First Is Nothing = False Then
                    ' The status stays "Importing" even when progress is 100.
                    _cat_rows.First.Item("status") = "Importing"

                    _cat_rows.First.Item("downloadspeed") = "0 kbps"
                    _cat_rows.First.Item("progress") = progress.ToString
                End If
            End If


        Catch ex As Exception
            WriteToEventLog(ex.ToString, EventLogEntryType.Error, "CI Library Warehouse", "LanleVel Service", False)
        End Try
    End Sub

    Private Sub SyncCatalogStatus(ByVal catid As String)
        WriteToBusy("Syncing Catalog with Remote Database")
        WriteToEventLog(String.Format("Syncing Catalog ({0}) with Remote Database", catid), EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
        Dim _sqlitequery As String = ""
        Dim _sqlitequery2 As String = ""
        Dim _query As String = ""
        Dim _parameters As New List(Of SQLite.SQLiteParameter)
        Try
            If ds.cat_remote.Rows.Count = 0 Then
                WriteToEventLog("Remote Catalog Datatable Missing.", EventLogEntryType.Error, "CI Library Warehouse", "LanleVel Service", False)

                Exit Sub
            End If
            Dim _filter As String = String.Format("CAT_ID='{0}'", catid)
            Dim rows_remote() As DataRow = ds.cat_remote.Select(_filter)
            ' This rebuilds ds.cat_local from the database on every call, so it includes the
            ' catalog that was just attached.
            GetLocalTables()
            Dim rows_local() As DataRow = ds.cat_local.Select(_filter)
            If rows_remote.Count = 0 And rows_local.Count <> 0 Then
                'Catalog doesn't exist in remote database. 
                Dim x_row As DataRow = rows_local(0)
                WriteToEventLog(String.Format("Catalog Missing from Remote Database: {0} - {1} - Deleting", x_row("CAT_ID"), x_row("CAT_NAME")), EventLogEntryType.Error, "CI Library Warehouse", "LanleVel Service", False)
                ' A catalog present locally but absent remotely is kept and only flagged with
                ' DISABLE set to 3. No row is removed here.
                _query = "UPDATE cat_info SET DISABLE='3' WHERE CAT_ID=@CAT_ID;"
                _parameters.Add(New SQLite.SQLiteParameter("@CAT_ID", x_row("CAT_ID")))
                _sqlitequery &= _query
            ElseIf rows_local.Count = 0 And rows_remote.Count <> 0 Then
                'Local Catalog ID Missing
                Dim s_row As DataRow = rows_remote(0)
                ' A catalog in the remote listing with no local row is only logged. Nothing is
                ' written.
                WriteToEventLog(String.Format("Error Importing {1} ({0}). Local Catalog ID Missing.", s_row("CAT_ID"), s_row("CAT_NAME")), EventLogEntryType.Error, "CI Library Warehouse", "LanleVel Service", False)
                Exit Sub
            ElseIf rows_local.Count = 0 And rows_remote.Count = 0 Then
                'Both empty.
                WriteToEventLog(String.Format("Remote and Local Database are empty for Catalog ID {0}.", catid), EventLogEntryType.Error, "CI Library Warehouse", "LanleVel Service", False)
                Exit Sub
            ElseIf rows_local.Count <> 0 And rows_remote.Count <> 0 Then
                Dim rem_row As DataRow = rows_remote(0)
                Dim cur_row As DataRow = rows_local(0)

                ' Both strings are built the same way, one from the remote row and one from the
                ' local row, only so they can be compared. Any field that differs makes them
                ' unequal. Quotes in the name are doubled on both sides, so the comparison stays
                ' like for like.
                _query = String.Format("UPDATE cat_info SET CAT_CODE='{1}', VER='{2}', START_DATE='{3}', END_DATE='{4}', ORIGIN_CAT_ID='{5}', ENT_ID='{6}', DISABLE='{7}' WHERE CAT_ID={0}; UPDATE cat_desc SET CAT_NAME='{8}' WHERE CAT_ID={0} AND LANG_ID=1;", rem_row("CAT_ID"), rem_row("CAT_CODE"), rem_row("VER"), rem_row("START_DATE"), rem_row("END_DATE"), rem_row("ORIGIN_CAT_ID"), rem_row("ENT_ID"), rem_row("DISABLE"), rem_row("CAT_NAME").replace("'", "''"))
                _sqlitequery2 = String.Format("UPDATE cat_info SET CAT_CODE='{1}', VER='{2}', START_DATE='{3}', END_DATE='{4}', ORIGIN_CAT_ID='{5}', ENT_ID='{6}', DISABLE='{7}' WHERE CAT_ID={0}; UPDATE cat_desc SET CAT_NAME='{8}' WHERE CAT_ID={0} AND LANG_ID=1;", cur_row("CAT_ID"), cur_row("CAT_CODE"), cur_row("VER"), cur_row("START_DATE"), cur_row("END_DATE"), cur_row("ORIGIN_CAT_ID"), cur_row("ENT_ID"), cur_row("DISABLE"), cur_row("CAT_NAME").replace("'", "''"))


                If _query <> _sqlitequery2 Then
                    'Difference - Update the local tables. 
                    _sqlitequery &= "UPDATE cat_info SET CAT_CODE=@CAT_CODE, VER=@VER, START_DATE=@START_DATE, END_DATE=@END_DATE, ORIGIN_CAT_ID=@ORIGIN_CAT_ID, ENT_ID=@ENT_ID, DISABLE=@DISABLE WHERE CAT_ID=@CAT_ID; UPDATE cat_desc SET CAT_NAME=@CAT_NAME WHERE CAT_ID=@CAT_ID AND LANG_ID=1;"
                    _parameters.Add(New SQLite.SQLiteParameter("@CAT_ID", rem_row("CAT_ID")))
                    _parameters.Add(New SQLite.SQLiteParameter("@CAT_CODE", rem_row("CAT_CODE").ToString))
                    _parameters.Add(New SQLite.SQLiteParameter("@VER", rem_row("VER").ToString))
                    _parameters.Add(New SQLite.SQLiteParameter("@START_DATE", rem_row("START_DATE").ToString))
                    _parameters.Add(New SQLite.SQLiteParameter("@END_DATE", rem_row("END_DATE").ToString))
                    _parameters.Add(New SQLite.SQLiteParameter("@ORIGIN_CAT_ID", rem_row("ORIGIN_CAT_ID").ToString))
                    _parameters.Add(New SQLite.SQLiteParameter("@ENT_ID", rem_row("ENT_ID").ToString))
                    _parameters.Add(New SQLite.SQLiteParameter("@DISABLE", rem_row("DISABLE").ToString))
                    _parameters.Add(New SQLite.SQLiteParameter("@CAT_NAME", rem_row("CAT_NAME").ToString))
                    ' The in-memory local row is brought in line with the same values that are
                    ' written, so ds.cat_local matches the database without reading it again.
                    cur_row("CAT_NAME") = rem_row("CAT_NAME")
                    cur_row("CAT_CODE") = rem_row("CAT_CODE")
                    cur_row("VER") = rem_row("VER")
                    cur_row("START_DATE") = rem_row("START_DATE")
                    cur_row("END_DATE") = rem_row("END_DATE")
                    cur_row("ORIGIN_CAT_ID") = rem_row("ORIGIN_CAT_ID")
                    cur_row("ENT_ID") = rem_row("ENT_ID")
                    cur_row("DISABLE") = rem_row("DISABLE")
                    WriteToEventLog(String.Format("Updating Catalog differences for {0}", cur_row("CAT_NAME")), EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
                End If
            End If

            ' The query stays empty when the local and remote rows already match, so no connection
            ' is opened in that case.
            If _sqlitequery <> "" Then

                Dim con_sqlite As SQLite.SQLiteConnection = MasterDBConnection(True)
                If con_sqlite Is Nothing = True Then
                    WriteToEventLog("Could Not connect to local SQLite database.", EventLogEntryType.Error, "CI Library Warehouse", "LanleVel Service", False)
                    Exit Sub
                End If
                Using _sqlite As SQLite.SQLiteConnection = con_sqlite
                    _sqlite.Open()
                    Using _sqlitecmd As New SQLite.SQLiteCommand(_sqlitequery, _sqlite)
                        _sqlitecmd.Parameters.AddRange(_parameters.ToArray())
                        _sqlitecmd.ExecuteNonQuery()
                    End Using
                End Using
            End If

        Catch ex As Exception


            ' The logged query shows parameter names, not their values.
            WriteToEventLog(ex.ToString & vbNewLine & vbNewLine & _sqlitequery, EventLogEntryType.Error, "CI Library Warehouse", "LanleVel Service", False)
        End Try
    End Sub
    Private Sub GetLocalTables()
        Try
            Dim _enterprise_query As String = "SELECT * FROM ENT_INFO;"
            Dim _catalog_query As String = "SELECT c.CAT_ID,c.ENT_ID,d.CAT_NAME,c.ORIGIN_CAT_ID,c.VER,c.CAT_CODE,e.ENT_CODE,e.ENT_NAME,c.START_DATE,c.END_DATE,c.DISABLE FROM CAT_INFO AS c INNER JOIN CAT_DESC AS d ON c.CAT_ID=d.CAT_ID INNER JOIN ENT_INFO AS e ON c.ENT_ID=e.ID;"
            ' The tables are replaced before connecting. If the connection fails they stay empty,
            ' and a later sync reports the local catalog ID as missing.
            ds.ent_local = New DataTable("ENT_LOCAL")
            ds.cat_local = New DataTable("CAT_LOCAL")
            WriteToBusy("Getting Tables From Local Database")
            WriteToEventLog("Getting Local Tables from " & import_server, EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
            Dim con_sqlite As SQLite.SQLiteConnection = MasterDBConnection(True)
            If con_sqlite Is Nothing = True Then
                WriteToEventLog("Could Not connect to local SQLite database.", EventLogEntryType.Error, "CI Library Warehouse", "LanleVel Service", False)
                Exit Sub
            End If
            Using _sqlite As SQLite.SQLiteConnection = con_sqlite
                _sqlite.Open()

                FillTable(ds.ent_local, _enterprise_query, _sqlite)
                FillTable(ds.cat_local, _catalog_query, _sqlite)
                Dim col As New DataColumn With {
                    .ColumnName = "checkbox",
                    .DataType = GetType(Boolean),
                    .DefaultValue = False
                }
                With ds.cat_local.Columns
                    .Add(col)
                    .Add("downloadspeed")
                    .Add("PROGRESS")
                    .Add("status").DefaultValue = "Installed"
                    ' The checkbox column is moved to position 0 after the other columns are
                    ' added.
                    col.SetOrdinal(0)
                End With
            End Using
            WriteToBusy("Done Getting Tables From Local Database")
            WriteToEventLog($"Done getting local tables from SQLite.{Environment.NewLine}{Environment.NewLine}Local Enterprise Rows: {ds.ent_local.Rows.Count}{Environment.NewLine}Local Catalog Rows: {ds.cat_local.Rows.Count}{Environment.NewLine}", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
        Catch ex As Exception
            WriteToEventLog(ex.ToString, EventLogEntryType.Error, "CI Library Warehouse", "LanleVel Service", False)
        End Try
    End Sub
End Class
End Namespace
