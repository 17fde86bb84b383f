/*
 * Creates and fills the SQLite tables that hold part swatches, part pictures, status icons, one
 * project-level block of images and notes, and saved groupings, as one part of the partial
 * Database class. The create methods issue CREATE TABLE IF NOT EXISTS, so calling one again leaves
 * an existing table, and its layout, as it is. Inserts, deletes and the picture and icon copies
 * are built as SQLiteCommand objects and handed to PerformCommand, while the updates and the
 * direct reads open their own connection from ConnectionString. Grouping reads go through FillData
 * into a DataTable and then through FillGroupingInfo, which maps the first row onto a
 * GroupInformation object. Most catch blocks add their own key to the exception's Data before
 * rethrowing.
 */
using System;
using System.Linq;
using System.Data;
using System.Data.SQLite;
using System.Data.Linq.Mapping;
using System.Windows.Forms;

namespace LanleVel.Specification
{
    public partial class Database
    {
        /// <summary>
        /// Writes one PART_SWATCH row: the part ID plus ten option prompts, ten swatch names and
        /// ten swatch images, each bound by name. Images go through ImageToByteArray before
        /// binding, while names and prompts go through ToString, so none of those twenty properties
        /// may be null or the call throws before any SQL runs.
        /// </summary>
        public int InsertPartSwatch(DataDefinitions.PartSwatch partSwathes)
        {

            try
            {
                // The column list and the VALUES list must stay in the same order, 31 entries
                // each: part ID, prompts 1 to 10, names 1 to 10, images 1 to 10. SQLite reads the
                // single-quoted names in a column list as column identifiers, the same as the
                // back-quoted ones. A new column has to go at the same position in both lists and
                // needs a matching AddWithValue call below.
                SQLiteCommand command = new SQLiteCommand("INSERT INTO PART_SWATCH( " +
                                                                        "`PART_ID`, " +

                                                                        "'OPTION_PROMPT1'" +
                                                                        ",'OPTION_PROMPT2'" +
                                                                        ",'OPTION_PROMPT3'" +
                                                                        ",'OPTION_PROMPT4'" +
                                                                        ",'OPTION_PROMPT5'" +
                                                                        ",'OPTION_PROMPT6'" +
                                                                        ",'OPTION_PROMPT7'" +
                                                                        ",'OPTION_PROMPT8'" +
                                                                        ",'OPTION_PROMPT9'" +
                                                                        ",'OPTION_PROMPT10'" +

                                                                        ", 'SWATCH_NAME1'" +
                                                                        ",'SWATCH_NAME2'" +
                                                                        ",'SWATCH_NAME3'" +
                                                                        ",'SWATCH_NAME4'" +
                                                                        ",'SWATCH_NAME5'" +
                                                                        ",'SWATCH_NAME6'" +
                                                                        ",'SWATCH_NAME7'" +
                                                                        ",'SWATCH_NAME8'" +
                                                                        ",'SWATCH_NAME9'" +
                                                                        ",'SWATCH_NAME10'" +

                                                                        ", `SWATCH_IMAGE1`" +
                                                                        ",`SWATCH_IMAGE2`" +
                                                                        ",`SWATCH_IMAGE3`" +
                                                                        ",`SWATCH_IMAGE4`" +
                                                                        ",`SWATCH_IMAGE5`" +
                                                                        ",`SWATCH_IMAGE6`" +
                                                                        ",`SWATCH_IMAGE7`" +
                                                                        ",`SWATCH_IMAGE8`" +
                                                                        ",`SWATCH_IMAGE9`" +
                                                                        ",`SWATCH_IMAGE10`" +
                                                                        ")  VALUES(" +
                                                                        "@partId, " +

                                                                        "@optionPrompt1" +
                                                                        ",@optionPrompt2" +
                                                                        ",@optionPrompt3" +
                                                                        ",@optionPrompt4" +
                                                                        ",@optionPrompt5" +
                                                                        ",@optionPrompt6" +
                                                                        ",@optionPrompt7" +
                                                                        ",@optionPrompt8" +
                                                                        ",@optionPrompt9" +
                                                                        ",@optionPrompt10" +

                                                                        ",@swatchName1" +
                                                                        ", @swatchName2" +
                                                                        ",@swatchName3" +
                                                                        ",@swatchName4" +
                                                                        ",@swatchName5" +
                                                                        ",@swatchName6" +
                                                                        ",@swatchName7" +
                                                                        ",@swatchName8" +
                                                                        ",@swatchName9" +
                                                                        ",@swatchName10" +

                                                                        ", @swatchImage1" +
                                                                        ", @swatchImage2" +
                                                                        ", @swatchImage3" +
                                                                        ", @swatchImage4" +
                                                                        ", @swatchImage5" +
                                                                        ", @swatchImage6" +
                                                                        ", @swatchImage7" +
                                                                        ", @swatchImage8" +
                                                                        ", @swatchImage9" +
                                                                        ", @swatchImage10" +
                                                                        " ); ");

                command.Parameters.AddWithValue("@partId", partSwathes.PartID);

                // Parameters are matched by name, not by position, so the order of these
                // AddWithValue calls need not follow the order in the SQL text.
                command.Parameters.AddWithValue("@swatchImage1", ImageToByteArray(partSwathes.Swatch1));
                command.Parameters.AddWithValue("@swatchImage2", ImageToByteArray(partSwathes.Swatch2));
                command.Parameters.AddWithValue("@swatchImage3", ImageToByteArray(partSwathes.Swatch3));
                command.Parameters.AddWithValue("@swatchImage4", ImageToByteArray(partSwathes.Swatch4));
                command.Parameters.AddWithValue("@swatchImage5", ImageToByteArray(partSwathes.Swatch5));
                command.Parameters.AddWithValue("@swatchImage6", ImageToByteArray(partSwathes.Swatch6));
                command.Parameters.AddWithValue("@swatchImage7", ImageToByteArray(partSwathes.Swatch7));
                command.Parameters.AddWithValue("@swatchImage8", ImageToByteArray(partSwathes.Swatch8));
                command.Parameters.AddWithValue("@swatchImage9", ImageToByteArray(partSwathes.Swatch9));
                command.Parameters.AddWithValue("@swatchImage10", ImageToByteArray(partSwathes.Swatch10));
                
                command.Parameters.AddWithValue("@swatchName1", partSwathes.SwatchName1.ToString());
                command.Parameters.AddWithValue("@swatchName2", partSwathes.SwatchName2.ToString());
                command.Parameters.AddWithValue("@swatchName3", partSwathes.SwatchName3.ToString());
                command.Parameters.AddWithValue("@swatchName4", partSwathes.SwatchName4.ToString());
                command.Parameters.AddWithValue("@swatchName5", partSwathes.SwatchName5.ToString());
                command.Parameters.AddWithValue("@swatchName6", partSwathes.SwatchName6.ToString());
                command.Parameters.AddWithValue("@swatchName7", partSwathes.SwatchName7.ToString());
                command.Parameters.AddWithValue("@swatchName8", partSwathes.SwatchName8.ToString());
                command.Parameters.AddWithValue("@swatchName9", partSwathes.SwatchName9.ToString());
                command.Parameters.AddWithValue("@swatchName10", partSwathes.SwatchName10.ToString());
                
                command.Parameters.AddWithValue("@optionPrompt1", partSwathes.OptionPrompt1.ToString());
                command.Parameters.AddWithValue("@optionPrompt2", partSwathes.OptionPrompt2.ToString());
                command.Parameters.AddWithValue("@optionPrompt3", partSwathes.OptionPrompt3.ToString());
                command.Parameters.AddWithValue("@optionPrompt4", partSwathes.OptionPrompt4.ToString());
                command.Parameters.AddWithValue("@optionPrompt5", partSwathes.OptionPrompt5.ToString());
                command.Parameters.AddWithValue("@optionPrompt6", partSwathes.OptionPrompt6.ToString());
                command.Parameters.AddWithValue("@optionPrompt7", partSwathes.OptionPrompt7.ToString());
                command.Parameters.AddWithValue("@optionPrompt8", partSwathes.OptionPrompt8.ToString());
                command.Parameters.AddWithValue("@optionPrompt9", partSwathes.OptionPrompt9.ToString());
                command.Parameters.AddWithValue("@optionPrompt10", partSwathes.OptionPrompt10.ToString());

              

                return (int)PerformCommand(command);
            }
            catch (Exception ex)
            {
                // Data.Add throws ArgumentException when the key is already present, so each
                // method uses a key of its own; a repeated key would replace the original
                // exception with that ArgumentException.
                ex.Data.Add("InsertPartSwatch", "InsertPartSwatch");
                throw ex;
            }
        }

