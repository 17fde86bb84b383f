/*
 * Links one user to an EnterpriseId, an int that has no matching object reference.
 */
namespace Mitavan.Lib.Credentials.Legacy
{
    public class AspNetUserTests
    {
        public int Id { get; set; }
        public string UserId { get; set; }
        public int EnterpriseId { get; set; }
    
        public virtual AspNetUsers AspNetUsers { get; set; }
    }
}
