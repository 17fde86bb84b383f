/*
 * Builds and maintains the SQLite schema of a specification database: it creates tables and
 * indexes, checks which tables and columns exist, adds or renames them, and copies rows from
 * Old_-prefixed tables into newly created ones. Statements run through PerformCommand or FillData,
 * or on a connection opened from ConnectionString that the using block disposes before the method
 * returns. The copy methods depend on order: the Old_ table, such as one made by RenameTable, and
 * the new table must both exist before the copy runs. It also saves, lists and deletes option
 * clipboards in OPTION_CLIPBOARD, and builds PART_OPTION_SWATCHES, which getPartOptionSwatches
 * reads back into objects with swatch images. Most methods add their own name to Exception.Data
 * before rethrowing.
 */
using LanleVel.Specification.DataDefinitions;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SQLite;
using System.Windows.Forms;

namespace LanleVel.Specification
{
    public partial class Database
    {
        /// <summary>
        /// Creates ADDITIONAL_CHARGE, one row per charge, tied to a project through PROJECT_ID.
        /// Because of IF NOT EXISTS, a second call does nothing, and an existing table with fewer
        /// columns is left unchanged; AlterTableAddColumn is the shown way to add columns later. ID
        /// is declared INTEGER with PRIMARY KEY(ID), which makes it the SQLite rowid, so an insert
        /// that omits ID gets the next free number.
        /// </summary>
        public void CreateAddtionalChargeTable()
        {
            try
            {
                string commandText = "CREATE TABLE IF NOT EXISTS  'ADDITIONAL_CHARGE' ( 'ID'\tINTEGER, 'PROJECT_ID'\tINTEGER, " +
                                                                      "'DESCRIPTION'\tnvarchar(255), " +
                                                                      "'PERCENTAGE'\tDOUBLE, " +
                                                                      "'ENT_CODE' nvarchar(255), " +
                                                                      "'CAT_CODE' nvarchar(255), " +
                                                                      "'PERCENTAGE_OF'\tnvarchar(50)," +
                                                                      "'CHOICE_OF'\tnvarchar(50), " +
                                                                      "'BILL_TO'\tnvarchar(50), " +
                                                                      "'AMOUNT'\tDOUBLE, " +
                                                                      "'TAXABLE' BOOLEAN, " +
                                                                      "'CHARGE_AMOUNT'\tDOUBLE, " +
                                                                      "'STRCHARGE_AMOUNT' nvarchar(50),  PRIMARY KEY(ID) )";



                PerformCommand(commandText, "");


            }
            catch (SystemException ex)
            {
                // SQLite errors derive from SystemException through DbException, so they are
                // caught here. Each one is tagged with the method name before the rethrow, which
                // lets the caller see which schema step failed.
                ex.Data.Add("CreateAddtionalChargeTable", "CreateAddtionalChargeTable");
                throw ex;
            }
        }
        /// <summary>
        /// All four arguments are pasted into the SQL unchanged, so defaultValue must already be a
        /// SQL literal. Passing "'N'" yields DEFAULT 'N', and passing "0" yields DEFAULT 0. Rows
        /// already in the table then read that default for the new column. If the column already
        /// exists, SQLite reports an error, and that error is rethrown; CheckIfColumnExists can be
        /// asked first.
        /// </summary>
        public void AlterTableAddColumn(string tableName, string columnName, string dataType, string defaultValue)
        {
            try
            {
                string commandText = $"ALTER TABLE {tableName} ADD COLUMN {columnName} {dataType} DEFAULT {defaultValue};";

                PerformCommand(commandText, "");


            }
            catch (Exception ex)
            {
                ex.Data.Add("AlterTableAddColumn", "AlterTableAddColumn");
                throw ex;
            }
        }
        /// <summary>
        /// Creates TAX, one row per tax line of a project. The rate is stored as DOUBLE, and the
        /// computed amount is stored both as a number in TAX_AMOUNT and as text in STRTAX_AMOUNT.
        /// Like the other create methods, it does nothing when the table already exists.
        /// </summary>
        public void CreateTaxTable()
        {
            try
            {
                string commandText = "CREATE TABLE IF NOT EXISTS  'TAX' ( 'ID'\tINTEGER, 'PROJECT_ID'\tINTEGER, " +
                                                                      "'DESCRIPTION'\tnvarchar(255)," +
                                                                      "'TAX_RATE' DOUBLE," +
                                                                      "'APPLY_TO'\tnvarchar(50), " +
                                                                      "'TAX_AMOUNT'\tDOUBLE, " +
                                                                      " 'STRTAX_AMOUNT' nvarchar(50), PRIMARY KEY(ID) )";

                PerformCommand(commandText, "");


            }
            catch (SystemException ex)
            {
                ex.Data.Add("CreateTaxTable", "CreateTaxTable");
                throw ex;
            }
        }

