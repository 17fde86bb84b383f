using System.Collections.Generic;

namespace Mitavan.Lib.Analytics
{
    /// <summary>
    /// The header of a bill of materials, sent as the data of the BOM event.
    /// </summary>
    public class SpecBOMHeaderData
    {
        public string ModificationDate { get; set; } = "";
        public double TotalList { get; set; }
        public string SellCurrency { get; set; } = "";

        public Dictionary<string, object> EventData => new Dictionary<string, object>
        {
            { "modification_date", ModificationDate },
            { "total_list", TotalList },
            { "sell_currency", SellCurrency }
        };
    }
}
