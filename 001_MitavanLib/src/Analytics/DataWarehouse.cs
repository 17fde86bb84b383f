using System;
using System.Collections.Generic;
using Snowplow.Tracker.Models;
using Snowplow.Tracker.Models.Contexts;

namespace Mitavan.Lib.Analytics
{
    public enum DataWarehouseActionType
    {
        Installed,
        Uninstall
    }

    public class DataWarehouseAction
    {
        public int EnterpriseId { get; set; }
        public string EnterpriseCode { get; set; }
        public string EnterpriseName { get; set; }
        public DataWarehouseActionType Action { get; set; }
    }

    /// <summary>
    /// Catalogue installs and uninstalls of the warehouse: one event for the user with one context
    /// per action. Submit sends them and clears the list.
    /// </summary>
    public class DataWarehouse : IDisposable
    {
        private static readonly string dwSchema = "iglu:com.mitavan.analytics.cil/data_warehouse/jsonschema/1-0-0";
        private static readonly string dwSchemaAction = "iglu:com.mitavan.analytics.cil/data_warehouse_action/jsonschema/1-0-0";
        private readonly string userId;
        private readonly List<IContext> contextList = new List<IContext>();
        private Snowplow sp;

        public DataWarehouse(string userId, bool isAnalyticsLocal)
        {
            this.userId = userId;
            sp = new Snowplow("Data Warehouse", isAnalyticsLocal, false);
        }

        public bool Add(DataWarehouseAction action)
        {
            try
            {
                contextList.Add(new GenericContext()
                    .SetSchema(dwSchemaAction)
                    .Add("enterprise_id", action.EnterpriseId)
                    .Add("enterprise_code", action.EnterpriseCode)
                    .Add("enterprise_name", action.EnterpriseName)
                    .Add("action", action.Action.ToString())
                    .Build());
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// False when there is nothing to send or the send failed.
        /// </summary>
        public bool Submit()
        {
            if (contextList.Count == 0)
            {
                return false;
            }
            bool r = sp.Submit(new SelfDescribingJson(dwSchema, new Dictionary<string, object> { { "user_id", userId } }), contextList);
            contextList.Clear();
            return r;
        }

        public void Dispose()
        {
            if (sp != null)
            {
                sp.Dispose();
                sp = null;
            }
        }
    }
}
