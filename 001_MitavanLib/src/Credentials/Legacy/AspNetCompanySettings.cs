/*
 * Stores one named set of server and data-path settings for a company. ServerPort is a plain int,
 * so no range check applies and an unset value reads as 0.
 */
namespace Mitavan.Lib.Credentials.Legacy
{
    public class AspNetCompanySettings
    {
        public int Id { get; set; }
        public int CompanyId { get; set; }
        public string ServerAddress { get; set; }
        public int ServerPort { get; set; }
        public string DataPath { get; set; }
        public string PrintTemplates { get; set; }
        public string Name { get; set; }
    
        public virtual AspNetCompanies AspNetCompanies { get; set; }
    }
}
