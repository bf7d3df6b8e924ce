/*
 * Plays both the PMS and the E-Plex side in one process. EPlexEndPoint is published as a singleton
 * on a loopback TCP remoting channel and then called through a proxy, so each call crosses the
 * channel. Because both ends share the process, Main reads the server's static Received counter
 * directly after the call. Finally, an EPlexToPMSMsgEx goes through BinaryFormatter and back to
 * show which fields survive.
 */
using System;
using System.Collections;
using System.IO;
using System.Runtime.Remoting;
using System.Runtime.Remoting.Channels;
using System.Runtime.Remoting.Channels.Tcp;
using System.Runtime.Serialization.Formatters.Binary;
using EVVETIA.ElriNor.ServerInterface;
using EVVETIA.GEN.Tools;
using EVVETIA.Wireless.BLayer.WirelessTools;

namespace ElriNorServerInterface.Example
{
	/// <summary>
	/// E-Plex side of the link for this example: takes the queue objects the PMS interface sends.
	/// </summary>
	public class EPlexEndPoint : MarshalByRefObject, IWirelessInterfacePMS2EPlex
	{
		/// <summary>
		/// Counts every SendPQueueObjectToEPlex call, whether the object is null or not.
		/// </summary>
		public static int Received;

		public EVVETIATools.eMonRetCodes SendPQueueObjectToEPlex(PQueueObject PQueueMsg)
		{
			Received++;
			// A null queue object gives Failed; anything else gives Success.
			return PQueueMsg != null ? EVVETIATools.eMonRetCodes.Success : EVVETIATools.eMonRetCodes.Failed;
		}

		public bool GetServerVersion(ref string sServerVersion)
		{
			sServerVersion = typeof(EPlexEndPoint).Assembly.GetName().Version.ToString();
			return true;
		}

		public bool Test()
		{
			return true;
		}
	}

	/// <summary>
	/// Sends the PMS / E-Plex messages over a loopback remoting channel, as the two processes do.
	/// </summary>
	class Program
	{
		static void Main()
		{
			Hashtable channelProperties = new Hashtable();
			channelProperties["port"] = 0;
			channelProperties["bindTo"] = "127.0.0.1";
			channelProperties["machineName"] = "127.0.0.1";
			ChannelServices.RegisterChannel(new TcpChannel(channelProperties, null, null), false);
			RemotingConfiguration.RegisterWellKnownServiceType(typeof(EPlexEndPoint), "EPlex", WellKnownObjectMode.Singleton);
			// Takes the first registered channel, which here is the one registered just above.
			string uri = ((ChannelDataStore)((TcpChannel)ChannelServices.RegisteredChannels[0]).ChannelData).ChannelUris[0];

			IWirelessInterfacePMS2EPlex ePlex = (IWirelessInterfacePMS2EPlex)Activator.GetObject(typeof(IWirelessInterfacePMS2EPlex), uri + "/EPlex");
			// The server fills this in through the ref parameter, and remoting sends the value
			// back.
			string version = string.Empty;
			Console.WriteLine("Test: " + ePlex.Test() + ", server version: " + (ePlex.GetServerVersion(ref version) ? version : "none"));
			Console.WriteLine("SendPQueueObjectToEPlex: " + ePlex.SendPQueueObjectToEPlex(new PQueueObject()) + ", received " + EPlexEndPoint.Received);

			EPlexToPMSMsgEx reply = new EPlexToPMSMsgEx();
			reply.SerializedRawData = new byte[] { 1, 2, 3 };
			reply.bReEnqueued = true;
			reply.Tag = "room 101";
			MemoryStream stream = new MemoryStream();
			new BinaryFormatter().Serialize(stream, reply);
			stream.Position = 0;
			EPlexToPMSMsgEx copy = (EPlexToPMSMsgEx)new BinaryFormatter().Deserialize(stream);
			Console.WriteLine("EPlexToPMSMsgEx after serialization: Tag " + copy.Tag + ", " + copy.SerializedRawData.Length + " bytes, re-enqueued " + copy.bReEnqueued + ", M_XDHSP " + (copy.m_xDHSPmsgObj != null));
		}
	}
}
