/*
 * Schedule entity with a start time, an hourly repeat interval, an optional Enabled flag, a URL,
 * and email lists linked through SchedulesEmailLists.
 */
namespace Mitavan.Lib.Credentials.Legacy
{
    using System;
    using System.Collections.Generic;

    public class Schedules
    {
        /// <summary>
        /// The link collection starts empty rather than null.
        /// </summary>
        public Schedules()
        {
            this.SchedulesEmailLists = new System.Collections.Generic.HashSet<SchedulesEmailLists>();
        }

        public int id { get; set; }
        public string Name { get; set; }
        public System.DateTime StartAt { get; set; }
        public int IntervalInHours { get; set; }
        public Nullable<bool> Enabled { get; set; }
        public string URL { get; set; }
    
        public virtual ICollection<SchedulesEmailLists> SchedulesEmailLists { get; set; }
    }
}
