/*
 * Entity for one data-change request a user filed against a software catalog part, with the
 * reviewer's response, and navigation properties to the related software and user rows.
 */
namespace Mitavan.Lib.Credentials.Legacy
{
    using System;

    public class DataChangeRequests
    {
        public int Id { get; set; }
        public string UserId { get; set; }
        public int SoftwareId { get; set; }
        public string EnterpriseName { get; set; }
        public string CatalogName { get; set; }
        /// <summary>
        /// DateUpdated is kept as a string, while Date and ResponseDate are DateTime values;
        /// ResponseDate stays null until a response date is recorded.
        /// </summary>
        public string DateUpdated { get; set; }
        public string PartNumber { get; set; }
        public string Problem { get; set; }
        public string Comments { get; set; }
        public bool Reviewed { get; set; }
        public string Response { get; set; }
        public Nullable<System.DateTime> ResponseDate { get; set; }
        public System.DateTime Date { get; set; }
    
        public virtual AspNetSoftwares AspNetSoftwares { get; set; }
        public virtual AspNetUsers AspNetUsers { get; set; }
    }
}
