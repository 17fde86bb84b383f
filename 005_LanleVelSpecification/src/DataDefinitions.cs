using System.Data.Linq.Mapping;
using System.Drawing;

namespace LanleVel.Specification.DataDefinitions
{
    /// <summary>
    /// One ITEM_DATA row. The strings of the AREA group start as "", because GetItemDataList
    /// leaves them as constructed when the file has no AREA column. Numbers and flags here and in
    /// OptionData and AttributeData are nullable, since LINQ puts a NULL column only into a
    /// nullable member; they start as 0 or false.
    /// </summary>
    [Table(Name = "ITEM_DATA")]
    public class ItemData
    {
        [Column(Name = "ID", IsPrimaryKey = true)] public int ID { get; set; }
        [Column(Name = "STATUS")] public int? Status { get; set; } = 0;
        [Column(Name = "ENT_CODE")] public string EnterpriseCode { get; set; }
        [Column(Name = "ENT_DESC")] public string EnterpriseDescription { get; set; }
        [Column(Name = "CAT_CODE")] public string CatalogCode { get; set; }
        [Column(Name = "CAT_DESC")] public string CatalogDescription { get; set; }
        [Column(Name = "CAT_VERSION")] public string CatalogVersion { get; set; }
        [Column(Name = "QTY")] public double? Quantity { get; set; } = 0;
        [Column(Name = "PART_NUM")] public string PartNumber { get; set; }
        [Column(Name = "PART_DESC")] public string PartDescription { get; set; }
        [Column(Name = "PART_DESC_EXT")] public string PartDescriptionExtended { get; set; }
        [Column(Name = "PART_TYPE")] public string PartType { get; set; }
        [Column(Name = "TAG1")] public string Tag1 { get; set; }
        [Column(Name = "TAG2")] public string Tag2 { get; set; }
        [Column(Name = "TAG3")] public string Tag3 { get; set; }
        [Column(Name = "TAG4")] public string Tag4 { get; set; }
        [Column(Name = "TAG5")] public string Tag5 { get; set; }
        [Column(Name = "LIST_PRICE")] public double? ListPrice { get; set; } = 0;
        [Column(Name = "LIST_PRICE_LOCKED")] public bool? ListPriceLocked { get; set; } = false;
        [Column(Name = "LIST_PRICE_EXT")] public double? ListPriceExtended { get; set; } = 0;
        [Column(Name = "CUSTOMER_PERCENT")] public double? SellPercent { get; set; } = 0;
        [Column(Name = "CUSTOMER_PRICE")] public double? SellPrice { get; set; } = 0;
        [Column(Name = "CUSTOMER_EXT")] public double? SellPriceExtended { get; set; } = 0;
        [Column(Name = "DEALER_PRICE")] public double? PurchasePrice { get; set; } = 0;
        [Column(Name = "DEALER_PERCENT")] public double? PurchasePercent { get; set; } = 0;
        [Column(Name = "DEALER_EXT")] public double? PurchasePriceExtended { get; set; } = 0;
        [Column(Name = "MARGIN")] public double? Margin { get; set; } = 0;
        [Column(Name = "MARGIN_PERCENT")] public double? MarginPercent { get; set; } = 0;
        [Column(Name = "MARGIN_EXT")] public double? MarginExtended { get; set; } = 0;
        [Column(Name = "PRICE_ZONE")] public int? PriceZone { get; set; } = 0;
        [Column(Name = "PRICE_ZONE_DESC")] public string PriceZoneDescription { get; set; } = "";
        [Column(Name = "TAXABLE")] public bool? Taxable { get; set; } = false;
        [Column(Name = "IMAGE_FILE")] public string ImageFileName { get; set; }
        [Column(Name = "PART_CLASS")] public string PartClass { get; set; }
        [Column(Name = "GENERIC_CODE")] public string GenericCode { get; set; }
        [Column(Name = "WEIGHT")] public double? Weight { get; set; } = 0;
        [Column(Name = "WEIGHT_EXT")] public double? ExtendedWeight { get; set; } = 0;
        [Column(Name = "VOLUME")] public double? Volume { get; set; } = 0;
        [Column(Name = "VOLUME_EXT")] public double? ExtendedVolume { get; set; } = 0;
        [Column(Name = "TYPE_PATH")] public string TypePath { get; set; }
        [Column(Name = "TOC_INDEX")] public int? TocIndex { get; set; } = 0;
        [Column(Name = "SPECIAL_NUMBER")] public string SpecialNumber { get; set; }
        [Column(Name = "SIF_NOTE")] public string SifNote { get; set; }
        [Column(Name = "REPORT_NOTE")] public string ReportNote { get; set; }
        [Column(Name = "CREATOR_NAME")] public string CreatorName { get; set; }
        [Column(Name = "CREATE_DATE_TIME")] public string CreateDateTime { get; set; }
        [Column(Name = "MODIFICATION_DATE_TIME")] public string ModificationDateTime { get; set; }
        [Column(Name = "MODIFICATION_USER")] public string ModificationUser { get; set; }
        [Column(Name = "LINE_ITEM_NOTES")] public string LineItemNotes { get; set; }
        [Column(Name = "LINE_NUMBER")] public int? LineNumber { get; set; } = 0;
        [Column(Name = "ALIAS")] public string Alias { get; set; }
        [Column(Name = "ALIAS_DESC")] public string AliasDescription { get; set; }
        [Column(Name = "PROJECT_ID")] public int? ProjectID { get; set; } = 0;
        [Column(Name = "RECORD_LOCKED")] public bool? RecordLocked { get; set; } = false;
        [Column(Name = "BLOCK_ID")] public string BlockId { get; set; }
        [Column(Name = "BREAD_CRUMB_TRAIL")] public string CatalogLocation { get; set; }
        [Column(Name = "BLANK3")] public string Blank3 { get; set; }
        [Column(Name = "VISUAL_INDICATOR_GRP_ID")] public string VisualIndicatorGroupNumber { get; set; }
        [Column(Name = "VISUAL_INDICATOR")] public byte[] VisualIndicator { get; set; }
        [Column(Name = "BLANK6")] public string Blank6 { get; set; }
        [Column(Name = "BLANK7")] public string Blank7 { get; set; }
        [Column(Name = "BLANK8")] public string Blank8 { get; set; }
        [Column(Name = "BLANK9")] public double? Blank9 { get; set; } = 0;
        [Column(Name = "BLANK10")] public double? Blank10 { get; set; } = 0;
        [Column(Name = "AREA")] public string Area { get; set; } = "";
        [Column(Name = "BASE")] public double? Base { get; set; } = 0;
        [Column(Name = "CATEGORY")] public string Category { get; set; } = "";
        [Column(Name = "MARKUP_PERCENT")] public double? MarkupPercent { get; set; } = 0;
        [Column(Name = "PART_KEY")] public string PartKey { get; set; } = "";
        [Column(Name = "PREVIEW")] public byte[] Preview { get; set; }
        [Column(Name = "PRICELIST")] public string PriceList { get; set; } = "";
        [Column(Name = "SKU")] public string SKU { get; set; } = "";
        [Column(Name = "SOURCE")] public string Source { get; set; } = "";
        [Column(Name = "LENGTH")] public string Length { get; set; } = "";
        [Column(Name = "INDTAG")] public string IND_Tag { get; set; } = "";
        [Column(Name = "RECONFIGURATION")] public string Reconfiguration { get; set; } = "";
        [Column(Name = "LEADTIME")] public string Leadtime { get; set; } = "";
        [Column(Name = "YARDAGE")] public string Yardage { get; set; } = "";
    }

