/*
 * Holds one user account: sign-in and security fields, profile fields and links to many related
 * records. The constructor fills each of the seventeen collections with an empty HashSet. The two
 * single references, AspNetUserLocations and AspNetUserServerSettings, stay null until set.
 * Companies link to users from both sides, through AspNetCompanies here and AspNetUsers on the
 * company, and adding to one set does not add to the other.
 */
using System;
using System.Collections.Generic;

namespace Mitavan.Lib.Credentials.Legacy
{
    public class AspNetUsers
    {
        /// <summary>
        /// Only the collections are created here. Scalar fields keep their defaults, so
        /// EmailConfirmed, LockoutEnabled and SignedOut start false and AccessFailedCount starts at
        /// 0.
        /// </summary>
        public AspNetUsers()
        {
            this.AspNetCompaniesNotifications = new HashSet<AspNetCompaniesNotifications>();
            this.AspNetLogins = new HashSet<AspNetLogins>();
            this.AspNetNotifications = new HashSet<AspNetNotifications>();
            this.AspNetSoftwaresNotifications = new HashSet<AspNetSoftwaresNotifications>();
            this.AspNetUserClaims = new HashSet<AspNetUserClaims>();
            this.AspNetUserLogins = new HashSet<AspNetUserLogins>();
            this.AspNetUserSettings = new HashSet<AspNetUserSettings>();
            this.AspNetUserSoftwares = new HashSet<AspNetUserSoftwares>();
            this.AspNetCompanies = new HashSet<AspNetCompanies>();
            this.AspNetRoles = new HashSet<AspNetRoles>();
            this.AspNetErrors = new HashSet<AspNetErrors>();
            this.AspNetUserTests = new HashSet<AspNetUserTests>();
            this.DataChangeRequests = new HashSet<DataChangeRequests>();
            this.AspNetCompaniesManagers = new HashSet<AspNetCompaniesManagers>();
            this.AspNetEmailListUsers = new HashSet<AspNetEmailListUsers>();
            this.AspNetUserNotes = new HashSet<AspNetUserNotes>();
            this.UserHistoryLogs = new HashSet<UserHistoryLogs>();
        }
    
        /// <summary>
        /// The key is a string, unlike the int keys of companies and softwares. The UserId on each
        /// record that links to a user is a string to match.
        /// </summary>
        public string Id { get; set; }
        public string Email { get; set; }
        public bool EmailConfirmed { get; set; }
        public string PasswordHash { get; set; }
        public string SecurityStamp { get; set; }
        public string PhoneNumber { get; set; }
        public bool PhoneNumberConfirmed { get; set; }
        public bool TwoFactorEnabled { get; set; }
        /// <summary>
        /// Null when no lockout end is stored. LockoutEnabled and AccessFailedCount are separate
        /// fields, and nothing in this class updates them together.
        /// </summary>
        public Nullable<System.DateTime> LockoutEndDateUtc { get; set; }
        public bool LockoutEnabled { get; set; }
        public int AccessFailedCount { get; set; }
        public string UserName { get; set; }
        public string FirstName { get; set; }
        public string LastName { get; set; }
        public byte[] UserPhoto { get; set; }
        public bool SignedOut { get; set; }
        /// <summary>
        /// Set independently of SignedOut, as on AspNetLogins. This class keeps no rule tying the
        /// flag to the date.
        /// </summary>
        public Nullable<System.DateTime> SignedOutDate { get; set; }
        public string DataSecurityStamp { get; set; }
    
        public virtual ICollection<AspNetCompaniesNotifications> AspNetCompaniesNotifications { get; set; }
        public virtual ICollection<AspNetLogins> AspNetLogins { get; set; }
        public virtual ICollection<AspNetNotifications> AspNetNotifications { get; set; }
        public virtual ICollection<AspNetSoftwaresNotifications> AspNetSoftwaresNotifications { get; set; }
        public virtual ICollection<AspNetUserClaims> AspNetUserClaims { get; set; }
        /// <summary>
        /// A single reference, not a set, so this model allows one user-location record per user.
        /// It starts null.
        /// </summary>
        public virtual AspNetUserLocations AspNetUserLocations { get; set; }
        public virtual ICollection<AspNetUserLogins> AspNetUserLogins { get; set; }
        /// <summary>
        /// Also a single reference that starts null, so code reading it must handle a user with no
        /// server settings.
        /// </summary>
        public virtual AspNetUserServerSettings AspNetUserServerSettings { get; set; }
        public virtual ICollection<AspNetUserSettings> AspNetUserSettings { get; set; }
        public virtual ICollection<AspNetUserSoftwares> AspNetUserSoftwares { get; set; }
        public virtual ICollection<AspNetCompanies> AspNetCompanies { get; set; }
        public virtual ICollection<AspNetRoles> AspNetRoles { get; set; }
        public virtual ICollection<AspNetErrors> AspNetErrors { get; set; }
        public virtual ICollection<AspNetUserTests> AspNetUserTests { get; set; }
        public virtual ICollection<DataChangeRequests> DataChangeRequests { get; set; }
        public virtual ICollection<AspNetCompaniesManagers> AspNetCompaniesManagers { get; set; }
        public virtual ICollection<AspNetEmailListUsers> AspNetEmailListUsers { get; set; }
        public virtual ICollection<AspNetUserNotes> AspNetUserNotes { get; set; }
        public virtual ICollection<UserHistoryLogs> UserHistoryLogs { get; set; }
    }
}
