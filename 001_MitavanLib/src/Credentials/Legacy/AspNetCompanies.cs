/*
 * Holds one company record as plain settable fields plus ten collections of related records. The
 * constructor gives every collection an empty HashSet, so a new company can take items straight
 * away. Nothing here keeps these sets in step with the CompanyId values on the related records.
 */
using System;
using System.Collections.Generic;

namespace Mitavan.Lib.Credentials.Legacy
{
    
    public class AspNetCompanies
    {
        /// <summary>
        /// Each set starts empty rather than null. The public setters still let a caller replace
        /// any of them with null or another collection.
        /// </summary>
        public AspNetCompanies()
        {
            // These record classes declare no Equals or GetHashCode, so the sets compare by
            // reference. Adding the same object twice keeps one entry, but two separate objects
            // with equal Id both stay.
            this.AspNetCompaniesNotifications = new HashSet<AspNetCompaniesNotifications>();
            this.AspNetCompanySettings = new HashSet<AspNetCompanySettings>();
            this.AspNetLocations = new HashSet<AspNetLocations>();
            this.AspNetUserLocations = new HashSet<AspNetUserLocations>();
            this.AspNetCompaniesSoftwares = new HashSet<AspNetCompaniesSoftwares>();
            this.AspNetUsers = new HashSet<AspNetUsers>();
            this.AspNetCompaniesManagers = new HashSet<AspNetCompaniesManagers>();
            this.AspNetCompaniesNotes = new HashSet<AspNetCompaniesNotes>();
            this.CompanyHistoryLogs = new HashSet<CompanyHistoryLogs>();
            this.UserHistoryLogs = new HashSet<UserHistoryLogs>();
        }
    
        public int Id { get; set; }
        public string Name { get; set; }
        public string V4Id { get; set; }
        public byte[] Photo { get; set; }
        public Nullable<int> OldId { get; set; }
    
        public virtual ICollection<AspNetCompaniesNotifications> AspNetCompaniesNotifications { get; set; }
        public virtual ICollection<AspNetCompanySettings> AspNetCompanySettings { get; set; }
        public virtual ICollection<AspNetLocations> AspNetLocations { get; set; }
        public virtual ICollection<AspNetUserLocations> AspNetUserLocations { get; set; }
        public virtual ICollection<AspNetCompaniesSoftwares> AspNetCompaniesSoftwares { get; set; }
        public virtual ICollection<AspNetUsers> AspNetUsers { get; set; }
        public virtual ICollection<AspNetCompaniesManagers> AspNetCompaniesManagers { get; set; }
        public virtual ICollection<AspNetCompaniesNotes> AspNetCompaniesNotes { get; set; }
        public virtual ICollection<CompanyHistoryLogs> CompanyHistoryLogs { get; set; }
        public virtual ICollection<UserHistoryLogs> UserHistoryLogs { get; set; }
    }
}
