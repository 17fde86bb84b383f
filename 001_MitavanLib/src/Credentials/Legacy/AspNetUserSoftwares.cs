/*
 * Assigns one user to one company–software pairing through CompanySoftwareId, alongside the
 * matching object references.
 */
namespace Mitavan.Lib.Credentials.Legacy
{
    public class AspNetUserSoftwares
    {
        public int Id { get; set; }
        public string UserId { get; set; }
        public int CompanySoftwareId { get; set; }
    
        public virtual AspNetCompaniesSoftwares AspNetCompaniesSoftwares { get; set; }
        public virtual AspNetUsers AspNetUsers { get; set; }
    }
}
