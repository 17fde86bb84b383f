/*
 * Maps a TAX row to an object: a description, a numeric rate, an APPLY_TO string, an include flag
 * and a tax amount, keyed by a nullable id. Nothing here derives TaxAmount from TaxRate, so both
 * are stored independently.
 */
using System.Data.Linq;
using System.Data.Linq.Mapping;

namespace LanleVel.Specification
{
    [System.Data.Linq.Mapping.Table(Name = "TAX")]
    public class TaxInformation
    {
        [Column(Name = "ID", IsPrimaryKey = true)]
        public int? id { get; set; }
        [Column(Name = "DESCRIPTION")]
        public string Description { get; set; }

        [Column(Name = "TAX_RATE")]
        public double TaxRate { get; set; }

        [Column(Name = "APPLY_TO")]
        public string ApplyTo { get; set; }

        [Column(Name = "INCLUDE_TAX")]
        public bool includeTax { get; set; }

        [Column(Name = "TAX_AMOUNT")]
        public double TaxAmount { get; set; }
    }
}
