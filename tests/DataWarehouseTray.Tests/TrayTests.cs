using System;
using System.IO;
using DataWarehouseTray;
using Xunit;

public class TrayTests
{
    // the public folder of this run (Directory.Build.targets)
    static readonly string dir = Directory.CreateDirectory(Environment.GetEnvironmentVariable("PUBLIC")).FullName;

    static void Groups(string text)
    {
        string file = Path.Combine(dir, "group");
        File.WriteAllText(file, text);
        Environment.SetEnvironmentVariable("GROUP_FILE", file);
    }

    [Fact]
    public void StartLogsTheAdministratorCheck()
    {
        Groups("Administrators:x:544:nobody," + Environment.UserName + "\n");
        DataWarehouseTray.My.MyApplication.Main(new string[0]);
        string log = File.ReadAllText(modVars.logger.GetFileName());
        Assert.Contains("DataWarehouseTray started " + modVars.startTime + ", service CI Library Warehouse", log);
        Assert.Contains("Administrator (" + Environment.UserName + "): True", log);
    }

    [Fact]
    public void UserOutsideAdministratorsIsNoAdmin()
    {
        Groups("Administrators:x:544:nobody\nusers:x:100:" + Environment.UserName + "\n");
        modVars.isAdmin = true;
        Assert.False(modVars.CheckAdminPermissions());
    }
}
