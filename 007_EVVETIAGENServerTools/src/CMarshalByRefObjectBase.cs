using System;
using EVVETIA.GEN.Tools;

namespace EVVETIA.GEN.Server.Tools
{
    /// <summary>
    /// Base of the objects the server host publishes by remoting (CSqlDbManager, CMonitoringManager):
    /// each one gets its SQL services, its event log and the EVVETIA tools, built as CAuditManager builds them.
    /// </summary>
    public class CMarshalByRefObjectBase : MarshalByRefObject
    {
        public CMarshalByRefObjectBase()
        {
            CAuditManager services = new CAuditManager();

            SqlServices = services.SqlServices;
            LogEvent = services.LogEvent;
            EvvetiaTools = services.EvvetiaTools;
        }

        /// <summary>
        /// The host publishes one instance for as long as it runs: no lease ends it.
        /// </summary>
        public override object InitializeLifetimeService()
        {
            return null;
        }

        public CSqlDbServices SqlServices { get; set; }

        public LogMessages LogEvent { get; set; }

        public EVVETIATools EvvetiaTools { get; set; }
    }
}
