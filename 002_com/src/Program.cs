/*
 * The start: the licence check of the protection run-time first, then the configuration manager.
 */
using System;
using System.Windows.Forms;
using Qualevia.Flex.ConfigurationManager;

internal static class Program
{
	[STAThread]
	internal static int Main()
	{
		try
		{
			ProtectionInitializer.Initialize();
		}
		catch (UnauthorizedAccessException ex)
		{
			Console.Error.WriteLine(ex.Message);
			return 1;
		}
		Application.Run(new frmConfigMan(new ConfigService()));
		return 0;
	}
}
