/*
 * Marshals a structure into a new array of structLen bytes through a temporary unmanaged buffer,
 * the same steps as CommandBase.Serialize(Object, int), and returns null on any exception.
 */
using System;
using System.Runtime.InteropServices;

namespace FendaVik.Utilities
{
	internal class Utils
	{
		public static byte[] Serialize(Object AStruct, int structLen)
		{
			try
			{
				IntPtr unmanagedBuffer = Marshal.AllocHGlobal(structLen);

				if (unmanagedBuffer == IntPtr.Zero)
					throw new Exception("Unable to allocate memory to marshal " + AStruct.ToString());

				Marshal.StructureToPtr(AStruct, unmanagedBuffer, false);

				byte[] structBytes = new byte[structLen];
				Marshal.Copy(unmanagedBuffer, structBytes, 0, structLen);
				Marshal.FreeHGlobal(unmanagedBuffer);

				return structBytes;
			}
			catch (Exception)
			{
			}
			return null;
		}
	}
}
