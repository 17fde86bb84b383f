/*
 * Maps a NOTES row: a nullable primary-key id, eight free-text columns NOTES1 to NOTES8, and a
 * PRINT column. Here PRINT is mapped as a string, unlike the bool of the same name in PrintNotes.
 * With no constructor, every string property starts as null.
 */
using System.Data.Linq;
using System.Data.Linq.Mapping;

namespace LanleVel.Specification
{
    [System.Data.Linq.Mapping.Table(Name = "NOTES")]
    public class NotesTable
    {
        [Column(Name = "ID", IsPrimaryKey = true)]
        public int? id
        {
            get;
            set;
        }

        [Column(Name = "NOTES1")]
        public string Notes1 { get; set; }

        [Column(Name = "NOTES2")]
        public string Notes2 { get; set; }

        [Column(Name = "NOTES3")]
        public string Notes3 { get; set; }

        [Column(Name = "NOTES4")]
        public string Notes4 { get; set; }

        [Column(Name = "NOTES5")]
        public string Notes5 { get; set; }

        [Column(Name = "NOTES6")]
        public string Notes6 { get; set; }

        [Column(Name = "NOTES7")]
        public string Notes7 { get; set; }

        [Column(Name = "NOTES8")]
        public string Notes8 { get; set; }

        [Column(Name = "PRINT")]
        public string Print { get; set; }

    }
}
