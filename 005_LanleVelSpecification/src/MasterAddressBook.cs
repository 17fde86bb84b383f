/*
 * Keeps a per-application SQLite address book. On construction it builds the database path and
 * connection string, then either creates every table and seeds default rows for a new file, or
 * upgrades older tables by renaming, recreating, copying and dropping them. Later reads and writes
 * each open a fresh connection from the shared connection string, and most writes go through the
 * two PerformCommand overloads, which wrap each statement text in its own transaction and return
 * the new rowid for inserts. Import methods read companies from CSV files, key=value files or
 * another database and insert them one row at a time. The connection string is static, so the most
 * recently constructed instance decides which file every instance uses.
 */
namespace LanleVel.Specification {
    using DataDefinitions;
    using System;
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.Data;
    using System.Data.SQLite;
    using System.IO;
    using System.Linq;
    using System.Windows.Forms;

    /// <summary>
    /// Wraps one SQLite file holding companies, company and order types, tax and additional-charge
    /// rows, project-management contacts, print notes, dealer data, label captions and custom SIF
    /// profiles. Each public method opens and closes its own connection, so instances hold no open
    /// handles; only the two lists below and the static connection string carry state between
    /// calls.
    /// </summary>
    public class MasterAddressBook {
        /// <summary>
        /// Backing store for ConnectionString. It is static, so every instance shares it:
        /// constructing a second MasterAddressBook for another file redirects all existing
        /// instances to that file, and the parameterless constructor depends on an earlier instance
        /// having set it.
        /// </summary>
        private static string m_connectionString;  //declared a static variable which can be accessed throughout the application

        /// <summary>
        /// Full path of the database, formed by plain concatenation of folder and file name, so the
        /// folder argument must already end in a path separator. For example "C:\data\" plus
        /// "book.db" gives "C:\data\book.db", while "C:\data" would give "C:\databook.db".
        /// </summary>
        public string databaseFile;
        public string COMPANYADDRESS = "COMPANY";
        public string SALESINFO = "";
        public string COMPANYCODE = "COMPANYCODE";

        /// <summary>
        /// Filled with four default names by InitializeCompanyType only when a new file is created,
        /// then written row by row into COMPANYTYPE. ReadAllCompanyTYPE clears it and does not
        /// refill it.
        /// </summary>
        public List<string> companyTypeList = new List<string>();
        /// <summary>
        /// Same pattern as companyTypeList for order types: seeded by InitializeOrderType for a new
        /// file, copied into ORDERTYPE, and cleared by ReadOrderTYPE.
        /// </summary>
        public List<orderType> orderTypeList = new List<orderType>();

        /// <summary>
        /// Opens or creates the database. The steps run in a fixed order because some tables are
        /// derived from others, and every helper reads the static connection string, so it must be
        /// set before the first table call. Each helper commits on its own, so a failure partway
        /// leaves the tables created so far in the file, and the exception propagates out of the
        /// constructor.
        /// </summary>
        public MasterAddressBook(string appFolder, string fileName) {
            //if file does not exist , create the file
            databaseFile = appFolder + fileName;
            // Shows the wait cursor while the setup and any upgrade run; it is reset to the
            // default at the end of the constructor.
            Cursor.Current = Cursors.WaitCursor;
            // Set before File.Exists is checked, because both branches run helpers that open
            // connections from this string; the path is inserted verbatim as the data source.
            ConnectionString = "Data Source=" + databaseFile + ";Version=3;New=False;Compress=True; ";
            // A missing file means a fresh database: create the empty file, every table and the
            // seed rows. An existing file instead goes through the column checks that upgrade
            // older table layouts.
            if (!File.Exists(databaseFile)) {
                CreateAddressDatabase(databaseFile);
                // COMPANY must exist before the next two calls, since CreateCODETable and
                // CreateSTATETable build their tables with SELECT DISTINCT from COMPANY; on a new
                // file both come out with one column and no rows.
                CreateCompanyAddressTable();
                CreateCODETable();
                CreateSTATETable();//because you will need a empty Type,Company Table before creating this Table
                InitializeCompanyType();
                CreateCompanyTYPETable();
                // Seeds the four default company types. Each InsertCompanyType call commits its
                // own insert, and on the empty table the rows get IDs 1 to 4 in list order.
                foreach (var sType in companyTypeList) {
                    InsertCompanyType(sType);
                }
                CreatePROJECTMANAGEMENTTable(); //User Profile -> Project Management
                InitializeOrderType();
                CreateOrderTYPETable();
                // Seeds the order types in the order InitializeOrderType added them, so the "N"
                // entry receives ID 1.
                foreach (var other in orderTypeList) {
                    InsertOrderType(other);
                }
                CreateDealerCustomLabelTable();
                // The label row inserted here is the first row of an empty table, so it receives
                // ID 1, which is the row ReadAllCustomerLabels reads.
                InsertDealerCustomerLabelSQLite(InitialCustomerLabel()); // Dealer/Customer -> Label
                CreatePrintNotesTable(); // User Profile -> Print Notes
                CreateTaxTable(); // Pricing -> Tax
                CreateAdditonalChargeTable(); //Pricing - > Additional Charge
                CreateDealerInformationTable(); //Dealer/Customer->DealerInformation
                createCustomSifCodesTable();//Custom SIF
                // Seeds one custom SIF profile built from a default-constructed CustomSIFCodes;
                // whatever values that type's constructor sets become the stored row.
                CustomSIFCodes newcustomSIFCodes = new CustomSIFCodes();
                InsertCustomSIFCodes(newcustomSIFCodes); // Insert New Profile
            }
            else {  //File exist, check whether Columns Exist
                // An existing CUSTOMSIFCODES without the OptionPrice column is upgraded by
                // renaming it, creating the new layout under the original name, copying the shared
                // columns, filling the new ones and dropping the old copy. Each step commits
                // separately, so a failure after the rename leaves OLD_CUSTOMSIFCODES in the file.
                if (!CheckIfColumnExists("CUSTOMSIFCODES", "OptionPrice")) {

                    // Renaming keeps the old rows reachable under a new name, which frees the
                    // original name so the IF NOT EXISTS create that follows really creates the
                    // new layout.
                    RenameTable("CUSTOMSIFCODES", "OLD_CUSTOMSIFCODES");
                    createCustomSifCodesTable();
                    // Only columns present in both layouts are copied; ID is left out, so the
                    // recreated table assigns fresh IDs to the copied rows.
                    copyCustomCodesToNewTable();
                    // Fills the six new columns with fixed codes, but only for rows whose Profile
                    // is 'ProjectSpec'; other copied profiles keep NULL there, which the readers
                    // turn into empty strings.
                    updateCUSTOMSIFCODES();
                    // Runs last so the old rows remain available until the copy has committed.
                    dropTable("OLD_CUSTOMSIFCODES");
                }

                // Same rename, create, copy and drop sequence for PROJECT_MANAGEMENT when its
                // CUSTOM column is missing; copied rows get fresh IDs and a NULL CUSTOM value.
                if (!CheckIfColumnExists("PROJECT_MANAGEMENT", "CUSTOM")) {
                    RenameTable("PROJECT_MANAGEMENT", "Old_PROJECT_MANAGEMENT");
                    CreatePROJECTMANAGEMENTTable();
                    copyProjectManagementToNewTable();
                    dropTable("Old_PROJECT_MANAGEMENT");
                }

                // Same sequence for COMPANY when CUSTOM is missing. COMPANYCODE and COMPANYSTATE
                // are not rebuilt here, so they keep whatever they held before.
                if (!CheckIfColumnExists("COMPANY", "CUSTOM")) {
                    RenameTable("COMPANY", "Old_COMPANY");
                    CreateCompanyAddressTable();
                    copyCompanyInfoToNewTable();
                    dropTable("Old_COMPANY");
                }
            }
            // These checks run for new and existing files alike. On a new file both tables already
            // exist; only an existing file lacking them gets them created, empty.
            if (!checkTableExist("ADDITIONAL_CHARGE")) {
                CreateAdditonalChargeTable();
            }
            if (!checkTableExist("DEALERINFO")) {
                CreateDealerInformationTable();
            }
            Cursor.Current = Cursors.Default;
        }

        /// <summary>
        /// Creates no file and sets no connection string; every method then works against whatever
        /// database the static ConnectionString last pointed to, as set by an earlier constructed
        /// instance.
        /// </summary>
        public MasterAddressBook() { }

        private bool CheckIfColumnExists(string tableName, string columnName) {
            try {
                using (SQLiteConnection conn = new SQLiteConnection(ConnectionString, true)) {
                    conn.Open();
                    using (SQLiteCommand cmd = new SQLiteCommand(conn)) {
                        cmd.CommandText = string.Format("PRAGMA table_info({0})", tableName);
                        SQLiteDataReader dr = cmd.ExecuteReader();
                        int ordinal = dr.GetOrdinal("Name");
                        while (dr.Read()) {
                            // String.Equals here is ordinal and case-sensitive, so the column must
                            // be spelled exactly as created: "CUSTOM" matches, "Custom" does not.
                            if (dr.GetString(ordinal).Equals(columnName)) {
                                // Closes the reader and connection before the early return; the
                                // using blocks would dispose them as well.
                                dr.Close();
                                conn.Close();
                                return true;
                            }
                        }
                        dr.Close();
                    }
                    conn.Close();
                }
                return false;
            }
            catch (Exception ex) {
                // Tags the exception and answers true, so the caller reads an error as "column
                // present" and performs no rename or copy.
                ex.Data.Add("CheckIfColumnExists", "CheckIfColumnExists");
                return true;
            }
        }

        /// <summary>
        /// Looks the table up in sqlite_master by its exact name, which is bound as a parameter.
        /// Unlike CheckIfColumnExists, an error here is tagged and rethrown instead of being turned
        /// into an answer.
        /// </summary>
        private bool checkTableExist(string tblName) {
            try { 
            using (SQLiteConnection conn = new SQLiteConnection(ConnectionString, true)) {
                conn.Open();
                SQLiteCommand cmd = conn.CreateCommand();
                cmd.CommandText = "SELECT * FROM sqlite_master WHERE type = 'table' AND name = @name";
                cmd.Parameters.Add("@name", DbType.String).Value = tblName; //pass tblName as a parameter
                // ExecuteScalar gives the first column of the first matching row, or null when no
                // row matches, so a non-null result means the table exists.
                bool isSuccess = cmd.ExecuteScalar() != null; //we are expecting a value in return
                conn.Close(); //we must close the connection as soon as our work is done
                return isSuccess;
            }

            }
            catch (Exception ex) {
                ex.Data.Add("tableExists", "tableExists");
                throw;
            }
        }

        /// <summary>
        /// Loads the whole table into a DataTable and reports whether it has at least one row. Any
        /// SystemException, including one for a missing table, is tagged and answered with false,
        /// the same answer as for an empty table.
        /// </summary>
        public bool HasData(string tableName) {
            try {
                using (SQLiteConnection conn = new SQLiteConnection(ConnectionString, true)) {
                    conn.Open();
                    // The table name is concatenated into the query, so it must be a plain table
                    // name; Fill copies every row into memory just to count them.
                    SQLiteDataAdapter sda = new SQLiteDataAdapter("select * from " + tableName + ";", conn);
                    DataTable dt = new DataTable();
                    sda.Fill(dt);
                    // Returning inside the using block still disposes the connection.
                    if (dt.Rows.Count != 0) { return true; }
                }
                return false;
            }
            catch (SystemException se) {
                se.Data.Add("HasData", "IfTableHasData");
                return false;
            }
        }

        /// <summary>
        /// Appends the four default company types; the list is not cleared first, so a second call
        /// would hold each name twice.
        /// </summary>
        private void InitializeCompanyType() {
            companyTypeList.Add("Customer");
            companyTypeList.Add("Vendor");
            companyTypeList.Add("Installer");
            companyTypeList.Add("Manufacturer");
        }

        /// <summary>
        /// Builds the default caption set for a new database: custom field n is captioned "Custom
        /// n" for both customers and dealers, for n from 1 to 3.
        /// </summary>
        public DealerCustomerLabel InitialCustomerLabel() {
            DealerCustomerLabel newDealerCustLabel = new DealerCustomerLabel();
            // The chained assignment gives the customer caption and the dealer caption the same
            // string.
            newDealerCustLabel.CustomerCustom1LBL = newDealerCustLabel.DealerCustom1LBL = "Custom 1";
            newDealerCustLabel.CustomerCustom2LBL = newDealerCustLabel.DealerCustom2LBL = "Custom 2";
            newDealerCustLabel.CustomerCustom3LBL = newDealerCustLabel.DealerCustom3LBL = "Custom 3";
            return newDealerCustLabel;
        }

        /// <summary>
        /// Appends four code and description pairs that become the ORDERTYPE seed rows; like
        /// InitializeCompanyType it never clears the list first.
        /// </summary>
        private void InitializeOrderType() {
            orderType oType = new orderType("N", "Normal");
            orderTypeList.Add(oType);

            oType = new orderType("R", "Rush");
            orderTypeList.Add(oType);

            oType = new orderType("Q", "Clockwork");
            orderTypeList.Add(oType);

            oType = new orderType("RL", "Rush International");
            orderTypeList.Add(oType);

        }

        /// <summary>
        /// Every connection in the class is built from this value except where a method takes its
        /// own connection string: GetAllCompanyInfo, and GetTaxData and GetAdditionalChargeData
        /// when given a non-empty argument.
        /// </summary>
        public string ConnectionString {
            get { return m_connectionString; }
            set { m_connectionString = value; }
        }

        /// <summary>
        /// Creates DEALERINFO only when absent. ID is a single INTEGER primary key, so it becomes
        /// SQLite's rowid and inserts that omit it get the next number. The dates are text columns,
        /// and SQLite treats the nvarchar lengths as type hints only, not as limits.
        /// </summary>
        public void CreateDealerInformationTable() {
            try {
                string sqlstring = "CREATE TABLE IF NOT EXISTS " + " 'DEALERINFO'" + " ( " + " 'ID'	INTEGER," + " 'PROJECT_ID'	INTEGER," + "'TYPE'	nvarchar(255)," + "'CODE'	nvarchar(80)," + "'COMPANY'	nvarchar(255)," + "'ADDRESS1'	nvarchar(255)," + "'ADDRESS2'	nvarchar(255)," + "'ADDRESS3'	nvarchar(255)," + "'CITY'	nvarchar(40)," + "'STATE'	nvarchar(40)," + "'COUNTRY'	nvarchar(255)," + "'POSTALCODE'	nvarchar(20)," + "'CONTACTNAME'	nvarchar(255)," + "'PHONE'	nvarchar(40)," + "'EMAIL'	nvarchar(40)," + "'CREATE_DATE'	nvarchar(40),"
                     + "'MODIFICATION_DATE'	nvarchar(40)," + "PRIMARY KEY(ID) )";
                PerformCommand(sqlstring);
            }
            catch (SystemException se) {
                se.Data.Add("CreateDEALERINFOTable", "CreateDEALERINFOTable");
                throw se;
            }
        }

        /// <summary>
        /// Empties DEALERINFO through DeleteAllFromTable. Without AUTOINCREMENT, the next insert
        /// into the now empty table gets ID 1 again, which is the row ReadAllDealerInfoData reads.
        /// </summary>
        public void DeleteAllDEALINFOData() {
            DeleteAllFromTable("DEALERINFO");
        }

