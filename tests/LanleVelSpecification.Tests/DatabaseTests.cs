using System;
using System.Data;
using System.Data.SQLite;
using System.Drawing;
using System.IO;
using System.Linq;
using LanleVel.Specification;
using LanleVel.Specification.DataDefinitions;
using Xunit;

namespace LanleVelSpecification.Tests
{
    public class DatabaseTests
    {
        static string NewPath() => Path.Combine(Path.GetTempPath(), "spec-" + Guid.NewGuid().ToString("N") + ".db");

        static Database NewProject(out string path)
        {
            path = NewPath();
            var db = new Database(path);
            Assert.True(db.CreateDatabase());
            return db;
        }

        static int Count(Database db, string sql)
        {
            var dt = new DataTable();
            db.FillData(sql, ref dt);
            return Convert.ToInt32(dt.Rows[0][0]);
        }

        static long OpenPlain(string path)
        {
            using (var c = new SQLiteConnection("Data Source=" + path + ";"))
            {
                c.Open();
                return (long)new SQLiteCommand("SELECT COUNT(*) FROM sqlite_master", c).ExecuteScalar();
            }
        }

        [Fact]
        public void CreateDatabase_MakesAnEncryptedProjectThatOpens()
        {
            var db = NewProject(out string path);
            Assert.True(db.TestConnection());
            var tables = db.GetSchemaTables().Rows.Cast<DataRow>().Select(r => (string)r["name"]).ToList();
            foreach (var t in new[] { "ITEM_DATA", "ATTRIBUTE_DATA", "PROJECT_INFORMATION", "COMMENTS", "ORDER_INFORMATION", "SHIPTO", "SOLDTO",
                                      "ADDRESS_3", "DEALERINFO", "INSTALLATION", "BILLTO", "CAD_BLOCK", "PART_OPTIONS", "COLUMN_VIEWING_DATA" })
                Assert.Contains(t, tables);
            Assert.ThrowsAny<SQLiteException>(() => OpenPlain(path));
            Assert.False(new Database(NewPath()).TestConnection());

            var linq = new LINQConnection(path);
            Assert.Equal(0, linq.ProjectData.Count() + linq.Items.Count() + linq.Discounts.Count() + linq.PartOptions.Count() + linq.AttibuteData.Count());
            linq.CloseConnection();
        }

        [Fact]
        public void Items_ListInLineOrderWithTotals()
        {
            var db = NewProject(out string path);
            db.PerformCommand("INSERT INTO ITEM_DATA (LINE_NUMBER, QTY, PART_NUM, PART_DESC, TAG1, ENT_DESC, LIST_PRICE, LIST_PRICE_EXT, CUSTOMER_EXT, DEALER_EXT, PROJECT_ID, TAXABLE) " +
                              "VALUES (2, 3, 'B-2', 'Desk', 'Office', 'Acme', 100, 300, 270, 150, 7, 1)");
            db.PerformCommand("INSERT INTO ITEM_DATA (LINE_NUMBER, QTY, PART_NUM, PART_DESC, TAG1, LIST_PRICE, LIST_PRICE_EXT) VALUES (1, 2, 'A-1', 'Chair', 'Office', 50, 100)");

            var items = db.GetItemDataList();
            Assert.Equal(new[] { "A-1", "B-2" }, items.Select(i => i.PartNumber));
            Assert.Equal(7, items[1].ProjectID);
            Assert.Equal(1, items[0].ProjectID);
            Assert.True(items[1].Taxable);
            Assert.Equal("", items[0].Area);
            Assert.Equal(new double?[] { 8, 12 }, db.GetItemDataList(true, 4).Select(i => i.Quantity));

            DataRow totals = db.GetExtendedTotals().Rows[0];
            Assert.Equal(400.0, (double)totals["TOTAL_LIST"]);
            Assert.Equal(150.0, (double)totals["TOTAL_DEALER"]);
            Assert.Equal(150.0, (double)db.GetListPriceTotalsByTag("TAG1", "Office").Rows[0]["TOTAL"]);
            Assert.Equal(2, db.GetPartsByTag("TAG1", "Office").Rows.Count);
            Assert.Single(db.GetManufacturersByTag("PART_NUM", "B-2").Rows);
            Assert.Equal("B-2 : Desk", db.GetPartNameAndDescription(items[1].ID));
            Assert.Equal(3, db.GetNextIdFrom("ITEM_DATA"));

            // Partial rows: their unnamed value columns hold NULL.
            db.PerformCommand("INSERT INTO PART_OPTIONS (CODE) VALUES ('ASH'); INSERT INTO ATTRIBUTE_DATA (NOTE) VALUES ('N1'); " +
                              "INSERT INTO PROJECT_INFORMATION (NAME) VALUES ('Office'); INSERT INTO DISCOUNTS (TAG1) VALUES ('Office')");
            var linq = new LINQConnection(path);
            var rows = linq.Items.Where(i => i.ListPrice > 10).ToList();
            Assert.Equal(new double?[] { 100, 50 }, rows.Select(i => i.ListPrice));
            Assert.Null(rows[1].Status);
            Assert.Equal("ASH N1 Office 1", linq.PartOptions.ToList()[0].Code + " " + linq.AttibuteData.ToList()[0].Note + " " + linq.ProjectData.ToList()[0].Name + " " + linq.Discounts.ToList()[0].ID);
            rows[1].Quantity = 5;
            linq.Items.InsertOnSubmit(new ItemData { ID = 10, LineNumber = 3, PartNumber = "C-3", Quantity = 1, ProjectID = 1 });
            linq.Items.Context.SubmitChanges();
            Assert.Equal(2, linq.Items.Count(i => i.LineNumber < 3));
            linq.CloseConnection();
            Assert.Equal("A-1 5 B-2 3 C-3 1", string.Join(" ", db.GetItemDataList().Select(i => i.PartNumber + " " + i.Quantity)));

            // A file whose ITEM_DATA declares PROJECT_ID INTEGER: the read fails, rather than listing no rows.
            var create = new DataTable();
            db.FillData("SELECT sql FROM sqlite_master WHERE name='ITEM_DATA'", ref create);
            db.PerformCommand("DROP TABLE ITEM_DATA; " + ((string)create.Rows[0][0]).Replace("'PROJECT_ID' INT,", "'PROJECT_ID' INTEGER,"));
            db.PerformCommand("INSERT INTO ITEM_DATA (LINE_NUMBER, PART_NUM, PROJECT_ID) VALUES (1, 'A-1', 7)");
            Assert.True(Assert.Throws<InvalidCastException>(() => db.GetItemDataList()).Data.Contains("GetItemDataList"));
        }

