/*
 * Links one user, by string UserId, to one email list, by int ListId, alongside the matching
 * object references.
 */
namespace Mitavan.Lib.Credentials.Legacy
{
    public class AspNetEmailListUsers
    {
        public int Id { get; set; }
        public string UserId { get; set; }
        public int ListId { get; set; }
    
        public virtual AspNetEmailLists AspNetEmailLists { get; set; }
        public virtual AspNetUsers AspNetUsers { get; set; }
    }
}