        /// <summary>
        /// Looks the name up in sqlite_master, where each table has a row holding its unquoted
        /// name. ExecuteScalar returns the first column of the first row, or null when no row
        /// matches, so the result is true exactly when a row was found. The = comparison is
        /// case-sensitive, so the name must match the stored spelling: after CreateTaxTable, "TAX"
        /// returns true but "tax" returns false. The name is bound as a parameter, so quotes in it
        /// need no escaping.
        /// </summary>
        public bool tableExists(string tableName)
        {

            try
            {
                using (var conn = new SQLiteConnection(ConnectionString, true))
                {
                    conn.Open();
                    var command = conn.CreateCommand();
                    command.CommandText = "SELECT * FROM sqlite_master WHERE type = 'table' AND name = @name";
                    command.Parameters.Add("@name", DbType.String).Value = tableName;
                    var result = command.ExecuteScalar();
                    conn.Close();
                    return result != null;
                }

            }
            catch (Exception ex)
            {
                ex.Data.Add("tableExists", "tableExists");
                // throw; rethrows the same exception with its stack trace intact, now carrying the
                // tag.
                throw;
            }
        }
        /// <summary>
        /// Creates DISCOUNT_NOTES, which holds a free-text note per project and named table. The
        /// start and end dates are kept as text rather than as date values, so any ordering or
        /// comparison of them is done on the text.
        /// </summary>
        public void CreateDiscountTableNote()
        {
            try
            {
                string commandText = "CREATE TABLE IF NOT EXISTS 'DISCOUNT_NOTES'( 'ID'\tINTEGER," +
                              " 'PROJECT_ID'\tINTEGER," +
                              " 'TABLE_NAME' nvarchar(225)," +
                              "'START_DATE'  nvarchar(225)," +
                              " 'END_DATE' nvarchar(225)," +
                              "'DESCRIPTION_NOTES'  nvarchar(225)," +
                               " PRIMARY KEY(ID) )";
                PerformCommand(commandText, "");
            }
            catch (Exception ex)
            {
                ex.Data.Add("CreateDiscountTableNote", "CreateDiscountTableNote");
                throw;
            }


        }

        /// <summary>
        /// Creates DISCOUNTS, one row per discount rule for a project. A rule is matched by
        /// Manufacturer_Code, Catalog_Code, part number, generic code and up to five tags. It
        /// carries dealer and customer plus and minus percentages, each paired with a text column
        /// for a formula, along with margin, cost, tier and a MIN/MAX range. SQLite accepts the
        /// type name bool for ACTIVE and gives that column numeric affinity.
        /// </summary>
        public void CreateDiscountTable()
        {
            try
            {
                string commandText = "CREATE TABLE IF NOT EXISTS 'DISCOUNTS'( 'ID'\tINTEGER, 'PROJECT_ID'\tINTEGER," +
                                                                        " 'Manufacturer_Code' nvarchar(10)," +
                                                                        "'Catalog_Code'  nvarchar(10)," +
                                                                        " 'PART_NUMBER' nvarchar(225)," +
                                                                        "'GENERIC_CODE'  nvarchar(15)," +
                                                                        "'GENERIC_DESC'  nvarchar(225)," +
                                                                        " 'TAG1' nvarchar(225)," +
                                                                        "'TAG2' nvarchar(225)," +
                                                                         " 'TAG3' nvarchar(225)," +
                                                                         "'TAG4' nvarchar(225)," +
                                                                         " 'TAG5' nvarchar(225)," +
                                                                          " 'DEALER_PERCENT_MINUS' DOUBLE ," +
                                                                          "'DEALER_PERCENT_MINUS_FORMULA' nvarchar(225) ," +
                                                                          " 'DEALER_PERCENT_PLUS' DOUBLE," +
                                                                          "'DEALER_PERCENT_PLUS_FORMULA' nvarchar(225)," +
                                                                          "'DEALER_SERVICE_FEE' DOUBLE," +
                                                                          "'CUSTOMER_PERCENT_MINUS' DOUBLE," +
                                                                          "'CUSTOMER_PERCENT_MINUS_FORMULA' nvarchar(225)," +
                                                                          "'CUSTOMER_PERCENT_PLUS' DOUBLE," +
                                                                          "'CUSTOMER_PERCENT_PLUS_FORMULA' nvarchar(225)," +
                                                                          "'MARGIN_PERCENT' DOUBLE," +
                                                                           "'COST_PERCENT' DOUBLE," +
                                                                           " 'TIER'  nvarchar(10),  " +
                                                                            "'MIN'    DOUBLE ," +
                                                                            "'MAX'  DOUBLE," +
                                                                            " 'ACTIVE' bool, " +
                                                                            "PRIMARY KEY(ID) )";
                PerformCommand(commandText, "");
            }
            catch (Exception ex)
            {
                ex.Data.Add("CreateDiscountTable", "CreateDiscountTable");
                throw;
            }

        }

