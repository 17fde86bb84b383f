/*
 * Connects to a SQLite database file through a LINQ DataContext and exposes five typed tables,
 * each bound to a mapping class from DataDefinitions. The constructor builds the single connection
 * that all the tables share, and CloseConnection closes it.
 */
using System.Data.Linq;
using System.Data.Linq.Mapping;
using System.Data.SQLite;

namespace LanleVel.Specification
{
    [Database]
    public class LINQConnection
    {
        SQLiteConnection theconnection;

        public Table<DataDefinitions.ProjectInformation> ProjectData;
        public Table<DataDefinitions.ItemData> Items;
        public Table<DataDefinitions.DiscountData> Discounts;
        public Table<DataDefinitions.OptionData> PartOptions;
        public Table<DataDefinitions.AttributeData> AttibuteData;

        public void CloseConnection()
        {
            theconnection.Close();
        }
        public LINQConnection(string fullDatabaseName)
        {
            // The caller's path is concatenated in as the Data Source value; every other setting
            // is fixed.
            string connString = "DbLinqProvider=Sqlite;version=3; " +
            "Compress=true; " +
            "Data Source=" + fullDatabaseName + "; " +
            "Password=DATABASE_PASSWORD_PLACEHOLDER; ";
            
            theconnection = new SQLiteConnection(connString, true);

            // The DataContext lives only in this local variable, but each table returned from it
            // keeps it reachable through the public fields.
            DataContext con = new DataContext(theconnection);

            
            ProjectData = con.GetTable<DataDefinitions.ProjectInformation>();
            Items = con.GetTable<DataDefinitions.ItemData>();
            PartOptions = con.GetTable<DataDefinitions.OptionData>();
            Discounts = con.GetTable<DataDefinitions.DiscountData>();
            AttibuteData = con.GetTable<DataDefinitions.AttributeData>();
        }

    }
}