        /// <summary>
        /// Copies the swatch rows of Old_SWATCH_DATA into SWATCH_DATA, dropping rows whose NAME and
        /// IMAGE both equal those of another row. Old_SWATCH_DATA must already exist or the
        /// statement fails. Under the CreateSwatchTable_ORIGINAL layout, the copies get new IDs and
        /// a NULL OPTION_ID, since only NAME and IMAGE are named.
        /// </summary>
        public void CopySwatchDataTable()
        {
            try
            {
                // DISTINCT compares the NAME and IMAGE pair, not NAME alone. With the keyed layout
                // from CreateSwatchTable, two old rows named Oak with different images both pass
                // DISTINCT and the second breaks the NAME key; the same happens when SWATCH_DATA
                // already holds a name being copied. SQLite then backs out the whole INSERT, so
                // nothing is copied. string.Format has no placeholders here and returns the text
                // unchanged.
                var query = string.Format("INSERT INTO  SWATCH_DATA"
                    + "(  NAME, IMAGE)"
                    + " SELECT "
                    + " distinct "
                    + "  NAME, IMAGE from Old_SWATCH_DATA;");

                PerformCommand(query, "");
            }
            catch (Exception ex)
            {
                ex.Data.Add("CopySwatchDataTable", "CopySwatchDataTable");
                throw ex;
            }
        }

        /// <summary>
        /// Creates SWATCH_DATA keyed by swatch name, with one image per name. With NAME as the key,
        /// inserting a name that is already present fails with a constraint error. Because of IF
        /// NOT EXISTS, if CreateSwatchTable_ORIGINAL ran first on this database, its layout stays
        /// and this call changes nothing.
        /// </summary>
        public void CreateSwatchTable()
        {
            try
            {
                string sql = "CREATE TABLE IF NOT EXISTS 'SWATCH_DATA' ( "
                          + "'NAME' TEXT PRIMARY KEY UNIQUE, "
                          + "'IMAGE' BLOB "
                          + "); ";

                PerformCommand(sql, "");
            }
            catch (SystemException ex)
            {

                // Only SystemException is caught here; SQLiteException derives from it through
                // DbException and ExternalException, so SQLite errors get this tag, while
                // exceptions outside that hierarchy pass up untagged.
                ex.Data.Add("CreateSwatchTable", "CreateSwatchTable");
                throw ex;
            }
        }

        /// <summary>
        /// Creates SWATCH_DATA in a layout with an integer row ID and an OPTION_ID column, where
        /// NAME is an ordinary column that may repeat. It shares the table name with
        /// CreateSwatchTable, so whichever of the two runs first on a database fixes the layout and
        /// the other becomes a no-op.
        /// </summary>
        public void CreateSwatchTable_ORIGINAL()
        {
            try
            {
                // The \t sequences put tab characters into the SQL text, and SQLite treats them as
                // plain whitespace between column name and type.
                string sql = "CREATE TABLE IF NOT EXISTS 'SWATCH_DATA' ( "
                          + "'ID'\tINTEGER PRIMARY KEY , "
                          + "'OPTION_ID'\tINTEGER, "
                          + "'NAME'\tTEXT, "
                          + "'IMAGE' BLOB "
                          + " ); ";

                PerformCommand(sql, "");
            }
            catch (SystemException ex)
            {

                ex.Data.Add("CreateSwatchTable_ORIGINAL", "CreateSwatchTable_ORIGINAL");
                throw ex;
            }
        }


