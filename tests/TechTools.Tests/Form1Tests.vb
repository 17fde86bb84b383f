Imports System.Data.SQLite
Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports Mitavan.Lib
Imports TechTools
Imports Xunit

' Drives Form1's jobs through its own handlers and methods, on a public folder and data folders of its own.
' No file dialog or "Done" box opens: Rebuild Master DB and Save Template are driven through the methods their
' handlers call (RebuildMasterDB, GetEnterpriseIDs); Load Template is only a dialog and a copy.
Public Class Form1Tests
    Shared ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "techtools-tests-" & Guid.NewGuid().ToString("N"))

    Shared Sub New()
        Environment.SetEnvironmentVariable("PUBLIC", Path.Combine(Root, "Public"))
    End Sub

    Private Shared Function Job(f As Form1, name As String, ParamArray args() As Object) As Object
        Return GetType(Form1).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(f, args)
    End Function

    Private Shared Function Click(f As Form1, handler As String) As String
        Job(f, handler, Nothing, EventArgs.Empty)
        Return f.Controls.Find("TextBox1", True)(0).Text
    End Function

    Private Shared Function NewDataFolder() As String
        Dim data = Path.Combine(Root, Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(data)
        PMPointer.SaveDataPath(data)
        Return data
    End Function

    ' The program's own start (My.Application, Form1 as main form) in this test domain, once; this also makes
    ' TechTools.exe the entry assembly, beside which CreateMasterDBTables reads MasterSchema.sql.
    Private Shared StartOutput As String
    Private Shared Function Start() As String
        SyncLock Root
            If StartOutput Is Nothing Then
                Dim closeMain As EventHandler =
                    Sub()
                        Dim main = Application.OpenForms.OfType(Of Form1)().FirstOrDefault()
                        If main IsNot Nothing AndAlso main.Visible Then StartOutput = main.Controls.Find("TextBox1", True)(0).Text : main.Close()
                    End Sub
                AddHandler Application.Idle, closeMain
                AppDomain.CurrentDomain.ExecuteAssembly(GetType(Form1).Assembly.Location)
                RemoveHandler Application.Idle, closeMain
            End If
        End SyncLock
        Return StartOutput
    End Function

    <Fact>
    Public Sub Start_OpensForm1_AndOutputShowsThePaths()
        Dim out = Start()
        Assert.Contains("Public Folder: " & Path.Combine(Root, "Public"), out)
        Assert.Contains("PMPointer Path: " & PMPointer.GetPointerPath, out)
        Assert.Contains("Data Path: " & Root, out)
    End Sub

    <Fact>
    Public Sub LockData_FlipsTheLockFileAndTheButton()
        Dim lock = Path.Combine(NewDataFolder(), ".lock")
        File.WriteAllText(lock, "")
        Using f As New Form1()
            f.Show()
            Dim button7 = f.Controls.Find("Button7", True)(0)
            Assert.Equal("Unlock Data", button7.Text)
            Assert.Contains("Removed lock file", Click(f, "Button7_Click"))
            Assert.False(File.Exists(lock))
            Assert.Equal("Lock Data", button7.Text)
            Assert.Contains("Added lock file", Click(f, "Button7_Click"))
            Assert.True(File.Exists(lock))
            Assert.Equal("Unlock Data", button7.Text)
        End Using
    End Sub

    ' A catalog file holds the master's tables (MasterSchema.sql beside the output) with its own rows.
    Private Shared Sub MakeCatalog(data As String, entid As Integer, catid As Integer)
        Dim folder = Path.Combine(data, entid.ToString(), "Catalogs")
        Directory.CreateDirectory(folder)
        Using conn As New SQLiteConnection("Data Source=" & Path.Combine(folder, catid & ".db"))
            conn.Open()
            Using cmd As New SQLiteCommand(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MasterSchema.sql")) &
                "INSERT INTO ENT_INFO (ID, ENT_NAME) VALUES (@ent, 'Enterprise');" &
                "INSERT INTO CAT_INFO (CAT_ID, ENT_ID) VALUES (@cat, @ent);" &
                "INSERT INTO CAT_DESC (CAT_ID, LANG_ID, CAT_NAME) VALUES (@cat, 1, 'Catalog');" &
                "INSERT INTO CAT_LANG (CAT_ID, LANG_ID) VALUES (@cat, 1);" &
                "INSERT INTO PRICE_LIST (CAT_ID, PRICE_ZONE) VALUES (@cat, 'US');", conn)
                cmd.Parameters.AddWithValue("@ent", entid)
                cmd.Parameters.AddWithValue("@cat", catid)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub RebuildMasterDB_JoinsEveryEnterpriseFolder_AndSaveTemplateListsThem()
        Dim data = NewDataFolder()
        File.WriteAllText(Path.Combine(data, "master.db"), "old")
        MakeCatalog(data, 575, 1001)
        MakeCatalog(data, 575, 1002)
        MakeCatalog(data, 576, 2001)
        File.WriteAllText(Path.Combine(data, "575", "manifest.xml"), "<enterprise><version>7</version></enterprise>")
        MakeCatalog(data, 0, 9)
        Directory.Move(Path.Combine(data, "0"), Path.Combine(data, "logos"))
        Start()
        Using f As New Form1()
            Job(f, "RebuildMasterDB")
            Assert.Equal({"575", "576"}, CStr(Job(f, "GetEnterpriseIDs")).Split("|"c).OrderBy(Function(id) id))
        End Using
        Assert.Equal("old", File.ReadAllText(Directory.GetFiles(data, "master.*.bak").Single()))
        Using conn As New SQLiteConnection("Data Source=" & Path.Combine(data, "master.db"))
            conn.Open()
            Dim rows As New DataTable
            Using da As New SQLiteDataAdapter("SELECT (SELECT group_concat(ENT_ID || '=' || VERSION) FROM (SELECT * FROM ENT_DATA ORDER BY ENT_ID)), " &
                "(SELECT count(*) FROM CAT_INFO), (SELECT count(*) FROM CAT_DESC), (SELECT count(*) FROM CAT_LANG), (SELECT count(*) FROM PRICE_LIST)", conn)
                da.Fill(rows)
            End Using
            Assert.Equal({"575=7,576=-1", "3", "3", "3", "3"}, rows.Rows(0).ItemArray.Select(Function(v) v.ToString()))
        End Using
    End Sub

    <Fact>
    Public Sub GetIPAddress_ListsAndSelectsAnIPv4Address()
        Using f As New Form1()
            Dim out = Click(f, "Button1_Click")
            Assert.Contains("HostName:" & Net.Dns.GetHostName(), out)
            Assert.Contains("AddressFamily:InterNetwork", out)
            Assert.Contains("Selected Address:", out)
        End Using
    End Sub

    ' The stand-in data server (stubs/DataServer) answers the ping; the licence server refuses here, and the
    ' library shows its error in a message box, which is closed as it opens.
    <Fact>
    Public Sub TestServers_OutputNamesTheApiServer_AwsOkFromTheDataServer_FailedWhenStopped_LicenseFailed()
        Dim server = Process.Start(New ProcessStartInfo("python3", """" & Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../stubs/DataServer/dataserver.py")) & """ """ & NewDataFolder() & """") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Dim settings = GetType(Form1).Assembly.GetType("TechTools.My.MySettings").GetProperty("Default").GetValue(Nothing)
        Dim api = server.StandardOutput.ReadLine().Split(" "c).Last()
        CType(settings, Configuration.ApplicationSettingsBase)("ApiServer") = api
        Dim closeBoxes As EventHandler = Sub() Application.OpenForms.Cast(Of Form)().Where(Function(box) TypeOf box IsNot Form1).ToList().ForEach(Sub(box) box.Close())
        Try
            Using f As New Form1()
                f.Show()
                Dim aws = Click(f, "Button6_Click")
                Assert.Contains("AWS API Path: " & api, aws)
                server.Kill()
                server.WaitForExit()
                AddHandler Application.Idle, closeBoxes
                Dim all = Click(f, "Button5_Click").Substring(aws.Length)
                Assert.Equal({"OK"}, Results(aws))
                Assert.Equal({"Failed", "Failed"}, Results(all))
                Assert.True(all.IndexOf("Pinging Server") < all.IndexOf("Testing PMAccess Connection"))
            End Using
        Finally
            RemoveHandler Application.Idle, closeBoxes
            If Not server.HasExited Then server.Kill()
        End Try
    End Sub

    Private Shared Function Results(out As String) As String()
        Return out.Split({vbNewLine}, StringSplitOptions.None).Where(Function(l) l.EndsWith(" --- OK") OrElse l.EndsWith(" --- Failed")).Select(Function(l) l.Substring(l.LastIndexOf(" ") + 1)).ToArray()
    End Function
End Class
