using System;

namespace EVVETIA.Wireless.BLayer.WirelessTools
{
    //E-Plex wireless (DHSP) message carried between the PMS interface and the E-Plex server
    [Serializable]
    public class M_XDHSP
    {
    }

    //Object queued for sending over the PMS / E-Plex link
    [Serializable]
    public class PQueueObject
    {
    }
}
