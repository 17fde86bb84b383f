/*
 * Declares the entity sets of the partial ProjectCloudContext whose constructor runs the login
 * check. Any query through these sets therefore uses a connection that went through that check
 * when it opened. The sets map company, software, user, location, role, claim, notification and
 * settings tables, plus migration history, errors, user tests, data change requests and help FAQ
 * tables. They are read through the LoginModel metadata named in the connection string.
 */
namespace Mitavan.Lib.Credentials.Legacy
{
    using System;

    public partial class ProjectCloudContext : System.Data.Entity.DbContext
    {
        /// <summary>
        /// Nested event data with the same two members as LoginCompleteEventArgs.
        /// </summary>
        public class LoginErrorEventArgs : EventArgs
        {
            public bool isAuth { get; set; }
            public string Message { get; set; }
        }

        public virtual System.Data.Entity.DbSet<AspNetCompanies> AspNetCompanies { get; set; }
        public virtual System.Data.Entity.DbSet<AspNetCompaniesNotifications> AspNetCompaniesNotifications { get; set; }
        public virtual System.Data.Entity.DbSet<AspNetCompaniesSoftwares> AspNetCompaniesSoftwares { get; set; }
        public virtual System.Data.Entity.DbSet<AspNetCompanySettings> AspNetCompanySettings { get; set; }
        public virtual System.Data.Entity.DbSet<AspNetLocations> AspNetLocations { get; set; }
        public virtual System.Data.Entity.DbSet<AspNetLogins> AspNetLogins { get; set; }
        public virtual System.Data.Entity.DbSet<AspNetNotifications> AspNetNotifications { get; set; }
        public virtual System.Data.Entity.DbSet<AspNetRoles> AspNetRoles { get; set; }
        /// <summary>
        /// GetSoftware reads this set in full, and UpdateSoftware looks a row up here by id.
        /// </summary>
        public virtual System.Data.Entity.DbSet<AspNetSoftwares> AspNetSoftwares { get; set; }
        /// <summary>
        /// UpdateSoftware adds a software's isApp row here when it has none.
        /// </summary>
        public virtual System.Data.Entity.DbSet<AspNetSoftwaresFiles> AspNetSoftwaresFiles { get; set; }
        public virtual System.Data.Entity.DbSet<AspNetSoftwaresNotifications> AspNetSoftwaresNotifications { get; set; }
        public virtual System.Data.Entity.DbSet<AspNetUserClaims> AspNetUserClaims { get; set; }
        public virtual System.Data.Entity.DbSet<AspNetUserLocations> AspNetUserLocations { get; set; }
        public virtual System.Data.Entity.DbSet<AspNetUserLogins> AspNetUserLogins { get; set; }
        /// <summary>
        /// SessionValidate and VerifyPassword query this set by email after setting the session
        /// context.
        /// </summary>
        public virtual System.Data.Entity.DbSet<AspNetUsers> AspNetUsers { get; set; }
        public virtual System.Data.Entity.DbSet<AspNetUserServerSettings> AspNetUserServerSettings { get; set; }
        public virtual System.Data.Entity.DbSet<AspNetUserSettings> AspNetUserSettings { get; set; }
        public virtual System.Data.Entity.DbSet<AspNetUserSoftwares> AspNetUserSoftwares { get; set; }
        public virtual System.Data.Entity.DbSet<C__MigrationHistory> C__MigrationHistory { get; set; }
        public virtual System.Data.Entity.DbSet<AspNetErrors> AspNetErrors { get; set; }
        public virtual System.Data.Entity.DbSet<AspNetUserTests> AspNetUserTests { get; set; }
        public virtual System.Data.Entity.DbSet<DataChangeRequests> DataChangeRequests { get; set; }
        public virtual System.Data.Entity.DbSet<Help_FAQs> Help_FAQs { get; set; }
        public virtual System.Data.Entity.DbSet<Help_FAQsTags> Help_FAQsTags { get; set; }
        public virtual System.Data.Entity.DbSet<Help_Tags> Help_Tags { get; set; }


    }
}
