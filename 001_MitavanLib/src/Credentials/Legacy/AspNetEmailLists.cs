/*
 * Names an email list and collects its member links and schedule links. Both sets start empty, so
 * a list with no members holds an empty set, not null.
 */
using System.Collections.Generic;

namespace Mitavan.Lib.Credentials.Legacy
{
    public class AspNetEmailLists
    {
        public AspNetEmailLists()
        {
            this.AspNetEmailListUsers = new HashSet<AspNetEmailListUsers>();
            this.SchedulesEmailLists = new HashSet<SchedulesEmailLists>();
        }
    
        public int Id { get; set; }
        public string Name { get; set; }
    
        public virtual ICollection<AspNetEmailListUsers> AspNetEmailListUsers { get; set; }
        public virtual ICollection<SchedulesEmailLists> SchedulesEmailLists { get; set; }
    }
}
