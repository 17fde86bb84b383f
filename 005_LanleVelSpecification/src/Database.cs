/*
 * Builds SQLite connection strings for one database file and runs the SQL that creates, secures
 * and reads it, returning query results as ADO.NET DataTables or as lists of option and attribute
 * records. Every connection string is rebuilt from the file name and dbPassword each time it is
 * read, and the three connection-string properties all write the result into one shared field.
 * CreateDatabase creates the file and then calls the table-creation methods one after another.
 * Most readers build a SELECT and pass it with a DataTable to FillData. Free-text arguments are
 * escaped with EscapeSqlValue and column names are quoted with QuoteIdentifier before they are put
 * into SQL.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Data.SQLite;
using System.Drawing;
using System.IO;
using System.Runtime.CompilerServices;
using System.Security.Principal;

namespace LanleVel.Specification
{
    public partial class Database
    {
        /// <summary>
        /// Shared by the ConnectionString, ConnectionStringNoPassword and
        /// ConnectionStringWithPassword getters, each of which overwrites it, so it holds whichever
        /// string was read last.
        /// </summary>
        private string m_connectionString;
        /// <summary>
        /// Path of the database file that every connection string and CreateDatabase use; changing
        /// it through CurrentDatabase affects the next string built.
        /// </summary>
        private string m_databaseFileName;
        /// <summary>
        /// Password used by SetPassword to encrypt the file; it is taken from dbPassword only once,
        /// in the constructor, while the connection-string getters read dbPassword again on every
        /// call.
        /// </summary>
        private string m_password;

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="databaseFile"></param>
        public Database(string databaseFile)
        {
            // Only the file name and password are kept here; no connection is opened.
            m_databaseFileName = databaseFile;
            m_password = dbPassword;
            // Initial value only, because every connection-string getter rebuilds the field before
            // it returns it.
            m_connectionString = "Data Source=" + m_databaseFileName + ";Version=3;New=False;Compress=True; Password=" + dbPassword + "; ";
        }


        /// <summary>
        /// Current Database
        /// </summary>
        public string CurrentDatabase
        {
            // A new value takes effect the next time a connection string is read, because the
            // getters build the string from this field each time.
            get { return m_databaseFileName; }
            set { m_databaseFileName = value; }
        }

        /// <summary>
        /// Connection string with a leading Provider entry for reporting code; for a UNC path such
        /// as \\host\share\a.db the path becomes //host/share/a.db.
        /// </summary>
        public string FlexReportConnectionString
        {
            get
            {
                string network_drive_name_forward_slash = "";
                // Reading ConnectionString here also overwrites m_connectionString, as it does for
                // every other caller.
                string packageConnectionString = string.Format("Provider=System.Data.SQLite; {0} ", ConnectionString);
                // Only paths that begin with two backslashes are rewritten; local paths keep their
                // backslashes inside the normal connection string.
                if (m_databaseFileName.StartsWith(@"\\"))
                {
                    network_drive_name_forward_slash = m_databaseFileName.Replace("\\", "/");
                    // Built by hand so that the converted path replaces the one ConnectionString
                    // would insert; the password is still included.
                    packageConnectionString = "Provider = System.Data.SQLite;  Data Source=" + network_drive_name_forward_slash + ";Version=3;New=False;Compress=True; Password=" + dbPassword + "; ";
                }
                return packageConnectionString;
            }
        }

        /// <summary>
        /// The connection string to the database
        /// </summary>
        public string ConnectionString
        {
            get
            {
                // Rebuilt on every read, so a value assigned through the setter is replaced the
                // next time this getter runs.
                m_connectionString = "Data Source=" + m_databaseFileName + ";Version=3;New=False;Compress=True; Password=" + dbPassword + "; ";
                return m_connectionString;
            }
            // The assigned string lasts only until any of the three getters runs and writes its
            // own string into the same field.
            set { m_connectionString = value; }
        }

        /// <summary>
        /// The connection string to the database
        /// </summary>
        public string ConnectionStringNoPassword
        {
            get
            {
                // Same string without the Password entry, which SetPassword needs to open a file
                // that is not encrypted yet.
                m_connectionString = "Data Source=" + m_databaseFileName + ";Version=3;New=False;Compress=True; ";
                return m_connectionString;
            }
            set { m_connectionString = value; }
        }

        /// <summary>
        /// The connection string to the database
        /// </summary>
        public string ConnectionStringWithPassword
        {
            get
            {
                // Builds the same text as ConnectionString; ResetPassword uses this name and
                // ClearPassword uses the other.
                m_connectionString = "Data Source=" + m_databaseFileName + ";Version=3;New=False;Compress=True; Password=" + dbPassword + "; ";
                return m_connectionString;
            }
            set { m_connectionString = value; }
        }

        /// <summary>
        /// Create database
        /// </summary>
        /// <returns></returns>
        public bool CreateDatabase()
        {
            // Stays false when the file cannot be found after CreateFile, so false means that no
            // tables were created.
            bool createSuccessful = false;
            try
            {
                //Create the database file.
                SQLiteConnection.CreateFile(CurrentDatabase);

                // The tables are created only after the file is confirmed on disk, each through
                // its own Create method and in the order listed below.
                if (File.Exists(CurrentDatabase))
                {
                    // Create item data table
                    CreateItemDataTable();

                    //Create part detail table
                    CreatePartDetailTable();

                    //Create project information table
                    CreateProjectInformationTable();

                    //Create attribute data table
                    CreateAttributeDataTable();

                    // Create comments table
                    CreateCommentsTable();

                    // Create order_information table
                    CreateOrderInformationTable();

                    // Create part options table
                    CreatePartOptionsTable();

                    // Create part options table index
                    CreatePartOptionsTableIndex();

                    //Create the item data table index.
                    CreatePartItemDataTableIndex();

                    //Create SWATCH_DATA
                    CreateSwatchTable();

                    //Create the PICTURE_DATA
                    CreatePictureDataTable();

                    //Create the STATUS_ICON_DATA
                    CreateStatusIconDataTable();

                    //Create the Salesman Table
                    CreateSalesmanTable();

                    //Create Project manager Table
                    CreatePROJECTMANAGEMENTTable();

                    //Create the SHIP_TO_INFORMATION
                    CreateShipToTable();

                    //Create the SOLD_TO_INFORMATION
                    CreateSoldToTable();

                    //Create the ADDRESS_3_INFORMATION
                    CreateAddress3Table();

                    //Create the DEALER_INFORMATION
                    CreateDealerInfoTable();

                    //Create the INSTALLATION_INFORMATION
                    CreateInstallationInformationTable();

                    //Create the BILL_TO_INFORMATION
                    CreateBillToTable();

                    //Create the NOTES_INFORMATION
                    CreateNotesTable();

                    //Create the CHARGE_INFORMATION table
                    CreateAddtionalChargeTable();

                    //Create the TAX_INFORMATION table
                    CreateTaxTable();

                    //Create the DISCOUNT_INFORMATION table
                    CreateDiscountTable();

                    //Create the DISCOUNT_INFORMATION_NOTE table
                    CreateDiscountTableNote();

                    // Create the GROUPING DATA Table
                    CreateGroupingDataTable();

                    // Create the STANDARD_OPTION_DATA Table
                    CreateStandardOptionTable();

                    // Create the CAD_BLOCK Table
                    CreateCADBlockTable();

                    // Create the PROJECT_LEVEL_CUSTOM_INFO Table
                    CreateProjectLevelCustomInformation();

                    // Create the COLUMN_VIEW_DATA Table
                    CreateColumnViewData();

                    // Set only after every Create call has returned; an exception from any of them
                    // skips this and goes to the catch block, which tags the exception and throws
                    // it again.
                    createSuccessful = true;


                }

                return createSuccessful;
            }
            catch (SystemException ex)
            {
                // Add some information to the data.
                ex.Data.Add("CreateDatabase", "CreateDatabase");
                // Rethrow the error.
                throw ex;
            }
        }


        /// <summary>
        /// Setup the database pragmas for performance or maintanance.
        /// </summary>
        public void SetupPragmas()
        {
            // SQLite enables foreign-key enforcement per connection, so this setting holds only
            // for the connection that PerformCommand runs it on.
            string cmd = "PRAGMA FOREIGN_KEYS=1";
            PerformCommand(cmd, "");
        }

        /// <summary>
        /// Set the password for the specified database.
        /// </summary>
        public void SetPassword()
        {
            // Opens without a password because the file is still unencrypted, then calls
            // ChangePassword with the password taken in the constructor.
            using (SQLiteConnection conn = new SQLiteConnection(ConnectionStringNoPassword, true))
            {
                conn.Open();
                conn.ChangePassword(m_password);
                conn.Close();
            }
        }

        /// <summary>
        /// Clear the password for this database.
        /// </summary>
        public void ResetPassword()
        {
            // Must open with the current password to be able to change it; ChangePassword with an
            // empty string then leaves the file without a password.
            using (SQLiteConnection conn = new SQLiteConnection(ConnectionStringWithPassword, true))
            {
                conn.Open();
                conn.ChangePassword("");
                conn.Close();
            }
        }

        /// <summary>
        /// Clear the password for this database.
        /// </summary>
        public void ClearPassword()
        {
            // Does the same as ResetPassword, because ConnectionString builds the same text as
            // ConnectionStringWithPassword.
            using (SQLiteConnection conn = new SQLiteConnection(ConnectionString, true))
            {
                conn.Open();
                conn.ChangePassword("");
                conn.Close();
            }
        }

        /// <summary>
        /// Test database connection.
        /// </summary>
        /// <returns></returns>
        public bool TestConnection()
        {
            try
            {
                bool connectionSuccessful = false;
                // Success means a full SELECT on ITEM_DATA ran; a missing file, wrong password or
                // missing table throws, and the catch turns that into false.
                DataTable tbl = GetItemData();
                // GetItemData always starts from a new table, so this check is false only if
                // FillData sets the reference to null.
                if (tbl != null)
                {
                    connectionSuccessful = true;
                }
                else
                {
                    connectionSuccessful = false;
                }
                return connectionSuccessful;
            }
            catch (Exception)
            {
                // Every exception type is swallowed here, so callers learn only that the test
                // failed, not why.
                return false;
            }
        }

        /// <summary>
        /// Compare the options returns true when the two options are the same.
        /// Compares Prompt, Code, and Description
        /// </summary>
        /// <param name="part_id1"></param>
        /// <param name="part_id2"></param>
        /// <returns></returns>
        public bool ComparePartOptions(int part_id1, int part_id2)
        {
            bool same = false;
            // Both lists come from GetPartOptions with no ORDER BY, so rows are paired by the
            // order the query returns them.
            DataTable partOptionTable1 = GetPartOptions(part_id1.ToString());
            DataTable partOptionTable2 = GetPartOptions(part_id2.ToString());
            // A difference in option count decides at once: part 3 with 2 options and part 7 with
            // 3 give false; two parts with no options at all give true.
            if (partOptionTable1.Rows.Count != partOptionTable2.Rows.Count)
            {
                return same;
            }

            // Compares only PROMPT, CODE and DESCRIPTION; PRICE and the other columns may differ
            // between parts that still count as the same.
            for (int idx = 0; idx < partOptionTable1.Rows.Count; idx++)
            {
                // A DBNull column reads as null, which only matches another null. The !=
                // operator on strings compares values, ordinally and case-sensitively.
                if ((partOptionTable1.Rows[idx]["PROMPT"] as string) != (partOptionTable2.Rows[idx]["PROMPT"] as string))
                {
                    return same;
                }
                if ((partOptionTable1.Rows[idx]["CODE"] as string) != (partOptionTable2.Rows[idx]["CODE"] as string))
                {
                    return same;
                }
                if ((partOptionTable1.Rows[idx]["DESCRIPTION"] as string) != (partOptionTable2.Rows[idx]["DESCRIPTION"] as string))
                {
                    return same;
                }
            }
            // Reached only when every row pair matched on all three columns, including when both
            // parts have zero rows.
            same = true;
            return same;
        }

        /// <summary>
        /// Compare the options returns true when the two options are the same.
        /// Compares Prompt, Code, and Description
        /// </summary>
        /// <param name="partOptionTable">datatable of options to use as source</param>
        /// <param name="part_id1"></param>
        /// <param name="part_id2"></param>
        /// <returns></returns>
        public bool ComparePartOptions(DataTable partOptionTable, int part_id1, int part_id2)
        {
            bool same = false;

            // Filters an options table the caller has already loaded, for example one from
            // GetPartOptions(), instead of running two queries; the table needs PART_ID, PROMPT,
            // CODE and DESCRIPTION columns.
            string filter = string.Format("PART_ID = {0}", part_id1.ToString());
            // DataTable.Select applies the filter expression in memory, so the match uses the
            // PART_ID values held in the table.
            DataRow[] rows1 = partOptionTable.Select(filter);
            filter = string.Format("PART_ID = {0}", part_id2.ToString());
            DataRow[] rows2 = partOptionTable.Select(filter);
            // As in the other overload, a count mismatch returns false and two empty selections
            // return true.
            if (rows1.Length != rows2.Length)
            {
                return same;
            }

            // Rows are compared by position in the two arrays, so the same options in a different
            // order count as different.
            for (int idx = 0; idx < rows1.Length; idx++)
            {
                if ((rows1[idx]["PROMPT"] as string) != (rows2[idx]["PROMPT"] as string))
                {
                    return same;
                }
                if ((rows1[idx]["CODE"] as string) != (rows2[idx]["CODE"] as string))
                {
                    return same;
                }
                if ((rows1[idx]["DESCRIPTION"] as string) != (rows2[idx]["DESCRIPTION"] as string))
                {
                    return same;
                }
            }
            same = true;
            return same;
        }

        /// <summary>
        /// Escapes a value for use inside a single-quoted SQL literal.
        /// </summary>
        /// <param name="value"></param>
        /// <returns></returns>
        private static string EscapeSqlValue(string value)
        {
            // Doubles each single quote, so O'Brien becomes O''Brien inside '...'; a null input
            // stays null, and once concatenated into a query it adds nothing, leaving ''.
            return value == null ? null : value.Replace("'", "''");
        }

        /// <summary>
        /// Quotes a (possibly dot-qualified) identifier for use in SQL.
        /// </summary>
        /// <param name="name"></param>
        /// <returns></returns>
        private static string QuoteIdentifier(string name)
        {
            // A null name returns null, which concatenation turns into nothing in the query text.
            if (name == null)
            {
                return null;
            }
            // Each dot starts a new part, so ITEM_DATA.TAG1 becomes "ITEM_DATA"."TAG1"; a dot
            // cannot appear inside a single quoted part.
            string[] parts = name.Split('.');
            for (int i = 0; i < parts.Length; i++)
            {
                // Doubling embedded double quotes keeps the name inside one quoted identifier:
                // my"col becomes "my""col".
                parts[i] = "\"" + parts[i].Replace("\"", "\"\"") + "\"";
            }
            return string.Join(".", parts);
        }

        /// <summary>
        /// Gets the part options with swatches for a specific part
        /// </summary>
        /// <param name="in_partId"></param>
        /// <returns></returns>
        public DataTable GetPartOptionsSwatches(string in_partId)
        {
            DataTable partOptionTable = new DataTable();
            // The LEFT OUTER JOIN keeps options that have no matching swatch, and for those rows
            // the SWATCH_DATA columns are DBNull.
            string selection_command = "SELECT * FROM PART_OPTIONS LEFT OUTER JOIN SWATCH_DATA ON SWATCH_DATA.NAME = PART_OPTIONS.SWATCH_NAME WHERE PART_OPTIONS.PART_ID =  '" + EscapeSqlValue(in_partId) + "' ; ";
            FillData(selection_command, ref partOptionTable);
            return partOptionTable;
        }

        /// <summary>
        /// Get Part Options
        /// </summary>
        /// <param name="in_partID"></param>
        /// <returns></returns>
        public DataTable GetPartOptions(string in_partID)
        {
            DataTable partOptionTable = new DataTable();
            // Selects exactly the columns GetOptionList reads, including SWATCH_NAME; the ID is
            // compared as a quoted, escaped text literal.
            string selection_command = "SELECT PROMPT, CODE, DESCRIPTION, PRICE, G_TABLE_REFERENCE, ID, KEY_NUMBER, OPTION_TABLE_REFERENCE, PART_ID,SWATCH_NAME FROM PART_OPTIONS WHERE PART_ID='" + EscapeSqlValue(in_partID) + "' ; ";
            FillData(selection_command, ref partOptionTable);
            return partOptionTable;
        }

        /// <summary>
        /// Get the Option info in a list
        /// </summary>
        /// <param name="in_partID"></param>
        /// <returns></returns>
        public List<LanleVel.Specification.DataDefinitions.OptionData> GetOptionList(string in_partID)
        {
            List<DataDefinitions.OptionData> localOptionList = new List<DataDefinitions.OptionData>();

            try
            {
                DataTable partOptionTable = GetPartOptions(in_partID);

                // Builds one OptionData per row; a field whose column is DBNull keeps the default
                // set by the OptionData constructor.
                for (int localIdx = 0; localIdx < partOptionTable.Rows.Count; localIdx++)
                {
                    DataRow localDataRow = partOptionTable.Rows[localIdx];

                    DataDefinitions.OptionData localOptionData = new DataDefinitions.OptionData();

                    object localOptionObject = localDataRow["ID"];
                    if (localOptionObject != DBNull.Value)
                    {
                        // The unboxing cast requires the column to hold an Int64, which is how
                        // System.Data.SQLite returns INTEGER values; Convert.ToInt32 throws
                        // OverflowException above Int32.MaxValue.
                        localOptionData.ID = Convert.ToInt32((Int64)localOptionObject);
                    }

                    localOptionObject = localDataRow["PART_ID"];
                    if (localOptionObject != DBNull.Value)
                    {
                        localOptionData.PartID = Convert.ToInt32((Int64)localOptionObject);
                    }

                    localOptionObject = localDataRow["PROMPT"];
                    if (localOptionObject != DBNull.Value)
                    {
                        // ToString accepts any stored type, while the direct string casts below
                        // throw InvalidCastException if a column holds a non-text value.
                        localOptionData.Prompt = localOptionObject.ToString();
                    }

                    localOptionObject = localDataRow["CODE"];
                    if (localOptionObject != DBNull.Value)
                    {
                        localOptionData.Code = (string)localOptionObject;
                    }

                    localOptionObject = localDataRow["DESCRIPTION"];
                    if (localOptionObject != DBNull.Value)
                    {
                        localOptionData.Description = (string)localOptionObject;
                    }

                    localOptionObject = localDataRow["PRICE"];
                    if (localOptionObject != DBNull.Value)
                    {
                        localOptionData.Price = Convert.ToDouble(localOptionObject);
                    }

                    localOptionObject = localDataRow["G_TABLE_REFERENCE"];
                    if (localOptionObject != DBNull.Value)
                    {
                        localOptionData.SubOptionGroup = (string)localOptionObject;
                    }


                    localOptionObject = localDataRow["KEY_NUMBER"];
                    if (localOptionObject != DBNull.Value)
                    {
                        localOptionData.KeyNumber = (string)localOptionObject;
                    }

                    localOptionObject = localDataRow["OPTION_TABLE_REFERENCE"];
                    if (localOptionObject != DBNull.Value)
                    {
                        localOptionData.OptionTableReference = (string)localOptionObject;
                    }

                    // --- Swatch name.
                    localOptionObject = localDataRow["SWATCH_NAME"];
                    if (localOptionObject != DBNull.Value)
                    {
                        localOptionData.SwatchName = (string)localOptionObject;
                    }



                    // Added whether or not any column was filled, so the list has exactly one
                    // entry per returned row.
                    localOptionList.Add(localOptionData);
                }
                // Returns an empty list when the part has no options; any exception from the query
                // or a conversion is thrown on to the caller.
                return localOptionList;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Get the attr info in a list
        /// </summary>
        /// <param name="in_partID"></param>
        /// <returns></returns>
        public List<LanleVel.Specification.DataDefinitions.AttributeData> GetAttributeList(int in_partID)
        {
            List<DataDefinitions.AttributeData> localAttrList = new List<DataDefinitions.AttributeData>();

            try
            {
                // Rows come from GetAttributeData; only ID, PART_ID, NOTE and DESCRIPTION are
                // copied, and each DBNull column is skipped.
                DataTable partAttrTable = GetAttributeData(in_partID);

                for (int localIdx = 0; localIdx < partAttrTable.Rows.Count; localIdx++)
                {
                    DataRow localDataRow = partAttrTable.Rows[localIdx];

                    DataDefinitions.AttributeData localAttrData = new DataDefinitions.AttributeData();

                    object localAttrObject = localDataRow["ID"];
                    if (localAttrObject != DBNull.Value)
                    {
                        localAttrData.ID = Convert.ToInt32((Int64)localAttrObject);
                    }

                    localAttrObject = localDataRow["PART_ID"];
                    if (localAttrObject != DBNull.Value)
                    {
                        // Same Int64 unboxing and Int32 conversion rules as the ID column above.
                        localAttrData.PartId = Convert.ToInt32((Int64)localAttrObject);
                    }

                    localAttrObject = localDataRow["NOTE"];
                    if (localAttrObject != DBNull.Value)
                    {
                        // NOTE is read with ToString and DESCRIPTION with a string cast, so only
                        // DESCRIPTION requires text.
                        localAttrData.Note = localAttrObject.ToString();
                    }

                    localAttrObject = localDataRow["DESCRIPTION"];
                    if (localAttrObject != DBNull.Value)
                    {
                        localAttrData.Description = (string)localAttrObject;
                    }

                    localAttrList.Add(localAttrData);
                }
                return localAttrList;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Return a DataTable which is a grouped result for the options in the database.
        /// Each resulting row will have all of the option codes concatenated together
        /// and the option descriptions concatenated together.
        /// Each catenanted value is separated using CHAR(25) (0x19) for codes
        /// and a new line (0xA) for descriptions.
        ///
        /// COL_NAME NEW_COL_QUERY                 DESCRIPTION
        /// CODE     group_concat(CODE, CHAR(25))  code concatenated by CHAR(25) (0x19)
        /// DESC     group_concat(DESC, CHAR(10))  description concatenated by line feed (0xA)
        /// </summary>
        /// <returns>a DataTable of the grouped results</returns>
        public DataTable GetPartOptionsGrouped()
        {
            DataTable partOptionTable = new DataTable();
            // Returns one row per PART_ID: a part with codes A and B gives "A", CHAR(25), "B" in
            // the second column. SQLite does not guarantee the order of values inside
            // group_concat, and the columns are not aliased.
            string selection_command =
                "SELECT PART_ID, group_concat(CODE, CHAR(25)), group_concat(DESCRIPTION, CHAR(10)) FROM part_options GROUP BY PART_ID; ";
            FillData(selection_command, ref partOptionTable);
            return partOptionTable;
        }

        /// <summary>
        /// Create concatenated part options table
        /// </summary>
        public void CreateConcatenatedPartOptionsTable()
        {
            // Drops and rebuilds OPTIONSTABLE on every call, so it holds a snapshot of
            // PART_OPTIONS at that moment; codes here are joined with CHAR(10), not the CHAR(25)
            // used by GetPartOptionsGrouped.
            string command =
                "DROP TABLE IF EXISTS OPTIONSTABLE; " +
                "CREATE TABLE OPTIONSTABLE " +
                "AS SELECT PART_ID, GROUP_CONCAT(CODE, CHAR(10)), GROUP_CONCAT(DESCRIPTION, CHAR(10)) FROM PART_OPTIONS GROUP BY PART_ID;";
            PerformCommand(command, "");
        }

        /// <summary>
        /// Get a list of parts using a two useable key values.
        /// </summary>
        /// <param name="in_tagColumn"></param>
        /// <param name="in_tagValue"></param>
        /// <returns></returns>
        public DataTable GetPartsByTag(string in_tagColumn, string in_tagValue)
        {
            DataTable partTable = new DataTable();
            // The column is quoted and the value escaped: ("TAG1", "Lobby") gives WHERE
            // "TAG1"='Lobby'.
            string selection_command = "SELECT * FROM ITEM_DATA WHERE " + QuoteIdentifier(in_tagColumn) + "='" + EscapeSqlValue(in_tagValue) + "' ; ";
            FillData(selection_command, ref partTable);
            return partTable;
        }

        public DataTable GetPartsTotalsByTag(string in_tagColumn, string in_tagValue, string in_priceExtColumn, DataTable in_ItemData)
        {
            DataTable localTable = new DataTable();
            // The table name comes from DataTable.ToString, which returns the table's TableName,
            // so in_ItemData must be named after a database table. SQLite returns one row, with
            // TOTAL and the bare column taken from one of the matched rows.
            string selection_command = "SELECT " + QuoteIdentifier(in_priceExtColumn) + ", SUM(" + QuoteIdentifier(in_priceExtColumn) + ") AS[TOTAL] FROM " + QuoteIdentifier(in_ItemData == null ? null : in_ItemData.ToString()) + " WHERE " + QuoteIdentifier(in_tagColumn) + " = '" + EscapeSqlValue(in_tagValue) + "' ; ";
            FillData(selection_command, ref localTable);
            return localTable;
        }

        public DataTable GetPartOptionTotal(int in_partId)
        {
            DataTable localTable = new DataTable();
            // The int is formatted directly, so no escaping is needed; SUM gives NULL, read as
            // DBNull in TOTAL, when the part has no options.
            string selection_command = "SELECT SUM(PART_OPTIONS.PRICE) AS TOTAL FROM PART_OPTIONS WHERE PART_OPTIONS.PART_ID='" + in_partId.ToString() + "'  ; ";
            FillData(selection_command, ref localTable);
            return localTable;
        }

        public DataTable GetExtendedTotals()
        {
            DataTable localTable = new DataTable();
            // One row of sums across the whole of ITEM_DATA with no filter; each total is DBNull
            // when the table is empty.
            string selection_command = "SELECT SUM(ITEM_DATA.LIST_PRICE_EXT) AS TOTAL_LIST,  SUM(ITEM_DATA.CUSTOMER_EXT) AS TOTAL_CUSTOMER, SUM(DEALER_EXT) AS TOTAL_DEALER FROM ITEM_DATA  ; ";
            FillData(selection_command, ref localTable);
            return localTable;
        }

        /// <summary>
        /// Get the list price total for the items with the given tag value.
        /// </summary>
        /// <param name="tagColumnName"></param>
        /// <param name="tagValue"></param>
        /// <returns></returns>
        public DataTable GetListPriceTotalsByTag(string tagColumnName, string tagValue)
        {
            DataTable localTable = new DataTable();
            // Returns one row: GROUP holds the tag value from a matched row and TOTAL sums
            // LIST_PRICE, not LIST_PRICE_EXT; with no match both are DBNull.
            string selection_command = "SELECT ITEM_DATA." + QuoteIdentifier(tagColumnName) + " AS 'GROUP' , SUM(ITEM_DATA.LIST_PRICE) AS TOTAL FROM ITEM_DATA WHERE " + QuoteIdentifier(tagColumnName) + "='" + EscapeSqlValue(tagValue) + "' ;";
            FillData(selection_command, ref localTable);
            return localTable;
        }

        /// <summary>
        /// Get the distinct manufacturers for the items with the given tag value.
        /// </summary>
        /// <param name="tagName"></param>
        /// <param name="tagValue"></param>
        /// <returns></returns>
        public DataTable GetManufacturersByTag(string tagName, string tagValue)
        {
            DataTable localTable = new DataTable();
            // ENT_DESC is the column GetItemDataForViewing shows as Manufacturer Description;
            // DISTINCT returns each value once.
            string selection_command = "SELECT DISTINCT ENT_DESC FROM ITEM_DATA WHERE ITEM_DATA." + QuoteIdentifier(tagName) + "='" + EscapeSqlValue(tagValue) + "' ; ";
            FillData(selection_command, ref localTable);
            return localTable;
        }

        public DataTable GetDatabaseSchema()
        {
            DataTable schemaTable = new DataTable();
            try
            {
                // Opens a dedicated connection and reads the ADO.NET "Tables" metadata collection
                // through the provider rather than through SQL.
                using (SQLiteConnection localConnection = new SQLiteConnection(ConnectionString, true))
                {
                    localConnection.Open();
                    schemaTable = localConnection.GetSchema("Tables");
                    localConnection.Close();
                }
                return schemaTable;
            }
            catch (SystemException ex)
            {
                throw ex;
            }
        }

        public DataTable GetSchemaTables()
        {
            DataTable schemaTable = new DataTable();
            // Reads sqlite_master directly, so each row includes the table's name, tbl_name,
            // rootpage and the CREATE statement in the sql column.
            string selection_command = "SELECT * FROM SQLITE_MASTER WHERE TYPE='table' ;";
            FillData(selection_command, ref schemaTable);
            return schemaTable;
        }

        public DataTable GetPartOptions()
        {
            DataTable partOptionTable = new DataTable();
            // Returns the options of every part, with the same columns as the per-part overload.
            string selection_command = "SELECT PROMPT, CODE, DESCRIPTION, PRICE, G_TABLE_REFERENCE, ID, KEY_NUMBER, OPTION_TABLE_REFERENCE, PART_ID,SWATCH_NAME FROM PART_OPTIONS ; ";
            FillData(selection_command, ref partOptionTable);
            return partOptionTable;
        }

        public void GetPartOptions(ref DataTable in_DataTable)
        {
            // Fills a table the caller supplies, and unlike the other overloads it does not select
            // SWATCH_NAME, so reading that column from the result throws ArgumentException.
            string selection_command = "SELECT PROMPT, CODE, DESCRIPTION, PRICE, G_TABLE_REFERENCE, ID, KEY_NUMBER, OPTION_TABLE_REFERENCE, PART_ID FROM PART_OPTIONS ; ";
            FillData(selection_command, ref in_DataTable);
        }

        public DataTable GetPartDetails(int in_partID)
        {
            DataTable partDetails = new DataTable();
            // PART_ID is compared with the formatted int in quotes; the result has zero rows when
            // no detail exists.
            string selection_command = string.Format("SELECT * FROM PART_DETAILS WHERE PART_DETAILS.PART_ID='{0}'", in_partID);
            FillData(selection_command, ref partDetails);
            return partDetails;
        }

        public DataTable GetPartDetails()
        {
            DataTable partDetails = new DataTable();
            // Ordered by PART_ID so that the details of one part come out together.
            string selection_command = "SELECT * FROM PART_DETAILS ORDER BY PART_ID; ";
            FillData(selection_command, ref partDetails);
            return partDetails;
        }

        public string GetItemDataSelectionCommand()
        {
            // Shared by both GetItemData overloads and therefore by TestConnection, so changing
            // this query changes all three.
            return "SELECT * FROM ITEM_DATA; ";
        }

        public DataTable GetStandardOptionData()
        {
            DataTable partTable = new DataTable();
            string selection_command = "SELECT * FROM STANDARD_OPTION_DATA ; ";
            FillData(selection_command, ref partTable);
            return partTable;
        }

        /// <summary>
        /// Return the current ID of the table.
        /// This will be the latest ID inserted into a table.
        /// </summary>
        /// <returns></returns>
        public int GetCurrentIdFromTable(string in_tableName)
        {
            // -1 means no row was found for the table name, either because it has no AUTOINCREMENT
            // column or because nothing has been inserted into it yet.
            int currentId = -1;
            DataTable dummyTable = new DataTable();
            // SQLite keeps one row in SQLITE_SEQUENCE per AUTOINCREMENT table, holding in seq the
            // largest ID it has handed out.
            string commandText = string.Format("SELECT * FROM SQLITE_SEQUENCE WHERE name='{0}';", EscapeSqlValue(in_tableName));
            FillData(commandText, ref dummyTable);
            if (dummyTable.Rows.Count > 0)
            {
                // A seq of 41 returns 41; the value must be an Int64 that fits in an Int32.
                currentId = Convert.ToInt32((Int64)dummyTable.Rows[0]["seq"]);
            }

            return currentId;
        }

        /// <summary>
        /// Returns the next ID for the in_tableName
        /// </summary>
        /// <param name="in_tableName"></param>
        /// <returns></returns>
        public int GetNextIdFrom(string in_tableName)
        {
            int currentId = -1;
            DataTable dummyTable = new DataTable();
            // Reads the counter in the same way as GetCurrentIdFromTable but inserts nothing, so
            // it does not reserve the ID it returns.
            string commandText = string.Format("SELECT * FROM SQLITE_SEQUENCE WHERE name='{0}';", EscapeSqlValue(in_tableName));
            FillData(commandText, ref dummyTable);
            if (dummyTable.Rows.Count > 0)
            {
                currentId = Convert.ToInt32((Int64)dummyTable.Rows[0]["seq"]);
            }
            // No row gives 1; a row whose seq is 0 also gives 1, through the branch below.
            if (currentId == -1)
            {
                currentId = 1;
            }
            else if (currentId != -1)
            {
                // Every found seq takes this branch: seq 41 gives 42.
                currentId = currentId + 1;
            }

            return currentId;
        }

        public DataTable GetItemData()
        {
            // Returns every column and row of ITEM_DATA as a new table.
            DataTable partTable = new DataTable();
            string selection_command = GetItemDataSelectionCommand();
            FillData(selection_command, ref partTable);
            return partTable;
        }

        public void GetItemData(ref DataTable inDataTable)
        {
            string selection_command = GetItemDataSelectionCommand();
            // Fills the caller's table instead of a new one, using the same query as the other
            // overload.
            FillData(selection_command, ref inDataTable);
        }

        public void GetItemDataForViewing(ref DataTable in_DataTable)
        {
            // Aliases most columns to readable headings such as [Part Number] for display; id,
            // line_number and project_id keep their database names.
            string selection_command = "select id, status, ent_code as [Manufacturer Code], CAT_CODE as [Catalog Code], CAT_DESC as [Catalog Description], qty  as [Quantity], part_num  as [Part Number] , part_desc as [Part Description], part_type as [Part Type], tag1 as [Tag 1], tag2  as [Tag 2], tag3 as [Tag 3], tag4 as [Tag 4], tag5 as [Tag 5], list_price as [List Price], list_price_locked as [Locked Price], list_price_ext as [List Price Extended], customer_percent as [Customer Percent], customer_price as [Customer Price], customer_ext as [Customer Extended], dealer_price as [Dealer Price], dealer_percent as [Dealer Percent], dealer_ext as [Dealer Extended], margin as [Margin], margin_percent as [Margin Percent], margin_ext as [Margin Extended], price_zone as [Price Zone], taxable  as [Taxable], cat_date as [Catalog Date], cat_version as [Catalog Version], part_desc_ext as [Part Description Ext], image_file as [Image Filename], ent_desc as [Manufacturer Description] , part_class as [Part Class], generic_code as [Generic Code], weight as [Weight], weight_ext as [Weight Extended], volume  as [Volume], volume_ext as [Volume Extended], type_path as [Type Path], toc_index as [Table of Contents Index], special_number as [Special Number], sif_note as [SIF Note], report_note as [Report Note], creator_name as [Creator], create_date_time as [Create Date], modification_date_time as [Modification Date], modification_user as [Modification User], line_item_notes as [Line Item Notes], line_number, alias as [Alias], alias_desc as [Alias Description], project_id FROM ITEM_DATA; ";
            FillData(selection_command, ref in_DataTable);
        }

        public DataTable GetItemData(int in_partID)
        {
            // Lists the columns explicitly; the \r\n sequences in the text are only whitespace to
            // SQLite. ID is compared with the quoted int, and the result is empty when no row
            // matches.
            DataTable itemDataTable = new DataTable();
            // We want all the fields.
            string selection_command = "SELECT ID, STATUS, ENT_CODE, ENT_DESC, CAT_CODE, CAT_DESC, CAT_DATE, CAT_VERSION, QTY, PART_NUM, PART_DESC, PART_DESC_EXT, PART_TYPE, TAG1, TAG2, TAG3, TAG4, TAG5, LIST_PRICE, \r\n                         LIST_PRICE_LOCKED, LIST_PRICE_EXT, CUSTOMER_PERCENT, CUSTOMER_PRICE, CUSTOMER_EXT, DEALER_PRICE, DEALER_PERCENT, DEALER_EXT, MARGIN, MARGIN_PERCENT, MARGIN_EXT, \r\n                         PRICE_ZONE, PRICE_ZONE_DESC, TAXABLE, IMAGE_FILE, PART_CLASS, GENERIC_CODE, WEIGHT, WEIGHT_EXT, VOLUME, VOLUME_EXT, TYPE_PATH, \r\n                         TOC_INDEX, SPECIAL_NUMBER, SIF_NOTE, REPORT_NOTE, CREATOR_NAME, CREATE_DATE_TIME, MODIFICATION_DATE_TIME, MODIFICATION_USER, LINE_ITEM_NOTES, LINE_NUMBER, ALIAS, ALIAS_DESC,\r\n                         PROJECT_ID, RECORD_LOCKED, BLOCK_ID, BREAD_CRUMB_TRAIL, BLANK3, VISUAL_INDICATOR_GRP_ID, VISUAL_INDICATOR, BLANK6, BLANK7, BLANK8, BLANK9, BLANK10, \r\n                         AREA, BASE, CATEGORY, MARKUP_PERCENT, PART_KEY, PREVIEW, PRICELIST, SKU, SOURCE, LENGTH, INDTAG, RECONFIGURATION, LEADTIME, YARDAGE FROM " +
                                       " " +
                                       " ITEM_DATA WHERE ID='" + in_partID.ToString() + "' ;";
            FillData(selection_command, ref itemDataTable);
            return itemDataTable;
        }
    }
}
