namespace Mitavan.Lib.Credentials.Legacy
{
    /// <summary>
    /// The signed-in user as cached in the licence file. SS is the security stamp ("-1" with Id
    /// "-1" marks an offline licence), DataSS the data security stamp.
    /// </summary>
    public class PMUser
    {
        public string Id { get; set; }
        public string SS { get; set; }
        public string DataSS { get; set; }
        public string Username { get; set; }
        public string FirstName { get; set; }
        public string LastName { get; set; }
        public string CompanyName { get; set; }
        public int CompanyId { get; set; }
        public string[] CatalogTesting { get; set; }
    }
}
