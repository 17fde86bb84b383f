/*
 * Maps a DEALER_CUSTOMER_LABEL row, holding six display labels (three on the dealer side and three
 * on the customer side), to an object through LINQ to SQL attributes.
 */
using System.Data.Linq;
using System.Data.Linq.Mapping;

namespace LanleVel.Specification
{
    [System.Data.Linq.Mapping.Table(Name = "DEALER_CUSTOMER_LABEL")]
    public class DealerCustomerLabel
    {
        [Column(Name = "ID", IsPrimaryKey = true)]
        public int? id { get; set; }

        [Column(Name = "DEALER_CUSTOM1LBL")]
        public string DealerCustom1LBL { get; set; }

        [Column(Name = "DEALER_CUSTOM2LBL")]
        public string DealerCustom2LBL { get; set; }

        [Column(Name = "DEALER_CUSTOM3LBL")]
        public string DealerCustom3LBL { get; set; }

        [Column(Name = "CUSTOMER_CUSTOM1LBL")]
        public string CustomerCustom1LBL { get; set; }

        [Column(Name = "CUSTOMER_CUSTOM2LBL")]
        public string CustomerCustom2LBL { get; set; }

        [Column(Name = "CUSTOMER_CUSTOM3LBL")]
        public string CustomerCustom3LBL { get; set; }

        /// <summary>
        /// Both sides start with the same labels, "Custom 1" through "Custom 3", so a new instance
        /// shows generic names until real labels are assigned; id stays null.
        /// </summary>
        public DealerCustomerLabel()
        {
            CustomerCustom1LBL = "Custom 1";
            CustomerCustom2LBL = "Custom 2";
            CustomerCustom3LBL = "Custom 3";

            DealerCustom1LBL = "Custom 1";
            DealerCustom2LBL = "Custom 2";
            DealerCustom3LBL = "Custom 3";
        }

    }
}