        [Fact]
        public void PartOptionsAttributesAndClipboard()
        {
            var db = NewProject(out _);
            foreach (var part in new[] { 1, 2, 3 })
            {
                var insert = new SQLiteCommand("INSERT INTO PART_OPTIONS (PART_ID, PROMPT, CODE, DESCRIPTION, PRICE, SWATCH_NAME) VALUES (@part, 'Finish', @code, 'Wood', 12.5, 'Red'), (@part, 'Base', 'CHR', 'Chrome', 5, '')");
                insert.Parameters.AddWithValue("@part", part);
                insert.Parameters.AddWithValue("@code", part == 3 ? "OAK" : "ASH");
                db.PerformCommand(insert);
            }
            db.PerformCommand("INSERT INTO ATTRIBUTE_DATA (PART_ID, NOTE, DESCRIPTION) VALUES (1, 'N1', 'Fabric grade')");

            var options = db.GetOptionList("1");
            Assert.Equal(new[] { "ASH", "CHR" }, options.Select(o => o.Code));
            Assert.Equal(12.5, options[0].Price);
            Assert.Equal("Red", options[0].SwatchName);
            Assert.True(db.ComparePartOptions(1, 2));
            Assert.False(db.ComparePartOptions(1, 3));
            Assert.Equal(17.5, (double)db.GetPartOptionTotal(1).Rows[0]["TOTAL"]);
            Assert.Equal(3, db.GetPartOptionsGrouped().Rows.Count);
            // Options with no prompt (NULL) compare as well.
            db.PerformCommand("INSERT INTO PART_OPTIONS (PART_ID, CODE) VALUES (4, 'ASH'), (5, 'ASH'), (6, 'OAK')");
            Assert.True(db.ComparePartOptions(4, 5));
            Assert.True(db.ComparePartOptions(db.GetPartOptions(), 4, 5));
            Assert.False(db.ComparePartOptions(db.GetPartOptions(), 4, 6));
            var attr = db.GetAttributeList(1).Single();
            Assert.Equal("N1 Fabric grade", attr.Note + " " + attr.Description);

            db.CreateOptionClipboardTable();
            Assert.Equal(1, db.InsertOptionClipboardData(new OptionClipboard { ClipboardName = "Set A", ClipboardOptionCode = "ASH", ClipboardOptionPrice = "12.5" }));
            var clip = db.GetOptionClipboardList("Set A").Single();
            Assert.Equal("ASH 12.5", clip.ClipboardOptionCode + " " + clip.ClipboardOptionPrice);
            db.DeleteOptionClipboard("Set A");
            Assert.Empty(db.GetOptionClipboardList("Set A"));
        }