        /// <summary>
        /// Creates PICTURE_DATA, one row per stored picture with its owning part, name, image
        /// bytes, catalog code, five free tags, file path and lock flag. ID INTEGER PRIMARY KEY
        /// makes ID the rowid, so inserts that leave ID out get a new number automatically;
        /// InsertPictureData and CopyPartImage both leave it out.
        /// </summary>
        public void CreatePictureDataTable()
        {
            try
            {
                // SQLite has no BOOL storage class; a column declared BOOL gets NUMERIC affinity.
                string sql = "CREATE TABLE IF NOT EXISTS 'PICTURE_DATA' ( "
                         + "'ID'\tINTEGER PRIMARY KEY , "
                         + "'PART_ID'\tINTEGER, "
                         + "'NAME'\tTEXT, "
                         + "'IMAGE' BLOB, "
                         + "'CAT_CODE'\tTEXT, "
                         + "'TAG1'\tTEXT, "
                         + "'TAG2'\tTEXT, "
                         + "'TAG3'\tTEXT, "
                         + "'TAG4'\tTEXT, "
                         + "'TAG5' TEXT, "
                         + "'PATH' TEXT, "
                         + "'LOCK' BOOL "
                         + "); ";

                PerformCommand(sql, "");
            }
            catch (SystemException ex)
            {
                ex.Data.Add("CreatePictureDataTable", "CreatePictureDataTable");
                throw ex;
            }
        }

        /// <summary>
        /// Creates PROJECT_CUSTOM_INFO, which holds the owning project ID, four images and four
        /// notes per row. Unlike most create methods here, its catch rethrows without adding a key
        /// to the exception's Data.
        /// </summary>
        public void CreateProjectLevelCustomInformation()
        {
            try
            {
                string sql = "CREATE TABLE IF NOT EXISTS 'PROJECT_CUSTOM_INFO' ( "
                            + "'ID'\tINTEGER PRIMARY KEY , "
                            + "'PROJECT_ID'  INTEGER, "
                            + " 'PROJECT_IMAGE1' BLOB, "
                            + "'PROJECT_IMAGE2' BLOB, "
                            + "'PROJECT_IMAGE3' BLOB, "
                            + "'PROJECT_IMAGE4' BLOB, "
                            + " 'PROJECT_NOTE1'\tTEXT, "
                            + "'PROJECT_NOTE2'\tTEXT, "
                            + "'PROJECT_NOTE3'\tTEXT, "
                            + "'PROJECT_NOTE4'\tTEXT "
                            + "); ";

                PerformCommand(sql, "");
            }
            catch (SystemException ex)
            {
              throw ex;
            }
        }

        /// <summary>
        /// Adds a PROJECT_CUSTOM_INFO row from the given object and returns what PerformCommand
        /// yields. ID is left out, so SQLite assigns it; on an empty table the first row gets ID 1,
        /// which is the only row GetAllProjectCustomInformation reads.
        /// </summary>
        public int InsertProjectLevelCustomInformation(DataDefinitions.ProjectCustomInformation in_projectCustomInfo)
        {
            int result = -1;
            try
            {
                 SQLiteCommand command = new SQLiteCommand("INSERT INTO PROJECT_CUSTOM_INFO  " +
                                                                          "(PROJECT_ID, PROJECT_IMAGE1,PROJECT_IMAGE2,PROJECT_IMAGE3,PROJECT_IMAGE4,PROJECT_NOTE1,PROJECT_NOTE2,PROJECT_NOTE3,PROJECT_NOTE4 )"
                                                                        + " VALUES (@projectId, @image1, @image2,@image3,@image4, @Note1, @Note2, @Note3, @Note4 ); ");

                command.Parameters.AddWithValue("@projectId", in_projectCustomInfo.ProjectID);
                // The four images are bound as they are, with no conversion, unlike
                // InsertPartSwatch, which passes its swatches through ImageToByteArray first.
                command.Parameters.AddWithValue("@image1", in_projectCustomInfo.ProjectImage1);
                command.Parameters.AddWithValue("@image2", in_projectCustomInfo.ProjectImage2);
                command.Parameters.AddWithValue("@image3", in_projectCustomInfo.ProjectImage3);
                command.Parameters.AddWithValue("@image4", in_projectCustomInfo.ProjectImage4);
                command.Parameters.AddWithValue("@Note1", in_projectCustomInfo.ProjectNote1);
                command.Parameters.AddWithValue("@Note2", in_projectCustomInfo.ProjectNote2);
                command.Parameters.AddWithValue("@Note3", in_projectCustomInfo.ProjectNote3);
                command.Parameters.AddWithValue("@Note4", in_projectCustomInfo.ProjectNote4);

                result = (int)PerformCommand(command);
            }
            catch (Exception ex)
            {
                ex.Data.Add("InsertProjectLevelCustomInformation", "InsertProjectLevelCustomInformation");
                throw ex;
            }

            return result;
        }

