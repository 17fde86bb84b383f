using System.Collections.Generic;

namespace Mitavan.Lib.Credentials.Legacy
{
    /// <summary>
    /// A role such as "Admin", "Manager" or "Support", held by many users.
    /// </summary>
    public class AspNetRoles
    {
        public AspNetRoles()
        {
            this.AspNetUsers = new HashSet<AspNetUsers>();
        }
    
        public string Id { get; set; }
        public string Name { get; set; }
    
        public virtual ICollection<AspNetUsers> AspNetUsers { get; set; }
    }
}
