/*
 * Process-wide static state for the tray program: a service controller, a shared timer, version
 * strings, busy and stopped flags, folder paths and a logger. CheckAdminPermissions sets isAdmin
 * by finding the current user among local machine accounts and scanning their groups.
 */
using System;
using System.Timers;
using System.ServiceProcess;
using System.Runtime.CompilerServices;
using Mitavan.Lib;
using System.DirectoryServices.AccountManagement;
using System.Windows.Forms;

namespace DataWarehouseTray
{
    internal static class modVars
    {
        public const string pmsyncsvc = "CI Library Warehouse";

        /// <summary>
        /// Bound to pmsyncsvc when the class is first initialized, and every caller shares this one
        /// controller.
        /// </summary>
        public static ServiceController myPMService = new ServiceController(pmsyncsvc);
        
        public static System.Timers.Timer myTimer = new System.Timers.Timer();

        public static DateTime startTime;

        public static bool isAdmin = false;

        public static string my_version;
        public static string new_version;

        public static bool isBusy = false;
        public static bool isStopped = false;

        public static string temp_folder = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + @"\LanleVel\LanleVel Data Server\Updates";
        public static string filepath;

        public static string progdata = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData);
        public static string devFile = string.Format(@"{0}\Configura Library Platform\DataWarehouseDev", progdata);

        /// <summary>
        /// Computed once during static initialization, so a later change to the folder PMPointer
        /// reports does not reach this path.
        /// </summary>
        public static string logos_path = PMPointer.GetPMFolder + @"\Logos";

        public static Logger logger;

        public static bool CheckAdminPermissions()
        {
            // Reset first so that an earlier true result cannot outlive a lookup that finds no
            // match.
            isAdmin = false;

            using PrincipalContext yourDomain = new PrincipalContext(ContextType.Machine);
            using UserPrincipal questionUser = new UserPrincipal(yourDomain);
            // Used as a query-by-example filter, this matches local accounts whose Name equals the
            // logged-on user name.
            questionUser.Name = SystemInformation.UserName;

            using PrincipalSearcher searcher = new PrincipalSearcher();
            searcher.QueryFilter = questionUser;
            using PrincipalSearchResult<Principal> result = searcher.FindAll();
            foreach (Principal p in result)
            {
                using PrincipalSearchResult<Principal> groups = p.GetGroups();
                foreach (Principal p2 in groups)
                {
                    // A group counts only when its string form is exactly Administrators, and the
                    // loops keep running after a match.
                    if (p2.ToString() == "Administrators")
                    {
                        isAdmin = true;
                    }
                }
            }

            return isAdmin;
        }
    }
}