        /// <summary>
        /// Loads the PROJECT_CUSTOM_INFO row with ID 1 into the passed object, field by field. When
        /// no such row exists, the object is left unchanged. Rows with other IDs are never read, so
        /// a second row inserted into a table that started empty (ID 2) is not seen here.
        /// </summary>
        public void GetAllProjectCustomInformation(ref DataDefinitions.ProjectCustomInformation in_customInfo)
        {
            try
            {
                // The using block disposes the connection when it ends, including when a read
                // throws.
                using (SQLiteConnection conn = new SQLiteConnection(ConnectionString, true))
                {
                    conn.Open();

                    // ID is the integer primary key, so at most one row matches and the loop body
                    // below runs once or not at all.
                    SQLiteCommand selectCommand = new SQLiteCommand("select * from " + " PROJECT_CUSTOM_INFO WHERE ID=1;", conn);

                    SQLiteDataReader sqlReader = selectCommand.ExecuteReader();

                    while (sqlReader.Read())
                    {
                        // ProjectID is read back as text through ToString, so an integer 5 becomes
                        // "5"; a NULL column gives an empty string, because DBNull's ToString
                        // returns String.Empty.
                        in_customInfo.ProjectID = (sqlReader["PROJECT_ID"]).ToString();

                        var tmp = sqlReader["PROJECT_IMAGE1"];
                        // A NULL image keeps whatever the object already held for that image
                        // instead of clearing it, so a reused object keeps its earlier picture
                        // when the stored column is NULL.
                        if (tmp != System.DBNull.Value)
                        {
                            in_customInfo.ProjectImage1 = (byte[])tmp;
                        }

                        tmp = sqlReader["PROJECT_IMAGE2"];
                        if (tmp != System.DBNull.Value)
                        {
                            in_customInfo.ProjectImage2 = (byte[])tmp;
                        }

                        tmp = sqlReader["PROJECT_IMAGE3"];
                        if (tmp != System.DBNull.Value)
                        {
                            in_customInfo.ProjectImage3 = (byte[])tmp;
                        }

                        tmp = sqlReader["PROJECT_IMAGE4"];
                        if (tmp != System.DBNull.Value)
                        {
                            in_customInfo.ProjectImage4 = (byte[])tmp;
                        }

                        // Notes go through ToString as well, so a NULL note becomes an empty
                        // string and replaces the old value, unlike the images above.
                        in_customInfo.ProjectNote1 = (sqlReader["PROJECT_NOTE1"]).ToString();

                        in_customInfo.ProjectNote2 = (sqlReader["PROJECT_NOTE2"]).ToString();

                        in_customInfo.ProjectNote3 = (sqlReader["PROJECT_NOTE3"]).ToString();

                        in_customInfo.ProjectNote4 = (sqlReader["PROJECT_NOTE4"]).ToString();
                    }

                    sqlReader.Close();
                }
            }
            catch (SystemException ex)
            {
                ex.Data.Add("GetAllProjectCustomInformation", "GetAllProjectCustomInformation");
                throw ex;
            }
        }

        /// <summary>
        /// Creates GROUPING_DATA: one row per saved group, holding the project, the grouping key,
        /// name, description, record count, manufacturer and option lists as text, money totals and
        /// average percentages as REAL, and four images. FillGroupingInfo reads these columns back
        /// by name with fixed casts, so a changed type or name here has to be matched there.
        /// </summary>
        public void CreateGroupingDataTable()
        {
            try
            {
                // TOTAL_RECORDS is the column PurgeGroupInformation checks: rows where it is 0 get
                // deleted.
                string sql = "CREATE TABLE IF NOT EXISTS 'GROUPING_DATA' ( "
                         + "'ID'\tINTEGER PRIMARY KEY , "
                         + "'PROJECT_ID'  INTEGER, "
                         + "'GROUP_BY'\tTEXT, "
                         + "'NAME' TEXT, "
                         + "'DESCRIPTION'\tTEXT, "
                         + "'TOTAL_RECORDS'\tINTEGER, "
                         + "'MFG_IN_GROUP'\tTEXT, "
                         + "'TOTAL_LIST'\tREAL, "
                         + "'TOTAL_DEALER'\tREAL, "
                         + "'TOTAL_CUSTOMER' REAL, "
                         + "'TOTAL_MARGIN' REAL, "
                         + "'AVG_DEALER_PERCENT' REAL, "
                         + "'AVG_CUSTOMER_PERCENT' REAL, "
                         + "'AVG_MARGIN_PERCENT' REAL, "
                         + "'OPTIONS_IN_GROUP' TEXT, "
                         + "'IMAGE1' BLOB, "
                         + "'IMAGE2' BLOB, "
                         + "'IMAGE3' BLOB, "
                         + "'IMAGE4' BLOB "
                         + " ); ";

                PerformCommand(sql, "");
            }
            catch (SystemException ex)
            {
                throw ex;
            }
        }

        public int InsertGroupInformation(DataDefinitions.GroupInformation in_GroupInformation)
        {
            try
            {
                SQLiteCommand command = new SQLiteCommand("INSERT INTO GROUPING_DATA( " +
                                                                        "`PROJECT_ID`," +
                                                                        "`GROUP_BY`," +
                                                                        "`NAME`," +
                                                                        "`DESCRIPTION`," +
                                                                        "`TOTAL_RECORDS`," +
                                                                        "`MFG_IN_GROUP`," +
                                                                        "`TOTAL_LIST`," +
                                                                        "`TOTAL_DEALER`," +
                                                                        "`TOTAL_CUSTOMER`," +
                                                                        "`TOTAL_MARGIN`," +
                                                                        "`AVG_DEALER_PERCENT`," +
                                                                        "`AVG_CUSTOMER_PERCENT`," +
                                                                        "`AVG_MARGIN_PERCENT`, " +
                                                                        "'OPTIONS_IN_GROUP', " +
                                                                        "'IMAGE1', " +
                                                                        "'IMAGE2', " +
                                                                        "'IMAGE3', " +
                                                                        "'IMAGE4' " +
                                                                        ")  VALUES(" +
                                                                        "@projectId, " +
                                                                        "@grpby, " +
                                                                        "@name, " +
                                                                        "@desc, " +
                                                                        "@totrec, " +
                                                                        "@mfgingrp, " +
                                                                        "@totlist, " +
                                                                        "@totdeal, " +
                                                                        "@totcus, " +
                                                                        "@totmargin, " +
                                                                        "@avgdeal, " +
                                                                        "@avgcust, " +
                                                                        "@avgmargin, " +
                                                                        "@optingrp, " +
                                                                        "@img1, " +
                                                                        "@img2, " +
                                                                        "@img3, " +
                                                                        "@img4 " +
                                                                        "); ");

                command.Parameters.AddWithValue("@projectId", in_GroupInformation.ProjectID);
                command.Parameters.AddWithValue("@grpby", in_GroupInformation.GroupedBy);
                command.Parameters.AddWithValue("@name", in_GroupInformation.GroupName);
                command.Parameters.AddWithValue("@desc", in_GroupInformation.GroupDescription);
                command.Parameters.AddWithValue("@totrec", in_GroupInformation.TotalRecords);
                command.Parameters.AddWithValue("@mfgingrp", in_GroupInformation.MfgsInGroup);
               
                command.Parameters.AddWithValue("@totlist", in_GroupInformation.TotalList);
                command.Parameters.AddWithValue("@totdeal", in_GroupInformation.TotalDealer);
                command.Parameters.AddWithValue("@totcus", in_GroupInformation.TotalCustomer);
                command.Parameters.AddWithValue("@totmargin", in_GroupInformation.TotalMargin);
                command.Parameters.AddWithValue("@avgdeal", in_GroupInformation.AverageDealerPercent);
                command.Parameters.AddWithValue("@avgcust", in_GroupInformation.AverageCustomerPercent);
                command.Parameters.AddWithValue("@avgmargin", in_GroupInformation.AverageMarginPercent);
                command.Parameters.AddWithValue("@optingrp", in_GroupInformation.OptionsInGroup);
                command.Parameters.AddWithValue("@img1", in_GroupInformation.Image1);
                command.Parameters.AddWithValue("@img2", in_GroupInformation.Image2);
                command.Parameters.AddWithValue("@img3", in_GroupInformation.Image3);
                command.Parameters.AddWithValue("@img4", in_GroupInformation.Image4);

                return (int)PerformCommand(command);
            }
            catch (Exception ex)
            {
                ex.Data.Add("InsertGroupData", "InsertGroupData");
                throw ex;
            }
        }

