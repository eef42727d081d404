/*
 * Lists the Win32 predefined root key handles and registry value type codes as enums.
 */
using System;

namespace OpenNETCF.Win32
{
	internal enum RootKeys : uint
	{
		ClassesRoot = 0x80000000,
		CurrentUser = 0x80000001,
		LocalMachine= 0x80000002,
		Users       = 0x80000003,
	}
	public enum RegistryValueKind
	{
		Unknown	= 0,
		String	= 1,
		ExpandString= 2,
		Binary	= 3,
		DWord	= 4,
		MultiString = 7,

	}
}