        /// <summary>
        /// Inserts one dealer row via PerformCommand and returns its new ID. The initial 1 is only
        /// a placeholder, because a failed insert throws instead of returning.
        /// </summary>
        public int InsertProjectInfoDealerInfoSQLite(DealerInformation in_Dealer) {
            int status = 1;
            try {
                SQLiteCommand command = new SQLiteCommand("INSERT INTO DEALERINFO " + "('PROJECT_ID', 'TYPE', " + "'CODE', 'COMPANY', 'ADDRESS1','ADDRESS2','ADDRESS3', 'CITY', 'STATE', " + "'COUNTRY', 'POSTALCODE', 'CONTACTNAME', 'PHONE', 'EMAIL', 'CREATE_DATE','MODIFICATION_DATE') " + "VALUES " +
                    " ( @id, @Type, @Code, @Company, @Address1,@Address2,@Address3,@City,@State,@Country,@PostalCode,@ContactName,@Phone,@Email,@CreateDate,@ModificationDate); ");

                // Despite its name, @id fills PROJECT_ID; the row's own ID is assigned by SQLite.
                command.Parameters.AddWithValue("@id", in_Dealer.ProjectId);
                command.Parameters.AddWithValue("@Type", in_Dealer.Type);
                command.Parameters.AddWithValue("@Code", in_Dealer.Code);
                command.Parameters.AddWithValue("@Company", in_Dealer.Company);
                command.Parameters.AddWithValue("@Address1", in_Dealer.Address1);
                command.Parameters.AddWithValue("@Address2", in_Dealer.Address2);
                command.Parameters.AddWithValue("@Address3", in_Dealer.Address3);
                command.Parameters.AddWithValue("@City", in_Dealer.City);
                command.Parameters.AddWithValue("@State", in_Dealer.State);
                command.Parameters.AddWithValue("@Country", in_Dealer.Country);
                command.Parameters.AddWithValue("@PostalCode", in_Dealer.PostalCode);
                command.Parameters.AddWithValue("@ContactName", in_Dealer.ContactName);
                command.Parameters.AddWithValue("@Phone", in_Dealer.Phone);
                command.Parameters.AddWithValue("@Email", in_Dealer.Email);
                command.Parameters.AddWithValue("@CreateDate", in_Dealer.CreateDate);
                command.Parameters.AddWithValue("@ModificationDate", in_Dealer.ModificationDate);

                // PerformCommand returns the rowid as a long because the text contains "INSERT";
                // it is cast down to int here.
                status = (int)PerformCommand(command);
            }
            catch (Exception ex) {
                ex.Data.Add("InsertProjectInfoDealerInfo", "InsertProjectInfoDealerInfo");
                throw ex;
            }
            return status;
        }

        /// <summary>
        /// Copies the dealer row with ID 1 into the caller's object. Only the fields assigned below
        /// are overwritten, and if that row is missing nothing is assigned, so the object keeps its
        /// incoming values.
        /// </summary>
        public void ReadAllDealerInfoData(ref DealerInformation in_DealerInfo) {
            try {
                using (SQLiteConnection con = new SQLiteConnection(ConnectionString, true)) {
                    con.Open();
                    // The fixed ID 1 is read regardless of project, so the loop runs at most once;
                    // after DeleteAllDEALINFOData and one insert, that row is the newly inserted
                    // one.
                    SQLiteDataReader reader = new SQLiteCommand("select * from DEALERINFO WHERE ID=1;", con).ExecuteReader();
                    while (reader.Read()) {
                        // NULL columns arrive as DBNull, whose ToString returns "", so missing
                        // values become empty strings rather than null.
                        in_DealerInfo.ProjectId = reader["PROJECT_ID"].ToString();
                        in_DealerInfo.Type = reader["TYPE"].ToString();
                        in_DealerInfo.Code = reader["CODE"].ToString();
                        in_DealerInfo.Company = reader["COMPANY"].ToString();
                        in_DealerInfo.Address1 =reader["ADDRESS1"].ToString();
                        in_DealerInfo.Address2 = reader["ADDRESS2"].ToString();
                        in_DealerInfo.Address3 = reader["ADDRESS3"].ToString();
                        in_DealerInfo.City = reader["CITY"].ToString();
                        in_DealerInfo.State = reader["STATE"].ToString();
                        in_DealerInfo.Country = reader["COUNTRY"].ToString();
                        in_DealerInfo.PostalCode = reader["POSTALCODE"].ToString();
                        in_DealerInfo.ContactName = reader["CONTACTNAME"].ToString();
                        in_DealerInfo.Phone = reader["PHONE"].ToString();
                        in_DealerInfo.Email = reader["EMAIL"].ToString();
                    }
                    reader.Close();
                }
            }
            catch (SystemException se) {
                se.Data.Add("ReadAllDEALERINFOData", "ReadAllDEALERINFOData");
                throw se;
            }
        }

        /// <summary>
        /// Creates CUSTOMSIFCODES with the full column set, including the six option columns the
        /// constructor's upgrade checks for. It serves a new database and the upgrade path, where
        /// the old table has first been renamed so that IF NOT EXISTS does not skip the creation.
        /// </summary>
        public void createCustomSifCodesTable() {
            try {
                string sqlstring = "CREATE TABLE IF NOT EXISTS " + " 'CUSTOMSIFCODES'" + " ( "
                    + " 'ID'	INTEGER, "
                    + " 'Profile' nvarchar(20), "
                    + "'Validation'	nvarchar(20), "
                    + "'FileTitle'	nvarchar(20), "
                    + " 'DateLastSaved'	nvarchar(20), "
                    + "'TimeLastSaved'	nvarchar(20),"
                    + "'ProjectTime'	nvarchar(20),"
                    + "'NumberOFITems'	nvarchar(20),"
                    + "'Language'	nvarchar(20), "
                    + "'Currency'	nvarchar(20), "
                    + "'UnitOfMeasure'	nvarchar(20), "
                    + "'UnitOfVolume'	nvarchar(20), "
                    + "'UnitOfArea'	nvarchar(255), "
                    + "'UnitOFWeight'	nvarchar(20), "
                    + "'TotalListPrice'	nvarchar(20), "
                    + "'TotalPurchasePrice'	nvarchar(20), "
                    + "'TotalSellPrice'	nvarchar(20), "
                    + "'MFG'	nvarchar(20), "
                    + "'PartNumber'	nvarchar(20), "
                    + "'Qty'	nvarchar(20), "
                    + "'PartClass'	nvarchar(20), "
                    + "'Tag1'	nvarchar(20), "
                    + "'Tag2'	nvarchar(20), "
                    + "'Tag3'	nvarchar(20), "
                    + "'Tag4'	nvarchar(20), "
                    + "'Tag5'	nvarchar(20), "
                    + "'PartDescription'	nvarchar(20), "
                    + "'PartDescriptionExt'	nvarchar(20), "
                    + "'ModelDescription'	nvarchar(20), "
                    + "'PartDescriptionExp'	nvarchar(20), "
                    + "'UnitList'	nvarchar(20), "
                    + "'DealerNet'	nvarchar(20), "
                    + "'CustomerPercent'	nvarchar(20), "
                    + "'UnitCustomer'	nvarchar(20), "
                    + "'DealerPercent'	nvarchar(20), "
                    + "'UnitDealer'	nvarchar(20), "
                    + "'Weight'	nvarchar(20), "
                    + "'Volume'	nvarchar(20), "
                    + "'OptionCodes'	nvarchar(20), "
                    + "'OptionDescriptions'	nvarchar(20), "
                    + "'NoteName'	nvarchar(20), "
                    + "'NoteDescriptions'	nvarchar(20), "
                    + "'Taxable'	nvarchar(20), "
                    + "'Zone'	nvarchar(20), "
                    + "'ImageFileName'	nvarchar(20), "
                    + "'OK'	nvarchar(20), "
                    + "'GenericCode'	nvarchar(20), "
                    + "'TypePath'	nvarchar(20), "
                    + "'TOCIndex'	nvarchar(20), "
                    + "'EnterpriseCode'	nvarchar(20), "
                    + "'EnterpriseDescription'	nvarchar(20), "
                    + "'SpecialNumber'	nvarchar(20), "
                    + "'SifNote'	nvarchar(20), "
                    + "'ReportNote'	nvarchar(20), "
                    + "'OptionPrice' nvarchar(20)," 
                    + "'LockedListPrice' nvarchar(20),"
                    + "'OptionTableReference' nvarchar(20),"
                    + "'OptionPrompt' nvarchar(20), "
                    + "'SubOptionGroup' nvarchar(20), "
                    + "'KeyNumber'  nvarchar(20), "
                    + " PRIMARY KEY(ID) )";
                PerformCommand(sqlstring);
            }
            catch (SystemException se) {
                se.Data.Add("createCustomSifCodesTable", "createCustomSifCodesTable");
                throw se;
            }
        }

        /// <summary>
        /// Part of the CUSTOMSIFCODES upgrade: copies every row from OLD_CUSTOMSIFCODES into the
        /// freshly created table. Both lists name every column except ID and the six option
        /// columns, which the old table lacks. INSERT ... SELECT pairs the two lists by position,
        /// not by name, so their order must match entry for entry.
        /// </summary>
        public void copyCustomCodesToNewTable() {
            try {
                string sqlstring = "INSERT INTO CUSTOMSIFCODES" + "(Profile, Validation, FileTitle, DateLastSaved, TimeLastSaved, ProjectTime, NumberOFITems, Language, Currency, UnitOfMeasure, UnitOfVolume, UnitOfArea, UnitOFWeight, TotalListPrice, TotalPurchasePrice, TotalSellPrice, MFG, PartNumber, Qty, PartClass, Tag1, Tag2, Tag3, Tag4, Tag5, PartDescription, PartDescriptionExt, ModelDescription, PartDescriptionExp, UnitList, DealerNet, CustomerPercent, UnitCustomer, DealerPercent, UnitDealer, Weight, Volume, OptionCodes, OptionDescriptions, NoteName, NoteDescriptions, Taxable, Zone, ImageFileName, OK, GenericCode, TypePath, TOCIndex, EnterpriseCode, EnterpriseDescription, SpecialNumber, SifNote, ReportNote) " +
                    "SELECT " + " Profile, Validation, FileTitle,   DateLastSaved, TimeLastSaved, ProjectTime,NumberOFITems,Language, Currency, UnitOfMeasure    " +
                    ", UnitOfVolume  , UnitOfArea  , UnitOFWeight  , TotalListPrice  , TotalPurchasePrice  ,TotalSellPrice   ,MFG  ,PartNumber   " +
                    ",Qty  ,PartClass,Tag1 ,Tag2 ,Tag3 ,Tag4 ,Tag5 ,PartDescription  ,PartDescriptionExt,ModelDescription,PartDescriptionExp,UnitList,DealerNet,CustomerPercent,UnitCustomer   " +
                    ",DealerPercent    ,UnitDealer   ,Weight   ,Volume   ,OptionCodes  ,OptionDescriptions   " +
                    ",NoteName ,NoteDescriptions ,Taxable  ,Zone ,ImageFileName, OK  ,GenericCode  ,TypePath ,TOCIndex,EnterpriseCode,EnterpriseDescription,SpecialNumber,SifNote  ,ReportNote from OLD_CUSTOMSIFCODES;";
                PerformCommand(sqlstring);
            }
            catch (Exception ex) {
                ex.Data.Add("COPYCUSTOMCODES", "COPYCUSTOMCODES");
                throw ex;
            }
        }

        /// <summary>
        /// Same copy for PROJECT_MANAGEMENT: the six shared columns move across, CUSTOM stays NULL,
        /// and SQLite assigns new IDs.
        /// </summary>
        public void copyProjectManagementToNewTable() {
            try {
                string sqlstring = "INSERT INTO PROJECT_MANAGEMENT" + "(NAME, SALES_NUMBER, DEPARTMENT, PHONE, MOBILE, EMAIL) " +
                    "SELECT " + " NAME, SALES_NUMBER, DEPARTMENT, PHONE, MOBILE, EMAIL from Old_PROJECT_MANAGEMENT;";
                PerformCommand(sqlstring);
            }
            catch (Exception ex) {
                ex.Data.Add("copyProjectManagementToNewTable", "copyProjectManagementToNewTable");
                throw ex;
            }
        }

        /// <summary>
        /// Same copy for COMPANY: the thirteen shared columns move across from Old_COMPANY, CUSTOM
        /// stays NULL, and SQLite assigns new IDs.
        /// </summary>
        public void copyCompanyInfoToNewTable() {
            try {
                string sqlstring = "INSERT INTO COMPANY" + "(TYPE, CODE, COMPANY, ADDRESS1,ADDRESS2,ADDRESS3, CITY, STATE, COUNTRY, POSTALCODE, CONTACTNAME, PHONE, EMAIL)" +
                    "SELECT " + "   TYPE, CODE, COMPANY, ADDRESS1,ADDRESS2,ADDRESS3, CITY, STATE, COUNTRY, POSTALCODE, CONTACTNAME, PHONE, EMAIL" +
                    " from Old_COMPANY;";
                PerformCommand(sqlstring);
            }
            catch (Exception ex) {
                ex.Data.Add("copyCompanyInfoToNewTable", "copyCompanyInfoToNewTable");
                throw ex;
            }
        }

        /// <summary>
        /// IF EXISTS turns a missing table into a no-op rather than an error; the name is
        /// concatenated, so only plain table names work.
        /// </summary>
        public void dropTable(string in_tblName) {
            try {
                string sqlstring = "DROP TABLE IF EXISTS " + in_tblName + ";";
                PerformCommand(sqlstring);
            }
            catch (Exception ex) {
                ex.Data.Add("dropTable", "dropTable");
                throw ex;
            }
        }

        /// <summary>
        /// Adds the six option columns in place and sets fixed codes in them on every row. The
        /// whole text runs through PerformCommand as one transaction, so if any ALTER fails, for
        /// example because a column already exists, none of the changes remain.
        /// updateCUSTOMSIFCODES sets the same codes, but only on the 'ProjectSpec' profile.
        /// </summary>
        public void alterCustomSifCodesTable() {
            string sqlstring =
                "ALTER TABLE 'CUSTOMSIFCODES' ADD COLUMN 'OptionPrice' nvarchar(20); " +
                "ALTER TABLE 'CUSTOMSIFCODES' ADD COLUMN 'LockedListPrice' nvarchar(20); " +
                "ALTER TABLE 'CUSTOMSIFCODES' ADD COLUMN 'OptionTableReference' nvarchar(20); " +
                "ALTER TABLE 'CUSTOMSIFCODES' ADD COLUMN 'OptionPrompt' nvarchar(20); " +
                "ALTER TABLE 'CUSTOMSIFCODES' ADD COLUMN 'SubOptionGroup' nvarchar(20); " +
                "ALTER TABLE 'CUSTOMSIFCODES' ADD COLUMN 'KeyNumber' nvarchar(20); " +
                "UPDATE 'CUSTOMSIFCODES' SET 'OptionPrice' = 'OL'; " +
                "UPDATE 'CUSTOMSIFCODES' SET 'LockedListPrice' = 'LL'; " +
                "UPDATE 'CUSTOMSIFCODES' SET 'OptionTableReference' = 'PO';"+
                "UPDATE 'CUSTOMSIFCODES' SET 'OptionPrompt' = 'OG';"+
                "UPDATE 'CUSTOMSIFCODES' SET 'SubOptionGroup' = 'GX'; " +
                "UPDATE 'CUSTOMSIFCODES' SET 'KeyNumber' = 'KW';";
            PerformCommand(sqlstring);
        }

        /// <summary>
        /// Sets the six option columns on the 'ProjectSpec' rows only; other profiles are left
        /// untouched. In the constructor it runs right after copyCustomCodesToNewTable, while those
        /// columns are still NULL everywhere.
        /// </summary>
        private void updateCUSTOMSIFCODES() {
            try {
            string sqlstring = "UPDATE CUSTOMSIFCODES SET OptionPrice='OL',LockedListPrice='LL',OptionTableReference='PO',OptionPrompt='OG',SubOptionGroup='GX',KeyNumber='KW' WHERE ProFile='ProjectSpec';";
            PerformCommand(sqlstring);
        }
            catch (Exception ex) {
                ex.Data.Add("updateCUSTOMSIFCODES", "updateCUSTOMSIFCODES");
                throw ex;
            }
        }

