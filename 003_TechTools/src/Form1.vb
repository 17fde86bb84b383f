Imports System.Data.SQLite
Imports System.IO
Imports Mitavan.Lib
Imports System.ComponentModel
Imports Newtonsoft
Imports System.Xml
Imports System.Net
Imports System.Net.Sockets
Imports System.Net.Dns

Public Class Form1
    ''' <summary>
    ''' Address and port are only written to the log by InitializeApp; nothing in this class
    ''' connects to them.
    ''' </summary>
    Dim sandbox_address As String = "127.0.0.1"
    Dim sandbox_port As String = "53697"
    Dim compid As Int32 = 575
    Const api_key = "YOUR_API_KEY"
    ''' <summary>
    ''' Paths are logged first, then Button7's caption is set from whether a ".lock" file sits
    ''' directly under the data path, so the caption names the action a click would take;
    ''' Button7_Click keeps it in sync afterwards.
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        InitializeApp()
        If File.Exists(PMPointer.GetDataPath & "\.lock") Then
            Button7.Text = "Unlock Data"
        Else
            Button7.Text = "Lock Data"
        End If
    End Sub

#Region "Initialize UI Container"
    ''' <summary>
    ''' Echoes the resolved folders and API server into the log box so the user can see where every
    ''' other button reads and writes before using it.
    ''' </summary>
    Private Sub InitializeApp()
        WriteOutput("Initializing Application")
        WriteOutput("Public Folder: " & PMPointer.GetPublicFolder)
        WriteOutput("PMPointer Path: " & PMPointer.GetPointerPath)
        WriteOutput("Data Path: " & PMPointer.GetDataPath)
        WriteOutput("AWS Data Path: https://data.warehouse.example")
        WriteOutput("AWS API Path: " & My.Settings.ApiServer)
        WriteOutput("Your Address: " & sandbox_address)
        WriteOutput("Your Port: " & sandbox_port)
    End Sub
#End Region

#Region "IP Address Functions"
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        GetInstallerIPAddress()
    End Sub
    Private Sub GetInstallerIPAddress()
        Try
            Cursor = Cursors.WaitCursor
            Dim rtn As Boolean = False
            WriteOutput("HostName:" & Dns.GetHostName())
            For Each ipaddress As IPAddress In Dns.GetHostEntry(Dns.GetHostName()).AddressList
                WriteOutput("Address:" & ipaddress.ToString)
                WriteOutput("AddressFamily:" & ipaddress.AddressFamily.ToString)
                If rtn = False Then
                    If ipaddress.AddressFamily = AddressFamily.InterNetwork Then
                        rtn = True
                        WriteOutput("Selected Address:" & ipaddress.ToString)
                    End If
                End If
            Next ipaddress
            Cursor = Cursors.Default
        Catch ex As Exception
            ' Exceptions are logged rather than rethrown, so the cursor must be reset here as well
            ' as on the normal path.
            Cursor = Cursors.Default
            WriteOutput(ex.ToString)
        End Try
    End Sub
#End Region

