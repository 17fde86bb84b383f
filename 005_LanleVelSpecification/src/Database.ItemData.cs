/*
 * Maps SQLite query results to typed records and runs writes against the project database. Reads
 * go through FillData, which opens a new connection for each query and fills a DataTable. Writes
 * go through PerformCommand, which runs one statement in its own transaction and returns the new
 * row id for inserts, 0 for other statements and -1 when the statement fails. GetItemDataList
 * takes the table from GetItemData, sorts it by line number and turns each row into an ItemData,
 * putting defaults where a column is null. The remaining methods read part text and attribute
 * rows, keep named column-view layouts in COLUMN_VIEWING_DATA, and create that table and the
 * SALESMAN and NOTES tables if they do not yet exist.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Data.SQLite;
using System.Linq;
using System.Windows.Forms;


namespace LanleVel.Specification
{
    public partial class Database
    {
        /// <summary>
        /// Returns one ItemData per row of GetItemData(), in ascending LINE_NUMBER order. When
        /// expand is true, each Quantity is multiplied by expQty. For example, QTY 3 with expQty 2
        /// gives 6. When expand is false, expQty is ignored. Only Quantity is scaled; the extended
        /// price, weight and volume fields are copied as stored.
        /// </summary>
        public List<DataDefinitions.ItemData> GetItemDataList( Boolean expand=false, double expQty=0)
        {
            // Starts empty, so a source table with no rows gives an empty list rather than null.
            List <DataDefinitions.ItemData> itemData = new List<DataDefinitions.ItemData>();

            // Any exception in the loop, such as a cast on an unexpected column type or a missing
            // column, is tagged and rethrown, so the caller never takes a partial list for a
            // complete one.
            try
            {
                // Sorting goes through the table's DefaultView, so the order comes from the view's
                // Sort expression and not from the SQL that built the table.
                DataView myview = this.GetItemData().DefaultView;
                myview.Sort = "LINE_NUMBER ASC";
                // ToTable copies the rows in the view's sorted order into a new table. Indexing
                // Rows[i] on this copy follows LINE_NUMBER order, which indexing the unsorted
                // source table would not.
                DataTable table = myview.ToTable();
 
                for (int i = 0; i < table.Rows.Count; i++)
                {
                    DataRow row = table.Rows[i];
                    DataDefinitions.ItemData data = new DataDefinitions.ItemData();

                    // Every column below follows the same pattern: check for DBNull, then unbox to
                    // the exact .NET type. An unboxing cast throws InvalidCastException when the
                    // stored value's type differs, so each column's stored type has to match its
                    // cast.
                    if (row["ID"] != System.DBNull.Value)
                    {
                        // SQLite INTEGER values come back boxed as Int64, so the value is unboxed
                        // as long first. Convert.ToInt32 then throws OverflowException for values
                        // outside the int range, and the catch below tags and rethrows that
                        // exception.
                        data.ID = Convert.ToInt32((Int64)row["ID"]);
                    }
                    else
                    {
                        // A null ID becomes -1, a value that can never be a stored row id.
                        data.ID = -1;
                    }

                    if (row["LINE_NUMBER"] != System.DBNull.Value)
                    {
                        // This first read of LINE_NUMBER is overwritten by the second read further
                        // down, so only that second read decides the final LineNumber.
                        data.LineNumber = Convert.ToInt32((Int64)row["LINE_NUMBER"]);
                    }
                    else
                    {
                        data.LineNumber = -1;
                    }

                    // --- STATUS ----------------------------------------------  

                    if (row["STATUS"] != System.DBNull.Value)
                    {
                        // A null STATUS becomes -1, as ID does, so "no status" stays apart from
                        // any stored status value.
                        data.Status = Convert.ToInt32((Int64)row["STATUS"]);
                    }
                    else
                    {
                        data.Status = -1;
                    }

                    if (row["ENT_CODE"] != System.DBNull.Value)
                    {
                        // Null text columns become "" throughout this loop, so callers can use
                        // these string fields without null checks.
                        data.EnterpriseCode = (String)row["ENT_CODE"];
                    }
                    else
                    {
                        data.EnterpriseCode = "";
                    }

                    if (row["ENT_DESC"] != System.DBNull.Value)
                    {
                        data.EnterpriseDescription = (String)row["ENT_DESC"];
                    }
                    else
                    {
                        data.EnterpriseDescription = "";
                    }

                    if (row["CAT_CODE"] != System.DBNull.Value)
                    {
                        data.CatalogCode = (String)row["CAT_CODE"];
                    }
                    else
                    {
                        data.CatalogCode = "";
                    }

                    if (row["CAT_DESC"] != System.DBNull.Value)
                    {
                        data.CatalogDescription = (String)row["CAT_DESC"];
                    }
                    else
                    {
                        data.CatalogDescription = "";
                    }

                    // From here on, most column names are held in a local string before use. The
                    // lookup behaves exactly like the inline literals above.
                    String CAT_VERSION = "CAT_VERSION";

                    if (row[CAT_VERSION] != System.DBNull.Value)
                    {
                        data.CatalogVersion = (string)row[CAT_VERSION];
                    }
                    else
                    {
                        data.CatalogVersion = "";
                    }

                    if (row["QTY"] != System.DBNull.Value)
                    {
                        // QTY has to come back as a double. A value stored as an integer would box
                        // as Int64 and fail this cast.
                        data.Quantity = (double)row["QTY"];
                    }
                    else
                    {
                        data.Quantity = 0.0;
                    }

                    // Scaling happens after the null default, so a null QTY stays 0 whatever
                    // expQty is (0 × expQty = 0).
                    if (expand == true)
                    {
                        // Example: a stored 2.5 with expQty 4 gives 10.0. With expQty left at its
                        // default of 0 and expand true, every quantity becomes 0.
                        data.Quantity = data.Quantity * expQty;
                    }

                    if (row["PART_NUM"] != System.DBNull.Value)
                    {
                        data.PartNumber = (String)row["PART_NUM"];
                    }
                    else
                    {
                        data.PartNumber = "";
                    }

                    if (row["PART_DESC"] != System.DBNull.Value)
                    {
                        data.PartDescription = (String)row["PART_DESC"];
                    }
                    else
                    {
                        data.PartDescription = "";
                    }

                    if (row["PART_DESC_EXT"] != System.DBNull.Value)
                    {
                        data.PartDescriptionExtended = (String)row["PART_DESC_EXT"];
                    }
                    else
                    {
                        data.PartDescriptionExtended = "";
                    }

                    if (row["PART_TYPE"] != System.DBNull.Value)
                    {
                        data.PartType = (String)row["PART_TYPE"];
                    }
                    else
                    {
                        data.PartType = "";
                    }

                    if (row["TAG1"] != System.DBNull.Value)
                    {
                        data.Tag1 = (String)row["TAG1"];
                    }
                    else
                    {
                        data.Tag1 = "";
                    }

                    if (row["TAG2"] != System.DBNull.Value)
                    {
                        data.Tag2 = (String)row["TAG2"];
                    }
                    else
                    {
                        data.Tag2 = "";
                    }

                    if (row["TAG3"] != System.DBNull.Value)
                    {
                        data.Tag3 = (String)row["TAG3"];
                    }
                    else
                    {
                        data.Tag3 = "";
                    }

                    if (row["TAG4"] != System.DBNull.Value)
                    {
                        data.Tag4 = (String)row["TAG4"];
                    }
                    else
                    {
                        data.Tag4 = "";
                    }

                    if (row["TAG5"] != System.DBNull.Value)
                    {
                        data.Tag5 = (String)row["TAG5"];
                    }
                    else
                    {
                        data.Tag5 = "";
                    }

                    // --- LIST_PRICE --------------------------------  

                    if (row["LIST_PRICE"] != System.DBNull.Value)
                    {
                        // Price columns default to 0.0 when null, so totals added up over the list
                        // treat a missing price as zero.
                        data.ListPrice = (Double)row["LIST_PRICE"];
                    }
                    else
                    {
                        data.ListPrice = 0.0;
                    }

                    string LIST_PRICE_LOCKED = "LIST_PRICE_LOCKED";
                    // --- LIST_PRICE_LOCKED --------------------------------  

                    if (row[LIST_PRICE_LOCKED] != System.DBNull.Value)
                    {
                        // A null lock flag reads as false, meaning unlocked.
                        data.ListPriceLocked = (Boolean)row[LIST_PRICE_LOCKED];
                    }
                    else
                    {
                        data.ListPriceLocked = false;
                    }

                    string LIST_PRICE_EXT = "LIST_PRICE_EXT";
                    // --- LIST_PRICE_EXT --------------------------------  

                    if (row[LIST_PRICE_EXT] != System.DBNull.Value)
                    {
                        // Reads the stored extended list price as it is; nothing here recomputes
                        // it from QTY or from the expand factor.
                        data.ListPriceExtended = (Double)row[LIST_PRICE_EXT];

                    }
                    else
                    {
                        data.ListPriceExtended = 0.0;
                    }

                    // The CUSTOMER_* columns fill the Sell* properties. A search for "Sell" in the
                    // schema will not find these columns.
                    string SELL_PRICE = "CUSTOMER_PRICE";
                    // --- SELL_PRICE --------------------------------  

                    if (row[SELL_PRICE] != System.DBNull.Value)
                    {
                        data.SellPrice = (Double)row[SELL_PRICE];

                    }
                    else
                    {
                        data.SellPrice = 0.0;
                    }

                    string SELL_PRICE_EXT = "CUSTOMER_EXT";
                    // --- SELL_PRICE_EXT --------------------------------  

                    if (row[SELL_PRICE_EXT] != System.DBNull.Value)
                    {
                        // CUSTOMER_EXT goes to SellPriceExtended exactly as stored.
                        data.SellPriceExtended = (Double)row[SELL_PRICE_EXT];

                    }
                    else
                    {
                        data.SellPriceExtended = 0.0;
                    }

                    string SELL_PERCENT = "CUSTOMER_PERCENT";
                    // --- SELL_PERCENT --------------------------------  

                    if (row[SELL_PERCENT] != System.DBNull.Value)
                    {
                        // CUSTOMER_PERCENT goes to SellPercent as a raw double; nothing here
                        // checks its range.
                        data.SellPercent = (Double)row[SELL_PERCENT];
                    }
                    else
                    {
                        data.SellPercent = 0.0;
                    }

                    // The DEALER_* columns fill the Purchase* properties, in the same way that
                    // CUSTOMER_* fills Sell*.
                    string PURCHASE_PRICE = "DEALER_PRICE";
                    // --- PURCHASE_PRICE --------------------------------  

                    if (row[PURCHASE_PRICE] != System.DBNull.Value)
                    {
                        data.PurchasePrice = (Double)row[PURCHASE_PRICE];
                    }
                    else
                    {
                        data.PurchasePrice = 0.0;
                    }

                    string PURCHASE_PRICE_EXT = "DEALER_EXT";
                    // --- PURCHASE_PRICE_EXT --------------------------------  

                    if (row[PURCHASE_PRICE_EXT] != System.DBNull.Value)
                    {
                        data.PurchasePriceExtended = (Double)row[PURCHASE_PRICE_EXT];
                    }
                    else
                    {
                        data.PurchasePriceExtended = 0.0;
                    }

                    string PURCHASE_PERCENT = "DEALER_PERCENT";
                    // --- PURCHASE_PERCENT --------------------------------  

                    if (row[PURCHASE_PERCENT] != System.DBNull.Value)
                    {
                        data.PurchasePercent = (Double)row[PURCHASE_PERCENT];
                    }
                    else
                    {
                        data.PurchasePercent = 0.0;
                    }

                    string MARGIN = "MARGIN";
                    // --- MARGIN --------------------------------  

                    if (row[MARGIN] != System.DBNull.Value)
                    {
                        // The MARGIN columns are read as stored, not derived from the sell and
                        // purchase prices read above.
                        data.Margin = (Double)row[MARGIN];
                    }
                    else
                    {
                        data.Margin = 0.0;
                    }

                    string MARGIN_EXT = "MARGIN_EXT";
                    // --- MARGIN_EXT --------------------------------  

                    if (row[MARGIN_EXT] != System.DBNull.Value)
                    {
                        data.MarginExtended = (Double)row[MARGIN_EXT];
                    }
                    else
                    {
                        data.MarginExtended = 0.0;
                    }

                    string MARGIN_PERCENT = "MARGIN_PERCENT";
                    // --- MARGIN_PERCENT --------------------------------  

                    if (row[MARGIN_PERCENT] != System.DBNull.Value)
                    {
                        data.MarginPercent = (Double)row[MARGIN_PERCENT];
                    }
                    else
                    {
                        data.MarginPercent = 0.0;
                    }

                    string PRICE_ZONE = "PRICE_ZONE";
                    if (row[PRICE_ZONE] != System.DBNull.Value)
                    {
                        // Unlike ID and STATUS, a null PRICE_ZONE becomes 0, not -1.
                        data.PriceZone = Convert.ToInt32((Int64)row[PRICE_ZONE]);
                    }
                    else
                    {
                        data.PriceZone = 0;
                    }              

                    string TAXABLE = "TAXABLE";
                    // --- TAXABLE --------------------------------  

                    if (row[TAXABLE] != System.DBNull.Value)
                    {
                        // A null TAXABLE reads as false.
                        data.Taxable = (Boolean)row[TAXABLE];
                    }
                    else
                    {
                        data.Taxable = false;
                    }

                    string IMAGE_FILE = "IMAGE_FILE";
                    if (row[IMAGE_FILE] != System.DBNull.Value)
                    {
                        // Only the stored file name is read; nothing here opens the file or checks
                        // that it exists.
                        data.ImageFileName = (string)row[IMAGE_FILE];
                    }
                    else
                    {
                        data.ImageFileName = "";
                    }

                    string PART_CLASS = "PART_CLASS";
                    // ---  PART_CLASS--------------------------------  

                    if (row[PART_CLASS] != System.DBNull.Value)
                    {
                        data.PartClass = (String)row[PART_CLASS];
                    }
                    else
                    {
                        data.PartClass = "";
                    }

                    string GENERIC_CODE = "GENERIC_CODE";
                    // --- GENERIC_CODE --------------------------------  

                    if (row[GENERIC_CODE] != System.DBNull.Value)
                    {
                        data.GenericCode = (String)row[GENERIC_CODE];
                    }
                    else
                    {
                        data.GenericCode = "";
                    }

                    string WEIGHT = "WEIGHT";
                    if (row[WEIGHT] != System.DBNull.Value)
                    {
                        // Weight and volume and their extended values default to 0.0 and are not
                        // scaled by expQty.
                        data.Weight = (Double)row[WEIGHT];
                    }
                    else
                    {
                        data.Weight = 0.0;
                    }

                    string WEIGHT_EXT = "WEIGHT_EXT";
                    if (row[WEIGHT_EXT] != System.DBNull.Value)
                    {
                        data.ExtendedWeight = (Double)row[WEIGHT_EXT];
                    }
                    else
                    {
                        data.ExtendedWeight = 0.0;
                    }

                    string VOLUME = "VOLUME";
                    if (row[VOLUME] != System.DBNull.Value)
                    {
                        data.Volume = (Double)row[VOLUME];
                    }
                    else
                    {
                        data.Volume = 0.0;
                    }

                    string VOLUME_EXT = "VOLUME_EXT";
                    if (row[VOLUME_EXT] != System.DBNull.Value)
                    {
                        data.ExtendedVolume = (Double)row[VOLUME_EXT];
                    }
                    else
                    {
                        data.ExtendedVolume = 0.0;
                    }

                    string TYPE_PATH = "TYPE_PATH";
                    // --- TYPE_PATH --------------------------------  

                    if (row[TYPE_PATH] != System.DBNull.Value)
                    {
                        data.TypePath = (String)row[TYPE_PATH];
                    }
                    else
                    {
                        data.TypePath = "";
                    }

                    string TOC_INDEX = "TOC_INDEX";
                    if (row[TOC_INDEX] != System.DBNull.Value)
                    {
                        // A null TOC_INDEX becomes 0.
                        data.TocIndex = Convert.ToInt32((Int64)row[TOC_INDEX]);
                    }
                    else
                    {
                        data.TocIndex = 0;
                    }

                    string SPECIAL_NUMBER = "SPECIAL_NUMBER";
                    // --- SPECIAL_NUMBER --------------------------------  

                    if (row[SPECIAL_NUMBER] != System.DBNull.Value)
                    {
                        data.SpecialNumber = (String)row[SPECIAL_NUMBER];
                    }
                    else
                    {
                        data.SpecialNumber = "";
                    }

                    string SIF_NOTE = "SIF_NOTE";
                    // --- SIF_NOTE --------------------------------  

                    if (row[SIF_NOTE] != System.DBNull.Value)
                    {
                        data.SifNote = (String)row[SIF_NOTE];
                    }
                    else
                    {
                        data.SifNote = "";
                    }

                    string REPORT_NOTE = "REPORT_NOTE";
                    // --- REPORT_NOTE --------------------------------  

                    if (row[REPORT_NOTE] != System.DBNull.Value)
                    {
                        data.ReportNote = (String)row[REPORT_NOTE];
                    }
                    else
                    {
                        data.ReportNote = "";
                    }

                    string CREATOR_NAME = "CREATOR_NAME";
                    // --- CREATOR_NAME --------------------------------  

                    if (row[CREATOR_NAME] != System.DBNull.Value)
                    {
                        data.CreatorName = (String)row[CREATOR_NAME];
                    }
                    else
                    {
                        data.CreatorName = "";
                    }

                    string CREATE_DATE_TIME = "CREATE_DATE_TIME";
                    // --- CREATE_DATE_TIME --------------------------------  

                    if (row[CREATE_DATE_TIME] != System.DBNull.Value)
                    {
                        // Date and time columns are kept as raw text and never parsed, so the
                        // column has to hold TEXT for this string cast to work.
                        data.CreateDateTime = (String)row[CREATE_DATE_TIME];
                    }
                    else
                    {
                        data.CreateDateTime = "";
                    }

                    string MODIFICATION_DATE_TIME = "MODIFICATION_DATE_TIME";
                    // --- MODIFICATION_DATE_TIME --------------------------------  

                    if (row[MODIFICATION_DATE_TIME] != System.DBNull.Value)
                    {
                        // The modification time is carried as text, like the creation time.
                        data.ModificationDateTime = (String)row[MODIFICATION_DATE_TIME];
                    }
                    else
                    {
                        data.ModificationDateTime = "";
                    }

                    string MODIFICATION_USER = "MODIFICATION_USER";
                    // --- MODIFICATION_USER --------------------------------  

                    if (row[MODIFICATION_USER] != System.DBNull.Value)
                    {
                        data.ModificationUser = (String)row[MODIFICATION_USER];
                    }
                    else
                    {
                        data.ModificationUser = "";
                    }

                    string LINE_ITEM_NOTES = "LINE_ITEM_NOTES";
                    // --- LINE_ITEM_NOTES --------------------------------  

                    if (row[LINE_ITEM_NOTES] != System.DBNull.Value)
                    {
                        data.LineItemNotes = (String)row[LINE_ITEM_NOTES];
                    }
                    else
                    {
                        data.LineItemNotes = "";
                    }

                    string LINE_NUMBER = "LINE_NUMBER";
                    if (row[LINE_NUMBER] != System.DBNull.Value)
                    {
                        // This read runs after the one near the top of the loop and replaces it. A
                        // null LINE_NUMBER therefore ends up as 0 here, not -1.
                        data.LineNumber = Convert.ToInt32((Int64)row[LINE_NUMBER]);
                    }
                    else
                    {
                        data.LineNumber = 0;
                    }

                    string ALIAS = "ALIAS";
                    // --- ALIAS --------------------------------  

                    if (row[ALIAS] != System.DBNull.Value)
                    {
                        data.Alias = (String)row[ALIAS];
                    }
                    else
                    {
                        data.Alias = "";
                    }

                    string ALIAS_DESC = "ALIAS_DESC";
                    // --- ALIAS_DESC --------------------------------  

                    if (row[ALIAS_DESC] != System.DBNull.Value)
                    {
                        data.AliasDescription = (String)row[ALIAS_DESC];
                    }
                    else
                    {
                        data.AliasDescription = "";
                    }

                    string PROJECT_ID = "PROJECT_ID";
                    if (row[PROJECT_ID] != System.DBNull.Value)
                    {
                        // A null PROJECT_ID becomes 1.
                        data.ProjectID = (Int32)row[PROJECT_ID];
                    }
                    else
                    {
                        data.ProjectID = 1;
                    }

                    string RECORD_LOCKED = "RECORD_LOCKED";
                    // --- RECORD_LOCKED --------------------------------  

                    if (row[RECORD_LOCKED] != System.DBNull.Value)
                    {
                        // A null RECORD_LOCKED reads as false.
                        data.RecordLocked = (Boolean)row[RECORD_LOCKED];
                    }
                    else
                    {
                        data.RecordLocked = false;
                    }

                    string BLOCK_ID = "BLOCK_ID";
                    // --- BLOCK_ID --------------------------------  

                    if (row[BLOCK_ID] != System.DBNull.Value)
                    {
                        data.BlockId = (String)row[BLOCK_ID];
                    }
                    else
                    {
                        data.BlockId = "";
                    }

                    string BREAD_CRUMB_TRAIL = "BREAD_CRUMB_TRAIL";
                    // --- BREAD_CRUMB_TRAIL --------------------------------  

                    if (row[BREAD_CRUMB_TRAIL] != System.DBNull.Value)
                    {
                        // BREAD_CRUMB_TRAIL is stored into CatalogLocation; the column name and
                        // the property name differ.
                        data.CatalogLocation = (String)row[BREAD_CRUMB_TRAIL];
                    }
                    else
                    {
                        data.CatalogLocation = "";
                    }

                    string BLANK3 = "BLANK3";
                    // --- BLANK3 --------------------------------  

                    if (row[BLANK3] != System.DBNull.Value)
                    {
                        data.Blank3 = (String)row[BLANK3];
                    }
                    else
                    {
                        data.Blank3 = "";
                    }

                    string VISUAL_INDICATOR_GRP_ID = "VISUAL_INDICATOR_GRP_ID";
                    // --- VISUAL_INDICATOR_GRP_ID --------------------------------  

                    if (row[VISUAL_INDICATOR_GRP_ID] != System.DBNull.Value)
                    {
                        data.VisualIndicatorGroupNumber = (String)row[VISUAL_INDICATOR_GRP_ID];
                    }
                    else
                    {
                        data.VisualIndicatorGroupNumber = "";
                    }

                    string VISUAL_INDICATOR = "VISUAL_INDICATOR";
                    // --- VISUAL_INDICATOR --------------------------------  

                    if (row[VISUAL_INDICATOR] != System.DBNull.Value)
                    {
                        // Blob columns come back as byte[]. A null becomes a null reference, not
                        // an empty array, so callers must check for null before using it.
                        data.VisualIndicator = (byte[])row[VISUAL_INDICATOR];
                    }
                    else
                    {
                        data.VisualIndicator = null;
                    }

                    string BLANK6 = "BLANK6";
                    // --- BLANK6 --------------------------------  

                    if (row[BLANK6] != System.DBNull.Value)
                    {
                        data.Blank6 = (String)row[BLANK6];
                    }
                    else
                    {
                        data.Blank6 = "";
                    }

                    string BLANK7 = "BLANK7";
                    // --- BLANK7 --------------------------------  

                    if (row[BLANK7] != System.DBNull.Value)
                    {
                        data.Blank7 = (String)row[BLANK7];
                    }
                    else
                    {
                        data.Blank7 = "";
                    }

                    string BLANK8 = "BLANK8";
                    // --- BLANK8 --------------------------------  

                    if (row[BLANK8] != System.DBNull.Value)
                    {
                        data.Blank8 = (String)row[BLANK8];
                    }
                    else
                    {
                        data.Blank8 = "";
                    }

                    string BLANK9 = "BLANK9";
                    // --- BLANK9 --------------------------------  

                    if (row[BLANK9] != System.DBNull.Value)
                    {
                        // BLANK9 and BLANK10 are read as doubles, while BLANK3 and BLANK6–8 are
                        // read as strings.
                        data.Blank9 = (Double)row[BLANK9];
                    }
                    else
                    {
                        data.Blank9 = 0.0;
                    }

                    string BLANK10 = "BLANK10";
                    // --- BLANK10 --------------------------------  

                    if (row[BLANK10] != System.DBNull.Value)
                    {
                        data.Blank10 = (Double)row[BLANK10];
                    }
                    else
                    {
                        data.Blank10 = 0.0;
                    }

                    // The columns from AREA to PRICE_ZONE_DESC are read only when the table has an
                    // AREA column. AREA stands in as the test for the whole group: if AREA exists
                    // but, say, SKU does not, row["SKU"] throws ArgumentException, which the catch
                    // below rethrows. When AREA is absent, these properties are not assigned here.
                    if (table.Columns.Contains("AREA"))
                    {
                        string AREA = "AREA";
                        // --- AREA --------------------------------  

                        if (row[AREA] != System.DBNull.Value)
                        {
                            data.Area = (String)row[AREA];
                        }
                        else
                        {
                            data.Area = "";
                        }

                        string BASE = "BASE";
                        // --- BASE --------------------------------  

                        if (row[BASE] != System.DBNull.Value)
                        {
                            // BASE and MARKUP_PERCENT are numeric and default to 0.0; the other
                            // fields in this group are text.
                            data.Base = (Double)row[BASE];
                        }
                        else
                        {
                            data.Base = 0.0;
                        }

                        string CATEGORY = "CATEGORY";
                        // --- CATEGORY --------------------------------  

                        if (row[CATEGORY] != System.DBNull.Value)
                        {
                            data.Category = (String)row[CATEGORY];
                        }
                        else
                        {
                            data.Category = "";
                        }

                        string MARKUP_PERCENT = "MARKUP_PERCENT";
                        // --- MARKUP_PERCENT --------------------------------  

                        if (row[MARKUP_PERCENT] != System.DBNull.Value)
                        {
                            data.MarkupPercent = (Double)row[MARKUP_PERCENT];
                        }
                        else
                        {
                            data.MarkupPercent = 0.0;
                        }

                        string PART_KEY = "PART_KEY";
                        // --- PART_KEY --------------------------------  

                        if (row[PART_KEY] != System.DBNull.Value)
                        {
                            data.PartKey = (String)row[PART_KEY];
                        }
                        else
                        {
                            data.PartKey = "";
                        }

                        string PREVIEW = "PREVIEW";
                        // --- PREVIEW --------------------------------  

                        if (row[PREVIEW] != System.DBNull.Value)
                        {
                            // PREVIEW is a blob treated like VISUAL_INDICATOR: byte[] when
                            // present, null otherwise.
                            data.Preview = (byte[])row[PREVIEW];
                        }
                        else
                        {
                            data.Preview = null;
                        }

                        string PRICELIST = "PRICELIST";
                        // --- PRICELIST --------------------------------  

                        if (row[PRICELIST] != System.DBNull.Value)
                        {
                            data.PriceList = (String)row[PRICELIST];
                        }
                        else
                        {
                            data.PriceList = "";
                        }

                        string SKU = "SKU";
                        // --- SKU --------------------------------  

                        if (row[SKU] != System.DBNull.Value)
                        {
                            data.SKU = (String)row[SKU];
                        }
                        else
                        {
                            data.SKU = "";
                        }

                        string SOURCE = "SOURCE";
                        // --- SOURCE --------------------------------  

                        if (row[SOURCE] != System.DBNull.Value)
                        {
                            data.Source = (String)row[SOURCE];
                        }
                        else
                        {
                            data.Source = "";
                        }

                        string _LENGTH = "LENGTH";
                        // --- _LENGTH --------------------------------  

                        if (row[_LENGTH] != System.DBNull.Value)
                        {
                            // LENGTH is read as text, not as a number, so the column has to hold
                            // TEXT.
                            data.Length = (String)row[_LENGTH];
                        }
                        else
                        {
                            data.Length = "";
                        }

                        string INDTAG = "INDTAG";
                        // --- INDTAG --------------------------------  

                        if (row[INDTAG] != System.DBNull.Value)
                        {
                            data.IND_Tag = (String)row[INDTAG];
                        }
                        else
                        {
                            data.IND_Tag = "";
                        }

                        string RECONFIGURATION = "RECONFIGURATION";
                        // --- RECONFIGURATION --------------------------------  

                        if (row[RECONFIGURATION] != System.DBNull.Value)
                        {
                            data.Reconfiguration = (String)row[RECONFIGURATION];
                        }
                        else
                        {
                            data.Reconfiguration = "";
                        }

                        string LEADTIME = "LEADTIME";
                        // --- LEADTIME --------------------------------  

                        if (row[LEADTIME] != System.DBNull.Value)
                        {
                            data.Leadtime = (String)row[LEADTIME];
                        }
                        else
                        {
                            data.Leadtime = "";
                        }

                        string YARDAGE = "YARDAGE";
                        // --- YARDAGE --------------------------------  

                        if (row[YARDAGE] != System.DBNull.Value)
                        {
                            data.Yardage = (String)row[YARDAGE];
                        }
                        else
                        {
                            data.Yardage = "";
                        }

                        string PRICE_ZONE_DESC = "PRICE_ZONE_DESC";
                        // --- PRICE_ZONE_DESC --------------------------------  

                        if (row[PRICE_ZONE_DESC] != System.DBNull.Value)
                        {
                            // PRICE_ZONE_DESC is read only inside this group, while PRICE_ZONE
                            // itself is read for every row above.
                            data.PriceZoneDescription = (String)row[PRICE_ZONE_DESC];
                        }
                        else
                        {
                            data.PriceZoneDescription = "";
                        }
                    }

                    // Each row adds exactly one item, so the list has as many entries as the
                    // source table, in sorted order.
                    itemData.Add(data);
                }

                return itemData;
            }
            catch (Exception ex)
            {
                // Tags the exception's Data dictionary with this method's name, so outer handlers
                // can tell which loader it passed through.
                ex.Data.Add("GetItemDataList", "GetItemDataList");
                throw ex;
            }
        }

        /// <summary>
        /// Selects a fixed column list from ITEM_DATA for all rows, ordered by cat_code ascending.
        /// The list includes cat_date and leaves out RECORD_LOCKED, BLOCK_ID, BREAD_CRUMB_TRAIL,
        /// VISUAL_INDICATOR, the BLANK columns and the AREA group, so indexing any of those on this
        /// table throws.
        /// </summary>
        public DataTable GetItemDataSortedBycatalog()
        {
            DataTable DataTable = new DataTable();

            String commandString = "SELECT " +
            " ID," +
            " STATUS," +
            " ENT_CODE," +
            " ENT_DESC," +
            " cat_code," +
            " cat_desc," +
            " cat_date," +
            " cat_version," +
            " QTY," +
            " PART_NUM," +
            " PART_DESC," +
            " PART_DESC_EXT," +
            " PART_TYPE," +
            " TAG1," +
            " TAG2," +
            " TAG3," +
            " TAG4," +
            " TAG5," +
            " LIST_PRICE," +
            " LIST_PRICE_LOCKED," +
            " LIST_PRICE_EXT," +
            " CUSTOMER_PERCENT," +
            " CUSTOMER_PRICE," +
            " CUSTOMER_EXT," +
            " DEALER_PRICE," +
            " DEALER_PERCENT," +
            " DEALER_EXT," +
            " MARGIN," +
            " MARGIN_PERCENT," +
            " MARGIN_EXT," +
            " PRICE_ZONE," +
            " PRICE_ZONE_DESC," +
            " TAXABLE," +
            " IMAGE_FILE," +
            " PART_CLASS," +
            " GENERIC_CODE," +
            " WEIGHT," +
            " WEIGHT_EXT," +
            " VOLUME," +
            " VOLUME_EXT," +
            " TYPE_PATH," +
            " TOC_INDEX," +
            " SPECIAL_NUMBER," +
            " SIF_NOTE," +
            " REPORT_NOTE," +
            " CREATOR_NAME," +
            " CREATE_DATE_TIME," +
            " MODIFICATION_DATE_TIME," +
            " MODIFICATION_USER," +
            " LINE_ITEM_NOTES," +
            " LINE_NUMBER," +
            " ALIAS," +
            " ALIAS_DESC," +
            " PROJECT_ID " +

            " FROM " + "ITEM_DATA" +
            " ORDER BY " + "cat_code" + " ASC; ";

            // FillData adds the result rows and columns to the new empty table.
            this.FillData(commandString, ref DataTable);

            return DataTable;
        }

        /// <summary>
        /// Returns "PART_NUM : PART_DESC" for the first row GetItemData(in_partID) returns, for
        /// example "A100 : Desk chair", or "" when no row matches. The string casts need both
        /// columns to be non-null; a DBNull would throw InvalidCastException.
        /// </summary>
        public string GetPartNameAndDescription(int in_partID)
        {            
            string returnString = "";
            DataTable partTable = GetItemData(in_partID);
            if(partTable.Rows.Count >0)
            {
                // Only row 0 is used; any further rows the lookup returns are ignored.
                returnString = (string)partTable.Rows[0]["PART_NUM"];
                returnString += " : " + (string)partTable.Rows[0]["PART_DESC"];               
            }

            return returnString;
        }

        /// <summary>
        /// Same lookup as GetPartNameAndDescription, returning only PART_NUM, or "" when nothing
        /// matches.
        /// </summary>
        public string GetPartName(int in_partID)
        {
            string returnString = "";
            DataTable partTable = GetItemData(in_partID);
            if (partTable.Rows.Count > 0)
            {
                returnString = (string)partTable.Rows[0]["PART_NUM"];
            }

            return returnString;
        }

        /// <summary>
        /// Same lookup, returning only PART_DESC, or "" when nothing matches.
        /// </summary>
        public string GetPartDescription(int in_partID)
        {
            string returnString = "";
            DataTable partTable = GetItemData(in_partID);
            if (partTable.Rows.Count > 0)
            {
                returnString = (string)partTable.Rows[0]["PART_DESC"];
            }

            return returnString;
        }

        /// <summary>
        /// Returns the ID, PART_ID, NOTE and DESCRIPTION columns of every ATTRIBUTE_DATA row whose
        /// PART_ID matches, as a table that is empty when none match. The int is written into the
        /// SQL as a quoted literal.
        /// </summary>
        public DataTable GetAttributeData(int in_partID)
        {
            DataTable DataTable = new DataTable();

            string commandString = string.Format("SELECT ID, PART_ID, NOTE, DESCRIPTION FROM ATTRIBUTE_DATA WHERE PART_ID='{0}' ;", in_partID.ToString());

            FillData(commandString, ref DataTable);

            return DataTable;
        }
        
        /// <summary>
        /// Returns every column of every ATTRIBUTE_DATA row, with no filter or ordering.
        /// </summary>
        public DataTable GetAttributeData()
        {
            DataTable DataTable = new DataTable();

            String commandString = "SELECT * FROM " + "ATTRIBUTE_DATA" + "; ";

            this.FillData(commandString, ref DataTable);

            return DataTable;
        }

        /// <summary>
        /// Creates COLUMN_VIEWING_DATA if it is missing, so calling this again on an existing
        /// database changes nothing. ID is an INTEGER primary key, so SQLite fills it in when an
        /// insert leaves it out; InsertColumnViewData relies on this.
        /// </summary>
        public void CreateColumnViewData()
        {
            try
            {
                string createCommand = "CREATE TABLE IF NOT EXISTS " + " " +
                    " '" + "COLUMN_VIEWING_DATA" + "' ( " +
                    " '" + "ID" + "'" + "\tINTEGER, " +
                    " '" + "TYPE" + "'" + "\tTEXT, " +
                    " '" + "NAME" + "' TEXT, " +
                    " '" + "DESCRIPTION" + "'  TEXT, " +
                    " '" + "COLUMNDATA" + "' TEXT " + ", " +
                     " PRIMARY KEY(" + "ID" + ")" +
                    " )";
                // The string overload of PerformCommand catches SQL errors itself and shows them
                // in a message box. The catch below therefore sees only failures that escape it,
                // such as a failure to open the connection.
                PerformCommand(createCommand);
            }
            catch (System.SystemException e)
            {
                e.Data.Add("CreateColumnViewData", "CreateColumnViewData");
                throw e;
            }
        }

        /// <summary>
        /// Returns every COLUMN_VIEWING_DATA row with the given name. Apostrophes are doubled so
        /// the name stays inside its SQL literal; for example, O'Neil becomes 'O''Neil'.
        /// </summary>
        public DataTable GetColumnViewData(string in_Name)
        {
            DataTable DataTable = new DataTable();

            string commandString = string.Format("SELECT * FROM COLUMN_VIEWING_DATA WHERE NAME='{0}' ;", in_Name?.Replace("'", "''"));

            FillData(commandString, ref DataTable);

            return DataTable;
        }

        /// <summary>
        /// Returns every saved column view, unfiltered and unordered.
        /// </summary>
        public DataTable GetColumnViewData()
        {
            DataTable DataTable = new DataTable();

            String commandString = "SELECT * FROM COLUMN_VIEWING_DATA; ";

            this.FillData(commandString, ref DataTable);

            return DataTable;
        }

        /// <summary>
        /// Returns the first COLUMN_VIEWING_DATA row whose NAME matches. When nothing matches, it
        /// returns a ColumnViewData built by its default constructor, so callers must tell "not
        /// found" apart using that object's default field values.
        /// </summary>
        public DataDefinitions.ColumnViewData GetColumnViewDataByName(string in_Name)
        {
            // escape all apostrophes from the parameter string
            if (in_Name.Contains("'"))
            {
                // Doubling each apostrophe keeps the name inside the quoted literal below; for
                // example, Bob's view becomes Bob''s view.
                in_Name = in_Name.Replace(@"'", @"''");
            }

            DataDefinitions.ColumnViewData returnData = new DataDefinitions.ColumnViewData();

            DataTable viewTable = new DataTable();
            string commandString = "SELECT * FROM COLUMN_VIEWING_DATA WHERE NAME='" + in_Name + "' ; ";
            this.FillData(commandString, ref viewTable);

            // Filled only when a row exists; otherwise returnData keeps the default object built
            // above.
            DataDefinitions.ColumnViewData data = new DataDefinitions.ColumnViewData();
     
            if(viewTable.Rows.Count > 0)
            {
                // ID comes back as Int64 from SQLite and is narrowed to int. The four text casts
                // that follow need non-null TEXT values.
                data.ID = Convert.ToInt32((Int64)viewTable.Rows[0]["ID"]);
                data.Type = (string)viewTable.Rows[0]["TYPE"]; 
                data.Name = (string)viewTable.Rows[0]["NAME"];
                data.Description = (string)viewTable.Rows[0]["DESCRIPTION"];
                data.ColumnData = (string)viewTable.Rows[0]["COLUMNDATA"];
                returnData = data;
            }
            
            return returnData; 
        }
        /// <summary>
        /// Inserts a new view with its ID left out, so SQLite assigns one. Returns that ID, or -1
        /// when the insert fails, because the SQLiteCommand overload of PerformCommand returns
        /// LastInsertRowId for text containing INSERT and swallows errors. The long result is cast
        /// to int.
        /// </summary>
        public int InsertColumnViewData(DataDefinitions.ColumnViewData in_ViewData)
        {
            int recordId = -1;
 
            // This command is never attached to a connection. PerformCommand copies its text and
            // clones its parameters onto a command of its own, and this using block then disposes
            // the original.
            using (var command = new SQLiteCommand("INSERT INTO COLUMN_VIEWING_DATA " +
                "(TYPE, NAME, DESCRIPTION, COLUMNDATA) " +
                "VALUES (@type, @name, @description, @columnData ); "))
            {
                command.Parameters.AddWithValue("@type", in_ViewData.Type);
                command.Parameters.AddWithValue("@name", in_ViewData.Name);
                command.Parameters.AddWithValue("@description", in_ViewData.Description);
                command.Parameters.AddWithValue("@columnData", in_ViewData.ColumnData);
                recordId = (int)this.PerformCommand(command);
            }
            return recordId;
        }

        /// <summary>
        /// Overwrites TYPE, NAME, DESCRIPTION and COLUMNDATA of the row whose ID matches. When no
        /// row has that ID, nothing changes and no error is raised. This method does not go through
        /// PerformCommand, so a failing statement throws to the caller, tagged with this method's
        /// name.
        /// </summary>
        public void UpdateColumnViewData(DataDefinitions.ColumnViewData in_ColumnViewData)
        {
            try
            {
                // Opens its own connection, and the single UPDATE runs without an explicit
                // transaction.
                using (SQLiteConnection myConnect = new SQLiteConnection(ConnectionString, true))
                {
                    myConnect.Open();

                    using (SQLiteCommand myCommand = new SQLiteCommand(
                     "UPDATE " +
                     " COLUMN_VIEWING_DATA " +
                     "SET " +
                     " TYPE=@type, " +
                     " NAME=@name, " +
                     " DESCRIPTION=@description, " +
                     " COLUMNDATA=@columndata" +
                     " WHERE ID=@Id" +
                     " ;"
                     , myConnect))
                    {
                        myCommand.Parameters.AddWithValue("@Id", in_ColumnViewData.ID);
                        myCommand.Parameters.AddWithValue("@type", in_ColumnViewData.Type);
                        myCommand.Parameters.AddWithValue("@name", in_ColumnViewData.Name);
                        myCommand.Parameters.AddWithValue("@description", in_ColumnViewData.Description);
                        myCommand.Parameters.AddWithValue("@columndata", in_ColumnViewData.ColumnData);

                        myCommand.ExecuteNonQuery();
                    }
                }
            }
            catch (SystemException e)
            {
                e.Data.Add("UpdateColumnViewData", "UpdateColumnViewData");
                throw e;
            }
        }

        /// <summary>
        /// Deletes every row with that name, not just the first, after doubling apostrophes as in
        /// GetColumnViewData.
        /// </summary>
        public void DeleteColumnViewData(string in_Name)
        {
            string commandString = string.Format("DELETE FROM COLUMN_VIEWING_DATA WHERE NAME='{0}' ;", in_Name?.Replace("'", "''"));

            PerformCommand(commandString);
        }

        /// <summary>
        /// Deletes by row ID. The int is formatted into a quoted literal, and PerformCommand
        /// returns 0 whether or not a row matched.
        /// </summary>
        public void DeleteColumnViewData(int in_rowID)
        {
            string commandString = string.Format("DELETE FROM COLUMN_VIEWING_DATA WHERE ID='{0}' ;", in_rowID);

            PerformCommand(commandString);
        }

        /// <summary>
        /// Fill data table for the ensuing query
        /// </summary>
        public void FillData(string commandString, ref DataTable in_table)
        {
            using (SQLiteConnection cnn = new SQLiteConnection(ConnectionString, true))
            {
                cnn.Open();
                using (SQLiteDataAdapter adapter = new SQLiteDataAdapter(commandString, cnn))
                {
                    // Exceptions from Fill, such as SQL syntax errors, are not caught here and
                    // reach the caller.
                    adapter.Fill(in_table);
                }
                cnn.Close();
            }
        }

        /// <summary>
        /// Same as the ref overload; the table is passed by value, and since a DataTable is a
        /// reference type, callers see the rows added.
        /// </summary>
        public void FillData(string commandString, DataTable in_table)
        {
            using (SQLiteConnection cnn = new SQLiteConnection(ConnectionString, true))
            {
                cnn.Open();
                using (SQLiteDataAdapter adapter = new SQLiteDataAdapter(commandString, cnn))
                {
                    adapter.Fill(in_table);
                }
                cnn.Close();
            }
        }

        /// <summary>
        /// Runs one statement inside its own transaction. When in_connectionString is null or
        /// empty, this.ConnectionString is used instead, so a caller can point at another database
        /// file. Returns LastInsertRowId when the text contains "INSERT", 0 for other statements
        /// that succeed, and -1 when execution fails.
        /// </summary>
        public long PerformCommand(string commandString, string in_connectionString = "")
        {
            long recordId = -1;
            try
            {
                if(string.IsNullOrEmpty(in_connectionString))
                {
                    in_connectionString = this.ConnectionString;
                }                
                using (SQLiteConnection myConnect = new SQLiteConnection(in_connectionString, true))
                {
                    myConnect.Open();
                    // Each call gets its own transaction, so a statement that fails partway is
                    // rolled back as a whole and leaves earlier calls untouched.
                    using (var mytransaction = myConnect.BeginTransaction(IsolationLevel.ReadCommitted))
                    {
                        using (var myCommand = myConnect.CreateCommand())
                        {
                            try
                            {
                                myCommand.CommandText = commandString;
                                myCommand.ExecuteNonQuery();
                                // The commit comes before the row id is read. LastInsertRowId
                                // belongs to the connection, and the connection is still open at
                                // this point.
                                mytransaction.Commit();
                                // The test is a case-sensitive substring match on the whole
                                // command text. A lowercase "insert" returns 0, and an UPDATE
                                // whose text contains the word INSERT anywhere returns a row id.
                                // Example: "INSERT INTO NOTES ..." returns the new row's id, and
                                // "DELETE FROM ..." returns 0.
                                if(commandString.Contains("INSERT"))
                                {
                                    recordId = myConnect.LastInsertRowId;
                                }
                                else
                                {
                                    recordId = 0;
                                }
                                
                                myConnect.Close();

                            }
                            // issue with performing commands (update, delete, insert), data may be stored incorrectly so rollback the actions
                            catch (Exception e)
                            {
                                // Rolls back the statement's changes, so a failed command leaves
                                // no partial data behind.
                                mytransaction.Rollback();
                                // Shows a modal message box with the command and the exception,
                                // then carries on. The caller gets -1 and no exception, so it must
                                // check the return value to notice the failure.
                                MessageBox.Show("Command: " + commandString + "\n\nError: " + e.ToString());
                            }
                            finally
                            {
                                myConnect.Close();
                                myCommand.Dispose();
                                mytransaction.Dispose();
                            }
                        }
                    }
                }

                return recordId;
            }
            // throw this fatal error to the data creation function
            catch (SystemException e)
            {
                // Rethrows system exceptions raised outside the inner try, such as a failure to
                // open the connection or start the transaction.
                throw e;
            }
        }

        /// <summary>
        /// Same flow as the string overload, for a command carrying parameters. A null command
        /// returns -1 without opening a connection. The input command's own connection is ignored,
        /// and ConnectionString is always used. Unlike the string overload, failures are rolled
        /// back silently and reported only by the -1 return value.
        /// </summary>
        public long PerformCommand(SQLiteCommand inputCommand)
        {
            long recordId = -1;

            if (inputCommand == null)
            {
                return recordId;
            }
            try
            {
                using (SQLiteConnection myConnect = new SQLiteConnection(ConnectionString, true))
                {
                    myConnect.Open();
                    using (var mytransaction = myConnect.BeginTransaction(IsolationLevel.ReadCommitted))
                    {
                        using (var myCommand = myConnect.CreateCommand())
                        {
                            try
                            {
                                myCommand.CommandText = inputCommand.CommandText;

                                // do this to ensure no reference issues
                                SQLiteParameter[] copiedParameters = inputCommand.Parameters
                                   .Cast<ICloneable>()
                                   .Select(x => x.Clone() as SQLiteParameter)
                                   .Where(x => x != null)
                                   .ToArray();

                                myCommand.Parameters.AddRange(copiedParameters);

                                int rowsAffected = myCommand.ExecuteNonQuery();
                                mytransaction.Commit();
                                // Uses the same case-sensitive "INSERT" substring test as the
                                // string overload, applied to the copied text.
                                if (myCommand.CommandText.Contains("INSERT"))
                                {
                                    recordId = myConnect.LastInsertRowId;
                                }
                                else
                                {
                                    recordId = 0;
                                }

                                myConnect.Close();

                            }
                            // issue with performing commands (update, delete, insert), data may be stored incorrectly so rollback the actions
                            catch (Exception)
                            {
                                // The exception is discarded after the rollback, so recordId stays
                                // at -1.
                                mytransaction.Rollback();
                            }
                            finally
                            {
                                myCommand.Dispose();
                                mytransaction.Dispose();
                                myConnect.Close();
                            }
                        }
                    }
                }

                return recordId;
            }
            // throw this fatal error to the data creation function
            catch (SystemException e)
            {
                throw e;
            }
        }

        /// <summary>
        /// Creates the SALESMAN table if it is missing, with an INTEGER primary key ID that SQLite
        /// assigns when an insert leaves it out. The nvarchar sizes are recorded in the schema
        /// only; SQLite does not enforce lengths. Unlike the other create methods, it rethrows
        /// without tagging.
        /// </summary>
        public void CreateSalesmanTable()
        {
            try
            {
                string createCommand = "CREATE TABLE IF NOT EXISTS " + " " +
                    " '" + "SALESMAN" + "' ( " +
                    " '" + "ID" + "'" + "\tINTEGER, " +
                    " '" + "PROJECT_ID" + "'" + "\tINTEGER, " +
                    " '" + "FIRSTNAME" + "' nvarchar(255), " +
                    " '" + "LASTNAME" + "' nvarchar(255), " +
                    " '" + "ADDRESS" + "' nvarchar(255), " +
                    " '" + "CITY" + "' nvarchar(255), " +
                    " '" + "STATE" + "' nvarchar(40), " +
                    " '" + "COUNTRY" + "' nvarchar(80), " +
                    " '" + "PHONE" + "' nvarchar(20), " +
                    " '" + "CREATE_DATE" + "' nvarchar(40), " +
                    " '" + "MODIFICATION_DATE" + "' nvarchar(40)," +
                     " PRIMARY KEY(" + "ID" + ")" +
                    " )";
                PerformCommand(createCommand);
            }
            catch (System.SystemException e)
            {
                throw e;
            }
        }

        /// <summary>
        /// Creates the NOTES table if it is missing. It has a PROJECT_ID, nine NOTES columns, four
        /// CUSTOM_NOTES columns and an INTEGER primary key ID. One column shares the table's name
        /// NOTES, which SQLite allows.
        /// </summary>
        public void CreateNotesTable()
        {
            try
            {
                string createCommand = "CREATE TABLE IF NOT EXISTS " + " " +
                    " '" + "NOTES" + "' ( " +
                    " '" + "ID" + "'" + "\tINTEGER, " +
                    " '" + "PROJECT_ID" + "'" + "\tINTEGER, " +
                    " '" + "NOTES" + "' nvarchar(255)," +
                    " '" + "NOTES1" + "' nvarchar(255)," +
                    " '" + "NOTES2" + "' nvarchar(255)," +
                    " '" + "NOTES3" + "' nvarchar(255)," +
                    " '" + "NOTES4" + "' nvarchar(255)," +
                    " '" + "NOTES5" + "' nvarchar(255)," +
                    " '" + "NOTES6" + "' nvarchar(255)," +
                    " '" + "NOTES7" + "' nvarchar(255)," +
                    " '" + "NOTES8" + "' nvarchar(255)," +
                    " '" + "CUSTOM_NOTES" + "' nvarchar(255)," +
                    " '" + "CUSTOM_NOTES1" + "' nvarchar(255)," +
                    " '" + "CUSTOM_NOTES2" + "' nvarchar(255)," +
                    " '" + "CUSTOM_NOTES3" + "' nvarchar(255)," +
                    " PRIMARY KEY(" + "ID" + ")" +
                    " )";
                // SQL errors are handled inside PerformCommand, so the tagging catch below runs
                // only for failures it lets through.
                PerformCommand(createCommand);
            }
            catch (System.SystemException e)
            {
                e.Data.Add("CreateNotesTable", "CreateNotesTable");
                throw e;
            }
        }
    }
}
