namespace Mitavan.Lib.Credentials.Legacy
{
    /// <summary>
    /// A notice for everyone, posted by a user.
    /// </summary>
    public class AspNetNotifications
    {
        public int Id { get; set; }
        public string UserId { get; set; }
        public string Title { get; set; }
        public string Message { get; set; }
        public System.DateTime Date { get; set; }
    
        public virtual AspNetUsers AspNetUsers { get; set; }
    }
}