        /// <summary>
        /// Renames through ALTER TABLE ... RENAME TO with both names concatenated into the SQL;
        /// renaming to a name that already exists throws, and the exception is tagged and rethrown.
        /// </summary>
        private void RenameTable(string old_tblName, string new_tblName) {
            try {
                string sqlstring = "ALTER TABLE " + old_tblName + " RENAME To " + new_tblName + ";";
                PerformCommand(sqlstring);
            }
            catch (Exception ex) {
                ex.Data.Add("RenameTable", "RenameTable");
                throw ex;
            }
        }

        /// <summary>
        /// Creates an empty database file at the given path; the tables are added afterwards by the
        /// Create methods.
        /// </summary>
        public void CreateAddressDatabase(string inputString) {
            try {
                System.Data.SQLite.SQLiteConnection.CreateFile(inputString);
            }
            catch (SystemException se) {
                se.Data.Add("CreateAddressDatabase", "CreateAddressDatabase");
                throw se;
            }
        }

        /// <summary>
        /// Creates COMPANY with the CUSTOM column the constructor's upgrade looks for. IF NOT
        /// EXISTS makes it a no-op when COMPANY already exists, so the upgrade renames the old
        /// table before calling it.
        /// </summary>
        public void CreateCompanyAddressTable() {
            try {
                string sqlstring = "CREATE TABLE IF NOT EXISTS " + " 'COMPANY'" + " ( "
                    + " 'ID'	INTEGER, "
                    + "'TYPE'	nvarchar(255)," + "'CODE'	nvarchar(80)," + "'COMPANY'	nvarchar(255),"
                    + "'ADDRESS1'	nvarchar(255)," + "'ADDRESS2'	nvarchar(255)," + "'ADDRESS3'	nvarchar(255)," + "'CITY'	nvarchar(40)," + "'STATE'	nvarchar(40)," + "'COUNTRY'	nvarchar(255)," + "'POSTALCODE'	nvarchar(20)," + "'CONTACTNAME'	nvarchar(255)," + "'PHONE'	nvarchar(40)," + "'EMAIL'	nvarchar(40)," + "'CUSTOM'	nvarchar(40), " + " PRIMARY KEY(ID) )";
                PerformCommand(sqlstring);
            }
            catch (SystemException se) {
                se.Data.Add("CreateCompanyAddressTable", "CreateCompanyAddressTable");
                throw se;
            }
        }

        /// <summary>
        /// Holds the six caption texts for the custom fields. The constructor inserts one row for a
        /// new file, and the read and update methods address rows by ID.
        /// </summary>
        public void CreateDealerCustomLabelTable() {
            try {
                string sqlstring = "CREATE TABLE IF NOT EXISTS " + " 'DEALER_CUSTOMER_LABEL'" + " ( "
                    + " 'ID'	INTEGER, "
                    + "'CUSTOMER_CUSTOM1LBL'	nvarchar(255)," + "'CUSTOMER_CUSTOM2LBL'	nvarchar(255)," + "'CUSTOMER_CUSTOM3LBL'	nvarchar(255), "
                    + "'DEALER_CUSTOM1LBL'  nvarchar(255),"
                    + "'DEALER_CUSTOM2LBL' nvarchar(255),"
                    + "'DEALER_CUSTOM3LBL' nvarchar(255)," + " PRIMARY KEY(ID) )";
                PerformCommand(sqlstring);
            }
            catch (SystemException se) {
                se.Data.Add("CreateDealerCustomLabelTable", "CreateDealerCustomLabelTable");
                throw se;
            }
        }

        /// <summary>
        /// Creates NOTES with eight note text columns and a BOOLEAN print flag, with ID as the
        /// rowid like the other tables.
        /// </summary>
        public void CreateNotesTable() {
            try {
                string sqlstring = "CREATE TABLE IF NOT EXISTS " + " 'NOTES'" + " ( "
                    + " 'ID'	INTEGER, "
                    + "'NOTES1'	nvarchar(255)," + "'NOTES2'	nvarchar(255)," + "'NOTES3'	nvarchar(255), " + "'NOTES4'	nvarchar(255)," + "'NOTES5'	nvarchar(255)," + "'NOTES6'	nvarchar(255)," + "'NOTES7'	nvarchar(255)," + "'NOTES8'	nvarchar(255), "
                    + "'PRINT' BOOLEAN, "
                    + " PRIMARY KEY(ID) )";
                PerformCommand(sqlstring);
            }
            catch (SystemException se) {
                se.Data.Add("CreateNotesTable", "CreateNotesTable");
                throw se;
            }
        }

        /// <summary>
        /// One row per note, each with its own print flag; InsertPrintNotes adds rows and
        /// ReadAllPrintNotes reads them back.
        /// </summary>
        public void CreatePrintNotesTable() {
            try {
                string sqlstring = "CREATE TABLE IF NOT EXISTS " + " 'PRINT_NOTES'" + " ( "
                    + " 'ID'	INTEGER, "
                    + "'NOTES'	nvarchar(255), "
                    + "'PRINT' BOOLEAN, "
                    + " PRIMARY KEY(ID) )";
                PerformCommand(sqlstring);
            }
            catch (SystemException se) {
                se.Data.Add("CreatePrintNotesTable", "CreatePrintNotesTable");
                throw se;
            }
        }

        /// <summary>
        /// Holds the company type names, one per row; for a new file the constructor fills it from
        /// companyTypeList.
        /// </summary>
        public void CreateCompanyTYPETable() {
            try {
                string sqlstring = "CREATE TABLE IF NOT EXISTS " + " 'COMPANYTYPE'" + " ( "
                    + " 'ID'	INTEGER, "
                    + "'TYPE'	nvarchar(80), "
                    + " PRIMARY KEY(ID) )";
                PerformCommand(sqlstring);
            }
            catch (SystemException se) {
                se.Data.Add("CreateCompanyTYPETable", "CreateCompanyTYPETable");
                throw se;
            }
        }

        /// <summary>
        /// COUNT(*) always returns exactly one row, so ExecuteScalar is not null here and
        /// Convert.ToInt32 turns the long count into an int; an empty table gives 0.
        /// </summary>
        public int CompanyTypeCount() {
            string countQuery = "SELECT COUNT(*) FROM COMPANYTYPE";
            int count = 0;
            try {
                using (SQLiteConnection conn = new SQLiteConnection(ConnectionString, true)) {
                    conn.Open();
                    using (SQLiteCommand cmd = new SQLiteCommand(countQuery, conn)) {
                        count = Convert.ToInt32(cmd.ExecuteScalar());
                    }
                }
                return count;
            }
            catch (SystemException se) {
                se.Data.Add("CompanyTypeCount", "CompanyTypeCount");
                throw se;
            }
        }

        /// <summary>
        /// Holds code and description pairs for order types; for a new file it is filled from
        /// orderTypeList.
        /// </summary>
        public void CreateOrderTYPETable() {
            try {
                string sqlstring = "CREATE TABLE IF NOT EXISTS " + " 'ORDERTYPE'" + " ( "
                    + " 'ID'	INTEGER, "
                    + "'CODE'	nvarchar(80),"
                    + "'DESCRIPTION'	nvarchar(255), "
                    + " PRIMARY KEY(ID) )";
                PerformCommand(sqlstring);
            }
            catch (SystemException se) {
                se.Data.Add("CreateOrderTYPETable", "CreateOrderTYPETable");
                throw se;
            }
        }

        /// <summary>
        /// Rebuilds COMPANYCODE as a snapshot of the distinct CODE values in COMPANY at the moment
        /// of the call; later company edits do not reach it until it is rebuilt. Both statements
        /// run in one PerformCommand transaction, so the old table comes back if the CREATE fails.
        /// CREATE TABLE AS gives the copy no primary key.
        /// </summary>
        public void CreateCODETable() {
            try {
                string sqlstring = "drop table if exists COMPANYCODE; CREATE TABLE COMPANYCODE AS SELECT DISTINCT CODE FROM COMPANY;";
                PerformCommand(sqlstring);
            }
            catch (SystemException se) {
                se.Data.Add("CreateCODETable", "CreateCODETable");
                throw se;
            }
        }

        /// <summary>
        /// Same snapshot approach for the distinct STATE values; companies without a state produce
        /// a single NULL row, since DISTINCT treats NULLs as equal.
        /// </summary>
        public void CreateSTATETable() {
            try {
                string sqlstring = "drop table if exists COMPANYSTATE; CREATE TABLE COMPANYSTATE AS SELECT DISTINCT STATE FROM COMPANY;";
                PerformCommand(sqlstring);
            }
            catch (SystemException se) {
                se.Data.Add("CreateSTATETable", "CreateSTATETable");
                throw se;
            }
        }

        /// <summary>
        /// Creates PROJECT_MANAGEMENT with the CUSTOM column the constructor checks for; used for a
        /// new file and after the old table has been renamed during an upgrade.
        /// </summary>
        public void CreatePROJECTMANAGEMENTTable() {
            try {
                string sqlstring = "CREATE TABLE IF NOT EXISTS " + " 'PROJECT_MANAGEMENT'" + " ( "
                    + " 'ID'	INTEGER, "
                    + "  'NAME'	nvarchar(255)," + "'SALES_NUMBER'	nvarchar(80)," + "'DEPARTMENT'	nvarchar(255), "
                    + "'PHONE'	nvarchar(40)," + "'MOBILE'	nvarchar(40),"
                    + "'EMAIL'	nvarchar(80),"
                    + "'CUSTOM'	nvarchar(80), "
                    + " PRIMARY KEY(ID) )";
                PerformCommand(sqlstring);
            }
            catch (SystemException se) {
                se.Data.Add("CreatePROJECTMANAGEMENTTable", "CreatePROJECTMANAGEMENTTable");
                throw se;
            }
        }

        /// <summary>
        /// Tax rows with REAL rate and amount and a BOOLEAN include flag; DESCRIPTION is the key
        /// UpdateTaxInfo matches on.
        /// </summary>
        public void CreateTaxTable() {
            try {
                string sqlstring = "CREATE TABLE IF NOT EXISTS " + " 'TAX'" + " ( "
                    + " 'ID'	INTEGER, "
                    + " 'DESCRIPTION'	nvarchar(255),"
                    + "'TAX_RATE' DOUBLE,"
                    + "'APPLY_TO'	nvarchar(50), "
                    + " 'INCLUDE_TAX' BOOLEAN, "
                    + " 'TAX_AMOUNT'	DOUBLE, "
                    + " PRIMARY KEY(ID) )";
                PerformCommand(sqlstring);
            }
            catch (SystemException se) {
                se.Data.Add("CreateTaxTable", "CreateTaxTable");
                throw se;
            }
        }

        /// <summary>
        /// The constructor also calls this for existing files that lack the table; IF NOT EXISTS
        /// makes a second call a no-op.
        /// </summary>
        public void CreateAdditonalChargeTable() {
            try {
                string sqlstring = "CREATE TABLE IF NOT EXISTS " + " 'ADDITIONAL_CHARGE'" + " ( "
                    + " 'ID'	INTEGER, "
                    + "'DESCRIPTION'	nvarchar(255), "
                    + "'PERCENTAGE'	DOUBLE, "
                    + "'ENT_CODE' nvarchar(255)," 
                    + "'CAT_CODE' nvarchar(255)," 
                    + "'PERCENTAGE_OF'	nvarchar(50),"
                    + "'CHOICE_OF'	nvarchar(50), "
                    + "'BILL_TO'	nvarchar(50), "
                    + "'AMOUNT'	DOUBLE, "
                    + "'TAXABLE' BOOLEAN, "
                    + "'INCLUDECHARGE' BOOLEAN,"
                    + "'CHARGE_AMOUNT'	DOUBLE, "
                    + " PRIMARY KEY(ID) )";
                PerformCommand(sqlstring);
            }
            catch (SystemException se) {
                se.Data.Add("CreateAdditonalChargeTable", "CreateAdditonalChargeTable");
                throw se;
            }
        }

        /// <summary>
        /// Inserts one charge row and returns its new ID from PerformCommand. There is no local
        /// catch, so a failure carries only PerformCommand's tag.
        /// </summary>
        public int InsertAdditionalCharges(AdditionalChargeInformation AddCharge) {
            SQLiteCommand command = new SQLiteCommand("INSERT INTO ADDITIONAL_CHARGE " + "( 'DESCRIPTION'	," +
                "'PERCENTAGE'," 
                +  "'ENT_CODE', "
                +  "'CAT_CODE', "
                + "'PERCENTAGE_OF'," +
                "'CHOICE_OF', 'BILL_TO', 'AMOUNT', 'TAXABLE', 'INCLUDECHARGE', 'CHARGE_AMOUNT' ) " + "VALUES " +
                " ( @description, @percentage,@enterprise, @catalogue,@applyTo,@choiceOf,@billTo,@amount,@taxable, @includecharge,@chargeAmount ); ");
            command.Parameters.AddWithValue("@description", AddCharge.Description);
            command.Parameters.AddWithValue("@percentage", AddCharge.Percentage);
            command.Parameters.AddWithValue("@enterprise", AddCharge.EnterpriseCode);
            command.Parameters.AddWithValue("@catalogue", AddCharge.CatalogueCode);
            // The parameter named @applyTo carries PercentageOf into PERCENTAGE_OF. Values bind to
            // parameters by name, but the VALUES order must still follow the column list position
            // by position.
            command.Parameters.AddWithValue("@applyTo", AddCharge.PercentageOf);
            command.Parameters.AddWithValue("@choiceOf", AddCharge.ChoiceOf);
            command.Parameters.AddWithValue("@billTo", AddCharge.BillTo);
            command.Parameters.AddWithValue("@amount", AddCharge.Amount);
            command.Parameters.AddWithValue("@taxable", AddCharge.Taxable);
            command.Parameters.AddWithValue("@includecharge", AddCharge.IncludeCharge);
            command.Parameters.AddWithValue("@chargeAmount", AddCharge.ChargeAmount);
            return (int)PerformCommand(command);
        }

        /// <summary>
        /// Updates every TAX row whose DESCRIPTION equals the given text: rate, apply-to and
        /// include flag are replaced and TAX_AMOUNT is reset to 0. A description that matches no
        /// row changes nothing and raises no error.
        /// </summary>
        public void UpdateTaxInfo(string in_Description, double in_Rate, string in_Apply, bool in_Include) {
            try {
                using (SQLiteConnection conn = new SQLiteConnection(ConnectionString, true)) {
                    conn.Open();
                    // DESCRIPTION is both the match key and a SET target with the same @Descr
                    // value, so the description itself never changes here.
                    using (SQLiteCommand cmd = new SQLiteCommand("UPDATE TAX SET DESCRIPTION =@Descr, TAX_RATE=@taxRate, APPLY_TO=@applyTo, INCLUDE_TAX =@include, TAX_AMOUNT=@taxAmnt  WHERE DESCRIPTION = @Descr", conn)) {
                        cmd.Parameters.AddWithValue("@Descr", in_Description);
                        cmd.Parameters.AddWithValue("@taxRate", in_Rate);
                        cmd.Parameters.AddWithValue("@applyTo", in_Apply);
                        cmd.Parameters.AddWithValue("@include", in_Include);
                        cmd.Parameters.AddWithValue("@taxAmnt", 0d);
                        cmd.ExecuteNonQuery();
                    }
                }
            }
            catch (SystemException se) {
                // Rethrown without adding a tag.
                throw se;
            }
        }