        /// <summary>
        /// Overwrites every column of the GROUPING_DATA row whose ID equals in_GroupInformation.ID,
        /// including PROJECT_ID and all four images. When no row has that ID, nothing changes and
        /// no error is raised. The object has to carry the ID of an existing row, such as one
        /// filled by FillGroupingInfo.
        /// </summary>
        public void UpdateGroupInformation(DataDefinitions.GroupInformation in_GroupInformation)
        {
            try
            {
                
                // Unlike the insert, the update opens its own connection here instead of going
                // through PerformCommand.
                using (SQLiteConnection conn = new SQLiteConnection(ConnectionString, true))
                {
                    conn.Open();
                    using (SQLiteCommand updatecommand = new SQLiteCommand("UPDATE GROUPING_DATA SET " +
                                                                                "PROJECT_ID=@projectId," +
                                                                                "GROUP_BY=@grpby , " +
                                                                                "NAME=@name , " +
                                                                                "DESCRIPTION=@desc , " +
                                                                                "TOTAL_RECORDS=@totrec ," +
                                                                                "MFG_IN_GROUP=@mfgingrp ," +
                                                                                "TOTAL_LIST=@totlist , " +
                                                                                "TOTAL_DEALER=@totdeal , " +
                                                                                " TOTAL_CUSTOMER=@totcust, " +
                                                                                "TOTAL_MARGIN=@totmargin, " +
                                                                                "AVG_DEALER_PERCENT=@avgdeal," +
                                                                                "AVG_CUSTOMER_PERCENT=@avgcust, " +
                                                                                "AVG_MARGIN_PERCENT=@avgmargin, " +
                                                                                "OPTIONS_IN_GROUP=@optingrp, " +
                                                                                " IMAGE1=@img1, " +
                                                                                "IMAGE2=@img2, " +
                                                                                "IMAGE3=@img3 , " +
                                                                                "IMAGE4=@img4 " +
                                                                                "WHERE  ID=@id;", conn))
                    {


                        updatecommand.Parameters.AddWithValue("@projectId", in_GroupInformation.ProjectID);
                        updatecommand.Parameters.AddWithValue("@grpby", in_GroupInformation.GroupedBy);
                        updatecommand.Parameters.AddWithValue("@name", in_GroupInformation.GroupName);
                        updatecommand.Parameters.AddWithValue("@desc", in_GroupInformation.GroupDescription);
                        updatecommand.Parameters.AddWithValue("@totrec", in_GroupInformation.TotalRecords);
                        updatecommand.Parameters.AddWithValue("@mfgingrp", in_GroupInformation.MfgsInGroup);
                      
                        updatecommand.Parameters.AddWithValue("@totlist", in_GroupInformation.TotalList);
                        updatecommand.Parameters.AddWithValue("@totdeal", in_GroupInformation.TotalDealer);
                        // The customer total is bound as @totcust to match the SET clause above;
                        // InsertGroupInformation uses @totcus for the same column, and each name
                        // only has to agree within its own command.
                        updatecommand.Parameters.AddWithValue("@totcust", in_GroupInformation.TotalCustomer);
                        updatecommand.Parameters.AddWithValue("@totmargin", in_GroupInformation.TotalMargin);
                        updatecommand.Parameters.AddWithValue("@avgdeal", in_GroupInformation.AverageDealerPercent);
                        updatecommand.Parameters.AddWithValue("@avgcust", in_GroupInformation.AverageCustomerPercent);
                        updatecommand.Parameters.AddWithValue("@avgmargin", in_GroupInformation.AverageMarginPercent);
                        updatecommand.Parameters.AddWithValue("@optingrp", in_GroupInformation.OptionsInGroup);
                        updatecommand.Parameters.AddWithValue("@img1", in_GroupInformation.Image1);
                        updatecommand.Parameters.AddWithValue("@img2", in_GroupInformation.Image2);
                        updatecommand.Parameters.AddWithValue("@img3", in_GroupInformation.Image3);
                        updatecommand.Parameters.AddWithValue("@img4", in_GroupInformation.Image4);
                        // ID is bound last, but since parameters are matched by name, their order
                        // does not matter.
                        updatecommand.Parameters.AddWithValue("@id", in_GroupInformation.ID);
                        updatecommand.ExecuteNonQuery();
                    }
                }
            }
            catch (SystemException ex)
            {
                ex.Data.Add("UpdateGroupData", "UpdateGroupData");
                throw ex;
            }
        }

        /// <summary>
        /// Deletes the group row with the given ID. There is no try block here, so a failure
        /// reaches the caller without a Data key from this method.
        /// </summary>
        public void DeleteGroupInformation(int in_GroupId)
        {
            // The ID is written into the SQL as a quoted literal, for example ID='12'; SQLite
            // applies the column's integer affinity to the quoted text, so it still matches the
            // row whose ID is 12.
            string sql = string.Format("DELETE FROM GROUPING_DATA WHERE ID='{0}' ;", in_GroupId.ToString());

            SQLiteCommand command = new SQLiteCommand();

            command.CommandText = sql;

            PerformCommand(command);
        }

