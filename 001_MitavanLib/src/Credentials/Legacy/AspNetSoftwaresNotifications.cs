namespace Mitavan.Lib.Credentials.Legacy
{
    /// <summary>
    /// A notice for the users of one software product, posted by a user.
    /// </summary>
    public class AspNetSoftwaresNotifications
    {
        public int Id { get; set; }
        public int SoftwareId { get; set; }
        public string UserId { get; set; }
        public string Title { get; set; }
        public string Message { get; set; }
        public System.DateTime Date { get; set; }
    
        public virtual AspNetSoftwares AspNetSoftwares { get; set; }
        public virtual AspNetUsers AspNetUsers { get; set; }
    }
}