        /// <summary>
        /// Reads every ADDITIONAL_CHARGE row into a list. An empty conn means this instance's
        /// database; any other connection string reads the same table from that database instead.
        /// </summary>
        public List<AdditionalChargeInformation> GetAdditionalChargeData(string conn = "") {
            List<AdditionalChargeInformation> addCharges = new List<AdditionalChargeInformation>();

            string connString = conn;
            if (connString == "") {
                connString = ConnectionString;
            }
            try {
                using (SQLiteConnection connection = new SQLiteConnection(connString, true)) {
                    connection.Open();
                    using (SQLiteCommand command = new SQLiteCommand("select * from ADDITIONAL_CHARGE", connection)) {
                        using (SQLiteDataReader reader = command.ExecuteReader()) {
                            if (reader != null) {
                                while (reader.Read()) {
                                    AdditionalChargeInformation addCharge = new AdditionalChargeInformation();
                                    addCharge.id = int.Parse(reader["ID"].ToString());
                                    addCharge.Description = reader["DESCRIPTION"].ToString();
                                    addCharge.Percentage = Convert.ToDouble(reader["PERCENTAGE"].ToString());
                                    addCharge.EnterpriseCode = reader["ENT_CODE"].ToString();
                                    addCharge.CatalogueCode = reader["CAT_CODE"].ToString();
                                    addCharge.PercentageOf = reader["PERCENTAGE_OF"].ToString();
                                    addCharge.ChoiceOf = reader["CHOICE_OF"].ToString();
                                    addCharge.BillTo = reader["BILL_TO"].ToString();
                                    addCharge.Amount = Convert.ToDouble(reader["AMOUNT"].ToString());
                                    // The direct bool cast depends on the provider returning a
                                    // bool for the BOOLEAN columns; a NULL there arrives as DBNull
                                    // and the cast throws InvalidCastException.
                                    addCharge.Taxable = (bool)reader["TAXABLE"];
                                    addCharge.IncludeCharge = (bool)reader["INCLUDECHARGE"];
                                    addCharge.ChargeAmount = Convert.ToDouble(reader["CHARGE_AMOUNT"].ToString());

                                    addCharges.Add(addCharge);
                                }
                            }
                            reader.Close();
                        }
                    }
                }
                return addCharges;
            }
            catch (SystemException se) {
                se.Data.Add("GetAdditionalChargeData", "GetAdditionalChargeData");
                throw se;
            }
        }

        /// <summary>
        /// Inserts one tax row and returns its ID. The -1 start value is never returned, because a
        /// failed PerformCommand throws before the assignment.
        /// </summary>
        public int InsertAddedTax(TaxInformation sTax) {
            int status = -1;
            try {
                SQLiteCommand command = new SQLiteCommand("INSERT INTO TAX " + "(  'DESCRIPTION','TAX_RATE', 'APPLY_TO', 'INCLUDE_TAX', 'TAX_AMOUNT' ) " + "VALUES " +
                    " (  @description, @taxRate,@applyTo, @includeTax, @amount); ");
                command.Parameters.AddWithValue("@description", sTax.Description);
                command.Parameters.AddWithValue("@taxRate", sTax.TaxRate);
                command.Parameters.AddWithValue("@applyTo", sTax.ApplyTo);
                command.Parameters.AddWithValue("@includeTax", sTax.includeTax);
                command.Parameters.AddWithValue("@amount", sTax.TaxAmount);
                status = (int)PerformCommand(command);
            }
            catch (Exception ex) {
                ex.Data.Add("InsertAddedTax", "InsertAddedTax");
                throw ex;

            }
            return status;
        }

        /// <summary>
        /// Reads every TAX row; the optional connection string works as in GetAdditionalChargeData,
        /// and NULLs in TAX_RATE, TAX_AMOUNT or INCLUDE_TAX throw in the same way.
        /// </summary>
        public List<TaxInformation> GetTaxData(string conn = "") {
            List<TaxInformation> taxes = new List<TaxInformation>();

            string connString = conn;
            if (connString == "") {
                connString = ConnectionString;
            }
            try {
                using (SQLiteConnection connection = new SQLiteConnection(connString, true)) {
                    connection.Open();
                    using (SQLiteCommand command = new SQLiteCommand("select * from TAX", connection)) {
                        using (SQLiteDataReader reader = command.ExecuteReader()) {
                            if (reader != null) {
                                while (reader.Read()) {
                                    TaxInformation tax = new TaxInformation();
                                    tax.id = int.Parse(reader["ID"].ToString());
                                    tax.Description = reader["DESCRIPTION"].ToString();
                                    tax.TaxRate = Convert.ToDouble(reader["TAX_RATE"].ToString());
                                    tax.ApplyTo = reader["APPLY_TO"].ToString();
                                    tax.includeTax = (bool)reader["INCLUDE_TAX"];
                                    tax.TaxAmount = Convert.ToDouble(reader["TAX_AMOUNT"].ToString());

                                    taxes.Add(tax);
                                }
                            }
                            reader.Close();
                        }
                    }
                }
                return taxes;
            }
            catch (SystemException se) {
                se.Data.Add("GetTaxData", "GetTaxData");
                throw se;
            }
        }

        /// <summary>
        /// Deletes every row of the named table in autocommit mode rather than through
        /// PerformCommand. The name is concatenated into the SQL, so only plain table names work;
        /// DeleteAllDataFromTable does the same with a different tag.
        /// </summary>
        public void DeleteAllFromTable(string tbl) {
            try
            {
                using (SQLiteConnection conn = new SQLiteConnection(ConnectionString, true))
                {
                    conn.Open();
                    using (SQLiteCommand cmd = new SQLiteCommand("DELETE FROM " + tbl, conn))
                    {
                        cmd.ExecuteNonQuery();
                    }
                }
            }
            catch (SystemException se)
            {
                se.Data.Add("DeleteAllFromTable", "DeleteAllFromTable");
                throw se;
            }
        }

        /// <summary>
        /// Inserts one project-management contact, including CUSTOM, and returns the new ID from
        /// PerformCommand; the initial 1 is replaced or the call throws.
        /// </summary>
        public int InsertProjectInfoManagementSQLite(ProjectManagement in_PrjManagement)
        {
            int status =1;
            try {
                SQLiteCommand command = new SQLiteCommand("INSERT INTO PROJECT_MANAGEMENT" +
                        "('NAME', 'SALES_NUMBER', 'DEPARTMENT', 'PHONE', 'MOBILE', 'EMAIL','CUSTOM') " + "VALUES " +
                        "(@_NAME,  @_SALES_NUMBER,  @_DEPARTMENT,  @_PHONE,  @_MOBILE,  @_EMAIL, @_CUSTOM); ");

                command.Parameters.AddWithValue("@_NAME", in_PrjManagement.Name);
                command.Parameters.AddWithValue("@_SALES_NUMBER", in_PrjManagement.SalesNumber);
                command.Parameters.AddWithValue("@_DEPARTMENT", in_PrjManagement.Department);
                command.Parameters.AddWithValue("@_PHONE", in_PrjManagement.Phone);

                command.Parameters.AddWithValue("@_MOBILE", in_PrjManagement.Mobile);
                command.Parameters.AddWithValue("@_EMAIL", in_PrjManagement.Email);
                command.Parameters.AddWithValue("@_CUSTOM", in_PrjManagement.Custom);
                status = (int)PerformCommand(command);
            }
            catch (Exception ex) {
            ex.Data.Add("InsertProjectInfoManagement", "InsertProjectInfoManagement");
            throw ex;
        }
            return status;
        }

        /// <summary>
        /// Deletes every row whose NAME, SALES_NUMBER and DEPARTMENT all equal the arguments, so
        /// duplicates go together. A null argument binds NULL, which equals nothing, so then no row
        /// is removed. There is no local catch.
        /// </summary>
        public void DeleteProjectManagementData(string Name, string SalesNumber, string Department) {
            SQLiteCommand cmd = new SQLiteCommand("DELETE FROM PROJECT_MANAGEMENT WHERE Name = @name and SALES_NUMBER = @salesnumber and DEPARTMENT = @department");
            cmd.Parameters.AddWithValue("@name", Name);
            cmd.Parameters.AddWithValue("@salesnumber", SalesNumber);
            cmd.Parameters.AddWithValue("@department", Department);
            PerformCommand(cmd);
        }

        /// <summary>
        /// Overwrites every data column of the row with the given ID; an ID with no row changes
        /// nothing.
        /// </summary>
        public void UpdateProjectManagement(int id, ProjectManagement in_PrjManagement) {
            try {
                using (SQLiteConnection conn = new SQLiteConnection(ConnectionString, true)) {
                    conn.Open();
                    using (SQLiteCommand cmd = new SQLiteCommand("UPDATE PROJECT_MANAGEMENT SET NAME=@name,SALES_NUMBER=@salesnum, DEPARTMENT=@department, PHONE=@phone,MOBILE=@mobile,EMAIL=@email,CUSTOM=@custom  WHERE ID=@Id", conn)) {
                        cmd.Parameters.AddWithValue("@Id", id);
                        cmd.Parameters.AddWithValue("@name", in_PrjManagement.Name);
                        cmd.Parameters.AddWithValue("@salesnum", in_PrjManagement.SalesNumber);
                        cmd.Parameters.AddWithValue("@department", in_PrjManagement.Department);
                        cmd.Parameters.AddWithValue("@phone", in_PrjManagement.Phone);
                        cmd.Parameters.AddWithValue("@mobile", in_PrjManagement.Mobile);
                        cmd.Parameters.AddWithValue("@email", in_PrjManagement.Email);
                        cmd.Parameters.AddWithValue("@custom", in_PrjManagement.Custom);
                        cmd.ExecuteNonQuery();
                    }
                }
            }
            catch (SystemException se) {
                se.Data.Add("UpdateProjectManagement", "UpdateProjectManagement");
                throw se;
            }
        }

        /// <summary>
        /// Returns one ProjectManagement per row whose NAME equals the argument exactly; no match
        /// gives an empty list.
        /// </summary>
        public List<ProjectManagement> GetSalesInfoByName(
            string name) {
            List<ProjectManagement> sales = new List<ProjectManagement>();
            try {
                using (SQLiteConnection connection = new SQLiteConnection(ConnectionString, true)) {
                    connection.Open();
                    SQLiteCommand command = new SQLiteCommand("select * from PROJECT_MANAGEMENT WHERE NAME=@name;", connection);
                    command.Parameters.AddWithValue("@name", name);
                    SQLiteDataReader reader = command.ExecuteReader();
                    while (reader.Read()) {
                        ProjectManagement prjManagement = new ProjectManagement();
                        prjManagement.id = int.Parse(reader["ID"].ToString());
                        prjManagement.Name = reader["NAME"].ToString();
                        prjManagement.SalesNumber = reader["SALES_NUMBER"].ToString();
                        prjManagement.Department = reader["DEPARTMENT"].ToString();
                        prjManagement.Phone = reader["PHONE"].ToString();
                        prjManagement.Mobile = reader["MOBILE"].ToString();
                        prjManagement.Email = reader["EMAIL"].ToString();
                        prjManagement.Custom = reader["CUSTOM"].ToString();
                        sales.Add(prjManagement);
                    }
                    reader.Close();
                }
                return sales;
            }
            catch (SystemException se) {
                se.Data.Add("GetSalesInfoName", "GetSalesInfoName");
                throw se;
            }
        }

        /// <summary>
        /// Runs the same query as GetSalesInfoByName but fills a single object, so each matching
        /// row overwrites the previous one and the last row read wins. With no match the freshly
        /// constructed object is returned unchanged.
        /// </summary>
        public ProjectManagement GetSalesInfoName(
            string name) {
            ProjectManagement prjManagement = new ProjectManagement();
            try {
                using (SQLiteConnection connection = new SQLiteConnection(ConnectionString, true)) {
                    connection.Open();
                    SQLiteCommand command = new SQLiteCommand("select * from PROJECT_MANAGEMENT WHERE NAME=@name;", connection);
                    command.Parameters.AddWithValue("@name", name);
                    SQLiteDataReader reader = command.ExecuteReader();
                    // Each pass assigns all eight fields, so nothing from an earlier row survives
                    // into the result.
                    while (reader.Read()) {
                        prjManagement.id = int.Parse(reader["ID"].ToString());
                        prjManagement.Name = reader["NAME"].ToString();
                        prjManagement.SalesNumber = reader["SALES_NUMBER"].ToString();
                        prjManagement.Department = reader["DEPARTMENT"].ToString();
                        prjManagement.Phone = reader["PHONE"].ToString();
                        prjManagement.Mobile = reader["MOBILE"].ToString();
                        prjManagement.Email = reader["EMAIL"].ToString();
                        prjManagement.Custom = reader["CUSTOM"].ToString();
                    }
                    reader.Close();
                }
                return prjManagement;
            }
            catch (SystemException se) {
                se.Data.Add("GetSalesInfoName", "GetSalesInfoName");
                throw se;
            }
        }

        /// <summary>
        /// String form of PerformCommand. Like the SQLiteCommand overload, it rolls back and
        /// rethrows on failure. It returns LastInsertRowId when the text contains "INSERT",
        /// otherwise 0. The text may hold several statements separated by ';', and all of them run
        /// in one transaction.
        /// </summary>
        public long PerformCommand(string commandString) {
            // The -1 is never returned: a normal run sets a rowid or 0, and a failure throws.
            long storedRowNum = -1;
            try {
                using (SQLiteConnection connection = new SQLiteConnection(ConnectionString, true)) {
                    connection.Open();
                    // The transaction makes the whole text, which may hold several statements,
                    // commit or roll back as one unit.
                    SQLiteTransaction t = connection.BeginTransaction(IsolationLevel.ReadCommitted);
                    SQLiteCommand command = connection.CreateCommand();
                    try {
                        command.CommandText = commandString;
                        command.ExecuteNonQuery();
                        t.Commit();

                        // The test is case-sensitive and matches anywhere in the text: "INSERT
                        // INTO X" yields the rowid, "insert into x" yields 0. Reading
                        // LastInsertRowId after Commit works because it belongs to the connection,
                        // and for a multi-row INSERT ... SELECT it is the last row inserted.
                        if (commandString.Contains("INSERT")) {
                            storedRowNum = connection.LastInsertRowId;
                        }
                        else {
                            storedRowNum = 0;
                        }
                        connection.Close();
                    }
                    catch (Exception ex) {
                        // Undoes everything the text did before rethrowing, so a multi-statement
                        // text such as CreateCODETable's drop and create leaves the database as it
                        // was.
                        t.Rollback();
                        throw ex;
                    }
                    finally {
                        connection.Close();
                        command.Dispose();
                        t.Dispose();
                    }
                    return storedRowNum;
                }
            }
            catch (SystemException se) {
                // Only SystemException is caught here; SQLite errors derive from it, so they pick
                // up the tag on the way out.
                se.Data.Add("PerformCommand", "PerformCommand");
                throw se;
            }
        }

        /// <summary>
        /// Same as DeleteAllFromTable apart from the tag; DeleteAllPrintNotes goes through this
        /// one.
        /// </summary>
        public void DeleteAllDataFromTable(string dTable)
        {
            try
            {
                using (SQLiteConnection conn = new SQLiteConnection(ConnectionString, true))
                {
                    conn.Open();
                    using (SQLiteCommand cmd = new SQLiteCommand("DELETE FROM " + dTable, conn))
                    {
                        cmd.ExecuteNonQuery();
                    }
                }
            }
            catch (SystemException se)
            {
                se.Data.Add("DeleteAllDataFromTable", "DeleteAllDataFromTable");
                throw se;
            }
        }

        /// <summary>
        /// Leaves PRINT_NOTES empty, ready for a fresh set of InsertPrintNotes calls.
        /// </summary>
        public void DeleteAllPrintNotes() {
            DeleteAllDataFromTable("PRINT_NOTES");
        }

