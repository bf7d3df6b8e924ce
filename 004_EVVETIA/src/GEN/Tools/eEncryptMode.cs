/*
 * Encryption modes, each tagged with a display name that ToStringValue reads.
 */
namespace EVVETIA.GEN.Tools
{
	public enum eEncryptMode
	{
		[StringValue("None")]
		None		= 1,
		[StringValue("DES")]
		DES			= 2,
		[StringValue("Triple DES")]
		TRIPLEDES	= 3
	}
}
