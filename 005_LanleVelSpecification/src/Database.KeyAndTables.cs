using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;

namespace LanleVel.Specification
{
    public partial class Database
    {
        /// <summary>
        /// The key every project file is encrypted with; LINQConnection opens the files with the
        /// same value.
        /// </summary>
        private const string dbPassword = "DATABASE_PASSWORD_PLACEHOLDER";

        /// <summary>
        /// PNG bytes for a BLOB column; an empty slot (null) stays null.
        /// </summary>
        private static byte[] ImageToByteArray(Image image)
        {
            if (image == null)
            {
                return null;
            }
            using (MemoryStream stream = new MemoryStream())
            {
                image.Save(stream, ImageFormat.Png);
                return stream.ToArray();
            }
        }

        private static Image ByteArrayToImage(byte[] bytes)
        {
            // GDI+ reads the stream for as long as the image lives, so it is left open.
            return Image.FromStream(new MemoryStream(bytes));
        }

        public void CreateItemDataTable()
        {
            try
            {
                // PROJECT_ID is INT, which the provider returns as Int32, as GetItemDataList reads it.
                PerformCommand("CREATE TABLE IF NOT EXISTS 'ITEM_DATA' ( 'ID'\tINTEGER PRIMARY KEY AUTOINCREMENT, 'STATUS' INTEGER, " +
                    "'ENT_CODE' TEXT, 'ENT_DESC' TEXT, 'CAT_CODE' TEXT, 'CAT_DESC' TEXT, 'CAT_DATE' TEXT, 'CAT_VERSION' TEXT, 'QTY' DOUBLE, " +
                    "'PART_NUM' TEXT, 'PART_DESC' TEXT, 'PART_DESC_EXT' TEXT, 'PART_TYPE' TEXT, 'TAG1' TEXT, 'TAG2' TEXT, 'TAG3' TEXT, 'TAG4' TEXT, 'TAG5' TEXT, " +
                    "'LIST_PRICE' DOUBLE, 'LIST_PRICE_LOCKED' BOOLEAN, 'LIST_PRICE_EXT' DOUBLE, 'CUSTOMER_PERCENT' DOUBLE, 'CUSTOMER_PRICE' DOUBLE, 'CUSTOMER_EXT' DOUBLE, " +
                    "'DEALER_PRICE' DOUBLE, 'DEALER_PERCENT' DOUBLE, 'DEALER_EXT' DOUBLE, 'MARGIN' DOUBLE, 'MARGIN_PERCENT' DOUBLE, 'MARGIN_EXT' DOUBLE, " +
                    "'PRICE_ZONE' INTEGER, 'PRICE_ZONE_DESC' TEXT, 'TAXABLE' BOOLEAN, 'IMAGE_FILE' TEXT, 'PART_CLASS' TEXT, 'GENERIC_CODE' TEXT, " +
                    "'WEIGHT' DOUBLE, 'WEIGHT_EXT' DOUBLE, 'VOLUME' DOUBLE, 'VOLUME_EXT' DOUBLE, 'TYPE_PATH' TEXT, 'TOC_INDEX' INTEGER, 'SPECIAL_NUMBER' TEXT, " +
                    "'SIF_NOTE' TEXT, 'REPORT_NOTE' TEXT, 'CREATOR_NAME' TEXT, 'CREATE_DATE_TIME' TEXT, 'MODIFICATION_DATE_TIME' TEXT, 'MODIFICATION_USER' TEXT, " +
                    "'LINE_ITEM_NOTES' TEXT, 'LINE_NUMBER' INTEGER, 'ALIAS' TEXT, 'ALIAS_DESC' TEXT, 'PROJECT_ID' INT, 'RECORD_LOCKED' BOOLEAN, 'BLOCK_ID' TEXT, " +
                    "'BREAD_CRUMB_TRAIL' TEXT, 'BLANK3' TEXT, 'VISUAL_INDICATOR_GRP_ID' TEXT, 'VISUAL_INDICATOR' BLOB, 'BLANK6' TEXT, 'BLANK7' TEXT, 'BLANK8' TEXT, " +
                    "'BLANK9' DOUBLE, 'BLANK10' DOUBLE, 'AREA' TEXT, 'BASE' DOUBLE, 'CATEGORY' TEXT, 'MARKUP_PERCENT' DOUBLE, 'PART_KEY' TEXT, 'PREVIEW' BLOB, " +
                    "'PRICELIST' TEXT, 'SKU' TEXT, 'SOURCE' TEXT, 'LENGTH' TEXT, 'INDTAG' TEXT, 'RECONFIGURATION' TEXT, 'LEADTIME' TEXT, 'YARDAGE' TEXT ); ", "");
            }
            catch (SystemException ex)
            {
                ex.Data.Add("CreateItemDataTable", "CreateItemDataTable");
                throw ex;
            }
        }

