/*
 * Maps a PROJECT_MANAGEMENT row, holding a name, sales number, department, phone, mobile, email
 * and a custom field, to an object through LINQ to SQL attributes. There is no constructor, so
 * every string property starts as null and id stays null until set.
 */
using System.Data.Linq;
using System.Data.Linq.Mapping;

namespace LanleVel.Specification
{
    [System.Data.Linq.Mapping.Table(Name = "PROJECT_MANAGEMENT")]
    public class ProjectManagement
    {
        [Column(Name = "ID", IsPrimaryKey = true)]
        public int? id { get; set; }

        [Column(Name = "NAME")]
        public string Name { get; set; }

        [Column(Name = "SALES_NUMBER")]
        public string SalesNumber { get; set; }

        [Column(Name = "DEPARTMENT")]
        public string Department { get; set; }

        [Column(Name = "PHONE")]
        public string Phone { get; set; }

        [Column(Name = "MOBILE")]
        public string Mobile { get; set; }

        [Column(Name = "EMAIL")]
        public string Email { get; set; }

        [Column(Name = "CUSTOM")]
        public string Custom { get; set; }

    }
}
