/*
 * Defines serializable message envelopes for each direction between PMS and EPlex, each wrapping
 * an M_XDHSP object and a Tag, and interfaces that send PQueueObject messages either way and
 * return an eMonRetCodes result.
 */
using System;

using EVVETIA.Wireless.BLayer.WirelessTools;
using EVVETIA.GEN.Tools;

namespace EVVETIA.ElriNor.ServerInterface
{
    public class EplexPMSInterfaces
    {
        public EplexPMSInterfaces()
        {

        }

        
    }

    [Serializable]
    public class PMSToEPlexMsgEx
    {
        public M_XDHSP m_xDHSPmsgObj = new M_XDHSP();
        public string Tag = string.Empty;
    }

    [Serializable]
    public class EPlexToPMSMsgEx
    {
        /// <summary>
        /// Starts null and false; only the EPlex-to-PMS envelope carries raw bytes and a re-enqueue
        /// flag.
        /// </summary>
        public byte[] SerializedRawData = null;
        public bool bReEnqueued = false;

        public M_XDHSP m_xDHSPmsgObj = new M_XDHSP();
        public string Tag = string.Empty;
    }


    public interface IWirelessInterfacePMS2EPlex
    {
        EVVETIATools.eMonRetCodes SendPQueueObjectToEPlex(PQueueObject PQueueMsg);
        bool GetServerVersion(ref string sServerVersion);
        bool Test();
    }

    public interface IWirelessInterfaceEPlex2PMS
    {
        EVVETIATools.eMonRetCodes SendPQueueObjectToPMS(PQueueObject PQueueMsg);
    }

}
