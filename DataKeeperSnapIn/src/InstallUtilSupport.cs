/*
 * Lets installer tools register this snap-in through RunInstaller.
 */
using System.ComponentModel;
using Microsoft.ManagementConsole; // SnapInInstaller

namespace DorneVik
{
	[RunInstaller(true)]
	public class InstallUtilSupport : SnapInInstaller
	{
		public InstallUtilSupport()
		{
		}
	}
}
