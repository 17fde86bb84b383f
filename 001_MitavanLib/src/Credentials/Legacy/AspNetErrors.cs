/*
 * Records one error reported for a user and a software. Reviewed is a bool kept apart from the
 * nullable ReviewedDate, so the two are set independently and a reader should check both.
 */
using System;

namespace Mitavan.Lib.Credentials.Legacy
{
    public class AspNetErrors
    {
        public int Id { get; set; }
        public string UserId { get; set; }
        public System.DateTime Date { get; set; }
        public string Type { get; set; }
        public string Message { get; set; }
        public bool Reviewed { get; set; }
        public Nullable<System.DateTime> ReviewedDate { get; set; }
        public string Solution { get; set; }
        public string Additonal { get; set; }
        public int SoftwareId { get; set; }
    
        public virtual AspNetSoftwares AspNetSoftwares { get; set; }
        public virtual AspNetUsers AspNetUsers { get; set; }
    }
}