        /// <summary>
        /// Runs a command that was prepared without a connection, on a fresh connection inside its
        /// own transaction. It returns the new rowid when the text contains "INSERT", 0 for other
        /// statements, and -1 when the input is null. On failure the transaction is rolled back and
        /// the error is rethrown.
        /// </summary>
        public long PerformCommand(SQLiteCommand inputCommand) {
            // Callers build the command without a connection; only its text and parameters are
            // used, and inputCommand itself is neither executed nor disposed here.
            long storedRowNum = -1;
            if (inputCommand == null) {
                return storedRowNum;
            }
            try {
                using (SQLiteConnection connection = new SQLiteConnection(ConnectionString, true)) {
                    connection.Open();
                    // One transaction per call, so each insert or update commits on its own.
                    SQLiteTransaction t = connection.BeginTransaction(IsolationLevel.ReadCommitted);
                    SQLiteCommand command = connection.CreateCommand();
                    try {
                        command.CommandText = inputCommand.CommandText;

                        // Each parameter is cloned into the new command, which leaves the caller's
                        // collection unchanged. Cast<ICloneable> throws for a parameter that is
                        // not cloneable, and a clone that is not a SQLiteParameter is dropped by
                        // the filter.
                        var parameters = inputCommand.Parameters.Cast<ICloneable>().Select(x => x.Clone() as SQLiteParameter).Where(x => x != null).ToArray();
                        command.Parameters.AddRange(parameters);
                        command.ExecuteNonQuery();
                        t.Commit();

                        // Same case-sensitive "INSERT" test as the string overload, applied to the
                        // copied text.
                        if (command.CommandText.Contains("INSERT")) {
                            storedRowNum = connection.LastInsertRowId;
                        }
                        else {
                            storedRowNum = 0;
                        }
                        connection.Close();
                    }
                    catch (Exception ex) {
                        t.Rollback();
                        throw ex;
                    }
                    finally {
                        command.Dispose();
                        t.Dispose();
                        connection.Close();
                    }
                    return storedRowNum;
                }
            }
            catch (SystemException se) {
                se.Data.Add("PerformCommand", "PerformCommand");
                throw se;
            }
        }

        /// <summary>
        /// A null or empty type is not inserted and -1 comes back; otherwise the new ID is
        /// returned. Duplicates are not checked, so the same name can be stored twice.
        /// </summary>
        public int InsertCompanyType(string sType) {
            int status = -1;
            if (!string.IsNullOrEmpty(sType)) {
                SQLiteCommand command = new SQLiteCommand("INSERT INTO COMPANYTYPE " + "('TYPE') " + "VALUES " + " ( @type ); ");
                command.Parameters.AddWithValue("@type", sType);
                status = (int)PerformCommand(command);
            }
            return status;
        }

        public int InsertOrderType(orderType sType) {
            SQLiteCommand command = new SQLiteCommand("INSERT INTO ORDERTYPE " + "('CODE', 'DESCRIPTION') " + "VALUES " + " ( @type, @description ); ");
            command.Parameters.AddWithValue("@type", sType.code);
            command.Parameters.AddWithValue("@description", sType.description);
            return (int)PerformCommand(command);
        }

        /// <summary>
        /// Appends one note with its print flag and returns the new ID.
        /// </summary>
        public int InsertPrintNotes(PrintNotes sNotes) {
            SQLiteCommand command = new SQLiteCommand("INSERT INTO PRINT_NOTES " + "('NOTES', 'PRINT') " + "VALUES " +
                " ( @notes,@print); ");
            command.Parameters.AddWithValue("@notes", sNotes.Notes);
            command.Parameters.AddWithValue("@print", sNotes.Print);
            return (int)PerformCommand(command);
        }

        /// <summary>
        /// Reads a comma-separated file into a DataTable of strings: the first line names the
        /// columns and each later line becomes a row. Lines are split at every comma, including
        /// commas inside quotes, so a quoted "a,b" becomes two fields.
        /// </summary>
        public static DataTable ConvertCSVtoDataTable(string strFilePath) {
            DataTable dt = new DataTable();
            try {
                using (StreamReader sr = new StreamReader(strFilePath)) {
                    // An empty file makes ReadLine return null, so Split throws a
                    // NullReferenceException, which the catch below tags and rethrows. A repeated
                    // header name makes Columns.Add throw as well.
                    string[] headers = sr.ReadLine().Split(',');
                    foreach (string header in headers) {
                        dt.Columns.Add(header);
                    }
                    // EndOfStream is checked before each read, so a last line without a trailing
                    // newline is still imported.
                    while (!sr.EndOfStream) {
                        string[] rows = sr.ReadLine().Split(',');
                        DataRow dr = dt.NewRow();
                        // The loop runs over the header count, not the line's field count. With
                        // headers "TYPE,CODE", the line "Customer,C1,extra" stores "Customer" and
                        // "C1" and drops "extra", while the line "Customer" alone throws
                        // IndexOutOfRangeException at i = 1.
                        for (int i = 0; i < headers.Length; i++) {
                            dr[i] = rows[i];
                        }
                        dt.Rows.Add(dr);
                    }
                }
            }
            catch (Exception ex) {
                ex.Data.Add("ConvertCSVtoDataTable", "ConvertCSVtoDataTable");
                throw ex;
            }
            return dt;
        }

        /// <summary>
        /// Imports companies from a CSV file: each row maps the known column names onto a
        /// CompanyInformation, a missing column becomes "", and every record is inserted in its own
        /// transaction. Returns Yes when at least one row was inserted, None for a file with no
        /// data rows or for any failure; rows inserted before a failure stay in the database.
        /// </summary>
        public DialogResult ImportCompanyAddressCSV(string csvFile) {
            try {
                DataTable dt = ConvertCSVtoDataTable(csvFile);
                List<CompanyInformation> cmpyAddress = new List<CompanyInformation>();
                DataColumnCollection columns = dt.Columns;
                for (int row = 0; row < dt.Rows.Count; row++) {
                    CompanyInformation cmpInfo = new CompanyInformation();
                    // Lookup is by header name, so columns may appear in any order and unknown
                    // headers are ignored; headers are not trimmed, so " CODE" with a leading
                    // space does not count as CODE.
                    cmpInfo.Type = columns.Contains("TYPE") ? dt.Rows[row]["TYPE"].ToString() : "";
                    cmpInfo.Code = columns.Contains("CODE") ? dt.Rows[row]["CODE"].ToString() : "";
                    cmpInfo.Company = columns.Contains("COMPANY") ? dt.Rows[row]["COMPANY"].ToString() : "";
                    cmpInfo.Address1 = columns.Contains("ADDRESS1") ? dt.Rows[row]["ADDRESS1"].ToString() : "";
                    cmpInfo.Address2 = columns.Contains("ADDRESS2") ? dt.Rows[row]["ADDRESS2"].ToString() : "";
                    cmpInfo.Address3 = columns.Contains("ADDRESS3") ? dt.Rows[row]["ADDRESS3"].ToString() : "";
                    cmpInfo.City = columns.Contains("CITY") ? dt.Rows[row]["CITY"].ToString() : "";
                    cmpInfo.State = columns.Contains("STATE") ? dt.Rows[row]["STATE"].ToString() : "";
                    cmpInfo.Country = columns.Contains("COUNTRY") ? dt.Rows[row]["COUNTRY"].ToString() : "";
                    cmpInfo.PostalCode = columns.Contains("POSTALCODE") ? dt.Rows[row]["POSTALCODE"].ToString() : "";
                    cmpInfo.ContactName = columns.Contains("CONTACTNAME") ? dt.Rows[row]["CONTACTNAME"].ToString() : "";
                    cmpInfo.Phone = columns.Contains("PHONE") ? dt.Rows[row]["PHONE"].ToString() : "";
                    cmpInfo.Email = columns.Contains("EMAIL") ? dt.Rows[row]["EMAIL"].ToString() : "";
                    cmpInfo.Custom = columns.Contains("CUSTOM") ? dt.Rows[row]["CUSTOM"].ToString() : "";
                    cmpyAddress.Add(cmpInfo);
                }
                // A file with a header line but no data rows returns None without touching the
                // database.
                if (cmpyAddress.Count > 0) {
                    foreach (var address in cmpyAddress) {
                        // Each insert commits on its own and returns the new row ID, which is
                        // stored back on the record.
                        address.ID = InsertCompanyAddressSQLite(address);
                    }
                    return DialogResult.Yes;
                }
                return DialogResult.None;
            }
            catch (Exception ex) {
                ex.Data.Add("ImportCompanyAddressCSV", "ImportCompanyAddressCSV");
                // The tagged exception is not rethrown; the caller sees only None.
                return DialogResult.None;
            }
        }

        /// <summary>
        /// Copies every COMPANY row from another database, named by its connection string, into
        /// this one. Each record gets a new ID here and no duplicate check is made, so importing
        /// the same source twice stores each company twice. Errors are not caught here and
        /// propagate to the caller.
        /// </summary>
        public DialogResult ImportCompanyAddressTable(string in_connection) {
            List<CompanyInformation> cmpyAddress = GetAllCompanyInfo(in_connection);
            if (cmpyAddress.Count > 0) {
                foreach (var address in cmpyAddress) {
                    address.ID = InsertCompanyAddressSQLite(address);
                }
                return DialogResult.Yes;
            }
            return DialogResult.None;
        }

        /// <summary>
        /// Imports companies from a text file of key=value lines. A "Company" key starts a new
        /// record and the following keys fill it until the next "Company"; "[Company]" lines, blank
        /// lines and lines without '=' are skipped and unknown keys are ignored. Returns Yes after
        /// inserting at least one record, and None for a missing file, a file without records, or
        /// any failure.
        /// </summary>
        public DialogResult ImportPSCIF(string psCIFName, ToolStripProgressBar progressbar = null) {
            if (File.Exists(psCIFName)) {
                StreamReader sr = null;
                try {
                    sr = new StreamReader(psCIFName);
                    string line;
                    string lhs = "";
                    string rhs = "";
                    // Index of the record being filled, -1 until the first "Company" key. A known
                    // key met before that indexes position -1, throws ArgumentOutOfRangeException,
                    // and the import ends with None before anything is inserted.
                    int count = -1;
                    List<CompanyInformation> cmpyInfo = new List<CompanyInformation>();
                    while (sr.Peek() != -1) {
                        // Trimming lets indented keys match, but spaces around '=' are kept: "Code
                        // = X" gives the key "Code " and the value " X", and that key matches no
                        // case.
                        line = sr.ReadLine().Trim();
                        if (line.Length > 0 && line != "[Company]" && line.Contains("=")) {
                            // Splits at the first '=', so later ones stay in the value:
                            // "Email=a=b" gives the key "Email" and the value "a=b".
                            int p = line.IndexOf("=");
                            lhs = line.Substring(0, p);
                            // The insert uses parameters, so the value is stored as written.
                            rhs = line.Substring(p + 1);
                            switch (lhs) {
                                // Only this key creates a record; it is appended and count moves
                                // to it, so later keys land on the newest company.
                                case "Company":
                                    CompanyInformation compInfo = new CompanyInformation();
                                    cmpyInfo.Add(compInfo);
                                    count++;
                                    // compInfo and cmpyInfo[count] are the same object here.
                                    cmpyInfo[count].Company = rhs;
                                    break;
                                case "Code":
                                    cmpyInfo[count].Code = rhs;
                                    break;

                                case "City":
                                    cmpyInfo[count].City = rhs;
                                    break;

                                case "State":
                                    cmpyInfo[count].State = rhs;
                                    break;

                                case "Address1":
                                    cmpyInfo[count].Address1 = rhs;
                                    break;

                                case "Address2":
                                    cmpyInfo[count].Address2 = rhs;
                                    break;

                                case "Address3":
                                    cmpyInfo[count].Address3 = rhs;
                                    break;

                                // The file's "Zip" key fills PostalCode and "Name" fills
                                // ContactName; the other keys map to properties of the same name,
                                // and all keys are matched case-sensitively.
                                case "Zip":
                                    cmpyInfo[count].PostalCode = rhs;
                                    break;

                                case "Country":
                                    cmpyInfo[count].Country = rhs;
                                    break;

                                case "Name":
                                    cmpyInfo[count].ContactName = rhs;
                                    break;

                                case "Phone":
                                    cmpyInfo[count].Phone = rhs;
                                    break;

                                case "Email":
                                    cmpyInfo[count].Email = rhs;
                                    break;

                                case "Custom":
                                    cmpyInfo[count].Custom = rhs;
                                    break;

                                default:
                                    break;
                            }
                        }
                    }

                    // Records are inserted one by one in file order, each in its own transaction;
                    // a failure partway is caught below, so earlier companies stay stored while
                    // the method returns None.
                    if (cmpyInfo.Count > 0) {
                        foreach (var item in cmpyInfo) {
                            item.ID = InsertCompanyAddressSQLite(item);
                        }
                        return DialogResult.Yes;
                    }
                    return DialogResult.None;
                }
                catch (Exception ex) {
                    ex.Data.Add("ImportPSCIF", "ImportPSCIF");
                    return DialogResult.None;
                }
                finally {
                    // Closes the reader on every path, including the returns inside the try and
                    // the catch.
                    if (sr != null) {
                        sr.Close();
                    }
                }
            }
            // Reached only when the file does not exist.
            return DialogResult.None;
        }

        /// <summary>
        /// Same insert as InsertCompanyAddressSQLite. The return value is the new row ID; a failed
        /// insert throws.
        /// </summary>
        public int InsertCompanyAddress(CompanyInformation in_company) {
            // Placeholder; a successful insert overwrites it with the new ID and a failed one
            // throws.
            int status =1;
            try {
                SQLiteCommand command = new SQLiteCommand("INSERT INTO COMPANY " +
                        "(  'TYPE','CODE',  'COMPANY', 'ADDRESS1', 'ADDRESS2','ADDRESS3','CITY', 'STATE', 'COUNTRY', 'POSTALCODE', 'CONTACTNAME', 'PHONE', " +
                        "'EMAIL','CUSTOM' )" + "VALUES " +
                        "(@type, @code,  @company, @address1,@address2,@address3, @city, @state, @country, @postalcode, @contactname, @phone, @email, @custom); ");
                command.Parameters.AddWithValue("@type", in_company.Type);
                command.Parameters.AddWithValue("@code", in_company.Code);
                command.Parameters.AddWithValue("@company", in_company.Company);
                command.Parameters.AddWithValue("@address1", in_company.Address1);
                command.Parameters.AddWithValue("@address2", in_company.Address2);
                command.Parameters.AddWithValue("@address3", in_company.Address3);
                command.Parameters.AddWithValue("@city", in_company.City);
                command.Parameters.AddWithValue("@state", in_company.State);
                command.Parameters.AddWithValue("@country", in_company.Country);
                command.Parameters.AddWithValue("@postalcode", in_company.PostalCode);
                command.Parameters.AddWithValue("@contactname", in_company.ContactName);
                command.Parameters.AddWithValue("@phone", in_company.Phone);
                command.Parameters.AddWithValue("@email", in_company.Email);
                command.Parameters.AddWithValue("@custom", in_company.Custom);
                status = (int)PerformCommand(command);
            }
            catch (SystemException se) {
                se.Data.Add("InsertCompanyAddress", "InsertCompanyAddress");
                throw se;
            }
            return status;
        }