        /// <summary>
        /// Deletes every group row whose NAME equals in_groupName, so two groups that share a name
        /// are both removed.
        /// </summary>
        public void DeleteGroupInformation(string in_groupName)
        {
            string sql = "DELETE FROM GROUPING_DATA WHERE NAME=@name ;";

            SQLiteCommand command = new SQLiteCommand();

            command.CommandText = sql;
            // A null name is bound as an empty string, which deletes rows whose NAME is '' but not
            // rows whose NAME is NULL, since NULL never equals '' in SQL.
            command.Parameters.AddWithValue("@name", in_groupName ?? "");

            PerformCommand(command);
        }

        /// <summary>
        /// Removes every group whose TOTAL_RECORDS is 0. A row with a NULL TOTAL_RECORDS is kept,
        /// because NULL=0 is not true in SQL.
        /// </summary>
        public void PurgeGroupInformation()
        {
            // string.Format has no placeholders here and returns the text unchanged.
            string sql = string.Format("DELETE FROM GROUPING_DATA WHERE TOTAL_RECORDS=0;");

            SQLiteCommand command = new SQLiteCommand();

            command.CommandText = sql;

            PerformCommand(command);
        }


        /// <summary>
        /// Returns the DataTable that FillData fills with every GROUPING_DATA row; with no ORDER
        /// BY, the rows come in whatever order SQLite returns them.
        /// </summary>
        public DataTable GetGroupingInformation()
        {

            DataTable datatable = new DataTable();
            string query = "SELECT * FROM GROUPING_DATA; ";

            FillData(query, ref datatable);

            return datatable;
        }

        /// <summary>
        /// Looks up a group by ID and maps its row onto a new GroupInformation through
        /// FillGroupingInfo. When no row matches, the object comes back as its default constructor
        /// left it, not null, so a null check cannot detect a missing group;
        /// GetGroupingInformationByTag is the lookup that returns null.
        /// </summary>
        public DataDefinitions.GroupInformation GetGroupingInformation(int in_Id)
        {
            DataDefinitions.GroupInformation groupingInfo = new DataDefinitions.GroupInformation();

           
            DataTable datatable = new DataTable();

            // As in DeleteGroupInformation(int), the quoted number is matched through the integer
            // affinity of ID.
            string query = "SELECT * FROM GROUPING_DATA WHERE ID='" + in_Id.ToString() + "' ; ";
            
            FillData(query, ref datatable);

            FillGroupingInfo(ref groupingInfo, datatable);

            return groupingInfo;
        }

        /// <summary>
        /// Looks up a group by name, with the same no-match result as the ID overload. in_GroupName
        /// must not be null, because Contains would throw NullReferenceException before any query
        /// runs. If several groups share the name, FillGroupingInfo takes whichever row comes first
        /// in the result.
        /// </summary>
        public DataDefinitions.GroupInformation GetGroupingInformation(String in_GroupName)
        {
            // Doubling each apostrophe keeps it inside the SQL string literal: Bob's becomes
            // 'Bob''s', which SQLite reads back as Bob's. The Contains test only skips the Replace
            // when there is nothing to replace.
            if (in_GroupName.Contains("'"))
            {
                in_GroupName = in_GroupName.Replace("'", "''");
            }

            DataDefinitions.GroupInformation groupingInfo = new DataDefinitions.GroupInformation();

            DataTable datatable = new DataTable();
            string query = "SELECT * FROM GROUPING_DATA WHERE NAME='" + in_GroupName + "' ; ";

            FillData(query, ref datatable);

            FillGroupingInfo(ref groupingInfo, datatable);

            return groupingInfo;
        }

        /// <summary>
        /// Looks up a group by its GROUP_BY value and, unlike the other two lookups, returns null
        /// when no row matches. A null in_GroupBy passes the guard and is concatenated as an empty
        /// string, so the query then looks for GROUP_BY='' and can match rows stored with an empty
        /// key. Only the first matching row is used, even when several groups share the key.
        /// </summary>
        public DataDefinitions.GroupInformation GetGroupingInformationByTag(String in_GroupBy)
        {
            if (in_GroupBy != null && in_GroupBy.Contains("'"))
            {
                in_GroupBy = in_GroupBy.Replace("'", "''");
            }

            DataDefinitions.GroupInformation groupingInfo = new DataDefinitions.GroupInformation();

            DataTable datatable = new DataTable();
            string query = "SELECT * FROM GROUPING_DATA WHERE GROUP_BY='" + in_GroupBy + "' ; ";

            FillData(query, ref datatable);

            FillGroupingInfo(ref groupingInfo, datatable);

            // The row count is checked after FillGroupingInfo has run; on an empty table that call
            // leaves the new object untouched, and null is returned instead of it.
            if (datatable.Rows.Count > 0)
            {
                return groupingInfo;
            }
            else
            {
                return null;
            }
        }

