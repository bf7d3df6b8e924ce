using System;
using System.Net.Sockets;
using System.Collections;

namespace EVVETIA.GEN.Tools
{
	//Data transmission direction for connections
	public enum ClientDirection
	{
		In,
		Out,
		Left,
		Right,
		Both
	}

	//Callback for accepted connection attempts
	public delegate bool ClientConnect(Server serv,ClientInfo new_client);
	//Callback for closed connections
	public delegate void ConnectionClosed(ClientInfo ci);
	//Callback for strings read on a stream connection
	public delegate void ConnectionRead(ClientInfo ci, string text);
	//Callback for bytes read on a message or code/message connection
	public delegate void ConnectionReadBytes(ClientInfo ci,byte[] bytes,int len);
	//Callback for coded messages
	public delegate void ConnectionReadMessage(ClientInfo ci,uint code, byte[] bytes,int len);

	//Identifies the method of sending/receiving a message
	public enum MessageType : int
	{
		Unmessaged	 = 0,
		EndMarker	 = 1,
		Length		 = 2,
		CodeAndLength= 3
	}

	// A priority specific queue: Updatable to change the priority once a message has been received
	public interface PQueue : ICloneable, IList
	{
		//Add a new object into the queue.
		int Enqueue(object obj,int iPriority);
		//Extract the object with the HIGHEST priority. (In the event of a tie, return the oldest one)
		object Dequeue();
		//Look at the highest priority object, but don't dequeue it.
		object Peek();
		//Change the priority of an object.
		void Update(int i);
	}

	public struct ParameterType
	{
		public const byte Unparameterised	=0;
		public const byte Int				=1;
		public const byte Uint				=2;
		public const byte String			=3;
		public const byte Byte				=4;
	}

	//Structure for storing timeout information
	struct TimeOutInfo
	{
		public uint Duration;
		public uint RefTransNumber;
		public DateTime EndDateTime;
		public object UserObj;
	}

	//Server accepting the connections (ClientConnect callback)
	public class Server
	{
	}

	//Connection of one client (callbacks above)
	public class ClientInfo
	{
	}
}
