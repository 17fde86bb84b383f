using System;
using System.Data.SQLite;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using LanleVel.Specification;
using LanleVel.Specification.DataDefinitions;
using Xunit;

namespace LanleVelSpecification.Tests
{
    // One class: the address book keeps its connection string in a static field.
    public class MasterAddressBookTests
    {
        static MasterAddressBook NewBook(out string folder)
        {
            folder = Path.Combine(Path.GetTempPath(), "mab-" + Guid.NewGuid().ToString("N")) + Path.DirectorySeparatorChar;
            Directory.CreateDirectory(folder);
            return new MasterAddressBook(folder, "address.db");
        }

        [Fact]
        public void NewBook_SeedsTypesLabelsAndProfile()
        {
            var book = NewBook(out _);
            Assert.Equal(new[] { "N", "R", "Q", "RL" }, book.ReadOrderTYPE().Select(o => o.code));
            Assert.Equal(4, book.companyTypeList.Count);
            Assert.Equal(new[] { "Customer", "Vendor", "Installer", "Manufacturer" }, book.ReadAllCompanyTYPE());
            book.InsertCompanyType("Designer");
            book.InsertOrderType(new orderType("X", "Export"));
            Assert.Equal(5, book.CompanyTypeCount());
            Assert.Equal("Export", book.ReadOrderTYPE().Last().description);
            Assert.Equal("Custom 1", book.ReadAllCustomerLabels().DealerCustom1LBL);
            book.UpdateDealerCustomerLabel(1, new DealerCustomerLabel { DealerCustom1LBL = "Region" });
            Assert.Equal("Region", book.ReadAllCustomerLabels().DealerCustom1LBL);
            book.InsertCustomSIFCodes(new CustomSIFCodes { Profile = "Spec" });
            book.DeleteCustomProfile("Spec");
            Assert.Equal(new[] { "ProjectSpec" }, book.GetCustomSIFProfileName());
        }

        [Fact]
        public void Companies_InsertSearchUpdateImportDelete()
        {
            var book = NewBook(out string folder);
            int id = book.InsertCompanyAddressSQLite(new CompanyInformation { Company = "Acme Office", City = "Springfield" });
            Assert.Equal(new[] { "Acme Office" }, book.SearchCompanys("Acme"));
            book.UpdateCompanyAddress(id, new CompanyInformation { Company = "Acme Office", City = "Shelbyville" });
            var acme = book.GetAllCompanyInfo(book.ConnectionString).Single();
            Assert.Equal("Shelbyville", acme.City);
            acme.Company = "Acme Office Supply";
            book.UpdateCompanyAddress(acme);
            Assert.Equal(new[] { "Acme Office Supply" }, book.searchRow("Office").Select(r => (string)r["COMPANY"]));

            File.WriteAllText(folder + "c.csv", "COMPANY,CITY\nBeta Desk,Ogdenville\nBeta,Capital City\n");
            Assert.Equal(DialogResult.Yes, book.ImportCompanyAddressCSV(folder + "c.csv"));
            File.WriteAllText(folder + "c.cif", "[Company]\nCompany=It's Chairs\nZip=12345\n");
            Assert.Equal(DialogResult.Yes, book.ImportPSCIF(folder + "c.cif"));
            var all = book.GetAllCompanyInfo(book.ConnectionString);
            Assert.Equal(new[] { "Acme Office Supply", "Beta Desk", "Beta", "It's Chairs" }, all.Select(c => c.Company));
            Assert.Equal("12345", all[3].PostalCode);

            book.DeleteCompany("Beta");
            Assert.Equal(new[] { "Acme Office Supply", "Beta Desk", "It's Chairs" }, book.GetAllCompanyInfo(book.ConnectionString).Select(c => c.Company));
            Assert.True(book.HasData("COMPANY"));
            Assert.False(book.HasData("NO_SUCH_TABLE"));
        }

        [Fact]
        public void TaxChargesNotesAndDealerInfo()
        {
            var book = NewBook(out _);
            book.InsertAddedTax(new TaxInformation { Description = "State", TaxRate = 6, ApplyTo = "Sell", TaxAmount = 12 });
            book.UpdateTaxInfo("State", 7.5, "List", true);
            var tax = book.GetTaxData().Single();
            Assert.Equal("7.5 List True 0", $"{tax.TaxRate} {tax.ApplyTo} {tax.includeTax} {tax.TaxAmount}");

            book.InsertAdditionalCharges(new AdditionalChargeInformation { Description = "Freight", Percentage = 3, Taxable = true, ChargeAmount = 30 });
            var charge = book.GetAdditionalChargeData().Single();
            Assert.Equal("Freight 3 True 30", $"{charge.Description} {charge.Percentage} {charge.Taxable} {charge.ChargeAmount}");

            book.InsertPrintNotes(new PrintNotes { Notes = "Deliver to dock 4", Print = true });
            Assert.True(book.ReadAllPrintNotes().Single().Print);
            book.DeleteAllPrintNotes();
            Assert.Empty(book.ReadAllPrintNotes());

            book.InsertProjectInfoDealerInfoSQLite(new DealerInformation { ProjectId = "3", Company = "Dealer Co", Email = "d@example.com" });
            var dealer = new DealerInformation();
            book.ReadAllDealerInfoData(ref dealer);
            Assert.Equal("3 Dealer Co d@example.com", $"{dealer.ProjectId} {dealer.Company} {dealer.Email}");
        }

        [Fact]
        public void PerformCommand_RethrowsTheSqliteError()
        {
            var book = NewBook(out string folder);
            var ex = Assert.Throws<SQLiteException>(() => book.PerformCommand("INSERT INTO NO_SUCH_TABLE VALUES (1)"));
            Assert.True(ex.Data.Contains("PerformCommand"));
            ex = Assert.Throws<SQLiteException>(() => book.PerformCommand(new SQLiteCommand("INSERT INTO NO_SUCH_TABLE VALUES (1)")));
            Assert.True(ex.Data.Contains("PerformCommand"));

            // An import whose inserts fail reports no success.
            File.WriteAllText(folder + "c.cif", "[Company]\nCompany=Beta Desk\n");
            book.dropTable("COMPANY");
            Assert.Equal(DialogResult.None, book.ImportPSCIF(folder + "c.cif"));
        }
    }
}