            /// <summary>
            /// Only the first row of the table is read. When the table is empty the passed object
            /// is left exactly as it was. Text columns are cast straight to string, so a NULL in
            /// GROUP_BY, NAME, DESCRIPTION, MFG_IN_GROUP or OPTIONS_IN_GROUP throws
            /// InvalidCastException here.
            /// </summary>
            private static void FillGroupingInfo(ref DataDefinitions.GroupInformation groupingInfo, DataTable dt)
        {
            if (dt.Rows.Count > 0)
            {
                try
                {
                    // The integer columns are unboxed as Int64, the type this code expects in the
                    // DataTable, and then narrowed; Convert.ToInt32 throws OverflowException for a
                    // value outside int range, such as 3000000000. A NULL PROJECT_ID or
                    // TOTAL_RECORDS fails the Int64 cast with InvalidCastException.
                    groupingInfo.ID = Convert.ToInt32((Int64)dt.Rows[0]["ID"]);
                    groupingInfo.ProjectID = Convert.ToInt32((Int64)dt.Rows[0]["PROJECT_ID"]);
                    groupingInfo.GroupedBy = (string)dt.Rows[0]["GROUP_BY"];
                    groupingInfo.GroupName = (string)dt.Rows[0]["NAME"];
                    groupingInfo.GroupDescription = (string)dt.Rows[0]["DESCRIPTION"];
                    groupingInfo.MfgsInGroup = (string)dt.Rows[0]["MFG_IN_GROUP"];
                    // REAL columns are unboxed as Double; a NULL total or average, or a cell
                    // holding any other boxed type, throws InvalidCastException, which the catch
                    // below tags and rethrows.
                    groupingInfo.TotalList = (Double)dt.Rows[0]["TOTAL_LIST"];
                    groupingInfo.TotalDealer = (Double)dt.Rows[0]["TOTAL_DEALER"];
                    groupingInfo.TotalCustomer = (Double)dt.Rows[0]["TOTAL_CUSTOMER"];
                    groupingInfo.TotalMargin = (Double)dt.Rows[0]["TOTAL_MARGIN"];
                    groupingInfo.TotalRecords = Convert.ToInt32((Int64)dt.Rows[0]["TOTAL_RECORDS"]);
                    groupingInfo.AverageCustomerPercent = (Double)dt.Rows[0]["AVG_CUSTOMER_PERCENT"];
                    groupingInfo.AverageDealerPercent = (Double)dt.Rows[0]["AVG_DEALER_PERCENT"];
                    groupingInfo.AverageMarginPercent = (Double)dt.Rows[0]["AVG_MARGIN_PERCENT"];
                    groupingInfo.OptionsInGroup = (string)dt.Rows[0]["OPTIONS_IN_GROUP"];

                    // Only the images are checked for NULL: a NULL image leaves the object's
                    // existing value in place rather than failing, so groups stored without
                    // pictures still load.
                    var tmp = dt.Rows[0]["IMAGE1"];
                    if (tmp != System.DBNull.Value)
                    {
                        groupingInfo.Image1 = (byte[])tmp;
                    }


                    tmp = dt.Rows[0]["IMAGE2"];
                    if (tmp != System.DBNull.Value)
                    {
                        groupingInfo.Image2 = (byte[])tmp;
                    }

                    tmp = dt.Rows[0]["IMAGE3"];
                    if (tmp != System.DBNull.Value)
                    {
                        groupingInfo.Image3 = (byte[])tmp;
                    }

                    tmp = dt.Rows[0]["IMAGE4"];
                    if (tmp != System.DBNull.Value)
                    {
                        groupingInfo.Image4 = (byte[])tmp;
                    }
                }
                catch (Exception ex)
                {
                    // None of the three GetGroupingInformation methods catches anything, so this
                    // key is the only tag such a mapping failure carries from this file.
                    ex.Data.Add("FillGroupingInfo", "FillGroupingInfo");
                    throw ex;
                }
            }
        }

