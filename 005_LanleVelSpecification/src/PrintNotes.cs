/*
 * Maps a PRINT_NOTES row: a nullable primary-key id, a NOTES text column and a PRINT flag mapped
 * as a bool.
 */
using System.Data.Linq;
using System.Data.Linq.Mapping;

namespace LanleVel.Specification
{
    [System.Data.Linq.Mapping.Table(Name = "PRINT_NOTES")]
    public class PrintNotes
    {
        [Column(Name = "ID", IsPrimaryKey = true)]
        public int? id { get; set; }

        [Column(Name = "NOTES")]
        public string Notes { get; set; }

        [Column(Name = "PRINT")]
        public bool Print { get; set; }

    }
}
