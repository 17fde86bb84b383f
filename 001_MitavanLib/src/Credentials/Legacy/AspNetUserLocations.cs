/*
 * Ties one user to one location within one company. It has no Id of its own, and AspNetUsers holds
 * it as a single reference, not a collection.
 */
namespace Mitavan.Lib.Credentials.Legacy
{
    public class AspNetUserLocations
    {
        public string UserId { get; set; }
        public int CompanyId { get; set; }
        public int LocationId { get; set; }
    
        public virtual AspNetCompanies AspNetCompanies { get; set; }
        public virtual AspNetLocations AspNetLocations { get; set; }
        public virtual AspNetUsers AspNetUsers { get; set; }
    }
}