        /// <summary>
        /// Creates STATUS_ICON_DATA, one icon blob per row tied to a part; CopyPartStatusIcon
        /// copies its rows from one part to another. Its catch rethrows without adding a Data key.
        /// </summary>
        public void CreateStatusIconDataTable()
        {
            try
            {
                string sql = "CREATE TABLE IF NOT EXISTS 'STATUS_ICON_DATA' ( "
                         + "'ID'\tINTEGER PRIMARY KEY , "
                         + "'PART_ID'\tINTEGER, "
                         + "'ICON' BLOB "
                         + "); ";

                PerformCommand(sql, "");
            }
            catch (SystemException ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Adds one picture row for a part and returns what PerformCommand yields. ID is left out,
        /// so SQLite assigns the next rowid; nothing here stops a part from gaining several
        /// pictures, and GetPartPictureName then returns only one of their names.
        /// </summary>
        public int InsertPictureData(DataDefinitions.PictureData in_PictureData)
        {
            int result = -1;
            try
            {
                // The eleven columns and eleven values run in the same order; the using block
                // disposes the command once PerformCommand has returned.
                using (SQLiteCommand command = new SQLiteCommand("INSERT INTO PICTURE_DATA " +
                                                                        "(PART_ID, NAME, IMAGE, CAT_CODE, TAG1, TAG2, TAG3, TAG4, TAG5, PATH, LOCK ) "
                                                                        + "VALUES (@partId, @name,  @image, @catcode, @tag1, @tag2, @tag3, @tag4, @tag5, @path, @locked ); "))
                {
                    command.Parameters.AddWithValue("@partId", in_PictureData.PartID);
                    command.Parameters.AddWithValue("@name", in_PictureData.Name);
                    command.Parameters.AddWithValue("@image", in_PictureData.Picture);
                    command.Parameters.AddWithValue("@catcode", in_PictureData.CatalogCode);
                    command.Parameters.AddWithValue("@tag1", in_PictureData.Tag1);
                    command.Parameters.AddWithValue("@tag2", in_PictureData.Tag2);
                    command.Parameters.AddWithValue("@tag3", in_PictureData.Tag3);
                    command.Parameters.AddWithValue("@tag4", in_PictureData.Tag4);
                    command.Parameters.AddWithValue("@tag5", in_PictureData.Tag5);
                    command.Parameters.AddWithValue("@path", in_PictureData.FilePath);
                    command.Parameters.AddWithValue("@locked", in_PictureData.Lock);

                    result = (int)PerformCommand(command);
                }
                return result;
            }
            catch (Exception ex)
            {
                ex.Data.Add("InsertPictureData", "InsertPictureData");
                throw ex;
            }
        }

        /// <summary>
        /// Replaces every column of the PICTURE_DATA row whose ID equals id, taking the new values
        /// from in_PictureData; the row is chosen by the separate id argument, not by any field of
        /// the data object.
        /// </summary>
        public void UpdatePictureData(DataDefinitions.PictureData in_PictureData, int id)
        {
            try
            {

                using (SQLiteConnection conn = new SQLiteConnection(ConnectionString, true))
                {
                    conn.Open();
                    // The row is matched by its ID, so the other pictures of the part stay as they
                    // are. When no row has that ID, nothing is changed and no error is raised.
                    using (SQLiteCommand updatecommand = new SQLiteCommand("UPDATE PICTURE_DATA " +
                                                                            "SET  " +
                                                                            "PART_ID=@partId, " +
                                                                            "NAME=@name, " +
                                                                            "IMAGE=@image, " +
                                                                            "CAT_CODE=@catcode, " +
                                                                            "TAG1= @tag1, " +
                                                                            "TAG2=@tag2, " +
                                                                            "TAG3=@tag3, " +
                                                                            "TAG4=@tag4, " +
                                                                            "TAG5=@tag5, " +
                                                                            "PATH=@path, " +
                                                                            "LOCK=@locked WHERE ID=@id", conn))
                    {


                        // Binding @id first is fine, because parameters are matched by name, not
                        // by their place in the SQL.
                        updatecommand.Parameters.AddWithValue("@id", id);
                        updatecommand.Parameters.AddWithValue("@partId", in_PictureData.PartID);
                        updatecommand.Parameters.AddWithValue("@name", in_PictureData.Name);
                        updatecommand.Parameters.AddWithValue("@image", in_PictureData.Picture);
                        updatecommand.Parameters.AddWithValue("@catcode", in_PictureData.CatalogCode);
                        updatecommand.Parameters.AddWithValue("@tag1", in_PictureData.Tag1);
                        updatecommand.Parameters.AddWithValue("@tag2", in_PictureData.Tag2);
                        updatecommand.Parameters.AddWithValue("@tag3", in_PictureData.Tag3);
                        updatecommand.Parameters.AddWithValue("@tag4", in_PictureData.Tag4);
                        updatecommand.Parameters.AddWithValue("@tag5", in_PictureData.Tag5);
                        updatecommand.Parameters.AddWithValue("@path", in_PictureData.FilePath);
                        updatecommand.Parameters.AddWithValue("@locked", in_PictureData.Lock);
                        updatecommand.ExecuteNonQuery();
                    }
                }
            }
            catch (SystemException ex)
            {
                ex.Data.Add("UpdatePictureData", "UpdatePictureData");
                throw ex;
            }
        }

        

        /// <summary>
        /// Returns the NAME of a picture that belongs to partID, or an empty string when the part
        /// has none. Every matching row is read and each one overwrites the previous, so with two
        /// pictures named front and back, the result is the NAME of whichever row SQLite returns
        /// last.
        /// </summary>
        public string GetPartPictureName(int partID)
        {
        
            string pictureName = "";

            try
            {
                using (SQLiteConnection conn = new SQLiteConnection(ConnectionString, true))
                {
                    conn.Open();

                    SQLiteCommand selectCommand = new SQLiteCommand("select NAME from "
                                                                       + "PICTURE_DATA "
                                                                       + " WHERE PART_ID=@partID;", conn);
                    selectCommand.Parameters.AddWithValue("@partID", partID);

                    SQLiteDataReader sqlReader = selectCommand.ExecuteReader();

                    while (sqlReader.Read())
                    {
                        // A NULL NAME gives an empty string, because DBNull's ToString returns
                        // String.Empty, so the result looks the same as when no row is found.
                        pictureName = (sqlReader["NAME"]).ToString();
                    }

                    sqlReader.Close();
                }
            }
            catch (SystemException ex)
            {
                ex.Data.Add("Get Part Picture Name", "GetPartPictureName");
                throw ex;
            }
            return pictureName;
        }

        /// <summary>
        /// Duplicates every PICTURE_DATA row of sourcePartId under destinationPartId in one INSERT
        /// ... SELECT. For example, with source 7 holding two pictures and destination 9, two new
        /// rows appear with PART_ID 9 and fresh IDs, and the rows of part 7 stay. A source without
        /// pictures inserts nothing; calling it twice, or with source equal to destination, doubles
        /// the rows.
        /// </summary>
        public int CopyPartImage(int sourcePartId, int destinationPartId)
        {
            try
            {
                // The destination ID goes into the select list as a bare number, so every copied
                // row gets that constant; the source ID is compared as a quoted literal, which the
                // integer affinity of PART_ID turns back into a number. ID is left out of both
                // lists, so each copy receives a new one.
                SQLiteCommand command = new SQLiteCommand(string.Format("INSERT INTO PICTURE_DATA "
                                                                        + "(PART_ID, NAME, IMAGE, CAT_CODE, TAG1, TAG2, TAG3, TAG4, TAG5, PATH, LOCK ) SELECT "
                                                                        + "{0}"
                                                                        + ", NAME, IMAGE, CAT_CODE, TAG1, TAG2, TAG3, TAG4, TAG5, PATH, LOCK "
                                                                        + "FROM PICTURE_DATA WHERE PART_ID='{1}' ; ", destinationPartId.ToString(), sourcePartId.ToString()));

                return (int)PerformCommand(command);
            }
            catch (Exception ex)
            {
                ex.Data.Add("CopyPartImage", "CopyPartImage");
                throw ex;
            }
        }

        /// <summary>
        /// Copies every STATUS_ICON_DATA row of sourcePartId to destinationPartId the same way
        /// CopyPartImage copies pictures: only ICON is carried over, PART_ID becomes the
        /// destination constant and ID is newly assigned. Returns what PerformCommand yields; a
        /// source without icons inserts nothing.
        /// </summary>
        public int CopyPartStatusIcon(int sourcePartId, int destinationPartId)
        {
            try
            {
                SQLiteCommand command = new SQLiteCommand(string.Format("INSERT INTO STATUS_ICON_DATA "
                                                                       + "(PART_ID, ICON ) SELECT "
                                                                       + "{0}"
                                                                       + ", ICON "
                                                                       + "FROM STATUS_ICON_DATA WHERE PART_ID='{1}' ; ", destinationPartId.ToString(), sourcePartId.ToString()));

                return (int)PerformCommand(command);
            }
            catch (Exception ex)
            {
                ex.Data.Add("CopyPartStatusIcon", "CopyPartStatusIcon");
                throw ex;
            }
        }
    }
}
