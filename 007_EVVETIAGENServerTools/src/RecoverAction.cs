/*
 * Declares an enum of four possible recovery actions, numbered zero through three in order.
 */
namespace EVVETIA.GEN.Server.Tools
{
	using System.ServiceProcess;
	using System.Configuration.Install;

	using GenericToolBox.Collections;


	public enum RecoverAction
	{
		/// <summary>
		/// Being zero, this is the value an unset field of this enum holds.
		/// </summary>
		None,
		Restart,
		Reboot,
		RunCommand,
	}
}
