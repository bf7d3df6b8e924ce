using System;
using System.Net;
using System.Net.NetworkInformation;
using FendaVik.Commands;
using FendaVik.Enums;

namespace FendaVik.Example
{
    /// <summary>
    /// Builds a door-open request frame for a controller and parses the controller's reply frame.
    /// </summary>
    internal static class Program
    {
        // The reply a controller sends to the request below: DoorControl, DataType Response, IsSuccess = 1.
        private const string ReplyFrame = "AA-1B-00-02-DA-0C-04-02-00-07-00-11-22-33-44-55-7F-00-00-01-01-00-00-00-01-CD-04-00-00-A0";

        private static void Main()
        {
            var request = new DoorControl
            {
                Door1Action = DoorActions.Open,
                Door1Seconds = 5,
                SequenceID = 7,
                MAC = PhysicalAddress.Parse("00-11-22-33-44-55"),
                IP = IPAddress.Loopback,
                ControllerAddress = 1
            };
            Console.WriteLine("Request {0}: {1}", request.CommandType, BitConverter.ToString(request.Serialize()));
            Console.Write(request);

            byte[] reply = Array.ConvertAll(ReplyFrame.Split('-'), part => Convert.ToByte(part, 16));
            var answer = (DoorControl)CommandBase.Deserialize(reply);
            Console.WriteLine("Reply {0} ({1}) from {2}, sequence {3}:", answer.CommandType, answer.DataType, answer.IP, answer.SequenceID);
            Console.Write(answer);
        }
    }
}
