/*
 * Holds one dated note on a company. It links to the company both by the CompanyId number and by
 * the AspNetCompanies reference, and those two are set independently.
 */
namespace Mitavan.Lib.Credentials.Legacy
{
    public class AspNetCompaniesNotes
    {
        public int Id { get; set; }
        public int CompanyId { get; set; }
        public string Note { get; set; }
        public System.DateTime Date { get; set; }
    
        public virtual AspNetCompanies AspNetCompanies { get; set; }
    }
}
