namespace Mitavan.Lib.Credentials.Legacy
{
    /// <summary>
    /// A notice for the users of one company, posted by a user.
    /// </summary>
    public class AspNetCompaniesNotifications
    {
        public int Id { get; set; }
        public int CompanyId { get; set; }
        public string UserId { get; set; }
        public string Title { get; set; }
        public string Message { get; set; }
        public System.DateTime Date { get; set; }
    
        public virtual AspNetCompanies AspNetCompanies { get; set; }
        public virtual AspNetUsers AspNetUsers { get; set; }
    }
}