        /// <summary>
        /// Returns the new row ID, which the import methods write back to the record's ID. A failed
        /// insert throws, because PerformCommand rethrows.
        /// </summary>
        public int InsertCompanyAddressSQLite(CompanyInformation in_company) {
            // Same placeholder pattern as InsertCompanyAddress; null properties bind as NULL
            // columns, which the readers later return as "".
            int status = 1;
            try {
                SQLiteCommand command = new SQLiteCommand("INSERT INTO COMPANY" +
                        "(  'TYPE', 'CODE', 'COMPANY','ADDRESS1','ADDRESS2','ADDRESS3', 'CITY', 'STATE', 'COUNTRY', 'POSTALCODE', 'CONTACTNAME', 'PHONE', 'EMAIL','CUSTOM')" +
                        " VALUES" +
                        "( @Type, @Code, @Company, @Address1, @Address2, @Address3, @City,@State,@Country,@PostalCode,@ContactName, @Phone,@Email,@Custom); ");
                command.Parameters.AddWithValue("@Type", in_company.Type);
                command.Parameters.AddWithValue("@Code", in_company.Code);
                command.Parameters.AddWithValue("@Company", in_company.Company);
                command.Parameters.AddWithValue("@Address1", in_company.Address1);
                command.Parameters.AddWithValue("@Address2", in_company.Address2);
                command.Parameters.AddWithValue("@Address3", in_company.Address3);
                command.Parameters.AddWithValue("@City", in_company.City);
                command.Parameters.AddWithValue("@State", in_company.State);
                command.Parameters.AddWithValue("@Country", in_company.Country);
                command.Parameters.AddWithValue("@PostalCode", in_company.PostalCode);
                command.Parameters.AddWithValue("@ContactName", in_company.ContactName);
                command.Parameters.AddWithValue("@Phone", in_company.Phone);
                command.Parameters.AddWithValue("@Email", in_company.Email);
                command.Parameters.AddWithValue("@Custom", in_company.Custom);
                status = (int)PerformCommand(command);
            }
            catch (SystemException se) {
                se.Data.Add("InsertCompanyAddressSQLite", "InsertCompanyAddressSQLite");
                throw se;
            }
            return status;
        }

        /// <summary>
        /// Inserts one full profile row, every column except ID, and returns the new ID. Duplicate
        /// profile names are not checked; with duplicates, GetCustomSIFCodes returns the last exact
        /// match read, and UpdateCustomSIFCodes and DeleteCustomProfile act on all of them.
        /// </summary>
        public int InsertCustomSIFCodes(CustomSIFCodes customSifCodes) {
            int status = 1;
            try {
                SQLiteCommand command = new SQLiteCommand("INSERT INTO CUSTOMSIFCODES" +
                        "( 'Profile', 'Validation', 'FileTitle' , 'DateLastSaved','TimeLastSaved', 'ProjectTime', 'NumberOFITems', 'Language', 'Currency', 'UnitOfMeasure', " +
                        " 'UnitOfVolume',  'UnitOfArea',  'UnitOFWeight',  'TotalListPrice',  'TotalPurchasePrice', 'TotalSellPrice', 'MFG', 'PartNumber', 'Qty', " +
                        "'PartClass', 'Tag1', 'Tag2', 'Tag3', 'Tag4', 'Tag5', 'PartDescription', 'PartDescriptionExt', 'ModelDescription', 'PartDescriptionExp', " +
                        "'UnitList', 'DealerNet', 'CustomerPercent', 'UnitCustomer', 'DealerPercent', 'UnitDealer', 'Weight', 'Volume', 'OptionCodes', 'OptionDescriptions', " +
                        "'NoteName', 'NoteDescriptions', 'Taxable', 'Zone', 'ImageFileName',  'OK', 'GenericCode', 'TypePath', 'TOCIndex', 'EnterpriseCode', 'EnterpriseDescription', " +
                        "'SpecialNumber', 'SifNote', 'ReportNote','OptionPrice','LockedListPrice','OptionTableReference','OptionPrompt','SubOptionGroup','KeyNumber') " +
                        "VALUES" +
                        "(@_Profile, @_Validation, @_FileTitle , @_DateLastSaved,@_TimeLastSaved, @_ProjectTime, @_NumberOFITems, @_Language, @_Currency, @_UnitOfMeasure, " 
                        + " @_UnitOfVolume,  @_UnitOfArea,  @_UnitOFWeight,  @_TotalListPrice,  @_TotalPurchasePrice, @_TotalSellPrice, @_MFG, @_PartNumber, @_Qty, " +
                        "@_PartClass, @_Tag1, @_Tag2, @_Tag3, @_Tag4, @_Tag5, @_PartDescription, @_PartDescriptionExt, @_ModelDescription, @_PartDescriptionExp, " +
                        "@_UnitList, @_DealerNet, @_CustomerPercent, @_UnitCustomer, @_DealerPercent, @_UnitDealer, @_Weight, @_Volume, @_OptionCodes, @_OptionDescriptions, " +
                        "@_NoteName, @_NoteDescriptions, @_Taxable, @_Zone, @_ImageFileName,  @_OK,@_GenericCode, @_TypePath, @_TOCIndex, @_EnterpriseCode, @_EnterpriseDescription, " +
                        "@_SpecialNumber, @_SifNote, @_ReportNote,@_OptionPrice,@_LockedListPrice,@_OptionTableReference,@_OptionPrompt,@_SubOptionGroup, @_KeyNumber); ");
                command.Parameters.AddWithValue("@_Profile", customSifCodes.Profile);
                command.Parameters.AddWithValue("@_Validation", customSifCodes.Validation);
                command.Parameters.AddWithValue("@_FileTitle", customSifCodes.FileTitle);
                // Property and column names differ in three places: CreationDate goes into
                // DateLastSaved, ModificationDate into TimeLastSaved, and LockedList into
                // LockedListPrice; GetCustomSIFCodes and UpdateCustomSIFCodes use the same
                // pairing.
                command.Parameters.AddWithValue("@_DateLastSaved", customSifCodes.CreationDate);
                command.Parameters.AddWithValue("@_TimeLastSaved", customSifCodes.ModificationDate);
                command.Parameters.AddWithValue("@_ProjectTime", customSifCodes.ProjectTime);
                command.Parameters.AddWithValue("@_NumberOFITems", customSifCodes.NumberOFITems);
                command.Parameters.AddWithValue("@_Language", customSifCodes.Language);
                command.Parameters.AddWithValue("@_Currency", customSifCodes.Currency);
                command.Parameters.AddWithValue("@_UnitOfMeasure", customSifCodes.UnitOfMeasure);
                command.Parameters.AddWithValue("@_UnitOfVolume", customSifCodes.UnitOfVolume);
                command.Parameters.AddWithValue("@_UnitOfArea", customSifCodes.UnitOfArea);
                command.Parameters.AddWithValue("@_UnitOFWeight", customSifCodes.UnitOFWeight);
                command.Parameters.AddWithValue("@_TotalListPrice", customSifCodes.TotalListPrice);
                command.Parameters.AddWithValue("@_TotalPurchasePrice", customSifCodes.TotalPurchasePrice);
                command.Parameters.AddWithValue("@_TotalSellPrice", customSifCodes.TotalSellPrice);
                command.Parameters.AddWithValue("@_MFG", customSifCodes.MFG);
                command.Parameters.AddWithValue("@_PartNumber", customSifCodes.PartNumber);
                command.Parameters.AddWithValue("@_Qty", customSifCodes.Qty);
                command.Parameters.AddWithValue("@_PartClass", customSifCodes.PartClass);
                command.Parameters.AddWithValue("@_Tag1", customSifCodes.Tag1);
                command.Parameters.AddWithValue("@_Tag2", customSifCodes.Tag2);
                command.Parameters.AddWithValue("@_Tag3", customSifCodes.Tag3);
                command.Parameters.AddWithValue("@_Tag4", customSifCodes.Tag4);
                command.Parameters.AddWithValue("@_Tag5", customSifCodes.Tag5);
                command.Parameters.AddWithValue("@_PartDescription", customSifCodes.PartDescription);
                command.Parameters.AddWithValue("@_PartDescriptionExt", customSifCodes.PartDescriptionExt);
                command.Parameters.AddWithValue("@_ModelDescription", customSifCodes.ModelDescription);
                command.Parameters.AddWithValue("@_PartDescriptionExp", customSifCodes.PartDescriptionExp);
                command.Parameters.AddWithValue("@_UnitList", customSifCodes.UnitList);
                command.Parameters.AddWithValue("@_DealerNet", customSifCodes.DealerNet);
                command.Parameters.AddWithValue("@_CustomerPercent", customSifCodes.CustomerPercent);
                command.Parameters.AddWithValue("@_UnitCustomer", customSifCodes.UnitCustomer);
                command.Parameters.AddWithValue("@_DealerPercent", customSifCodes.DealerPercent);
                command.Parameters.AddWithValue("@_UnitDealer", customSifCodes.UnitDealer);
                command.Parameters.AddWithValue("@_Weight", customSifCodes.Weight);
                command.Parameters.AddWithValue("@_Volume", customSifCodes.Volume);
                command.Parameters.AddWithValue("@_OptionCodes", customSifCodes.OptionCodes);
                command.Parameters.AddWithValue("@_OptionDescriptions", customSifCodes.OptionDescriptions);
                command.Parameters.AddWithValue("@_NoteName", customSifCodes.NoteName);
                command.Parameters.AddWithValue("@_NoteDescriptions", customSifCodes.NoteDescriptions);
                command.Parameters.AddWithValue("@_Taxable", customSifCodes.Taxable);
                command.Parameters.AddWithValue("@_Zone", customSifCodes.Zone);
                command.Parameters.AddWithValue("@_ImageFileName", customSifCodes.ImageFileName);
                command.Parameters.AddWithValue("@_OK", customSifCodes.OK);
                command.Parameters.AddWithValue("@_GenericCode", customSifCodes.GenericCode);
                command.Parameters.AddWithValue("@_TypePath", customSifCodes.TypePath);
                command.Parameters.AddWithValue("@_TOCIndex", customSifCodes.TOCIndex);
                command.Parameters.AddWithValue("@_EnterpriseCode", customSifCodes.EnterpriseCode);
                command.Parameters.AddWithValue("@_EnterpriseDescription", customSifCodes.EnterpriseDescription);
                command.Parameters.AddWithValue("@_SpecialNumber", customSifCodes.SpecialNumber);
                command.Parameters.AddWithValue("@_SifNote", customSifCodes.SifNote);
                command.Parameters.AddWithValue("@_ReportNote", customSifCodes.ReportNote);
                command.Parameters.AddWithValue("@_OptionPrice", customSifCodes.OptionPrice);
                command.Parameters.AddWithValue("@_LockedListPrice", customSifCodes.LockedList);
                command.Parameters.AddWithValue("@_OptionTableReference", customSifCodes.OptionTableReference);
                command.Parameters.AddWithValue("@_OptionPrompt", customSifCodes.OptionPrompt);
                command.Parameters.AddWithValue("@_SubOptionGroup", customSifCodes.SubOptionGroup);
                command.Parameters.AddWithValue("@_KeyNumber", customSifCodes.KeyNumber);
                status = (int)PerformCommand(command);
            }
            catch (SystemException se) {
                se.Data.Add("InsertCustomSIFCodes", "InsertCustomSIFCodes");
                throw se;
            }
            return status;
        }

        public void UpdateCustomSIFCodes(string pf, CustomSIFCodes customSifCodes) {
            try {
                using (SQLiteConnection conn = new SQLiteConnection(ConnectionString, true)) {
                    conn.Open();
                    // Each short parameter name is paired with its column only through the
                    // AddWithValue calls below, so adding a column needs both a SET entry here and
                    // a matching parameter there.
                    using (SQLiteCommand cmd = new SQLiteCommand("UPDATE CUSTOMSIFCODES SET " +
                        "Profile = @pf, " +
                        "Validation =@vd, " +
                        "FileTitle=@st , " +
                        "DateLastSaved=@dt," +
                        "TimeLastSaved=@tm, " +
                        "ProjectTime=@pt, " +
                        "NumberOFITems=@nr, " +
                        "Language=@la, " +
                        "Currency=@cu, " +
                        "UnitOfMeasure=@um,  " +
                        "UnitOfVolume=@uv,  " +
                        "UnitOfArea=@ua,  " +
                        "UnitOFWeight=@uw,  " +
                        "TotalListPrice=@tl,  " +
                        "TotalPurchasePrice=@tp, " +
                        "TotalSellPrice=@ts, " +
                        "MFG=@mc, " +
                        "PartNumber=@pn, " +
                        "Qty=@qt, " +
                        "PartClass=@pc, " +
                        "Tag1=@t1, " +
                        "Tag2=@t2, " +
                        "Tag3=@t3, " +
                        "Tag4=@t4, " +
                        "Tag5=@t5, " +
                        "PartDescription=@pd, " +
                        "PartDescriptionExt=@pe, " +
                        "ModelDescription=@md, " +
                        "PartDescriptionExp=@ed, " +
                        "UnitList=@pl, " +
                        "DealerNet=@dp, " +
                        "CustomerPercent=@sminus, " +
                        "UnitCustomer=@sp, " +
                        "DealerPercent=@ppcnt, " +
                        "UnitDealer=@bp, " +
                        "Weight=@wt, " +
                        "Volume=@vo, " +
                        "OptionCodes=@on, " +
                        "OptionDescriptions=@od, " +
                        "NoteName=@an, " +
                        "NoteDescriptions=@ad, " +
                        "Taxable=@ta, " +
                        "Zone=@pz, " +
                        "ImageFileName=@im,  " +
                        "OK=@ok, " +
                        "GenericCode=@gc, " +
                        "TypePath=@tk, " +
                        "TOCIndex=@tc, " +
                        "EnterpriseCode=@ec, " +
                        "EnterpriseDescription=@de, " +
                        "SpecialNumber=@sn, " +
                        "SifNote=@nl, " +
                        "ReportNote=@ne," +
                        "OptionPrice=@ol, " +
                        "LockedListPrice=@ll , " +
                        "OptionTableReference =@po, " +
                        "OptionPrompt=@og , " +
                        "SubOptionGroup =@gx, " +
                        "KeyNumber=@kw " +
                        "  WHERE Profile = @pf", conn)) {
                        cmd.Parameters.AddWithValue("@pf", pf);
                        cmd.Parameters.AddWithValue("@vd", customSifCodes.Validation);
                        cmd.Parameters.AddWithValue("@st", customSifCodes.FileTitle);
                        cmd.Parameters.AddWithValue("@dt", customSifCodes.CreationDate);
                        cmd.Parameters.AddWithValue("@tm", customSifCodes.ModificationDate);
                        cmd.Parameters.AddWithValue("@pt", customSifCodes.ProjectTime);
                        cmd.Parameters.AddWithValue("@nr", customSifCodes.NumberOFITems);
                        cmd.Parameters.AddWithValue("@la", customSifCodes.Language);
                        cmd.Parameters.AddWithValue("@cu", customSifCodes.Currency);
                        cmd.Parameters.AddWithValue("@um", customSifCodes.UnitOfMeasure);
                        cmd.Parameters.AddWithValue("@uv", customSifCodes.UnitOfVolume);
                        cmd.Parameters.AddWithValue("@ua", customSifCodes.UnitOfArea);
                        cmd.Parameters.AddWithValue("@uw", customSifCodes.UnitOFWeight);
                        cmd.Parameters.AddWithValue("@tl", customSifCodes.TotalListPrice);
                        cmd.Parameters.AddWithValue("@tp", customSifCodes.TotalPurchasePrice);
                        cmd.Parameters.AddWithValue("@ts", customSifCodes.TotalSellPrice);
                        cmd.Parameters.AddWithValue("@mc", customSifCodes.MFG);
                        cmd.Parameters.AddWithValue("@pn", customSifCodes.PartNumber);
                        cmd.Parameters.AddWithValue("@qt", customSifCodes.Qty);
                        cmd.Parameters.AddWithValue("@pc", customSifCodes.PartClass);
                        cmd.Parameters.AddWithValue("@t1", customSifCodes.Tag1);
                        cmd.Parameters.AddWithValue("@t2", customSifCodes.Tag2);
                        cmd.Parameters.AddWithValue("@t3", customSifCodes.Tag3);
                        cmd.Parameters.AddWithValue("@t4", customSifCodes.Tag4);
                        cmd.Parameters.AddWithValue("@t5", customSifCodes.Tag5);
                        cmd.Parameters.AddWithValue("@pd", customSifCodes.PartDescription);
                        cmd.Parameters.AddWithValue("@pe", customSifCodes.PartDescriptionExt);
                        cmd.Parameters.AddWithValue("@md", customSifCodes.ModelDescription);
                        cmd.Parameters.AddWithValue("@ed", customSifCodes.PartDescriptionExp);
                        cmd.Parameters.AddWithValue("@pl", customSifCodes.UnitList);
                        cmd.Parameters.AddWithValue("@dp", customSifCodes.DealerNet);
                        cmd.Parameters.AddWithValue("@sminus", customSifCodes.CustomerPercent);
                        cmd.Parameters.AddWithValue("@sp", customSifCodes.UnitCustomer);
                        cmd.Parameters.AddWithValue("@ppcnt", customSifCodes.DealerPercent);
                        cmd.Parameters.AddWithValue("@bp", customSifCodes.UnitDealer);
                        cmd.Parameters.AddWithValue("@wt", customSifCodes.Weight);
                        cmd.Parameters.AddWithValue("@vo", customSifCodes.Volume);
                        cmd.Parameters.AddWithValue("@on", customSifCodes.OptionCodes);
                        cmd.Parameters.AddWithValue("@od", customSifCodes.OptionDescriptions);
                        cmd.Parameters.AddWithValue("@an", customSifCodes.NoteName);
                        cmd.Parameters.AddWithValue("@ad", customSifCodes.NoteDescriptions);
                        cmd.Parameters.AddWithValue("@ta", customSifCodes.Taxable);
                        cmd.Parameters.AddWithValue("@pz", customSifCodes.Zone);
                        cmd.Parameters.AddWithValue("@im", customSifCodes.ImageFileName);
                        cmd.Parameters.AddWithValue("@ok", customSifCodes.OK);
                        cmd.Parameters.AddWithValue("@gc", customSifCodes.GenericCode);
                        cmd.Parameters.AddWithValue("@tk", customSifCodes.TypePath);
                        cmd.Parameters.AddWithValue("@tc", customSifCodes.TOCIndex);
                        cmd.Parameters.AddWithValue("@ec", customSifCodes.EnterpriseCode);
                        cmd.Parameters.AddWithValue("@de", customSifCodes.EnterpriseDescription);
                        cmd.Parameters.AddWithValue("@sn", customSifCodes.SpecialNumber);
                        cmd.Parameters.AddWithValue("@nl", customSifCodes.SifNote);
                        cmd.Parameters.AddWithValue("@ne", customSifCodes.ReportNote);
                        cmd.Parameters.AddWithValue("@ol", customSifCodes.OptionPrice);
                        cmd.Parameters.AddWithValue("@ll", customSifCodes.LockedList);
                        cmd.Parameters.AddWithValue("@po", customSifCodes.OptionTableReference);
                        cmd.Parameters.AddWithValue("@og", customSifCodes.OptionPrompt);
                        cmd.Parameters.AddWithValue("@gx", customSifCodes.SubOptionGroup);
                        cmd.Parameters.AddWithValue("@kw", customSifCodes.KeyNumber);
                        cmd.ExecuteNonQuery();
                    }
                }
            }
            catch (SystemException se) {
                se.Data.Add("UpdateCustomSIFCodes", "UpdateCustomSIFCodes");
                throw se;
            }
        }