        /// <summary>
        /// Copies every row of Old_ADDRESS3 into ADDRESS_3 in one INSERT ... SELECT, so both tables
        /// must exist with the listed columns. The explicit column lists pair columns by name
        /// rather than by position, and ID is copied, so rows keep their keys. If any copied ID
        /// already exists in ADDRESS_3, the primary key is violated and the whole statement fails
        /// with no rows added.
        /// </summary>
        public void copyADDRESS3Table()
        {
            try
            {

                string commandText = "INSERT INTO  ADDRESS_3(ID, PROJECT_ID, TYPE, CODE,COMPANY,ADDRESS1,ADDRESS2,ADDRESS3,CITY,STATE,COUNTRY,POSTALCODE,CONTACTNAME,PHONE,EMAIL,CREATE_DATE,MODIFICATION_DATE)" +
                                                        " SELECT ID, PROJECT_ID, TYPE, CODE,COMPANY,ADDRESS1,ADDRESS2,ADDRESS3,CITY,STATE,COUNTRY,POSTALCODE,CONTACTNAME,PHONE,EMAIL,CREATE_DATE,MODIFICATION_DATE from Old_ADDRESS3;";
                PerformCommand(commandText, "");
            }
            catch (Exception ex)
            {
                ex.Data.Add("copyADDRESS3Table", "copyADDRESS3Table");
                throw ex;

            }

        }
        /// <summary>
        /// Performs the same copy as copyADDRESS3Table, but from Old_SOLDTO into SOLDTO. A table
        /// named Old_SOLDTO can be produced with RenameTable("SOLDTO", "Old_SOLDTO"); SOLDTO must
        /// then exist again before this runs.
        /// </summary>
        public void copySOLDTOTable()
        {
            try
            {

                string commandText = "INSERT INTO  SOLDTO(ID, PROJECT_ID, TYPE, CODE,COMPANY,ADDRESS1,ADDRESS2,ADDRESS3,CITY,STATE,COUNTRY,POSTALCODE,CONTACTNAME,PHONE,EMAIL,CREATE_DATE,MODIFICATION_DATE)" +
                                                        " SELECT ID, PROJECT_ID, TYPE, CODE,COMPANY,ADDRESS1,ADDRESS2,ADDRESS3,CITY,STATE,COUNTRY,POSTALCODE,CONTACTNAME,PHONE,EMAIL,CREATE_DATE,MODIFICATION_DATE from Old_SOLDTO;";
                PerformCommand(commandText, "");
            }
            catch (Exception ex)
            {
                ex.Data.Add("copySOLDTOTable", "copySOLDTOTable");
                throw ex;

            }

        }

        /// <summary>
        /// Copies Old_SHIPTO into SHIPTO column by column in one statement. IDs are kept, so
        /// running it twice over the same rows fails on the primary key the second time.
        /// </summary>
        public void copySHIPTOTable()
        {
            try
            {

                string commandText = "INSERT INTO  SHIPTO(ID, PROJECT_ID, TYPE, CODE,COMPANY,ADDRESS1,ADDRESS2,ADDRESS3,CITY,STATE,COUNTRY,POSTALCODE,CONTACTNAME,PHONE,EMAIL,CREATE_DATE,MODIFICATION_DATE)" +
                                                        " SELECT ID, PROJECT_ID, TYPE, CODE,COMPANY,ADDRESS1,ADDRESS2,ADDRESS3,CITY,STATE,COUNTRY,POSTALCODE,CONTACTNAME,PHONE,EMAIL,CREATE_DATE,MODIFICATION_DATE from Old_SHIPTO;";
                PerformCommand(commandText, "");
            }
            catch (Exception ex)
            {
                ex.Data.Add("copySHIPTOTable", "copySHIPTOTable");
                throw ex;

            }

        }
        /// <summary>
        /// Copies rows from Old_ADDITIONAL_CHARGE into ADDITIONAL_CHARGE with their IDs. Only the
        /// listed columns are filled. ENT_CODE, CAT_CODE and STRCHARGE_AMOUNT, which
        /// CreateAddtionalChargeTable defines, are not in the list, so they are NULL in each copied
        /// row. UpdateNullValue can turn such NULLs into empty strings one column at a time.
        /// </summary>
        public void copyAdditionalChargeToNewTable()
        {
            try
            {

                string commandText = "INSERT INTO ADDITIONAL_CHARGE(ID,PROJECT_ID,DESCRIPTION, PERCENTAGE, PERCENTAGE_OF,CHOICE_OF, BILL_TO, AMOUNT, " +
                                                    "TAXABLE, CHARGE_AMOUNT) SELECT  ID,PROJECT_ID,DESCRIPTION, PERCENTAGE, PERCENTAGE_OF,CHOICE_OF, BILL_TO, AMOUNT, " +
                                                     "TAXABLE, CHARGE_AMOUNT  from Old_ADDITIONAL_CHARGE;";
                PerformCommand(commandText, "");
            }
            catch (Exception ex)
            {
                ex.Data.Add("copyAdditionalChargeToNewTable", "copyAdditionalChargeToNewTable");
                throw ex;
            }
        }

        /// <summary>
        /// Unlike the other copies, this one leaves out ID and PROJECT_ID. ID is the rowid of
        /// PROJECT_MANAGEMENT, so SQLite numbers the copied rows itself, continuing after the
        /// highest existing ID. PROJECT_ID and CUSTOM are NULL in each copied row.
        /// </summary>
        public void copyProjectManagementToNewTable()
        {
            try
            {

                string commandText = "INSERT INTO PROJECT_MANAGEMENT(NAME, SALES_NUMBER, DEPARTMENT, PHONE, MOBILE, EMAIL) SELECT  NAME, SALES_NUMBER, DEPARTMENT, PHONE, MOBILE, EMAIL from Old_PROJECT_MANAGEMENT;";
                PerformCommand(commandText, "");
            }
            catch (Exception ex)
            {
                ex.Data.Add("copyProjectManagementToNewTable", "copyProjectManagementToNewTable");
                throw ex;
            }

        }