    [Table(Name = "PART_OPTIONS")]
    public class OptionData
    {
        [Column(Name = "ID", IsPrimaryKey = true)] public int ID { get; set; }
        [Column(Name = "PART_ID")] public int? PartID { get; set; } = 0;
        [Column(Name = "PROMPT")] public string Prompt { get; set; }
        [Column(Name = "CODE")] public string Code { get; set; }
        [Column(Name = "DESCRIPTION")] public string Description { get; set; }
        [Column(Name = "PRICE")] public double? Price { get; set; } = 0;
        [Column(Name = "G_TABLE_REFERENCE")] public string SubOptionGroup { get; set; }
        [Column(Name = "KEY_NUMBER")] public string KeyNumber { get; set; }
        [Column(Name = "OPTION_TABLE_REFERENCE")] public string OptionTableReference { get; set; }
        [Column(Name = "SWATCH_NAME")] public string SwatchName { get; set; }
    }

    [Table(Name = "ATTRIBUTE_DATA")]
    public class AttributeData
    {
        [Column(Name = "ID", IsPrimaryKey = true)] public int ID { get; set; }
        [Column(Name = "PART_ID")] public int? PartId { get; set; } = 0;
        [Column(Name = "NOTE")] public string Note { get; set; }
        [Column(Name = "DESCRIPTION")] public string Description { get; set; }
    }

    [Table(Name = "PROJECT_INFORMATION")]
    public class ProjectInformation
    {
        [Column(Name = "ID", IsPrimaryKey = true)] public int? ID { get; set; }
        [Column(Name = "NAME")] public string Name { get; set; }
        [Column(Name = "DESCRIPTION")] public string Description { get; set; }
    }

    [Table(Name = "DISCOUNTS")]
    public class DiscountData
    {
        [Column(Name = "ID", IsPrimaryKey = true)] public int? ID { get; set; }
    }

    /// <summary>
    /// A saved grid layout (COLUMN_VIEWING_DATA). A new one has ID 0, which is what
    /// GetColumnViewDataByName returns when no layout has the name.
    /// </summary>
    public class ColumnViewData
    {
        public int ID { get; set; }
        public string Type { get; set; } = "";
        public string Name { get; set; } = "";
        public string Description { get; set; } = "";
        public string ColumnData { get; set; } = "";
    }

