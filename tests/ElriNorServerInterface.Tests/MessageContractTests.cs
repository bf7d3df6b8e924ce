/*
 * Round-trips the PMS / E-Plex message classes through BinaryFormatter. It checks that payload
 * bytes, the re-enqueue flag and tags come back equal, and that the inner message object is set
 * after deserialization.
 */
using System.IO;
using System.Runtime.Serialization.Formatters.Binary;
using EVVETIA.ElriNor.ServerInterface;
using EVVETIA.Wireless.BLayer.WirelessTools;
using Xunit;

namespace ElriNorServerInterface.Tests
{
	public class MessageContractTests
	{
		private static T RoundTrip<T>(T message)
		{
			MemoryStream stream = new MemoryStream();
			new BinaryFormatter().Serialize(stream, message);
			// Rewinding is needed because Serialize leaves the position at the end, where
			// Deserialize would find nothing to read.
			stream.Position = 0;
			return (T)new BinaryFormatter().Deserialize(stream);
		}

		// The messages cross the PMS / E-Plex link whole, with their DHSP message
		[Fact]
		public void MessagesSurviveSerialization()
		{
			EPlexToPMSMsgEx reply = new EPlexToPMSMsgEx();
			reply.SerializedRawData = new byte[] { 0x02, 0x41, 0x03 };
			reply.bReEnqueued = true;
			reply.Tag = "room 101";
			EPlexToPMSMsgEx replyCopy = RoundTrip(reply);
			Assert.Equal(reply.SerializedRawData, replyCopy.SerializedRawData);
			Assert.True(replyCopy.bReEnqueued);
			Assert.Equal("room 101", replyCopy.Tag);
			Assert.NotNull(replyCopy.m_xDHSPmsgObj);

			PMSToEPlexMsgEx request = new PMSToEPlexMsgEx();
			request.Tag = "check-in";
			PMSToEPlexMsgEx requestCopy = RoundTrip(request);
			Assert.Equal("check-in", requestCopy.Tag);
			Assert.NotNull(requestCopy.m_xDHSPmsgObj);
			// A default PQueueObject must also serialize and deserialize.
			Assert.NotNull(RoundTrip(new PQueueObject()));
		}
	}
}