        public void CreateAttributeDataTable()
        {
            CreateTable("ATTRIBUTE_DATA", "'PART_ID'\tINTEGER, 'NOTE' nvarchar(255), 'DESCRIPTION' nvarchar(255)");
        }

        public void CreateProjectInformationTable()
        {
            CreateTable("PROJECT_INFORMATION", "'NAME' nvarchar(255), 'DESCRIPTION' nvarchar(255)");
        }

        public void CreateCommentsTable()
        {
            CreateTable("COMMENTS", "'PROJECT_ID'\tINTEGER, 'COMMENTS' nvarchar(255)");
        }

        public void CreateOrderInformationTable()
        {
            CreateTable("ORDER_INFORMATION", "'PROJECT_ID'\tINTEGER, 'ORDER_NUMBER' nvarchar(80), 'ORDER_TYPE' nvarchar(80), 'ORDER_DATE' nvarchar(40)");
        }

        public void CreateCADBlockTable()
        {
            // ITEM_DATA.BLOCK_ID names a row of this table.
            CreateTable("CAD_BLOCK", "'BLOCK_ID' nvarchar(255), 'NAME' nvarchar(255), 'BLOCK' BLOB");
        }

        public void CreateShipToTable() { CreateAddressTable("SHIPTO"); }

        public void CreateSoldToTable() { CreateAddressTable("SOLDTO"); }

        public void CreateAddress3Table() { CreateAddressTable("ADDRESS_3"); }

        public void CreateDealerInfoTable() { CreateAddressTable("DEALERINFO"); }

        public void CreateBillToTable() { CreateAddressTable("BILLTO"); }

        public void CreateInstallationInformationTable() { CreateAddressTable("INSTALLATION"); }

        /// <summary>
        /// The address layout the copy*Table migrations and the address book's DEALERINFO use.
        /// </summary>
        private void CreateAddressTable(string tableName)
        {
            CreateTable(tableName, "'PROJECT_ID'\tINTEGER, 'TYPE' nvarchar(255), 'CODE' nvarchar(80), 'COMPANY' nvarchar(255), " +
                "'ADDRESS1' nvarchar(255), 'ADDRESS2' nvarchar(255), 'ADDRESS3' nvarchar(255), 'CITY' nvarchar(40), 'STATE' nvarchar(40), " +
                "'COUNTRY' nvarchar(255), 'POSTALCODE' nvarchar(20), 'CONTACTNAME' nvarchar(255), 'PHONE' nvarchar(40), 'EMAIL' nvarchar(40), " +
                "'CREATE_DATE' nvarchar(40), 'MODIFICATION_DATE' nvarchar(40)");
        }

        /// <summary>
        /// Creates tableName once, with an INTEGER ID as its rowid followed by the given columns.
        /// </summary>
        private void CreateTable(string tableName, string columns)
        {
            try
            {
                PerformCommand("CREATE TABLE IF NOT EXISTS '" + tableName + "' ( 'ID'\tINTEGER, " + columns + ", PRIMARY KEY(ID) )", "");
            }
            catch (SystemException ex)
            {
                ex.Data.Add("Create " + tableName, "CreateTable");
                throw ex;
            }
        }
    }
}
