/*
 * Trace entry points whose bodies do nothing, so calls return immediately.
 */
namespace EVVETIA.GEN.Tools
{
	public static class DebugTrace
	{
		public static void Append(string sMessage)
		{
		}

		public static void Append(byte[] sMessage)
		{
		}

		public static void Clear()
		{
		}
	}
}
