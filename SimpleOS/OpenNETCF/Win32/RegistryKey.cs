namespace OpenNETCF.Win32
{
	/// <summary>
	/// A registry key: the device's root handle and key name, kept in this machine's registry
	/// (Microsoft.Win32; under Mono its files).
	/// </summary>
	public sealed class RegistryKey
	{
		private readonly uint handle;
		private readonly string name;
		private readonly bool writable;
		private readonly bool isRoot;
		private Microsoft.Win32.RegistryKey key;

		/// <summary>A root key (isRoot) is one of RootKeys; any other is made by CreateSubKey.</summary>
		public RegistryKey(uint handle, string name, bool writable, bool isRoot)
		{
			this.handle = handle;
			this.name = name;
			this.writable = writable;
			this.isRoot = isRoot;
			if (isRoot)
			{
				key = Root((RootKeys)handle);
			}
		}

		private static Microsoft.Win32.RegistryKey Root(RootKeys handle)
		{
			switch (handle)
			{
				case RootKeys.ClassesRoot: return Microsoft.Win32.Registry.ClassesRoot;
				case RootKeys.CurrentUser: return Microsoft.Win32.Registry.CurrentUser;
				case RootKeys.LocalMachine: return Microsoft.Win32.Registry.LocalMachine;
				case RootKeys.Users: return Microsoft.Win32.Registry.Users;
			}
			throw new System.ArgumentException("not a root key: 0x" + ((uint)handle).ToString("X"));
		}

		/// <summary>Opens the subkey for writing, creating it when missing.</summary>
		public RegistryKey CreateSubKey(string subkey)
		{
			RegistryKey sub = new RegistryKey(handle, name + "\\" + subkey, true, false);
			sub.key = key.CreateSubKey(subkey);
			return sub;
		}

		public void SetValue(string valueName, object value)
		{
			if (!writable)
			{
				throw new System.UnauthorizedAccessException(name + " is read-only");
			}
			key.SetValue(valueName, value);
		}

		/// <summary>Writes the key out; a root key stays open.</summary>
		public void Close()
		{
			if (!isRoot && key != null)
			{
				key.Close();
				key = null;
			}
		}
	}
}