        public DataTable GetTableInfo(string tableName)
        {
            using (SQLiteConnection conn = new SQLiteConnection(ConnectionString, true))
            {
                conn.Open();
                using (var cmd = new SQLiteCommand(conn))
                {
                    cmd.CommandText = "PRAGMA table_info(" + tableName + ");";
                    DataTable dt = new DataTable();

                    try
                    {

                        SQLiteDataAdapter dataAdapter = new SQLiteDataAdapter(cmd);
                        dataAdapter.Fill(dt);
                        conn.Close();

                        return dt;
                    }
                    catch (Exception ex)
                    {
                        ex.Data.Add("Table_info", "Table_info");
                        throw ex;
                    }
                }
            }
        }

        /// <summary>
        /// Renames a table in place and keeps its rows; both names are pasted into the SQL
        /// unquoted. Renaming to a name already in use makes SQLite raise an error, which is
        /// rethrown. The copy methods here read from tables named Old_ plus the table name, which
        /// is the kind of name this can produce.
        /// </summary>
        public void RenameTable(string old_tblName, string new_tblName)
        {
            try
            {
                string commandText = $"ALTER TABLE {old_tblName} RENAME To {new_tblName};";
                PerformCommand(commandText, "");
            }
            catch (Exception ex)
            {
                ex.Data.Add("RenameTable", "RenameTable");
                throw ex;
            }
        }
        /// <summary>
        /// Reads table_info one row at a time and returns true at the first matching name. The
        /// reader is closed both on that early return and on the path that runs out of rows, which
        /// ends at the return false below.
        /// </summary>
        public bool CheckIfColumnExists(string tableName, string columnName)
        {
            try
            {
                using (SQLiteConnection conn = new SQLiteConnection(ConnectionString, true))
                {
                    conn.Open();
                    using (var cmd = new SQLiteCommand(conn))
                    {
                        cmd.CommandText = string.Format("PRAGMA table_info({0})", tableName);
                        SQLiteDataReader reader = cmd.ExecuteReader();
                        int columnNameIndex = reader.GetOrdinal("Name");

                        while (reader.Read())
                        {
                            // SQLite column names are not case-sensitive, so neither is the
                            // comparison: "price" finds the column "PRICE".
                            if (reader.GetString(columnNameIndex).Equals(columnName, StringComparison.OrdinalIgnoreCase))
                            {
                                reader.Close();
                                conn.Close();
                                return true;
                            }
                        }
                        reader.Close();
                    }
                    conn.Close();
                }
            }
            catch (Exception ex)
            {
                ex.Data.Add("CheckIfColumnExists", "CheckIfColumnExists");
                // A failure, such as a locked file or a bad name, is rethrown rather than taken
                // for an answer. A missing table gives no rows, so it reports false.
                throw ex;
            }

            return false;
        }


        /// <summary>
        /// Creates PROJECT_MANAGEMENT, which holds contact fields for project staff;
        /// copyProjectManagementToNewTable fills it from Old_PROJECT_MANAGEMENT.
        /// </summary>
        public void CreatePROJECTMANAGEMENTTable()
        {
            try
            {

                string commandText = "CREATE TABLE IF NOT EXISTS  'PROJECT_MANAGEMENT' ( 'ID'\tINTEGER, 'PROJECT_ID'\tINTEGER, " +
                                                                      "'NAME'\tnvarchar(255), " +
                                                                      "'SALES_NUMBER'\tnvarchar(80), " +
                                                                      "'DEPARTMENT'\tnvarchar(255), " +
                                                                      " 'PHONE'\tnvarchar(40)," +
                                                                      "'MOBILE'\tnvarchar(40), " +
                                                                      "'EMAIL'\tnvarchar(80)," +
                                                                      "'CUSTOM'\tnvarchar(80),PRIMARY KEY(ID) )";
                PerformCommand(commandText, "");
            }
            catch (SystemException ex)
            {
                ex.Data.Add("CreatePROJECTMANAGEMENTTable", "CreatePROJECTMANAGEMENTTable");
                throw ex;
            }

        }
        /// <summary>
        /// Creates STANDARD_OPTION_DATA. Each row ties a part number, its ENT_CODE and CAT_CODE,
        /// and up to five tags to an option code and description, with an integer count in
        /// OPT_COUNT_COL.
        /// </summary>
        public void CreateStandardOptionTable()
        {
            try
            {
                string commandText = "CREATE TABLE IF NOT EXISTS  'STANDARD_OPTION_DATA' ( 'ID'\tINTEGER, 'PART_NUM'\tnvarchar(512), 'ENT_CODE'\tnvarchar(255),'CAT_CODE' nvarchar(255),'TAG1'\tnvarchar(255), 'TAG2'\tnvarchar(255), " +
                                                                                            " 'TAG3'\tnvarchar(255), 'TAG4'\tnvarchar(255), 'TAG5'\tnvarchar(255), 'OPTION_CODE'\tnvarchar(255), 'OPTION_DESC'\tnvarchar(512), 'OPT_COUNT_COL'\tINTEGER, PRIMARY KEY(ID) )";
                PerformCommand(commandText, "");
            }
            catch (SystemException ex)
            {
                ex.Data.Add("CreateStandardOptionTable", "CreateStandardOptionTable");
                throw ex;
            }
        }
        /// <summary>
        /// Returns every row and column of SALESMAN through FillData. There is no catch here, so a
        /// failure in FillData reaches the caller without a tag from this method.
        /// </summary>
        public DataTable GetSalesmanData()
        {
            DataTable dt = new DataTable();
            string cmd = "SELECT * FROM SALESMAN; ";
            FillData(cmd, ref dt);
            return dt;
        }
        /// <summary>
        /// Builds PART_INDEX on PART_OPTIONS(ID, PART_ID). There is no IF NOT EXISTS, so on a
        /// second call SQLite finds the index already present and raises an error, which is tagged
        /// and rethrown; this must run only once per database.
        /// </summary>
        public void CreatePartOptionsTableIndex()
        {
            try
            {

                PerformCommand("CREATE INDEX PART_INDEX ON 'PART_OPTIONS'('ID','PART_ID');", "");
            }
            catch (System.SystemException ex)
            {
                ex.Data.Add("CreatePartOptionsTableIndex", "CreatePartOptionsTableIndex");
                throw ex;
            }
        }
        /// <summary>
        /// Builds ITEMDATA_INDEX on ITEM_DATA(ID). Like the PART_OPTIONS index, it has no IF NOT
        /// EXISTS and fails if the index already exists.
        /// </summary>
        public void CreatePartItemDataTableIndex()
        {
            try
            {
                PerformCommand("CREATE INDEX ITEMDATA_INDEX ON 'ITEM_DATA'('ID');", "");
            }
            catch (System.SystemException ex)
            {
                ex.Data.Add("CreatePartItemDataTableIndex", "CreatePartItemDataTableIndex");
                throw ex;
            }
        }

