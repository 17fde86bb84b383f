/*
 * Join entity linking one Schedules row to one AspNetEmailLists row through ScheduleId and
 * EmailListId.
 */
namespace Mitavan.Lib.Credentials.Legacy
{
    public class SchedulesEmailLists
    {
        public int Id { get; set; }
        public int EmailListId { get; set; }
        public int ScheduleId { get; set; }
    
        public virtual AspNetEmailLists AspNetEmailLists { get; set; }
        public virtual Schedules Schedules { get; set; }
    }
}
