/*
 * Collects one bill of materials and sends it through the Snowplow wrapper. The constructor turns
 * the header data into a self-describing event under the BOM schema. Each AddPartData call turns
 * one PartEntryData into a context under the entry schema. Submit sends the header with all
 * gathered contexts, then empties the lists so the same object can gather the next batch. The
 * wrapper belongs to this instance and is set to null by Dispose, so Submit and GetEndPoint need
 * an undisposed object.
 */
using Snowplow.Tracker.Models;
using Snowplow.Tracker.Models.Contexts;
using System;
using System.Collections.Generic;

namespace Mitavan.Lib.Analytics
{
    public class SpecBillOfMaterials : IDisposable
    {
        // Use CIL versions of the BOM schemas
        private static readonly string bomSchema = "iglu:com.mitavan.analytics.cil/bill_of_materials/jsonschema/1-0-0";
        private static readonly string bomSchemaPartEntry = "iglu:com.mitavan.analytics.cil/bill_of_materials_entry/jsonschema/1-0-0";
        private string m_dataId = "";
        private string m_modification_date = "";
        private double m_totalList = 0;
        private string m_sell_currency = "";
        /// <summary>
        /// Holds rows from AddRowData; Submit sends only contextList, while Clear empties both
        /// lists.
        /// </summary>
        private readonly List<IContext> partData;
        public SelfDescribingJson headerEventData;
        /// <summary>
        /// Part-entry contexts in the order AddPartData was called; this is the list Submit sends.
        /// </summary>
        public List<IContext> contextList = new List<IContext>();

        private Snowplow sp;

        private bool _disposed = false;

        public SpecBillOfMaterials(SpecBOMHeaderData hd, bool processLocal = false, bool useRemoteTestServer=false)
        {
            // The processLocal and useRemoteTestServer flags go straight to the wrapper.
            sp = new Snowplow("Spec Application", processLocal, useRemoteTestServer);

            partData = new List<IContext>();

            headerEventData = new SelfDescribingJson(bomSchema, hd.EventData);
        }

        public void AddRowData(GenericContext pData)
        {
            partData.Add(pData);
        }

        /// <summary>
        /// Counts only entries added through AddPartData, not those from AddRowData.
        /// </summary>
        public int GetRowCount()
        {
            return contextList.Count;
        }

        public void AddPartData(PartEntryData pData)
        {
            // Sets the entry schema, then maps each property to a snake_case key; for example,
            // Quantity 2 and ListPrice 10.5 become quantity 2 and list_price 10.5.
            GenericContext g = new GenericContext()
                .SetSchema(bomSchemaPartEntry)
                .Add("enterprise_code", pData.EnterpriseCode)
                .Add("catalogue_code", pData.CatalogueCode)
                .Add("catalogue_version", pData.CatalogueVersion)
                .Add("status", pData.Status)
                .Add("part_number", pData.PartNumber)
                .Add("part_description", pData.PartDescription)
                .Add("options", pData.Options)
                .Add("quantity", pData.Quantity)
                .Add("list_price", pData.ListPrice)
                .Add("lead_time", pData.LeadTime)
                .Build();
            contextList.Add(g);
        }

        public void Clear()
        {
            partData.Clear();
            contextList.Clear();
        }

        public string GetEndPoint()
        {
            return sp.GetEndPoint();
        }

        public bool Submit()
        {
            sp.SubmitBOM(m_dataId, headerEventData, contextList);
            // clear data
            Clear();
            // Returns true whenever SubmitBOM returns without throwing.
            return true;
        }

        #region IDispose implementation

        ~SpecBillOfMaterials()
        {
            Dispose();
        }

        protected virtual void Dispose(bool disposing)
        {
            // The flag turns any later call into a no-op, so the wrapper is disposed at most once.
            if (!_disposed)
            {
                if (disposing)
                {
                    if (sp != null)
                    {
                        sp.Dispose();
                        sp = null;
                    }
                }
                _disposed = true;
            }
        }
        public void Dispose()
        {
            Dispose(true);
            // Managed cleanup is already done, so the finalizer need not run.
            GC.SuppressFinalize(this);
        }
        #endregion

    }

    public class PartEntryData
    {
        public string EnterpriseCode { get; set; }
        public string CatalogueCode { get; set; }
        public string CatalogueVersion { get; set; }
        public int Status { get; set; }
        public string PartNumber { get; set; }
        public string PartDescription { get; set; }
        public List<Dictionary<string, object>> Options { get; set; }
        public double Quantity { get; set; }
        public double ListPrice { get; set; }
        public string LeadTime { get; set; }
        /// <summary>
        /// Every property gets a non-null default except LeadTime, which stays null.
        /// </summary>
        public PartEntryData()
        {
            EnterpriseCode = "";
            CatalogueCode = "";
            CatalogueVersion = "";
            Status = 0;
            PartNumber = "";
            PartDescription = "";
            Options = new List<Dictionary<string, object>>();
            Quantity = 0;
            ListPrice = 0;
        }
    }
}