        [Fact]
        public void ColumnViews_InsertReadUpdateDelete()
        {
            var db = NewProject(out _);
            int id = db.InsertColumnViewData(new ColumnViewData { Type = "Grid", Name = "Dealer's view", ColumnData = "QTY;PART_NUM" });
            var view = db.GetColumnViewDataByName("Dealer's view");
            Assert.Equal(id, view.ID);
            view.ColumnData = "PART_NUM";
            db.UpdateColumnViewData(view);
            Assert.Equal("PART_NUM", db.GetColumnViewDataByName("Dealer's view").ColumnData);
            db.DeleteColumnViewData(id);
            Assert.Equal(0, db.GetColumnViewDataByName("Dealer's view").ID);
        }

        [Fact]
        public void Grouping_ReadsBackTotalsAndPurgesEmptyGroups()
        {
            var db = NewProject(out _);
            int id = db.InsertGroupInformation(new GroupInformation { ProjectID = 7, GroupedBy = "TAG1", GroupName = "Office", TotalRecords = 2, TotalList = 400, TotalMargin = 55 });
            db.InsertGroupInformation(new GroupInformation { GroupedBy = "TAG2", GroupName = "Empty" });

            var group = db.GetGroupingInformation(id);
            Assert.Equal(55.0, group.TotalMargin);
            Assert.Equal(7, group.ProjectID);
            Assert.Equal(400.0, db.GetGroupingInformation("Office").TotalList);
            Assert.Null(db.GetGroupingInformationByTag("TAG9"));
            group.GroupName = "Office 2";
            db.UpdateGroupInformation(group);
            Assert.Equal("TAG1", db.GetGroupingInformationByTag("TAG1").GroupedBy);
            Assert.Equal(id, db.GetGroupingInformation("Office 2").ID);
            Assert.Equal(1, Count(db, "SELECT COUNT(*) FROM GROUPING_DATA WHERE PROJECT_ID=7 AND TOTAL_MARGIN=55"));
            db.PurgeGroupInformation();
            Assert.Equal(1, db.GetGroupingInformation().Rows.Count);
            db.DeleteGroupInformation("Office 2");
            Assert.Equal(0, db.GetGroupingInformation().Rows.Count);
        }

        [Fact]
        public void PicturesStatusIconsAndSwatches()
        {
            var db = NewProject(out _);
            var red = new Bitmap(4, 3);
            db.InsertPictureData(new PictureData { PartID = 1, Name = "front.png", Picture = new byte[] { 1, 2 }, Lock = true });
            db.CopyPartImage(1, 2);
            Assert.Equal("front.png", db.GetPartPictureName(2));
            int side = db.InsertPictureData(new PictureData { PartID = 2, Name = "side.png" });
            db.UpdatePictureData(new PictureData { PartID = 2, Name = "back.png" }, side);
            Assert.Equal("back.png", db.GetPartPictureName(2));
            Assert.Equal(1, Count(db, "SELECT COUNT(*) FROM PICTURE_DATA WHERE PART_ID=2 AND NAME='front.png'"));
            Assert.Equal("front.png", db.GetPartPictureName(1));

            db.PerformCommand("INSERT INTO STATUS_ICON_DATA (PART_ID, ICON) VALUES (1, x'01')");
            db.CopyPartStatusIcon(1, 5);
            Assert.Equal(1, Count(db, "SELECT COUNT(*) FROM STATUS_ICON_DATA WHERE PART_ID=5"));

            var insert = new SQLiteCommand("INSERT INTO SWATCH_DATA (NAME, IMAGE) VALUES ('Red', @img)");
            using (var ms = new MemoryStream()) { red.Save(ms, System.Drawing.Imaging.ImageFormat.Png); insert.Parameters.AddWithValue("@img", ms.ToArray()); }
            db.PerformCommand(insert);
            db.PerformCommand("INSERT INTO PART_OPTIONS (PART_ID, PROMPT, CODE, SWATCH_NAME) VALUES (1, 'Finish', 'R', 'Red'), (1, 'Base', 'B', '')");
            db.CreatePartOptionSwatchTable();
            var swatch = db.getPartOptionSwatches().Single();
            Assert.Equal("Finish Red", swatch.OptionPrompt + " " + swatch.SwatchName);
            Assert.Equal(red.Size, swatch.SwatchImage.Size);

            db.CreatePartSwatchTable();
            Assert.Equal(1, db.InsertPartSwatch(new PartSwatch { PartID = 1, Swatch1 = red, SwatchName1 = "Red", OptionPrompt1 = "Finish" }));
            var dt = new DataTable();
            db.FillData("SELECT * FROM PART_SWATCH", ref dt);
            Assert.Equal(red.Size, Image.FromStream(new MemoryStream((byte[])dt.Rows[0]["SWATCH_IMAGE1"])).Size);
            Assert.Equal(DBNull.Value, dt.Rows[0]["SWATCH_IMAGE2"]);
            Assert.Equal("", dt.Rows[0]["SWATCH_NAME2"]);
        }

