/*
 * Stores one user's Settings as raw bytes for one software. It is linked by SoftwareId and UserId
 * and by the matching references.
 */
namespace Mitavan.Lib.Credentials.Legacy
{
    public class AspNetUserSettings
    {
        public int Id { get; set; }
        public int SoftwareId { get; set; }
        public string UserId { get; set; }
        public byte[] Settings { get; set; }
    
        public virtual AspNetSoftwares AspNetSoftwares { get; set; }
        public virtual AspNetUsers AspNetUsers { get; set; }
    }
}
