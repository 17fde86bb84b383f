Imports System.IO

Namespace DataSyncService
''' <summary>
''' Joins the data jobs: reads the remote tables (clsAWS) and the local ones (master.db), builds
''' the catalog list (main_dt) and its status, and downloads (clsDownload), extracts
''' (clsSevenZipExtractor) and imports (clsImport) the chosen catalogs and data sets (CAT_ID 0).
''' </summary>
Public Class clsUpdater
    Private WithEvents myDownload As clsDownload
    Private _catalogs As PMCatalog() = {}
    Private _datasets As PMCatalog() = {}

    Public Sub LoadData()
        Try
            WriteToBusy("Getting Tables From Remote Database")
            ds.ent_remote = clsAWS.GetTable("getEnterprises")
            ds.ent_remote.TableName = "ent_remote"
            ds.cat_remote = clsAWS.GetTable("getCatalogs")
            ds.cat_remote.TableName = "cat_remote"
            ds.data_remote = clsAWS.GetTable("getDataVersions")
            ds.data_remote.TableName = "data_remote"
            If ds.ent_remote.Rows.Count > 0 AndAlso Not isOfflineMode Then My.Settings.LastUpdateCheck = Date.Now
            GetLocalTables()
            BuildStatus()
            PushData()
        Catch ex As Exception
            WriteToEventLog(ex.ToString, EventLogEntryType.Error, "CI Library Warehouse", "LanleVel Service", False)
        End Try
    End Sub

    ''' <summary>
    ''' Fills ent_local, cat_local and data_local from master.db.
    ''' </summary>
    Public Sub GetLocalTables()
        Try
            ds.ent_local = New DataTable("ENT_LOCAL")
            ds.cat_local = New DataTable("CAT_LOCAL")
            ds.data_local = New DataTable("DATA_LOCAL")
            Using _sqlite As SQLite.SQLiteConnection = MasterDBConnection(True)
                _sqlite.Open()
                FillTable(ds.ent_local, "SELECT * FROM ENT_INFO;", _sqlite)
                FillTable(ds.cat_local, "SELECT c.CAT_ID,c.ENT_ID,d.CAT_NAME,c.ORIGIN_CAT_ID,c.VER,c.CAT_CODE,e.ENT_CODE,e.ENT_NAME,c.START_DATE,c.END_DATE,c.DISABLE FROM CAT_INFO AS c INNER JOIN CAT_DESC AS d ON c.CAT_ID=d.CAT_ID INNER JOIN ENT_INFO AS e ON c.ENT_ID=e.ID;", _sqlite)
                FillTable(ds.data_local, "SELECT * FROM ENT_DATA;", _sqlite)
            End Using
            Dim col As New DataColumn With {.ColumnName = "checkbox", .DataType = GetType(Boolean), .DefaultValue = False}
            With ds.cat_local.Columns
                .Add(col)
                .Add("downloadspeed")
                .Add("PROGRESS")
                .Add("status").DefaultValue = "Installed"
                col.SetOrdinal(0)
            End With
        Catch ex As Exception
            WriteToEventLog(ex.ToString, EventLogEntryType.Error, "CI Library Warehouse", "LanleVel Service", False)
        End Try
    End Sub

    ''' <summary>
    ''' main_dt: one row per remote catalog with its status against master.db. status: the same
    ''' rows plus one data set row (CAT_ID 0) per enterprise with a data version.
    ''' </summary>
    Private Sub BuildStatus()
        Dim main As New DataTable("main_dt")
        main.Columns.Add("CAT_ID", GetType(Long))
        main.Columns.Add("ENT_ID", GetType(Long))
        For Each c As String In {"CAT_CODE", "CAT_NAME", "VER", "status"}
            main.Columns.Add(c)
        Next
        For Each r As DataRow In ds.cat_remote.Rows
            Dim localver = ds.cat_local.Select($"CAT_ID='{r("CAT_ID")}'").Select(Function(l) l("VER").ToString).FirstOrDefault
            main.Rows.Add(r("CAT_ID"), r("ENT_ID"), r("CAT_CODE"), r("CAT_NAME"), r("VER"), GetStatus(localver, r("VER").ToString))
        Next
        Dim status As DataTable = main.Copy
        status.TableName = "status"
        status.Columns.Add("downloadspeed")
        status.Columns.Add("progress")
        For Each r As DataRow In ds.data_remote.Rows
            Dim localver = ds.data_local.Select($"ENT_ID='{r("ENT_ID")}'").Select(Function(l) l("VERSION").ToString).FirstOrDefault
            Dim entname = ds.ent_remote.Select($"ID='{r("ENT_ID")}'").Select(Function(e) e("ENT_NAME").ToString).FirstOrDefault
            status.Rows.Add(0, r("ENT_ID"), "", $"{entname} Data", r("VER"), GetStatus(localver, r("VER").ToString))
        Next
        ds.main_dt = main
        ds.status = status
    End Sub

    Private Shared Function GetStatus(ByVal localver As String, ByVal remotever As String) As String
        If localver Is Nothing Then Return "Not Installed"
        If localver <> remotever Then Return "Update Available"
        Return "Installed"
    End Function

    Private Sub PushData()
        If m_callbackList.Count > 0 Then BroadcastToAllClients(Sub(cb) cb.PushData(ds.ToDataSet.GetXml, ds.ToDataSet.GetXmlSchema))
    End Sub

    Public Sub InitializeAnalyticsAfterLogin()
        If myAnalytics Is Nothing AndAlso login IsNot Nothing Then
            myAnalytics = New Mitavan.Lib.Analytics.DataWarehouse(login.UserId, My.Settings.isAnalyticsLocal)
        End If
    End Sub

    ''' <summary>
    ''' Downloads the rows of a status table (only the checked ones when it has a checkbox column):
    ''' catalogs are imported into master.db, data set archives are extracted where they land.
    ''' </summary>
    Public Sub PrepareDownloads(ByVal dt As DataTable)
        Try
            isCancelled = False
            ImDownloading()
            InitializeAnalyticsAfterLogin()
            Dim rows() As DataRow = If(dt.Columns.Contains("checkbox"), dt.Select("checkbox='True'"), dt.Select())
            _catalogs = rows.Where(Function(r) r("CAT_ID").ToString <> "0").Select(Function(r) New PMCatalog(r("ENT_ID").ToString, r("CAT_ID").ToString)).ToArray
            _datasets = rows.Where(Function(r) r("CAT_ID").ToString = "0").Select(Function(r) New PMCatalog(r("ENT_ID").ToString, "0")).ToArray
            myDownload = New clsDownload
            myDownload.PrepareDownloadFiles(_catalogs, _datasets)
        Catch ex As Exception
            WriteToEventLog(ex.ToString, EventLogEntryType.Error, "CI Library Warehouse", "LanleVel Service", False)
        Finally
            ImNotDownloading()
        End Try
    End Sub

    Private Sub myDownload_DataDownloadCompleted(ByVal entid As String, ByVal LocalFile As String) Handles myDownload.DataDownloadCompleted
        Dim extractor As New clsSevenZipExtractor
        extractor.ExtractArchive(entid, LocalFile)
    End Sub

    Private Sub myDownload_ProgressCompleted(ByVal completed As Integer, ByVal errors As Integer) Handles myDownload.ProgressCompleted
        If isCancelled Then
            CancelFinished()
            Exit Sub
        End If
        ' The rows of an installed catalog give way to its update, whose CAT_DESC rows would clash.
        DeleteCatalogRows(_catalogs.Where(Function(c) c.Status = "Update Available" AndAlso File.Exists($"{data_path}\{c.EntId}\Catalogs\{c.CatId}.zip")).Select(Function(c) c.CatId))
        Dim import As New clsImport
        If _catalogs.Any Then import.ImportNow(_catalogs, ds.ent_remote)
        If _datasets.Any Then import.ImportDataNow(_datasets, ds.ent_remote)
        GetLocalTables()
        BuildStatus()
        PushData()
    End Sub

    Public Sub Cancel()
        isCancelled = True
        If myDownload IsNot Nothing AndAlso myDownload.cancellationTokenSource IsNot Nothing Then myDownload.cancellationTokenSource.Cancel()
    End Sub

    ''' <summary>
    ''' Removes the files and master.db rows of the catalogs (ids joined by ";"). Data locked with
    ''' a ".lock" file in the data folder is only removed when forced.
    ''' </summary>
    Public Sub RemoveCatalogData(ByVal catalogs As String, ByVal force As Boolean)
        Try
            If File.Exists(data_path & "\.lock") AndAlso Not force Then
                WriteToEventLog("Data is locked, catalogs not removed: " & catalogs, EventLogEntryType.Warning, "CI Library Warehouse", "LanleVel Service", False)
                Exit Sub
            End If
            GetLocalTables()
            For Each catid As String In catalogs.Split(";"c)
                Dim rows() As DataRow = ds.cat_local.Select($"CAT_ID='{catid}'")
                If rows.Length = 0 Then Continue For
                clsFiles.DeleteFile($"{data_path}\{rows(0)("ENT_ID")}\Catalogs\{catid}.db")
                clsFiles.DeleteFile($"{data_path}\{rows(0)("ENT_ID")}\Catalogs\{catid}.zip")
                DeleteCatalogRows({catid})
                WriteToEventLog($"Removed Catalog {catid} - {rows(0)("CAT_NAME")}", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
            Next
            GetLocalTables()
            BuildStatus()
            PushData()
        Catch ex As Exception
            WriteToEventLog(ex.ToString, EventLogEntryType.Error, "CI Library Warehouse", "LanleVel Service", False)
        End Try
    End Sub

    Private Sub DeleteCatalogRows(ByVal catids As IEnumerable(Of String))
        Using _sqlite As SQLite.SQLiteConnection = MasterDBConnection(True)
            _sqlite.Open()
            For Each catid As String In catids
                Using _sqlitecmd As New SQLite.SQLiteCommand("DELETE FROM CAT_INFO WHERE CAT_ID=@CAT_ID; DELETE FROM CAT_DESC WHERE CAT_ID=@CAT_ID; DELETE FROM CAT_LANG WHERE CAT_ID=@CAT_ID; DELETE FROM PRICE_LIST WHERE CAT_ID=@CAT_ID;", _sqlite)
                    _sqlitecmd.Parameters.AddWithValue("@CAT_ID", catid)
                    _sqlitecmd.ExecuteNonQuery()
                End Using
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Checks the data sets of the enterprises (ids joined by ";", all installed ones when empty)
    ''' file by file against the server's MD5 and downloads again what differs or is missing.
    ''' </summary>
    Public Sub RepairData(ByVal arg As String)
        LoadData()
        Dim ids As IEnumerable(Of String) = If(String.IsNullOrEmpty(arg), ds.data_local.Rows.Cast(Of DataRow)().Select(Function(r) r("ENT_ID").ToString), arg.Split(";"c))
        Dim dt As DataTable = ds.status.Clone
        For Each id As String In ids
            For Each r As DataRow In ds.status.Select($"CAT_ID=0 AND ENT_ID='{id}'")
                dt.ImportRow(r)
            Next
        Next
        PrepareDownloads(dt)
    End Sub

    ''' <summary>
    ''' Scheduled update: downloads every catalog and data set with a newer remote version, except
    ''' those of the enterprises in EnterpriseExceptions.
    ''' </summary>
    Public Sub Update()
        If isDownloading Then Exit Sub
        LoadData()
        Dim exceptions() As String = My.Settings.EnterpriseExceptions.Split({";"c, ","c, "|"c}, StringSplitOptions.RemoveEmptyEntries)
        Dim dt As DataTable = ds.status.Clone
        For Each r As DataRow In ds.status.Select("status='Update Available'")
            If Not exceptions.Contains(r("ENT_ID").ToString) Then dt.ImportRow(r)
        Next
        WriteToEventLog($"Scheduled Update: {dt.Rows.Count} updates", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
        If dt.Rows.Count > 0 Then PrepareDownloads(dt)
    End Sub
End Class
End Namespace