        /// <summary>
        /// updated non value with empty coulmn field..
        /// </summary>
        public void UpdateNullValue(string Table_Name, string Column_Name)
        {
            try
            {
                // Rewrites each row of the table, replacing NULL in the column with an empty
                // string and leaving other values as they are. For example, a row holding NULL
                // becomes '', while a row holding 'A4' stays 'A4'. There is no WHERE clause, so
                // every row is updated. Both names are pasted in unquoted.
                string command = "UPDATE " + Table_Name + " SET " + Column_Name + "= IfNull(" + Column_Name + ",'')";
                PerformCommand(command, "");
            }
            catch (Exception ex)
            {
                ex.Data.Add("UpdateNullValue", "UpdateNullValue");
                throw ex;
            }
        }

        /// <summary>
        /// For each PART_OPTIONS row, the correlated subquery finds the swatch_data row whose
        /// OPTION_ID equals that option's ID and writes its Name into SWATCH_NAME. Every row is
        /// updated, so an option with no matching swatch gets NULL, overwriting any name it had.
        /// When several swatch rows match, SQLite uses the first row the subquery returns. SQLite
        /// ignores the difference in letter case from the table names used elsewhere.
        /// </summary>
        public void CopySwatchName()
        {
            try
            {
                string commandText = "Update Part_options set swatch_Name =( select Name from swatch_data where part_options.id = swatch_data.OPTION_ID);";
                PerformCommand(commandText, "");


            }
            catch (Exception ex)
            {
                ex.Data.Add("CopySwatchName", "CopySwatchName");
                throw ex;
            }

        }
        /// <summary>
        /// Runs VACUUM, which rebuilds the database file to drop free pages; SQLite refuses VACUUM
        /// inside an open transaction. It connects with the ConnectionString argument, which hides
        /// the instance member of the same name inside this method, so the file compacted is the
        /// one the caller names.
        /// </summary>
        public void CompactDatabase(string ConnectionString)
        {
            using (SQLiteConnection cnn = new SQLiteConnection(ConnectionString, true))
            {
                cnn.Close();
                cnn.Open();
                SQLiteCommand cmd = cnn.CreateCommand();
                try
                {
                    cmd.CommandText = "VACUUM";
                    cmd.ExecuteNonQuery();
                    cnn.Close();
                }
                catch (Exception ex)
                {
                    ex.Data.Add("CompactDatabase", "CompactDatabase");
                    throw ex;
                }
            }
        }
        /// <summary>
        /// Copies Old_PART_OPTIONS into PART_OPTIONS and keeps the IDs. SWATCH_NAME is not listed,
        /// so it stays NULL, and CopySwatchName can fill it afterwards from swatch_data. Because
        /// PART_OPTIONS uses AUTOINCREMENT, SQLite records the highest copied ID, and later inserts
        /// without an ID continue above it.
        /// </summary>
        public void CopyPartOptionsTable()
        {
            try
            {
                string commandText = "INSERT INTO  PART_OPTIONS(ID, PART_ID, CODE, PROMPT, DESCRIPTION, PRICE, OPTION_TABLE_REFERENCE, KEY_NUMBER, G_TABLE_REFERENCE) " +
                                   "SELECT ID, PART_ID, CODE, PROMPT, DESCRIPTION, PRICE, OPTION_TABLE_REFERENCE, KEY_NUMBER, G_TABLE_REFERENCE " +
                                   "from Old_PART_OPTIONS;";
                PerformCommand(commandText, "");
            }
            catch (Exception ex)
            {
                ex.Data.Add("CopyPartOptionsTable", "CopyPartOptionsTable");
                throw ex;
            }
        }
        /// <summary>
        /// Creates PART_OPTIONS. ID is AUTOINCREMENT, so an ID freed by deleting the newest row is
        /// never handed out again. SWATCH_NAME holds the name that CreatePartOptionSwatchTable uses
        /// to join to SWATCH_DATA.
        /// </summary>
        public void CreatePartOptionsTable()
        {
            try
            {
                PerformCommand("CREATE TABLE IF NOT EXISTS 'PART_OPTIONS' ( 'ID'\tINTEGER PRIMARY KEY AUTOINCREMENT, 'PART_ID'\tINTEGER, 'CODE'\tTEXT, 'PROMPT'\tTEXT, 'DESCRIPTION'\tTEXT, 'PRICE'\tREAL, 'OPTION_TABLE_REFERENCE'\tTEXT, 'KEY_NUMBER'\tTEXT, 'G_TABLE_REFERENCE'\tTEXT, 'SWATCH_NAME' TEXT); ", "");
            }
            catch (System.SystemException ex)
            {
                ex.Data.Add("CreatePartOptionsTable", "CreatePartOptionsTable");
                throw ex;
            }
        }
        /// <summary>
        /// Creates OPTION_CLIPBOARD. A saved clipboard is a set of rows sharing one NAME and
        /// DESCRIPTION, with one row per option holding its prompt, code, description and price.
        /// ACTIVE and Column1 to Column4 are defined, but InsertOptionClipboardData does not set
        /// them.
        /// </summary>
        public void CreateOptionClipboardTable()
        {
            try
            {
                PerformCommand("CREATE TABLE IF NOT EXISTS 'OPTION_CLIPBOARD' ( 'ID'\tINTEGER PRIMARY KEY AUTOINCREMENT, 'NAME'\tTEXT, 'DESCRIPTION' TEXT,  " +
                                                                            "'PROMPT'\tTEXT, 'CODE'\tTEXT, 'OPT_DESCRIPTION'\tTEXT, 'PRICE'\tREAL, 'ACTIVE' BOOLEAN, 'Column1'\tREAL,'Column2'\tREAL,'Column3'\tTEXT,'Column4'\tTEXT); ", "");
            }
            catch (System.SystemException ex)
            {
                ex.Data.Add("CreateOptionClipboardTable", "CreateOptionClipboardTable");
                throw ex;
            }
        }
        /// <summary>
        /// DISTINCT applies to the three columns together, so a clipboard appears once only if all
        /// its rows agree on DESCRIPTION and ACTIVE. Rows saved through InsertOptionClipboardData
        /// leave ACTIVE NULL, so two rows named "Base" with the same description give one result
        /// row. The catch only rethrows.
        /// </summary>
        public DataTable GetPartOptionClipboardName()
        {

            DataTable dt = new DataTable();
            try
            {
                string cmd = $"SELECT DISTINCT NAME, DESCRIPTION, ACTIVE FROM OPTION_CLIPBOARD; ";
                FillData(cmd, ref dt);
            }
            catch (Exception)
            {
                throw;
            }
            return dt;
        }
        /// <summary>
        /// The name is placed in the SQL as a quoted literal with each single quote doubled, so
        /// it's becomes 'it''s' and matches the stored text exactly. A null name becomes an empty
        /// literal, which matches only rows whose NAME is an empty string.
        /// </summary>
        public DataTable GetPartOptionClipboard(string in_Name)
        {
            DataTable dt = new DataTable();
            try
            {
                string cmd = $"SELECT * FROM OPTION_CLIPBOARD WHERE NAME = '" + (in_Name ?? "").Replace("'", "''") + "' ; ";
                FillData(cmd, ref dt);
            }
            catch (Exception)
            {
                throw;
            }
            return dt;
        }