        /// <summary>
        /// Deletes the profile of exactly this name. A null name matches nothing.
        /// </summary>
        public void DeleteCustomProfile(string in_profileName) {
            // Runs in autocommit on its own connection; every row with that Profile is deleted,
            // duplicates included.
            try {
                using (SQLiteConnection conn = new SQLiteConnection(ConnectionString, true)) {
                    conn.Open();
                    using (SQLiteCommand cmd = new SQLiteCommand("DELETE FROM CUSTOMSIFCODES WHERE Profile = @profile ;", conn)) {
                        cmd.Parameters.AddWithValue("@profile", in_profileName);
                        cmd.ExecuteNonQuery();
                    }
                }
            }
            catch (SystemException se) {
                se.Data.Add("DeleteCustomProfile", "DeleteCustomProfile");
                throw se;
            }
        }

        /// <summary>
        /// Removes the company of exactly this name.
        /// </summary>
        public void DeleteCompany(string in_companyName) {
            // Every row whose COMPANY equals the name is deleted, so companies sharing a name are
            // removed together; COMPANYCODE and COMPANYSTATE are not rebuilt.
            try {
                using (SQLiteConnection conn = new SQLiteConnection(ConnectionString, true)) {
                    conn.Open();
                    using (SQLiteCommand cmd = new SQLiteCommand("DELETE FROM COMPANY WHERE COMPANY = @company ;", conn)) {
                        cmd.Parameters.AddWithValue("@company", in_companyName);
                        cmd.ExecuteNonQuery();
                    }
                }
            }
            catch (SystemException se) {
                se.Data.Add("DeleteCompany", "DeleteCompany");
                throw se;
            }
        }

        /// <summary>
        /// Overwrites all fourteen data columns of the row with the given ID, taking the key from
        /// the argument rather than from in_company.ID. An ID with no row changes nothing.
        /// </summary>
        public void UpdateCompanyAddress(int id, CompanyInformation in_company) {
            try {
                using (SQLiteConnection conn = new SQLiteConnection(ConnectionString, true)) {
                    conn.Open();
                    using (SQLiteCommand cmd = new SQLiteCommand("UPDATE COMPANY SET TYPE =@type, CODE=@code,  COMPANY=@Company, ADDRESS1=@Address1,ADDRESS2=@Address2,ADDRESS3=@Address3, CITY=@city, STATE=@state, COUNTRY=@country, POSTALCODE=@zip, CONTACTNAME=@name, PHONE=@phone, EMAIL=@email, CUSTOM=@custom WHERE ID=@Id", conn)) {
                        cmd.Parameters.AddWithValue("@Id", id);
                        cmd.Parameters.AddWithValue("@type", in_company.Type);
                        cmd.Parameters.AddWithValue("@code", in_company.Code);
                        cmd.Parameters.AddWithValue("@Company", in_company.Company);
                        cmd.Parameters.AddWithValue("@Address1", in_company.Address1);
                        cmd.Parameters.AddWithValue("@Address2", in_company.Address2);
                        cmd.Parameters.AddWithValue("@Address3", in_company.Address3);
                        cmd.Parameters.AddWithValue("@city", in_company.City);
                        cmd.Parameters.AddWithValue("@state", in_company.State);
                        cmd.Parameters.AddWithValue("@country", in_company.Country);
                        cmd.Parameters.AddWithValue("@zip", in_company.PostalCode);
                        cmd.Parameters.AddWithValue("@name", in_company.ContactName);
                        cmd.Parameters.AddWithValue("@phone", in_company.Phone);
                        cmd.Parameters.AddWithValue("@email", in_company.Email);
                        cmd.Parameters.AddWithValue("@custom", in_company.Custom);
                        cmd.ExecuteNonQuery();
                    }
                }
            }
            catch (SystemException se) {
                se.Data.Add("UpdateCompanyAddress", "UpdateCompanyAddress");
                throw se;
            }
        }

        /// <summary>
        /// Matches on the object's ID, so the company name itself can be changed.
        /// </summary>
        public void UpdateCompanyAddress(CompanyInformation in_company) {
            // Same statement as the overload above, keyed on in_company.ID, which the import
            // methods set from each insert's return value.
            try {
                using (SQLiteConnection conn = new SQLiteConnection(ConnectionString, true)) {
                    conn.Open();
                    using (SQLiteCommand cmd = new SQLiteCommand("UPDATE COMPANY SET TYPE =@type, CODE=@code,  COMPANY=@Company, ADDRESS1=@Address1,ADDRESS2=@Address2,ADDRESS3=@Address3, CITY=@city, STATE=@state, COUNTRY=@country, POSTALCODE=@zip, CONTACTNAME=@name, PHONE=@phone, EMAIL=@email, CUSTOM=@custom WHERE ID=@Id", conn)) {
                        cmd.Parameters.AddWithValue("@Id", in_company.ID);
                        cmd.Parameters.AddWithValue("@type", in_company.Type);
                        cmd.Parameters.AddWithValue("@code", in_company.Code);
                        cmd.Parameters.AddWithValue("@Company", in_company.Company);
                        cmd.Parameters.AddWithValue("@Address1", in_company.Address1);
                        cmd.Parameters.AddWithValue("@Address2", in_company.Address2);
                        cmd.Parameters.AddWithValue("@Address3", in_company.Address3);
                        cmd.Parameters.AddWithValue("@city", in_company.City);
                        cmd.Parameters.AddWithValue("@state", in_company.State);
                        cmd.Parameters.AddWithValue("@country", in_company.Country);
                        cmd.Parameters.AddWithValue("@zip", in_company.PostalCode);
                        cmd.Parameters.AddWithValue("@name", in_company.ContactName);
                        cmd.Parameters.AddWithValue("@phone", in_company.Phone);
                        cmd.Parameters.AddWithValue("@email", in_company.Email);
                        cmd.Parameters.AddWithValue("@custom", in_company.Custom);
                        cmd.ExecuteNonQuery();
                    }
                }
            }
            catch (SystemException se) {
                se.Data.Add("UpdateCompanyAddress", "UpdateCompanyAddress");
                throw se;
            }
        }

        /// <summary>
        /// Replaces all six captions of the row with the given ID; the constructor's seed row is ID
        /// 1, the row ReadAllCustomerLabels reads.
        /// </summary>
        public void UpdateDealerCustomerLabel(int id, DealerCustomerLabel in_CustDealerLbl) {
            try {
                using (SQLiteConnection conn = new SQLiteConnection(ConnectionString, true)) {
                    conn.Open();
                    using (SQLiteCommand cmd = new SQLiteCommand("UPDATE DEALER_CUSTOMER_LABEL SET CUSTOMER_CUSTOM1LBL= @cust1, CUSTOMER_CUSTOM2LBL = @cust2, CUSTOMER_CUSTOM3LBL=@cust3, DEALER_CUSTOM1LBL=@dealer1, DEALER_CUSTOM2LBL=@dealer2, DEALER_CUSTOM3LBL=@dealer3 WHERE ID=@Id", conn)) {
                        cmd.Parameters.AddWithValue("@Id", id);
                        cmd.Parameters.AddWithValue("@cust1", in_CustDealerLbl.CustomerCustom1LBL);
                        cmd.Parameters.AddWithValue("@cust2", in_CustDealerLbl.CustomerCustom2LBL);
                        cmd.Parameters.AddWithValue("@cust3", in_CustDealerLbl.CustomerCustom3LBL);
                        cmd.Parameters.AddWithValue("@dealer1", in_CustDealerLbl.DealerCustom1LBL);
                        cmd.Parameters.AddWithValue("@dealer2", in_CustDealerLbl.DealerCustom2LBL);
                        cmd.Parameters.AddWithValue("@dealer3", in_CustDealerLbl.DealerCustom3LBL);
                        cmd.ExecuteNonQuery();
                    }
                }
            }
            catch (SystemException se) {
                se.Data.Add("UpdateDealerCustomerLabel", "UpdateDealerCustomerLabel");
                throw se;
            }
        }

        /// <summary>
        /// Inserts one caption row and returns its new ID; on a new database the constructor's call
        /// produces ID 1.
        /// </summary>
        public int InsertDealerCustomerLabelSQLite(DealerCustomerLabel in_CustDealerLbl) {
            int status = 1;
            try {
                SQLiteCommand command = new SQLiteCommand("INSERT INTO DEALER_CUSTOMER_LABEL " +
                        " ( 'CUSTOMER_CUSTOM1LBL' ,'CUSTOMER_CUSTOM2LBL' , 'CUSTOMER_CUSTOM3LBL' , 'DEALER_CUSTOM1LBL' ," +
                        " 'DEALER_CUSTOM2LBL' , 'DEALER_CUSTOM3LBL' ) VALUES " +
                        " ( @CustomerCustom1LBL,@CustomerCustom2LBL,@CustomerCustom3LBL,@DealerCustom1LBL,"+
                        "@DealerCustom2LBL,@DealerCustom3LBL); ");
                command.Parameters.AddWithValue("@CustomerCustom1LBL", in_CustDealerLbl.CustomerCustom1LBL);
                command.Parameters.AddWithValue("@CustomerCustom2LBL", in_CustDealerLbl.CustomerCustom2LBL);
                command.Parameters.AddWithValue("@CustomerCustom3LBL", in_CustDealerLbl.CustomerCustom3LBL);
                command.Parameters.AddWithValue("@DealerCustom1LBL", in_CustDealerLbl.DealerCustom1LBL);
                command.Parameters.AddWithValue("@DealerCustom2LBL", in_CustDealerLbl.DealerCustom2LBL);
                command.Parameters.AddWithValue("@DealerCustom3LBL", in_CustDealerLbl.DealerCustom3LBL);
                status = (int)PerformCommand(command);
            }
            catch (SystemException se)
            {
                se.Data.Add("InsertDealerCustomerLabelSQLite", "InsertDealerCustomerLabelSQLite");
                throw se;
            } 
            return status;
        }

        /// <summary>
        /// Returns the stored type names in a new list. companyTypeList is emptied and not
        /// refilled, so after this call only the return value holds the types.
        /// </summary>
        public List<string> ReadAllCompanyTYPE()
        {
            List<string> companyType = new List<string>();
            companyTypeList.Clear();
            try {
                using (SQLiteConnection con = new SQLiteConnection(ConnectionString, true)) {
                    con.Open();
                    SQLiteDataReader reader = new SQLiteCommand("select * from COMPANYTYPE;", con).ExecuteReader();
                    while (reader.Read()) {
                        companyType.Add((reader["TYPE"]).ToString());
                    }
                    reader.Close();
                }
                return companyType;
            }
            catch (SystemException se) {
                se.Data.Add("ReadAllCompanyTYPE", "ReadAllCompanyTYPE");
                throw se;
            }
        }

        /// <summary>
        /// Returns every non-empty profile name in the order SQLite returns them; NULL names become
        /// "" through DBNull.ToString and are skipped with the empty ones.
        /// </summary>
        public List<string> GetCustomSIFProfileName() {
            List<string> customProfileName = new List<string>();
            try {
                using (SQLiteConnection con = new SQLiteConnection(ConnectionString, true)) {
                    con.Open();
                    SQLiteDataReader reader = new SQLiteCommand("select profile from CUSTOMSIFCODES;", con).ExecuteReader();
                    while (reader.Read()) {
                        string profileName = (reader["Profile"]).ToString();
                        if (profileName != "") { customProfileName.Add(profileName); }
                    }
                    reader.Close();
                }
                return customProfileName;
            }
            catch (SystemException se) {
                se.Data.Add("GetCustomSIFProfileName", "GetCustomSIFProfileName");
                throw se;
            }
        }

