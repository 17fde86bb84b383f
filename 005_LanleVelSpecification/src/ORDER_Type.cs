/*
 * Maps an ORDERTYPE row to an object. The property names differ from the column names: TypeCode is
 * bound to CODE and TypeDesc to DESCRIPTION.
 */
using System;
using System.Data.Linq;
using System.Data.Linq.Mapping;

namespace LanleVel.Specification
{
    [System.Data.Linq.Mapping.Table(Name = "ORDERTYPE")]
    public class ORDER_Type
    {
        [Column(Name = "ID", IsPrimaryKey = true)]
        public int? ID { get; set; }

        [Column(Name = "CODE")]
        public string TypeCode { get; set; }

        [Column(Name = "DESCRIPTION")]
        public string TypeDesc { get; set; }
    }
}
