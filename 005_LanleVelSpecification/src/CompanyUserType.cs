/*
 * Maps a COMPANYTYPE row: a nullable primary-key ID and a TYPE string.
 */
using System.Data.Linq.Mapping;

namespace LanleVel.Specification
{
    [Table(Name = "COMPANYTYPE")]
    public class CompanyUserType
    {
        [Column(Name = "ID", IsPrimaryKey = true)]
        public int? ID { get; set; }
        [Column(Name = "TYPE")]
        public string Type { get; set; }
    }
}
