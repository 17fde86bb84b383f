using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using Mitavan.Lib;
using Mitavan.Lib.Analytics;
using Mitavan.Lib.Extensions;
using Mitavan.Lib.Images;
using Mitavan.Lib.IO;
using Xunit;

namespace MitavanLib.Tests
{
    public class CoreTests
    {
        private static string NewTempDir()
        {
            string dir = Path.Combine(Path.GetTempPath(), "MitavanLib.Tests", Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            return dir;
        }

        [Fact]
        public void PMPointer_PublicFolderFromPUBLIC_PointerXmlAndDebugMarker()
        {
            Assert.Equal(Environment.GetEnvironmentVariable("PUBLIC"), PMPointer.GetPublicFolder);
            PMPointer.RemovePointerXML();
            Assert.False(PMPointer.PMPointerExists());
            Assert.Equal(PMPointer.GetDefaultDataPath, PMPointer.GetDataPath());
            Assert.True(File.Exists(Path.Combine(PMPointer.GetPublicFolder, "LanleVel", "PMPointer.xml")));
            Assert.Equal(-1, PMPointer.GetMultiUser());
            // master.db reaches native SQLite, which knows only the platform separator
            Assert.Equal(Path.Combine(PMPointer.GetPublicFolder, "LanleVel", "Data", "master.db"), PMPointer.GetMasterDBPath());

            string data = NewTempDir();
            PMPointer.SaveDataPath(data);
            PMPointer.SaveMultiUser(1);
            Assert.Equal(data, PMPointer.GetDataPath());
            Assert.Equal(1, PMPointer.GetMultiUser());
            Assert.Equal(data + "\\E1\\Symbols\\2D", PMPointer.Get2DSymbolsPath("E1"));
            PMPointer.CreatePointerXML();
            Assert.Equal(PMPointer.GetDefaultDataPath, PMPointer.GetDataPath());

            PMPointer.WriteDebugFile();
            Assert.True(PMPointer.isDebug());
            PMPointer.RemoveDebugFile();
            Assert.False(PMPointer.isDebug());
        }

        [Fact]
        public void Logger_WritesNamedFileTargetWithoutDialog_AndTrims()
        {
            var logger = new Logger("Warehouse", "", false);
            string file = logger.GetFileName();
            Assert.StartsWith(PMPointer.GetPublicFolder, file);
            logger.Info("info line");
            logger.Debug("debug line", false);
            logger.Error("error line", new InvalidOperationException("boom"), false);
            string text = File.ReadAllText(file);
            Assert.Contains("| INFO | info line", text);
            Assert.Contains("| ERROR | error line System.InvalidOperationException: boom", text);
            Assert.DoesNotContain("debug line", text);

            string dest = NewTempDir();
            int lines = File.ReadAllLines(file).Length;
            string trimmed = logger.TrimLogFile("Warehouse", 2, dest);
            Assert.Equal(Path.Combine(dest, "Warehouse.log"), trimmed);
            Assert.Equal(File.ReadAllLines(file).Skip(lines - 2), File.ReadAllLines(trimmed));
            // a log shorter than the rows asked for is handed back untouched
            Assert.Equal(file, logger.TrimLogFile("Warehouse", lines + 1, dest));
        }

        [Fact]
        public void Analytics_SubmittedLocally()
        {
            using (var bom = new SpecBillOfMaterials(new SpecBOMHeaderData { SellCurrency = "EUR" }, true))
            {
                string endPoint = bom.GetEndPoint();
                Assert.StartsWith(PMPointer.GetTempFolder(), endPoint);
                int before = File.Exists(endPoint) ? File.ReadAllLines(endPoint).Length : 0;
                bom.AddPartData(new PartEntryData { PartNumber = "PN-1", Quantity = 2 });
                Assert.Equal(1, bom.GetRowCount());
                Assert.True(bom.Submit());
                Assert.Equal(0, bom.GetRowCount());
                string line = File.ReadAllLines(endPoint).Last();
                Assert.Equal(before + 1, File.ReadAllLines(endPoint).Length);
                Assert.Contains("bill_of_materials/jsonschema", line);
                Assert.Contains("\"sell_currency\":\"EUR\"", line);
                Assert.Contains("\"part_number\":\"PN-1\"", line);
            }

            using (var dw = new DataWarehouse("user-7", true))
            {
                Assert.False(dw.Submit());
                Assert.True(dw.Add(new DataWarehouseAction { EnterpriseId = "12".ToInt32(), EnterpriseCode = "ACME", Action = DataWarehouseActionType.Uninstall }));
                Assert.True(dw.Submit());
                Assert.False(dw.Submit());
                string line = File.ReadAllLines(Path.Combine(PMPointer.GetTempFolder(), "Data Warehouse analytics.json")).Last();
                Assert.Contains("\"user_id\":\"user-7\"", line);
                Assert.Contains("\"enterprise_id\":12,\"enterprise_code\":\"ACME\"", line);
                Assert.Contains("\"action\":\"Uninstall\"", line);
            }
        }

        [Fact]
        public void ImageCrypto_FolderRoundTrip_AndSwatches()
        {
            string src = NewTempDir(), mat = NewTempDir(), dst = NewTempDir(), sw = NewTempDir(), fit = NewTempDir();
            using (var bmp = new Bitmap(400, 300))
            {
                using (Graphics g = Graphics.FromImage(bmp))
                {
                    g.Clear(Color.Blue);
                }
                bmp.Save(Path.Combine(src, "blue.png"), ImageFormat.Png);
            }
            var crypto = new ImageCrypto();
            crypto.EncryptFolder(src, mat);
            Assert.True(File.Exists(Path.Combine(mat, "blue.mat")));
            Assert.NotEqual(File.ReadAllBytes(Path.Combine(src, "blue.png")), File.ReadAllBytes(Path.Combine(mat, "blue.mat")));
            crypto.DecryptFolder(mat, dst);
            using (var back = new Bitmap(Path.Combine(dst, "blue.png")))
            {
                Assert.Equal(new Size(400, 300), back.Size);
                Assert.Equal(Color.Blue.ToArgb(), back.GetPixel(150, 50).ToArgb());
            }

            crypto.SwatchCropAndResizeFolder(src, sw);
            crypto.SwatchResizeFolder(src, fit);
            using (var crop = new Bitmap(Path.Combine(sw, "blue.png")))
            using (var resized = new Bitmap(Path.Combine(fit, "blue.png")))
            {
                Assert.Equal(new Size(256, 256), crop.Size);
                Assert.Equal(Color.Blue.ToArgb(), crop.GetPixel(250, 250).ToArgb());
                // proportional fit
                Assert.Equal(new Size(256, 192), resized.Size);
            }
        }

        [Fact]
        public void Utilities_PriceZone_MoveFile_Locks()
        {
            Assert.Equal(1, Utilities.GetPriceZone(""));
            Assert.Equal(3, Utilities.GetPriceZone("3"));
            Assert.Equal(2, Utilities.GetPriceZone("CAD"));
            Assert.Equal(1, Utilities.GetPriceZone("USD"));
            Assert.Equal("a b", Utilities.ReplaceCarriageReturn("a\rb"));
            Assert.Equal("", Utilities.ReplaceCarriageReturn(null));

            string dir = NewTempDir();
            string from = Path.Combine(dir, "a.txt"), to = Path.Combine(dir, "sub", "b.txt");
            File.WriteAllText(from, "new");
            Directory.CreateDirectory(Path.GetDirectoryName(to));
            File.WriteAllText(to, "old");
            Assert.True(Utilities.MoveFile(from, to));
            Assert.Equal("new", File.ReadAllText(to));
            Assert.False(Utilities.IsFileLocked(to));
            Assert.True(Utilities.IsFileLocked(from));
            Assert.Null(Utilities.GetImageFromFileNonLocking(to));
        }
    }
}
