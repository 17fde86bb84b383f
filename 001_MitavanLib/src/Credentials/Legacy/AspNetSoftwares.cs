/*
 * Describes one software product by name, Alias and Photo bytes. It gathers six kinds of related
 * records: company pairings, files, notifications, per-user settings, errors and data change
 * requests. The constructor starts each collection as an empty set so callers can add to it at
 * once, though the public setters can still replace it. Nothing here ties these sets to the
 * SoftwareId keys stored on the related records.
 */
using System.Collections.Generic;

namespace Mitavan.Lib.Credentials.Legacy
{
    public class AspNetSoftwares
    {
        public AspNetSoftwares()
        {
            this.AspNetCompaniesSoftwares = new HashSet<AspNetCompaniesSoftwares>();
            this.AspNetSoftwaresFiles = new HashSet<AspNetSoftwaresFiles>();
            this.AspNetSoftwaresNotifications = new HashSet<AspNetSoftwaresNotifications>();
            this.AspNetUserSettings = new HashSet<AspNetUserSettings>();
            this.AspNetErrors = new HashSet<AspNetErrors>();
            this.DataChangeRequests = new HashSet<DataChangeRequests>();
        }
    
        public int Id { get; set; }
        public string Name { get; set; }
        public byte[] Photo { get; set; }
        public string Alias { get; set; }
    
        public virtual ICollection<AspNetCompaniesSoftwares> AspNetCompaniesSoftwares { get; set; }
        public virtual ICollection<AspNetSoftwaresFiles> AspNetSoftwaresFiles { get; set; }
        public virtual ICollection<AspNetSoftwaresNotifications> AspNetSoftwaresNotifications { get; set; }
        public virtual ICollection<AspNetUserSettings> AspNetUserSettings { get; set; }
        public virtual ICollection<AspNetErrors> AspNetErrors { get; set; }
        public virtual ICollection<DataChangeRequests> DataChangeRequests { get; set; }
    }
}
