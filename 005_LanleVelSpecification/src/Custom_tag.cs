/*
 * Defines two plain holders whose classes carry no Table mapping. orderType pairs a code with a
 * description, both set through its constructor. CustomSIFCodes gathers short tag codes under
 * descriptive field names, grouped from project-level values such as dates, units and totals down
 * to per-part pricing, options, notes and tags. Each code is a public, writable string field whose
 * initializer supplies its value.
 */
using System.CodeDom;
using System.Data.Linq.Mapping;

namespace LanleVel.Specification
{
    public class orderType
    {
        public string code;
        public string description;

        /// <summary>
        /// Stores c as code and d as description in that order; nothing is checked, so either may
        /// be null.
        /// </summary>
        public orderType(string c, string d)
        {
            code = c;
            description = d;
        }

    }
    /// <summary>
    /// Every field except Profile holds a two-character code. The initializers run for each new
    /// instance, so every object starts with the same set, and because the fields are public and
    /// writable a caller can change one instance's codes without affecting any other instance.
    /// </summary>
    public class CustomSIFCodes
    {
        [Column(Name = "ID", IsPrimaryKey = true)]
        public int? id { get; set; }

        public string Profile = "ProjectSpec";
        public string Validation = "VD";
        public string FileTitle = "ST";
        public string CreationDate = "DT";
        public string ModificationDate = "TM";
        public string ProjectTime = "PT";
        public string NumberOFITems = "NR";
        public string Language = "LA";
        public string Currency = "CU";
        public string UnitOfMeasure = "UM";
        public string UnitOfVolume = "UV";
        public string UnitOfArea = "UA";
        public string UnitOFWeight = "UW";
        public string TotalListPrice = "TL";
        public string TotalPurchasePrice = "TP";
        public string TotalSellPrice = "TS";

        public string MFG = "MC";
        public string PartNumber = "PN";
        public string Qty = "QT";
        public string PartClass = "PC";
        public string Tag1 = "T1";
        public string Tag2 = "T2";
        public string Tag3 = "T3";
        public string Tag4 = "T4";
        public string Tag5 = "T5";
        public string PartDescription = "PD";
        public string PartDescriptionExt = "PE";
        public string ModelDescription = "MD";
        public string PartDescriptionExp = "ED";
        public string UnitList = "PL";
        public string DealerNet = "DP";
        /// <summary>
        /// Codes may contain non-letter characters, as here and in DealerPercent, so code that
        /// consumes these tags cannot assume they are alphanumeric.
        /// </summary>
        public string CustomerPercent = "S-";
        public string UnitCustomer = "SP";
        public string DealerPercent = "P%";   
        public string UnitDealer = "BP";
        public string Weight = "WT";
        public string Volume = "VO";
        public string OptionCodes = "ON";
        public string OptionDescriptions = "OD";
        public string NoteName = "AN";
        public string NoteDescriptions = "AD";
        public string Taxable = "TA";
        public string Zone = "PZ";
        public string ImageFileName = "IM";
        public string OK = "CM";
        public string GenericCode = "CG";
        public string TypePath = "TK";
        public string TOCIndex = "TC";
        public string EnterpriseCode = "EC";
        public string EnterpriseDescription = "DE";
        public string SpecialNumber = "SN";
        public string SifNote = "NL";
        public string ReportNote = "NE";
        public string OptionPrice = "OL";
        public string LockedList = "LL";
        public string OptionTableReference = "PO";
        public string OptionPrompt = "OG";
        public string SubOptionGroup = "GX";
        public string KeyNumber = "KW";
        public string IND_Tag = "TG";

    }
}