        /// <summary>
        /// Turns each row of GetPartOptionClipboard into an OptionClipboard, in row order, and a
        /// name with no rows gives an empty list. A NULL column leaves the matching property at
        /// whatever OptionClipboard sets by default. CODE and OPT_DESCRIPTION are cast to string,
        /// which requires the stored value to be text, while the other columns go through ToString.
        /// </summary>
        public List<OptionClipboard> GetOptionClipboardList(string in_Name)
        {
            List<OptionClipboard> clipboardList = new List<OptionClipboard>();
            try
            {
                DataTable optClipboard = GetPartOptionClipboard(in_Name);
                for (int i = 0; i < optClipboard.Rows.Count; i++)
                {
                    DataRow row = optClipboard.Rows[i];
                    object value;

                    OptionClipboard obj = new OptionClipboard();

                    value = row["NAME"];
                    if (value != System.DBNull.Value)
                        obj.ClipboardName = value.ToString();

                    value = row["DESCRIPTION"];
                    if (value != System.DBNull.Value)
                        obj.ClipboardDecription = value.ToString();

                    value = row["PROMPT"];
                    if (value != System.DBNull.Value)
                    {
                        obj.ClipboardOptionPrompt = value.ToString();

                    }
                    value = row["CODE"];
                    if (value != System.DBNull.Value)
                        obj.ClipboardOptionCode = (string)value;

                    value = row["OPT_DESCRIPTION"];
                    if (value != System.DBNull.Value)
                        obj.ClipboardOptionDecription = (string)value;

                    // PRICE comes back as a number from the REAL column, so ToString formats it
                    // with the current culture; under a culture with a decimal comma, 12.5 becomes
                    // "12,5".
                    value = row["PRICE"];
                    if (value != System.DBNull.Value)
                        obj.ClipboardOptionPrice = value.ToString();


                    clipboardList.Add(obj);

                }
                return clipboardList;
            }
            catch (Exception ex)
            {
                throw ex;
            }

        }
        public int InsertOptionClipboardData(OptionClipboard in_optionClipboard)
        {
            try
            {
                SQLiteCommand cmd = new SQLiteCommand("INSERT INTO OPTION_CLIPBOARD (NAME, DESCRIPTION, PROMPT, CODE," +
                                                        "OPT_DESCRIPTION,  PRICE) VALUES (@name,@description,@prompt, @code,  @opt_description, @price); ");

                cmd.Parameters.AddWithValue("@name", in_optionClipboard.ClipboardName);
                cmd.Parameters.AddWithValue("@description", in_optionClipboard.ClipboardDecription);
                cmd.Parameters.AddWithValue("@code", in_optionClipboard.ClipboardOptionCode);
                cmd.Parameters.AddWithValue("@prompt", in_optionClipboard.ClipboardOptionPrompt);
                cmd.Parameters.AddWithValue("@opt_description", in_optionClipboard.ClipboardOptionDecription);
                cmd.Parameters.AddWithValue("@price", in_optionClipboard.ClipboardOptionPrice);

                // The statement has no connection set here, so PerformCommand is expected to
                // supply one. The (int) cast narrows the long rowid that PerformCommand returns.
                return (int)PerformCommand(cmd);
            }
            catch (Exception ex)
            {
                ex.Data.Add("InsertOptionClipboardData", "InsertOptionClipboardData");
                throw ex;
            }

        }

