/*
 * Records one session of a user under a company–software pairing, found through CompanySoftwareId.
 * It stores the LastRun time, the machine and version strings, and the data path used.
 */
using System;

namespace Mitavan.Lib.Credentials.Legacy
{
    public class AspNetLogins
    {
        public int Id { get; set; }
        public string UserId { get; set; }
        public int CompanySoftwareId { get; set; }
        public System.DateTime LastRun { get; set; }
        public string MAC { get; set; }
        public string SystemName { get; set; }
        public string IPAddress { get; set; }
        public string OS { get; set; }
        public bool SignedOut { get; set; }
        /// <summary>
        /// Null while no sign-out time is stored. SignedOut is a separate flag, and the two are set
        /// independently.
        /// </summary>
        public Nullable<System.DateTime> SignedOutDate { get; set; }
        public string SoftwareVersion { get; set; }
        public string PMAccessVersion { get; set; }
        public string DataPath { get; set; }
    
        public virtual AspNetCompaniesSoftwares AspNetCompaniesSoftwares { get; set; }
        public virtual AspNetUsers AspNetUsers { get; set; }
    }
}
