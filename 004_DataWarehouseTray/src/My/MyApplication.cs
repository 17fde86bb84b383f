using System;
using Microsoft.VisualBasic.ApplicationServices;
using Mitavan.Lib;

namespace DataWarehouseTray
{
    internal static class MyProject
    {
        internal static My.MyApplication Application { get; } = new My.MyApplication();
    }
}

namespace DataWarehouseTray.My
{
    internal class MyApplication : WindowsFormsApplicationBase
    {
        public MyApplication() : base(AuthenticationMode.Windows)
        {
            SaveMySettingsOnExit = true;
        }

        /// <summary>
        /// The tray's form did not ship: the start creates the settings, the logger, the service controller and
        /// the administrator check, writes the outcome to the Warehouse log and ends.
        /// </summary>
        [STAThread]
        internal static void Main(string[] args)
        {
            MySettings settings = MySettings.Default;
            modVars.logger = new Logger("Warehouse", "");
            modVars.startTime = DateTime.Now;
            modVars.logger.Info("DataWarehouseTray started " + modVars.startTime + ", service " + modVars.myPMService.ServiceName);
            modVars.logger.Info("Administrator (" + System.Windows.Forms.SystemInformation.UserName + "): " + modVars.CheckAdminPermissions());
        }
    }
}