        /// <summary>
        /// Removes every row carrying that NAME, which is the whole clipboard. A name with no rows
        /// deletes nothing and raises no error. A null name is bound as an empty string.
        /// </summary>
        public void DeleteOptionClipboard(string in_Name)
        {
            try
            {
                string cmd = "DELETE FROM OPTION_CLIPBOARD WHERE NAME=@name ;";
                var command = new SQLiteCommand();
                command.CommandText = cmd;
                command.Parameters.AddWithValue("@name", in_Name ?? "");
                PerformCommand(command);
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
        /// <summary>
        /// Creates PART_DETAILS. HEIGHT, WIDTH, DEPTH and the other dimension columns are TEXT, so
        /// SQLite compares and sorts them as text, not as numbers. PKG_COUNT and LOCK_CNT are
        /// integers.
        /// </summary>
        public void CreatePartDetailTable()
        {
            try
            {
                PerformCommand("CREATE TABLE IF NOT EXISTS 'PART_DETAILS' ( 'ID'\tINTEGER PRIMARY KEY AUTOINCREMENT, " +
                                                                            "'PART_ID' INTEGER, " +
                                                                            "'PART_TYPE'\tTEXT, " +
                                                                            "'VENDOR_CODE'\tTEXT, " +
                                                                            "'CUST_TAG'\tTEXT, " +
                                                                            "'HEIGHT'\tTEXT, " +
                                                                            "'WIDTH'\tTEXT, " +
                                                                            "'DEPTH'\tTEXT, " +
                                                                            "'DIMENSIONS'\tTEXT  , 'PKG_COUNT' INTEGER, 'LOCK_CNT' INTEGER, 'DEF_HEIGHT' TEXT, 'INSTALL_HEIGHT' TEXT ); ", "");
            }
            catch (System.SystemException ex)
            {
                ex.Data.Add("CreatePartDetailTable", "CreatePartDetailTable");
                throw ex;
            }
        }
        /// <summary>
        /// Reads PART_OPTION_SWATCHES on its own connection. A row with a NULL SWATCH_NAME is
        /// skipped; the left join leaves such rows for an option whose swatch name has no
        /// SWATCH_DATA row. For kept rows, PART_ID goes through text and int.Parse, so a NULL
        /// PART_ID raises a FormatException, which is a SystemException and is tagged and rethrown.
        /// The image is converted only when SWATCH_IMAGE is not NULL.
        /// </summary>
        public List<PartOptionSwatches> getPartOptionSwatches()
        {
            try
            {
                List<PartOptionSwatches> optInfo = new List<PartOptionSwatches>();
                using (var conn = new SQLiteConnection(ConnectionString, true))
                {
                    conn.Open();
                    using (SQLiteCommand cmd = new SQLiteCommand("select * from PART_OPTION_SWATCHES", conn))
                    {
                        using (SQLiteDataReader rdr = cmd.ExecuteReader())
                        {
                            if (rdr != null)
                            {
                                while (rdr.Read())
                                {
                                    PartOptionSwatches obj = new PartOptionSwatches();
                                    object value;
                                    value = rdr["SWATCH_NAME"];

                                    if (value != System.DBNull.Value)
                                    {
                                        obj.PartID = int.Parse(rdr["PART_ID"].ToString());
                                        obj.SwatchName = value.ToString();
                                        value = rdr["SWATCH_IMAGE"];
                                        if (value != System.DBNull.Value)
                                        {
                                            byte[] picture = (byte[])value;
                                            if (picture != null)
                                            {
                                                obj.SwatchImage = ByteArrayToImage(picture);
                                            }
                                        }
                                        value = rdr["OPT_PROMPT"];
                                        // DBNull.ToString returns an empty string, so a NULL
                                        // prompt is stored as empty rather than left unset.
                                        obj.OptionPrompt = value.ToString();
                                        optInfo.Add(obj);
                                    }
                                }
                            }
                            rdr.Close();
                        }
                    }
                }
                return optInfo;
            }
            catch (SystemException ex)
            {
                ex.Data.Add("getPartOptionSwatches", "getPartOptionSwatches");
                throw ex;
            }
        }
        /// <summary>
        /// Builds PART_OPTION_SWATCHES from a query result, so the table is a snapshot. Later
        /// changes to PART_OPTIONS or SWATCH_DATA are not reflected, and because of IF NOT EXISTS,
        /// a later call does not refresh an existing table. The aliases name its columns PART_ID,
        /// OPT_CODE, OPT_PROMPT, SWATCH_NAME and SWATCH_IMAGE, which getPartOptionSwatches reads.
        /// The WHERE keeps options with a non-empty swatch name and drops NULL names too, since
        /// NULL != '' is not true.
        /// </summary>
        public void CreatePartOptionSwatchTable()
        {
            try
            {
                string command = "CREATE TABLE IF NOT EXISTS PART_OPTION_SWATCHES AS SELECT  PART_OPTIONS.PART_ID, " +
                                "PART_OPTIONS.CODE AS OPT_CODE, PART_OPTIONS.PROMPT AS OPT_PROMPT, SWATCH_DATA.NAME As SWATCH_NAME," +
                                " SWATCH_DATA.IMAGE AS SWATCH_IMAGE FROM(PART_OPTIONS LEFT OUTER JOIN SWATCH_DATA ON PART_OPTIONS.SWATCH_NAME = SWATCH_DATA.NAME)" +
                                "WHERE PART_OPTIONS.SWATCH_NAME !='';  ";

                PerformCommand(command, "");
            }
            catch (SystemException ex)
            {
                ex.Data.Add("CreatePartOptionSwatchTable", "CreatePartOptionSwatchTable");
                throw ex;
            }
        }
        /// <summary>
        /// Creates PART_SWATCH with ten numbered slots per part; slot n holds a prompt, swatch name
        /// and image in OPTION_PROMPTn, SWATCH_NAMEn and SWATCH_IMAGEn. A part with more than ten
        /// swatched options has no room for them all in one row. ID is INTEGER PRIMARY KEY without
        /// AUTOINCREMENT, so the rowid of a deleted newest row can be reused.
        /// </summary>
        public void CreatePartSwatchTable()
        {
            try
            {
                PerformCommand("CREATE TABLE IF NOT EXISTS 'PART_SWATCH' ( 'ID'\tINTEGER PRIMARY KEY , 'PART_ID'\tINTEGER, " +
                    "'OPTION_PROMPT1'\tTEXT,'OPTION_PROMPT2'\tTEXT,'OPTION_PROMPT3'\tTEXT,'OPTION_PROMPT4'\tTEXT,'OPTION_PROMPT5'\tTEXT,'OPTION_PROMPT6'\tTEXT,'OPTION_PROMPT7'\tTEXT,'OPTION_PROMPT8'\tTEXT,'OPTION_PROMPT9'\tTEXT,'OPTION_PROMPT10' TEXT," +
                    "'SWATCH_NAME1'\tTEXT,'SWATCH_NAME2'\tTEXT,'SWATCH_NAME3'\tTEXT,'SWATCH_NAME4'\tTEXT,'SWATCH_NAME5'\tTEXT,'SWATCH_NAME6'\tTEXT,'SWATCH_NAME7'\tTEXT,'SWATCH_NAME8'\tTEXT,'SWATCH_NAME9'\tTEXT,'SWATCH_NAME10' TEXT," +
                    " 'SWATCH_IMAGE1' BLOB,'SWATCH_IMAGE2' BLOB,'SWATCH_IMAGE3' BLOB,'SWATCH_IMAGE4' BLOB,'SWATCH_IMAGE5' BLOB,'SWATCH_IMAGE6' BLOB," +
                    "'SWATCH_IMAGE7' BLOB,'SWATCH_IMAGE8' BLOB,'SWATCH_IMAGE9' BLOB,'SWATCH_IMAGE10' BLOB  ); ", "");
            }
            catch (System.SystemException ex)
            {
                ex.Data.Add("CreatePartSwatchTable", "CreatePartSwatchTable");
                throw ex;
            }
        }


    }
}