        [Fact]
        public void ProjectCustomInformation_RoundTrips()
        {
            var db = NewProject(out _);
            Assert.Equal(1, db.InsertProjectLevelCustomInformation(new ProjectCustomInformation { ProjectID = "4", ProjectImage2 = new byte[] { 9 }, ProjectNote1 = "Rush" }));
            var info = new ProjectCustomInformation();
            db.GetAllProjectCustomInformation(ref info);
            Assert.Equal("4 Rush ", info.ProjectID + " " + info.ProjectNote1 + " " + info.ProjectNote2);
            Assert.Null(info.ProjectImage1);
            Assert.Equal(new byte[] { 9 }, info.ProjectImage2);
        }

        [Fact]
        public void Schema_InspectionAndOldTableMigrations()
        {
            var db = NewProject(out _);
            Assert.True(db.tableExists("SHIPTO"));
            Assert.False(db.tableExists("Old_SHIPTO"));
            Assert.True(db.CheckIfColumnExists("ITEM_DATA", "YARDAGE"));
            Assert.True(db.CheckIfColumnExists("ITEM_DATA", "yardage"));
            Assert.False(db.CheckIfColumnExists("NO_SUCH_TABLE", "ID"));
            db.AlterTableAddColumn("SHIPTO", "CUSTOM", "nvarchar(80)", "''");
            Assert.Equal(18, db.GetTableInfo("SHIPTO").Rows.Count);
            Assert.Contains(db.GetDatabaseSchema().Rows.Cast<DataRow>(), r => (string)r["TABLE_NAME"] == "ITEM_DATA");

            db.PerformCommand("INSERT INTO SHIPTO (ID, COMPANY) VALUES (5, 'Acme')");
            db.RenameTable("SHIPTO", "Old_SHIPTO");
            db.CreateShipToTable();
            db.copySHIPTOTable();
            Assert.Equal(1, Count(db, "SELECT COUNT(*) FROM SHIPTO WHERE ID=5 AND COMPANY='Acme'"));

            // An old file: options without swatch names, swatches keyed by option id.
            db.PerformCommand("DROP TABLE SWATCH_DATA");
            db.CreateSwatchTable_ORIGINAL();
            db.PerformCommand("INSERT INTO PART_OPTIONS (ID, PART_ID, CODE) VALUES (7, 1, 'R')");
            db.PerformCommand("INSERT INTO SWATCH_DATA (OPTION_ID, NAME, IMAGE) VALUES (7, 'Red', x'01'), (8, 'Red', x'01')");
            db.RenameTable("PART_OPTIONS", "Old_PART_OPTIONS");
            db.CreatePartOptionsTable();
            db.CopyPartOptionsTable();
            db.CopySwatchName();
            db.RenameTable("SWATCH_DATA", "Old_SWATCH_DATA");
            db.CreateSwatchTable();
            db.CopySwatchDataTable();
            Assert.Equal("Red", db.GetOptionList("1").Single().SwatchName);
            Assert.Equal(1, Count(db, "SELECT COUNT(*) FROM SWATCH_DATA"));
            db.UpdateNullValue("PART_OPTIONS", "KEY_NUMBER");
            Assert.Equal("", db.GetOptionList("1").Single().KeyNumber);
            db.CompactDatabase(db.ConnectionString);
        }

        [Fact]
        public void Encryption_SetPasswordThenClear()
        {
            string path = NewPath();
            SQLiteConnection.CreateFile(path);
            using (var c = new SQLiteConnection("Data Source=" + path + ";"))
            {
                c.Open();
                new SQLiteCommand("CREATE TABLE T (X)", c).ExecuteNonQuery();
            }
            var db = new Database(path);
            db.SetPassword();
            Assert.ThrowsAny<SQLiteException>(() => OpenPlain(path));
            Assert.Equal(1, db.GetSchemaTables().Rows.Count);
            db.ClearPassword();
            Assert.Equal(1, OpenPlain(path));
        }
    }
}
