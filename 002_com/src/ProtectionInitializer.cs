/*
 * Initialize forwards to a single static call in the com.teldevel.cps.Runtime namespace.
 */
using com.teldevel.cps.Runtime;

internal static class ProtectionInitializer
{
	internal static void Initialize()
	{
		dt.aynZ6S8KEna2zoNC();
	}
}