        /// <summary>
        /// Finds the profile whose name matches exactly. LIKE narrows the rows to names containing
        /// the text, and the C# equality check keeps only exact, case-sensitive matches, since
        /// SQLite's LIKE ignores ASCII case. Returns null when LIKE finds nothing, an unfilled
        /// default object when LIKE finds rows but none match exactly, and the default object
        /// without querying when the name is empty.
        /// </summary>
        public CustomSIFCodes GetCustomSIFCodes(string in_profileName) {
            CustomSIFCodes customSifCodes = new CustomSIFCodes();
            try {
                if (in_profileName != "") {
                    using (SQLiteConnection conn = new SQLiteConnection(ConnectionString, true)) {
                        conn.Open();
                        // Example: asking for "Spec" with stored profiles "ProjectSpec", "spec"
                        // and "Spec" makes LIKE return all three rows, and only "Spec" passes the
                        // check below. A null name makes the pattern NULL, LIKE returns no row and
                        // the method returns null.
                        SQLiteCommand command = new SQLiteCommand("select * from CUSTOMSIFCODES  Where Profile LIKE '%' || @profile || '%' ;", conn);
                        command.Parameters.AddWithValue("@profile", in_profileName);
                        SQLiteDataReader reader = command.ExecuteReader();
                        // HasRows reflects the LIKE result, not the exact match, which is why a
                        // near match yields the unfilled object rather than null.
                        if (reader.HasRows) {
                            while (reader.Read()) {
                                // If several rows match exactly, each overwrites the fields in
                                // turn and the last row read wins.
                                if ((reader["Profile"]).ToString() == in_profileName) {
                                    customSifCodes.Profile = reader["Profile"].ToString();
                                    customSifCodes.Validation = reader["Validation"].ToString();
                                    customSifCodes.FileTitle = reader["FileTitle"].ToString();
                                    customSifCodes.CreationDate = reader["DateLastSaved"].ToString();
                                    customSifCodes.ModificationDate = reader["TimeLastSaved"].ToString();
                                    customSifCodes.ProjectTime = reader["ProjectTime"].ToString();
                                    customSifCodes.NumberOFITems = reader["NumberOFITems"].ToString();
                                    customSifCodes.Language = reader["Language"].ToString();
                                    customSifCodes.Currency = reader["Currency"].ToString();
                                    customSifCodes.UnitOfMeasure = reader["UnitOfMeasure"].ToString();
                                    customSifCodes.UnitOfVolume = reader["UnitOfVolume"].ToString();
                                    customSifCodes.UnitOfArea = reader["UnitOfArea"].ToString();
                                    customSifCodes.UnitOFWeight = reader["UnitOFWeight"].ToString();
                                    customSifCodes.TotalListPrice = reader["TotalListPrice"].ToString();
                                    customSifCodes.TotalPurchasePrice = reader["TotalPurchasePrice"].ToString();
                                    customSifCodes.TotalSellPrice = reader["TotalSellPrice"].ToString();
                                    customSifCodes.MFG = reader["MFG"].ToString();
                                    customSifCodes.PartNumber = reader["PartNumber"].ToString();
                                    customSifCodes.Qty = reader["Qty"].ToString();
                                    customSifCodes.PartClass = reader["PartClass"].ToString();
                                    customSifCodes.Tag1 = reader["Tag1"].ToString();
                                    customSifCodes.Tag2 = reader["Tag2"].ToString();
                                    customSifCodes.Tag3 = reader["Tag3"].ToString();
                                    customSifCodes.Tag4 = reader["Tag4"].ToString();
                                    customSifCodes.Tag5 = reader["Tag5"].ToString();
                                    customSifCodes.PartDescription = reader["PartDescription"].ToString();
                                    customSifCodes.PartDescriptionExt = reader["PartDescriptionExt"].ToString();
                                    customSifCodes.ModelDescription = reader["ModelDescription"].ToString();
                                    customSifCodes.PartDescriptionExp = reader["PartDescriptionExp"].ToString();
                                    customSifCodes.UnitList = reader["UnitList"].ToString();
                                    customSifCodes.DealerNet = reader["DealerNet"].ToString();
                                    customSifCodes.CustomerPercent = reader["CustomerPercent"].ToString();
                                    customSifCodes.UnitCustomer = reader["UnitCustomer"].ToString();
                                    customSifCodes.DealerPercent = reader["DealerPercent"].ToString();
                                    customSifCodes.UnitDealer = reader["UnitDealer"].ToString();
                                    customSifCodes.Weight = reader["Weight"].ToString();
                                    customSifCodes.Volume = reader["Volume"].ToString();
                                    customSifCodes.OptionCodes = reader["OptionCodes"].ToString();
                                    customSifCodes.OptionDescriptions = reader["OptionDescriptions"].ToString();
                                    customSifCodes.NoteName = reader["NoteName"].ToString();
                                    customSifCodes.NoteDescriptions = reader["NoteDescriptions"].ToString();
                                    customSifCodes.Taxable = reader["Taxable"].ToString();
                                    customSifCodes.Zone = reader["Zone"].ToString();
                                    customSifCodes.ImageFileName = reader["ImageFileName"].ToString();
                                    customSifCodes.OK = reader["OK"].ToString();
                                    customSifCodes.GenericCode = reader["GenericCode"].ToString();
                                    customSifCodes.TypePath = reader["TypePath"].ToString();
                                    customSifCodes.TOCIndex = reader["TOCIndex"].ToString();
                                    customSifCodes.EnterpriseCode = reader["EnterpriseCode"].ToString();
                                    customSifCodes.EnterpriseDescription = reader["EnterpriseDescription"].ToString();
                                    customSifCodes.SpecialNumber = reader["SpecialNumber"].ToString();
                                    customSifCodes.SifNote = reader["SifNote"].ToString();
                                    customSifCodes.ReportNote = reader["ReportNote"].ToString();
                                    customSifCodes.OptionPrice = reader["OptionPrice"].ToString();
                                    customSifCodes.LockedList = reader["LockedListPrice"].ToString();
                                    customSifCodes.OptionTableReference = reader["OptionTableReference"].ToString();
                                    customSifCodes.OptionPrompt = reader["OptionPrompt"].ToString();
                                    customSifCodes.SubOptionGroup = reader["SubOptionGroup"].ToString();
                                    customSifCodes.KeyNumber = reader["KeyNumber"].ToString();
                                }
                            }
                        }
                        else { customSifCodes = null; }
                        reader.Close();
                    }
                }
                return customSifCodes;
            }
            catch (SystemException se) {
                se.Data.Add("GetCustomSIFCodes", "GetCustomSIFCodes");
                throw se;
            }
        }

        /// <summary>
        /// Clears orderTypeList. The order types are returned as a new list.
        /// </summary>
        public List<orderType> ReadOrderTYPE() {
            // Each row becomes an orderType built from CODE and DESCRIPTION, with NULL turned into
            // "".
            List<orderType> orderTypes = new List<orderType>();
            orderTypeList.Clear();
            try {
                using (SQLiteConnection con = new SQLiteConnection(ConnectionString, true)) {
                    con.Open();
                    SQLiteDataReader reader = new SQLiteCommand("select * from ORDERTYPE;", con).ExecuteReader();
                    while (reader.Read()) {
                        orderType sType = new orderType( (reader["CODE"]).ToString(), (reader["DESCRIPTION"]).ToString());
                        orderTypes.Add(sType);
                    }
                    reader.Close();
                }
                return orderTypes;
            }
            catch (SystemException se) {
                se.Data.Add("ReadOrderTYPE", "ReadOrderTYPE");
                throw se;
            }
        }

        /// <summary>
        /// Returns every PRINT_NOTES row as a PrintNotes, in the order SQLite returns them; only
        /// NOTES and PRINT are read.
        /// </summary>
        public List<PrintNotes> ReadAllPrintNotes() {
            try {
                List<PrintNotes> printNotes = new List<PrintNotes>();
                using (SQLiteConnection con = new SQLiteConnection(ConnectionString, true)) {
                    con.Open();
                    SQLiteDataReader reader = new SQLiteCommand("select * from PRINT_NOTES;", con).ExecuteReader();
                    while (reader.Read()) {
                        PrintNotes printNote = new PrintNotes();
                        printNote.Notes = (reader["NOTES"]).ToString();
                        // Depends on the provider returning bool for the BOOLEAN column; a NULL
                        // print flag throws InvalidCastException, which is tagged and rethrown.
                        printNote.Print = (bool)reader["PRINT"];
                        printNotes.Add(printNote);
                    }
                    reader.Close();
                }
                return printNotes;
            }
            catch (SystemException se) {
                se.Data.Add("ReadAllPrintNotes", "ReadAllPrintNotes");
                throw se;
            }
        }

        /// <summary>
        /// Reads the caption row with ID 1, the one the constructor seeds. A missing row leaves the
        /// returned object at its defaults.
        /// </summary>
        public DealerCustomerLabel ReadAllCustomerLabels() {
            DealerCustomerLabel customerDealerLabel = new DealerCustomerLabel();
            try {
                using (SQLiteConnection con = new SQLiteConnection(ConnectionString, true)) {
                    con.Open();
                    SQLiteDataReader reader = new SQLiteCommand("select * from DEALER_CUSTOMER_LABEL WHERE ID=1;", con).ExecuteReader();
                    while (reader.Read()) {
                        customerDealerLabel.CustomerCustom1LBL = (reader["CUSTOMER_CUSTOM1LBL"]).ToString();
                        customerDealerLabel.CustomerCustom2LBL = (reader["CUSTOMER_CUSTOM2LBL"]).ToString();
                        customerDealerLabel.CustomerCustom3LBL= (reader["CUSTOMER_CUSTOM3LBL"]).ToString();
                        customerDealerLabel.DealerCustom1LBL = (reader["DEALER_CUSTOM1LBL"]).ToString();
                        customerDealerLabel.DealerCustom2LBL = (reader["DEALER_CUSTOM2LBL"]).ToString();
                        customerDealerLabel.DealerCustom3LBL = (reader["DEALER_CUSTOM3LBL"]).ToString();
                    }
                    reader.Close();
                }
                return customerDealerLabel;
            }
            catch (SystemException se) {
                se.Data.Add("ReadAllCustomerLabels", "ReadAllCustomerLabels");
                throw se;
            }
        }

        /// <summary>
        /// Reads every project-management row into a list; ID is the table's rowid, so it is never
        /// NULL and int.Parse receives digits, while NULL text columns become "".
        /// </summary>
        public List<ProjectManagement> GetSalesInfoAll() {
            try {
                List<ProjectManagement> sales = new List<ProjectManagement>();
                using (SQLiteConnection connection = new SQLiteConnection(ConnectionString, true)) {
                    connection.Open();
                    using (SQLiteCommand command = new SQLiteCommand("select * from PROJECT_MANAGEMENT", connection)) {
                        using (SQLiteDataReader reader = command.ExecuteReader()) {
                            if (reader != null) {
                                while (reader.Read()) {
                                    ProjectManagement prjManagement = new ProjectManagement();
                                    prjManagement.id = int.Parse(reader["ID"].ToString());
                                    prjManagement.Name = reader["NAME"].ToString();
                                    prjManagement.SalesNumber = reader["SALES_NUMBER"].ToString();
                                    prjManagement.Department = reader["DEPARTMENT"].ToString();
                                    prjManagement.Phone = reader["PHONE"].ToString();
                                    prjManagement.Mobile = reader["MOBILE"].ToString();
                                    prjManagement.Email = reader["EMAIL"].ToString();
                                    prjManagement.Custom = reader["CUSTOM"].ToString();
                                    sales.Add(prjManagement);
                                }
                            }
                            reader.Close();
                        }
                    }
                }
                return sales;
            }
            catch (SystemException se) {
                se.Data.Add("GetSalesInfoAll", "GetSalesInfoAll");
                throw se;
            }
        }

        /// <summary>
        /// Reads COMPANY from whichever database the given connection string names, not necessarily
        /// this instance's; ImportCompanyAddressTable passes another file's string. Each row
        /// becomes a CompanyInformation carrying its source ID.
        /// </summary>
        public List<CompanyInformation> GetAllCompanyInfo(string in_connectionString) {
            List<CompanyInformation> cmpyAddress = new List<CompanyInformation>();
            try {
                using (SQLiteConnection connection = new SQLiteConnection(in_connectionString, true)) {
                    connection.Open();
                    using (SQLiteCommand command = new SQLiteCommand("select * from COMPANY", connection)) {
                        using (SQLiteDataReader reader = command.ExecuteReader()) {
                            if (reader != null) {
                                while (reader.Read()) {
                                    CompanyInformation compInfo = new CompanyInformation();
                                    compInfo.ID = int.Parse(reader["ID"].ToString());
                                    compInfo.Company = reader["COMPANY"].ToString();
                                    compInfo.Phone = reader["PHONE"].ToString();
                                    compInfo.Email = reader["EMAIL"].ToString();
                                    compInfo.Type = reader["Type"].ToString();
                                    compInfo.ContactName = reader["ContactName"].ToString();
                                    compInfo.PostalCode = reader["PostalCode"].ToString();
                                    compInfo.Country = reader["Country"].ToString();
                                    compInfo.State = reader["State"].ToString();
                                    compInfo.City = reader["City"].ToString();
                                    compInfo.Address1= reader["Address1"].ToString();
                                    compInfo.Address2 = reader["Address2"].ToString();
                                    compInfo.Address3 = reader["Address3"].ToString();
                                    compInfo.Code = reader["Code"].ToString();
                                    compInfo.Custom = reader["CUSTOM"].ToString();
                                    cmpyAddress.Add(compInfo);
                                }
                            }
                            reader.Close();
                        }
                    }
                }
                return cmpyAddress;
            }
            catch (SystemException se) {
                se.Data.Add("GetAllCompanyInfo", "GetAllCompanyInfo");
                throw se;
            }
        }

        /// <summary>
        /// Doubles every single quote, the escaping SQL string literals use: "it's" becomes
        /// "it''s". A null argument throws at Contains.
        /// </summary>
        private string ReplaceSingleQuotes(string s) {
            if (s.Contains("'")) {
                return s.Replace("'", "''");
            }
            return s;
        }

        /// <summary>
        /// Returns the names of companies whose COMPANY contains the text, using LIKE, so matching
        /// ignores ASCII case. An empty string builds the pattern '%%' and matches every row with a
        /// name; rows with a NULL name never satisfy LIKE, and a null argument matches nothing.
        /// </summary>
        public List<string> SearchCompanys(
            string in_companyName) {
            List<string> company = new List<string>();
            try {
                using (SQLiteConnection conn = new SQLiteConnection(ConnectionString, true)) {
                    conn.Open();
                    using (SQLiteCommand cmd = new SQLiteCommand("select * from COMPANY where COMPANY LIKE '%' || @company || '%' ;", conn)) {
                        cmd.Parameters.AddWithValue("@company", in_companyName);
                        using (SQLiteDataReader dr = cmd.ExecuteReader()) {
                            if (dr != null) {
                                while (dr.Read()) {
                                    object objVal = dr["COMPANY"];

                                    if (objVal != DBNull.Value) {
                                        company.Add(objVal.ToString());
                                    }
                                }
                            }
                            dr.Close();
                        }
                    }
                }
                return company;
            }
            catch (SystemException se) {
                se.Data.Add("SearchCompanys", "SearchCompanys");
                throw se;
            }
        }

        /// <summary>
        /// Substring search on the company name; returns the matching COMPANY rows.
        /// </summary>
        public DataRow[] searchRow(string searchstring) {
            // Same substring match as SearchCompanys, but it returns whole rows. Fill opens and
            // closes the connection itself, which is why there is no Open call; there is no catch,
            // so errors reach the caller untagged.
            DataTable dataTable = new DataTable();
            using (SQLiteConnection conn = new SQLiteConnection(ConnectionString, true)) {
                SQLiteDataAdapter sda = new SQLiteDataAdapter("select * from COMPANY where COMPANY.company like '%' || @company || '%';", conn);
                sda.SelectCommand.Parameters.AddWithValue("@company", searchstring);
                sda.Fill(dataTable);
            }
            // Select with no filter returns every row of the filled table as an array.
            return dataTable.Select();
        }
    }
}