#Region "Local MasterDB Functions"
    Private Sub Button8_Click(sender As Object, e As EventArgs) Handles Button8.Click
        Cursor = Cursors.WaitCursor
        RebuildMasterDB()
        Cursor = Cursors.Default
        MsgBox("Done")
    End Sub
    ''' <summary>
    ''' Rebuilds the master database from nothing. The current file is renamed aside, so the first
    ''' MasterDBConnection(True) call creates a fresh file and schema. Each enterprise folder then
    ''' gets one batched command that attaches each of its catalog databases in turn and copies
    ''' their rows in.
    ''' </summary>
    Private Sub RebuildMasterDB()
        Dim masterdb_path = PMPointer.GetMasterDBPath
        If File.Exists(masterdb_path) = True Then
            ' RenameFile takes only a new name, so the backup stays in the same folder, and Ticks
            ' keeps successive backup names distinct.
            My.Computer.FileSystem.RenameFile(masterdb_path, String.Format("master.{0}.bak", DateTime.Now.Ticks))
        End If
        Dim data_directory = New DirectoryInfo(PMPointer.GetDataPath)
        For Each di In data_directory.GetDirectories
            Dim entid = di.Name
            Dim entid_int As Int32 = 0
            ' Only folders whose names parse as Int32 are used, so "1203" is processed and "Temp"
            ' is skipped. The folder name also becomes ENT_ID in ENT_DATA.
            If Int32.TryParse(entid, entid_int) = True Then
                'each directory should be an enterprise
                Dim ent_version As String = "-1"
                ' Falls back to "-1" when manifest.xml is missing or unreadable.
                ent_version = GetVersionFromXML(di.FullName)
                Dim cat_path As String = di.FullName & "\Catalogs"
                Dim catalog_directory As New DirectoryInfo(cat_path)
                ' An enterprise without a Catalogs subfolder is skipped entirely and gets no
                ' ENT_DATA row.
                If catalog_directory.Exists = False Then Continue For
                Dim insert_statement As String = ""
                For Each fi In catalog_directory.GetFiles("*.db")
                    Dim catid = Path.GetFileNameWithoutExtension(fi.Name)
                    ' Each catalog is attached under the alias CAT plus its file name without
                    ' extension, so 55.db becomes [CAT55]. Single quotes in the path are doubled
                    ' to keep the SQL literal intact. The DETACH at the end of each block means
                    ' only one catalog is attached at a time.
                    insert_statement += String.Format("ATTACH '{1}' as [CAT{0}] KEY 'CATALOG_KEY_PLACEHOLDER';", catid, fi.FullName.Replace("'", "''")).Replace("\"c, Path.DirectorySeparatorChar)
                    ' OR IGNORE makes a row that breaks a constraint of the master schema get
                    ' skipped instead of aborting the whole batch, including ENT_DATA rows that
                    ' repeat once per catalog.
                    insert_statement += String.Format("INSERT OR IGNORE INTO ENT_INFO SELECT * FROM [CAT{0}].ENT_INFO;", catid)
                    ' @version is bound once for the whole batch, so every catalog of an
                    ' enterprise writes the same version value.
                    insert_statement += String.Format("INSERT OR IGNORE INTO ENT_DATA (ENT_ID,VERSION) VALUES ({0},@version);", entid)
                    insert_statement += String.Format("INSERT OR IGNORE INTO CAT_INFO SELECT * FROM [CAT{0}].CAT_INFO;", catid)
                    insert_statement += String.Format("INSERT OR IGNORE INTO CAT_DESC (CAT_ID,LANG_ID,CAT_NAME,CAT_DESC) SELECT CAT_ID,LANG_ID,CAT_NAME,CAT_DESC FROM [CAT{0}].CAT_DESC;", catid)
                    insert_statement += String.Format("INSERT OR IGNORE INTO CAT_LANG (CAT_ID,LANG_ID) SELECT CAT_ID,LANG_ID FROM [CAT{0}].CAT_LANG;", catid)
                    insert_statement += String.Format("INSERT OR IGNORE INTO PRICE_LIST (CAT_ID,PRICE_ZONE,PRICE_DESC,START_DATE,END_DATE,CUR_ID) SELECT CAT_ID,PRICE_ZONE,PRICE_DESC,START_DATE,END_DATE,CUR_ID FROM [CAT{0}].PRICE_LIST;", catid)
                    insert_statement += String.Format("DETACH DATABASE [CAT{0}];", catid)
                Next
                ' A connection is opened and disposed for each enterprise. The first one creates
                ' the new file and tables, because the old file was renamed away above.
                Using master_connection = MasterDBConnection(True)
                    master_connection.Open()
                    Dim masterdb_command = New SQLite.SQLiteCommand(insert_statement, master_connection)
                    masterdb_command.Parameters.AddWithValue("@version", ent_version)
                    masterdb_command.ExecuteNonQuery()
                    masterdb_command.Dispose()
                End Using
            End If
        Next
    End Sub
#End Region

    Private Sub Button7_Click(sender As Object, e As EventArgs) Handles Button7.Click
        Dim lock_file As String = PMPointer.GetDataPath & "\.lock"
        ' Acts as a toggle. If the lock exists, it is deleted, the caption flips, and the handler
        ' exits before the create step.
        If File.Exists(lock_file) Then File.Delete(lock_file) : WriteOutput("Removed lock file: " & lock_file) : Button7.Text = "Lock Data" : Exit Sub
        ' File.Create returns an open stream; the Using closes it so the empty lock file is not
        ' held open.
        Using fstream As FileStream = File.Create(lock_file)
            WriteOutput("Added lock file: " & lock_file)
        End Using
        Button7.Text = "Unlock Data"
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        ' Uses the ProgramFiles environment variable when GetFolderPath returns an empty string.
        ' The saved file holds the pipe-separated IDs from GetEnterpriseIDs.
        Dim templateFolder As String = If(System.Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) = "", Environment.GetEnvironmentVariable("ProgramFiles"), System.Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles)) & "\Configura Library Platform"
        Dim frmSave As New SaveFileDialog
        frmSave.InitialDirectory = templateFolder
        frmSave.FileName = "Enterprises.txt"
        frmSave.Filter = "Text File (*.txt)|*.txt"
        If frmSave.ShowDialog = Windows.Forms.DialogResult.OK Then
            File.WriteAllText(frmSave.FileName, GetEnterpriseIDs)
        End If
        MsgBox("Done")
    End Sub

    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        Dim base As String = ""
        ' Same Program Files fallback as Button2. The chosen file is copied over Enterprises.txt,
        ' overwriting any existing copy. "Done" is shown even if the dialog is cancelled.
        base += If(System.Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) = "", Environment.GetEnvironmentVariable("ProgramFiles"), System.Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles))
        base += "\Configura Library Platform\Enterprises.txt"
        Dim frmOpen As New OpenFileDialog
        frmOpen.Filter = "Text File (*.txt)|*.txt"
        If frmOpen.ShowDialog = Windows.Forms.DialogResult.OK Then
            System.IO.File.Copy(frmOpen.FileName, base, True)
        End If
        MsgBox("Done")
    End Sub
    ''' <summary>
    ''' Joins every ENT_INFO ID with "|" and trims the trailing separator, so IDs 12 and 40 give
    ''' "12|40" and an empty table gives "". Passing True creates the master database if it does not
    ''' yet exist.
    ''' </summary>
    Private Function GetEnterpriseIDs() As String
        Dim rtn As String = ""
        Using conn = MasterDBConnection(True)
            conn.Open()
            Dim dt As New DataTable
            FillTable(dt, "SELECT ID FROM ENT_INFO", conn)
            For Each dr As DataRow In dt.Rows
                rtn += dr(0).ToString & "|"
            Next
        End Using
        Return rtn.TrimEnd(Char.Parse("|"))
    End Function

    ''' <summary>
    ''' Reads the enterprise/version node of manifest.xml in the given folder. Any failure,
    ''' including a missing node, is swallowed and "-1" is returned.
    ''' </summary>
    Public Shared Function GetVersionFromXML(ByVal data_path As String) As String
#Region "Check XML"
        Dim file_path As String = String.Format("{0}\manifest.xml", data_path)
        Try
            If File.Exists(file_path) = True Then
                Return ReadXML(file_path).SelectSingleNode("enterprise/version").InnerText
            End If
        Catch ex As Exception
        End Try
        Return "-1"
#End Region
    End Function

    ''' <summary>
    ''' Makes up to five load attempts with a 100 ms sleep after each failure, so a file that is
    ''' briefly locked can still be read. Success clears the stored error and ends the loop. If all
    ''' attempts fail, the last exception is thrown.
    ''' </summary>
    Public Shared Function ReadXML(ByVal filename As String) As XmlDocument
        Dim docLoaded As New XmlDocument
        ' With no resolver, Load does not fetch external DTDs or entities.
        docLoaded.XmlResolver = Nothing
        Dim numLoops% = 5
        Dim opError As Exception = Nothing
        Do Until numLoops% = 0
            Try
                'load the filestream for the xml document
                Using fs As New FileStream(filename, FileMode.Open, FileAccess.Read, FileShare.Read)
                    'load the xml into memory
                    docLoaded.Load(fs)
                    opError = Nothing
                    'File loaded set loops to 0
                    numLoops% = 0
                End Using
            Catch ex As Exception
                'error loading the document need to try again
                opError = ex
                'wait .1 if sec for the document to load
                System.Threading.Thread.Sleep(100)
                'decrease the number of tries
                numLoops% -= 1
            End Try
        Loop

        'throw original exception
        If Not opError Is Nothing Then Throw opError
        Return docLoaded
    End Function

    ''' <summary>
    ''' Each test catches its own exceptions, so the PMAccess test still runs when the first test
    ''' fails.
    ''' </summary>
    Private Sub Button5_Click(sender As Object, e As EventArgs) Handles Button5.Click
        TestAWS()
        TestPMAccess()
    End Sub

    Private Sub Button6_Click(sender As Object, e As EventArgs) Handles Button6.Click
        TestAWS()
    End Sub

    Private Sub Button4_Click(sender As Object, e As EventArgs) Handles Button4.Click
        TestPMAccess()
    End Sub

    Private Sub TestPMAccess()
        Try
            Cursor = Cursors.WaitCursor
            WriteOutput("Testing PMAccess Connection")
            Dim connection_ok As Boolean = New Credentials.Legacy.Login().TestConnection
            If connection_ok = True Then
                WriteOutput("OK")
            Else
                WriteOutput("Failed")
            End If
            Cursor = Cursors.Default
        Catch ex As Exception
            Cursor = Cursors.Default
            WriteOutput(ex.ToString)
        End Try
    End Sub

    Private Sub TestAWS()
        Try
            Cursor = Cursors.WaitCursor
            If PingMySQL(True) Then
                WriteOutput("OK")
            Else
                WriteOutput("Failed")
            End If
            Cursor = Cursors.Default
        Catch ex As Exception
            Cursor = Cursors.Default
            WriteOutput(ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Requests pingDatabase.php from the configured API server with the key in the query string,
    ''' parses the reply as JSON, and returns its ping_successful field as a Boolean. Network
    ''' errors, bad JSON or a missing field are logged and yield False.
    ''' </summary>
    Private Function PingMySQL(Optional isRemote As Boolean = False) As Boolean

        Try
            WriteOutput("Pinging Server")
            Dim postApiUrl As String = My.Settings.ApiServer & "/datawarehouse/pingDatabase.php?key=" & api_key
            Dim api_obj As Json.Linq.JObject = Json.Linq.JObject.Parse(New WebClient().DownloadString(postApiUrl))
            Return api_obj("ping_successful").ToObject(Of Boolean)
        Catch ex As Exception
            WriteOutput(ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Each entry is prefixed with the current local date and time and ends with a newline.
    ''' </summary>
    Private Sub WriteOutput(ByVal mytext As String)
            TextBox1.AppendText(DateTime.Now & " --- " & mytext & vbNewLine)
    End Sub

    ''' <summary>
    ''' Returns an unopened connection that the caller must open and dispose. When the file is
    ''' missing, True creates it and runs the schema script, while False returns Nothing, which
    ''' callers must check. Journal Mode=OFF means SQLite keeps no rollback journal for this
    ''' database.
    ''' </summary>
    Public Function MasterDBConnection(Optional createIfNull As Boolean = False) As SQLiteConnection
        Dim masterdb_path = PMPointer.GetMasterDBPath
        Dim connection_string = String.Format("Data Source={0};Version=3;Journal Mode=OFF;", masterdb_path)
        Try
            If File.Exists(masterdb_path) = False Then
                If createIfNull = True Then
                    SQLiteConnection.CreateFile(masterdb_path)
                    Using conn As New SQLiteConnection(connection_string, True)
                        conn.Open()
                        CreateMasterDBTables(conn)
                    End Using
                Else
                    Return Nothing
                End If
            End If
        Catch ex As Exception
            Throw
        End Try
        Return New SQLiteConnection(connection_string, True)
    End Function
    Public Sub CreateMasterDBTables(ByRef conn As SQLiteConnection)
        ' The schema comes from MasterSchema.sql beside the running executable and runs as a
        ' single command, so one script can create every table.
        Dim sql_statement = File.ReadAllText(Directory.GetParent(Reflection.Assembly.GetEntryAssembly.Location).FullName & "\MasterSchema.sql")
        Dim comm As New SQLiteCommand(sql_statement, conn)
        comm.ExecuteNonQuery()
        comm.Dispose()
    End Sub
    ''' <summary>
    ''' Rows are appended to dt, so a table that already holds rows keeps them.
    ''' </summary>
    Public Sub FillTable(ByRef dt As DataTable, ByVal statement As String, ByRef conn As SQLiteConnection)
        Dim da As New SQLiteDataAdapter(statement, conn)
        da.Fill(dt)
        da.Dispose()
    End Sub

End Class
