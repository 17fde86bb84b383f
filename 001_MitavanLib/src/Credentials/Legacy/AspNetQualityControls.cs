/*
 * Holds one catalog test record, with enterprise and catalog identifiers, names, codes and dates.
 * It has no links to any other record class.
 */
using System;

namespace Mitavan.Lib.Credentials.Legacy
{
    public class AspNetQualityControls
    {
        public int Id { get; set; }
        public long EnterpriseID { get; set; }
        public string EnterpriseName { get; set; }
        public string EnterpriseCode { get; set; }
        public long CatalogID { get; set; }
        public string CatalogName { get; set; }
        public string CatalogCode { get; set; }
        public string CatalogVersion { get; set; }
        public System.DateTime PublishedDate { get; set; }
        public Nullable<System.DateTime> TestedDate { get; set; }
        /// <summary>
        /// isTested is a byte rather than a bool, so it can store any value from 0 to 255, and
        /// nothing here limits it to two states.
        /// </summary>
        public byte isTested { get; set; }
        public string TesterName { get; set; }
    }
}
