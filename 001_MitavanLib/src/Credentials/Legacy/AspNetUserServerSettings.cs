/*
 * Holds one user's server address, port, data path, print templates and ActiveCatalogs bytes. It
 * has no Id and is keyed only by UserId.
 */
namespace Mitavan.Lib.Credentials.Legacy
{
    public class AspNetUserServerSettings
    {
        public string UserId { get; set; }
        public byte[] ActiveCatalogs { get; set; }
        public string ServerAddress { get; set; }
        public int ServerPort { get; set; }
        public string DataPath { get; set; }
        public string PrintTemplates { get; set; }
    
        public virtual AspNetUsers AspNetUsers { get; set; }
    }
}
