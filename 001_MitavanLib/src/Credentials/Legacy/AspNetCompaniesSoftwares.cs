/*
 * Pairs one company with one software, with an Expires date and a Licenses count. It also gathers
 * the logins and user assignments made under that pairing, and the constructor starts both
 * collections as empty sets.
 */
using System;
using System.Collections.Generic;

namespace Mitavan.Lib.Credentials.Legacy
{
    public class AspNetCompaniesSoftwares
    {
        public AspNetCompaniesSoftwares()
        {
            this.AspNetLogins = new HashSet<AspNetLogins>();
            this.AspNetUserSoftwares = new HashSet<AspNetUserSoftwares>();
        }
    
        public int Id { get; set; }
        public int CompanyId { get; set; }
        public int SoftwareId { get; set; }
        public System.DateTime Expires { get; set; }
        /// <summary>
        /// Licenses is a plain int. Nothing here compares it with the number of AspNetUserSoftwares
        /// entries or rejects a negative value.
        /// </summary>
        public int Licenses { get; set; }
    
        public virtual AspNetCompanies AspNetCompanies { get; set; }
        public virtual ICollection<AspNetLogins> AspNetLogins { get; set; }
        public virtual AspNetSoftwares AspNetSoftwares { get; set; }
        public virtual ICollection<AspNetUserSoftwares> AspNetUserSoftwares { get; set; }
    }
}
