/*
 * Maps one row of the ADDITIONAL_CHARGE table to an object through LINQ to SQL attributes, with
 * each property bound to the column named in its Column attribute and id as the primary key. No
 * logic runs beyond the constructor, which fills in defaults for a new record.
 */
using System;
using System.Data.Linq;
using System.Data.Linq.Mapping;

namespace LanleVel.Specification
{
    [Table(Name = "ADDITIONAL_CHARGE")]
    public class AdditionalChargeInformation
    {
        [Column(Name = "ID", IsPrimaryKey = true)]
        public int? id { get; set; }

        [Column(Name = "DESCRIPTION")]
        public string Description { get; set; }

        [Column(Name = "PERCENTAGE")]
        public double Percentage { get; set; }

        [Column(Name = "PERCENTAGE_OF")]
        public string PercentageOf { get; set; }

        [Column(Name = "CHOICE_OF")]
        public string ChoiceOf { get; set; }

        [Column(Name = "BILL_TO")]
        public string BillTo { get; set; }

        [Column(Name = "AMOUNT")]
        public double Amount { get; set; }

        [Column(Name = "TAXABLE")]
        public Boolean Taxable { get; set; }

        [Column(Name = "INCLUDECHARGE")]
        public Boolean IncludeCharge { get; set; }

        [Column(Name = "CHARGE_AMOUNT")]
        public double ChargeAmount { get; set; }

        [Column(Name = "ENT_CODE")]
        public string EnterpriseCode { get; set; }

        [Column(Name = "CAT_CODE")]
        public string CatalogueCode { get; set; }
        /// <summary>
        /// Gives a new charge empty strings, zero amounts and false flags, but the two code columns
        /// start as the literals "ALL CAT" and "ALL MFG" rather than empty; id is not assigned and
        /// stays null.
        /// </summary>
        public AdditionalChargeInformation()
        {
            Description = "";
            Percentage = 0.0;
            CatalogueCode = "ALL CAT";
            PercentageOf = "";
            ChoiceOf = "";
            BillTo = "";
            Amount = 0.0;
            Taxable = false;
            IncludeCharge = false;
            ChargeAmount = 0.0;
            EnterpriseCode = "ALL MFG";
        }
    }
}
