using Microsoft.Win32;



namespace OpenNETCF.Win32
{
	/// <summary>
	/// Wrapper for the core Registry class.
	/// </summary>
	public sealed class Registry
	{

		/// <summary>
		/// Registry key that stores settings that are local to the computer.
		/// </summary>
		public static readonly RegistryKey LocalMachine = new RegistryKey((uint)RootKeys.LocalMachine,"HKEY_LOCAL_MACHINE", true, true);
		
		/// <summary>
		/// Registry key that stores configuration information for the current user of the machine. This is suitable for storing information that should not impact other users of the current machine.
		/// </summary>
		public static readonly RegistryKey CurrentUser = new RegistryKey((uint)RootKeys.CurrentUser,"HKEY_CURRENT_USER", true, true);
		
		
		/// <summary>
		/// Registry key that stores metadata about the types available to the currently logged on Windows user.
		/// </summary>
		/// <remarks>Recommended: Read only.</remarks>
		public static readonly RegistryKey ClassesRoot = new RegistryKey((uint)RootKeys.ClassesRoot, "HKEY_CLASSES_ROOT", true, true);


		/// <summary>
		/// Registry key that stores metadata about the default and individual settings for all users of the current machine.
		/// </summary>
		/// <remarks>Recommended: Read only.</remarks>
		public static readonly RegistryKey Users = new RegistryKey((uint)RootKeys.Users, "HKEY_USERS", true, true);

	}

}