    /// <summary>
    /// The ten swatch slots of a part (PART_SWATCH). Names and prompts start as "", since
    /// InsertPartSwatch calls ToString on each; an empty image slot is null.
    /// </summary>
    public class PartSwatch
    {
        public int PartID { get; set; }
        public Image Swatch1 { get; set; }
        public Image Swatch2 { get; set; }
        public Image Swatch3 { get; set; }
        public Image Swatch4 { get; set; }
        public Image Swatch5 { get; set; }
        public Image Swatch6 { get; set; }
        public Image Swatch7 { get; set; }
        public Image Swatch8 { get; set; }
        public Image Swatch9 { get; set; }
        public Image Swatch10 { get; set; }
        public string SwatchName1 { get; set; } = "";
        public string SwatchName2 { get; set; } = "";
        public string SwatchName3 { get; set; } = "";
        public string SwatchName4 { get; set; } = "";
        public string SwatchName5 { get; set; } = "";
        public string SwatchName6 { get; set; } = "";
        public string SwatchName7 { get; set; } = "";
        public string SwatchName8 { get; set; } = "";
        public string SwatchName9 { get; set; } = "";
        public string SwatchName10 { get; set; } = "";
        public string OptionPrompt1 { get; set; } = "";
        public string OptionPrompt2 { get; set; } = "";
        public string OptionPrompt3 { get; set; } = "";
        public string OptionPrompt4 { get; set; } = "";
        public string OptionPrompt5 { get; set; } = "";
        public string OptionPrompt6 { get; set; } = "";
        public string OptionPrompt7 { get; set; } = "";
        public string OptionPrompt8 { get; set; } = "";
        public string OptionPrompt9 { get; set; } = "";
        public string OptionPrompt10 { get; set; } = "";
    }

    /// <summary>
    /// Project-level images and notes (PROJECT_CUSTOM_INFO).
    /// </summary>
    public class ProjectCustomInformation
    {
        public string ProjectID { get; set; }
        public byte[] ProjectImage1 { get; set; }
        public byte[] ProjectImage2 { get; set; }
        public byte[] ProjectImage3 { get; set; }
        public byte[] ProjectImage4 { get; set; }
        public string ProjectNote1 { get; set; }
        public string ProjectNote2 { get; set; }
        public string ProjectNote3 { get; set; }
        public string ProjectNote4 { get; set; }
    }

    /// <summary>
    /// One GROUPING_DATA row. The texts start as "", because reading a group casts them
    /// straight to string.
    /// </summary>
    public class GroupInformation
    {
        public int ID { get; set; }
        public int ProjectID { get; set; }
        public string GroupedBy { get; set; } = "";
        public string GroupName { get; set; } = "";
        public string GroupDescription { get; set; } = "";
        public int TotalRecords { get; set; }
        public string MfgsInGroup { get; set; } = "";
        public double TotalList { get; set; }
        public double TotalDealer { get; set; }
        public double TotalCustomer { get; set; }
        public double TotalMargin { get; set; }
        public double AverageDealerPercent { get; set; }
        public double AverageCustomerPercent { get; set; }
        public double AverageMarginPercent { get; set; }
        public string OptionsInGroup { get; set; } = "";
        public byte[] Image1 { get; set; }
        public byte[] Image2 { get; set; }
        public byte[] Image3 { get; set; }
        public byte[] Image4 { get; set; }
    }

    /// <summary>
    /// One PICTURE_DATA row; Picture holds the image bytes.
    /// </summary>
    public class PictureData
    {
        public int PartID { get; set; }
        public string Name { get; set; }
        public byte[] Picture { get; set; }
        public string CatalogCode { get; set; }
        public string Tag1 { get; set; }
        public string Tag2 { get; set; }
        public string Tag3 { get; set; }
        public string Tag4 { get; set; }
        public string Tag5 { get; set; }
        public string FilePath { get; set; }
        public bool Lock { get; set; }
    }

    /// <summary>
    /// One DEALERINFO row of the address book.
    /// </summary>
    public class DealerInformation
    {
        public string ProjectId { get; set; }
        public string Type { get; set; }
        public string Code { get; set; }
        public string Company { get; set; }
        public string Address1 { get; set; }
        public string Address2 { get; set; }
        public string Address3 { get; set; }
        public string City { get; set; }
        public string State { get; set; }
        public string Country { get; set; }
        public string PostalCode { get; set; }
        public string ContactName { get; set; }
        public string Phone { get; set; }
        public string Email { get; set; }
        public string CreateDate { get; set; }
        public string ModificationDate { get; set; }
    }

    /// <summary>
    /// One OPTION_CLIPBOARD row; the price is carried as text.
    /// </summary>
    public class OptionClipboard
    {
        public string ClipboardName { get; set; }
        public string ClipboardDecription { get; set; }
        public string ClipboardOptionPrompt { get; set; }
        public string ClipboardOptionCode { get; set; }
        public string ClipboardOptionDecription { get; set; }
        public string ClipboardOptionPrice { get; set; }
    }

    /// <summary>
    /// One PART_OPTION_SWATCHES row, with the swatch decoded to an image.
    /// </summary>
    public class PartOptionSwatches
    {
        public int PartID { get; set; }
        public string SwatchName { get; set; }
        public Image SwatchImage { get; set; }
        public string OptionPrompt { get; set; }
    }
}
