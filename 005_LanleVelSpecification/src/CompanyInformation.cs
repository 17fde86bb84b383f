/*
 * Maps a row of the COMPANY table, holding a company's code, type, name, address and contact
 * details, to an object via LINQ to SQL column attributes. The nullable ID is the primary key, and
 * every other column is a string.
 */
using System;
using System.Data.Linq;
using System.Data.Linq.Mapping;

namespace LanleVel.Specification
{
    [Table(Name = "COMPANY")]
    public class CompanyInformation
    {
        /// <summary>
        /// Declared as a nullable int, so an object made by the constructor carries no key until
        /// one is assigned.
        /// </summary>
        [Column(Name ="ID", IsPrimaryKey = true)]
        public int? ID { get; set; }
        [Column(Name = "TYPE")]
        public string Type { get; set; }
        [Column(Name = "CODE")]
        public string Code { get; set; }
        [Column(Name = "COMPANY")]
        public string Company { get; set; }

        [Column(Name = "ADDRESS1")]
        public string Address1 { get; set; }

        [Column(Name = "ADDRESS2")]
        public string Address2 { get; set; }

        [Column(Name = "ADDRESS3")]
        public string Address3 { get; set; }

        [Column(Name = "CITY")]
        public string City { get; set; }

        [Column(Name = "STATE")]
        public string State { get; set; }

        [Column(Name = "COUNTRY")]
        public string Country { get; set; }

        [Column(Name = "POSTALCODE")]
        public string PostalCode { get; set; }

        [Column(Name = "CONTACTNAME")]
        public string ContactName { get; set; }

        [Column(Name = "PHONE")]
        public string Phone { get; set; }

        [Column(Name = "EMAIL")]
        public string Email { get; set; }

        [Column(Name = "CUSTOM")]
        public string Custom { get; set; }



        /// <summary>
        /// Sets all fourteen string columns to empty strings, so a freshly created record never
        /// carries null text; ID is left null because nothing here assigns it.
        /// </summary>
        public CompanyInformation()
        {
            Custom = "";
            Email = "";
            Phone = "";
            Type = "";
            ContactName = "";
            PostalCode = "";
            Country = "";
            State = "";
            City = "";
            Address1 = "";
            Address2 = "";
            Address3 = "";
            Company = "";
            Code = "";
        }
    }
}
