/*
 * Turns a struct into a byte array by marshalling it through a temporary unmanaged buffer of the
 * given length.
 */
using System;
using System.Runtime.InteropServices;

namespace FendaVik.Utilities
{
    internal class Utils
    {
        /// <summary>
        /// structLen should equal the struct's marshalled size; any exception during allocation or
        /// copying returns null instead of throwing.
        /// </summary>
        public static byte[] Serialize(object AStruct, int structLen)
        {
            try
            {
                IntPtr buffer = Marshal.AllocHGlobal(structLen);
                if (buffer == IntPtr.Zero)
                {
                    throw new System.Exception("Unable to allocate memory to marshal " + AStruct.ToString());
                }

                Marshal.StructureToPtr(AStruct, buffer, false);
                var resultBytes = new byte[structLen];
                Marshal.Copy(buffer, resultBytes, 0, structLen);
                Marshal.FreeHGlobal(buffer);

                return resultBytes;
            }
            catch (Exception ex)
            {
            }
            return null;
        }
    }
}
