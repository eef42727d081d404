/*
 * Builds plugins.lst in the bin folder by loading each .sos assembly and writing one "name:file"
 * line per public non-abstract type whose full name contains "Plugin.", with every "Plugin."
 * removed.
 */
using System;
using System.IO;
using System.Reflection;
using System.Windows.Forms;

public class BIOS {
	public static String StreamReader;
	#region Application Path
	public static String AppPath;
	#endregion

	public static void Main() {
		AppPath = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().GetName().CodeBase);
		// Drops the last three characters, expected to be "bin", so AppPath ends in a separator.
		AppPath = AppPath.Substring(0, AppPath.Length - 3);
		#region Load Plugins
		try {
			// Clears the old list first, since AppendText would otherwise add to it.
			System.IO.File.Delete(AppPath + @"bin\plugins.lst");
		} catch {}

	    string[] flist = Directory.GetFileSystemEntries(AppPath, @"bin\*.sos");
		System.Reflection.Assembly asmInfo;
		StreamWriter listWriter = File.AppendText(AppPath + @"bin\plugins.lst");
		for (int q = 0; q <= flist.Length - 1; q++) {
			try {
			asmInfo = System.Reflection.Assembly.LoadFrom(flist[q]);
			
			foreach (Type T in asmInfo.GetTypes()) {
				if(T.IsPublic && (T.Attributes & TypeAttributes.Abstract) != TypeAttributes.Abstract) {
					try {
						int i = T.FullName.IndexOf("Plugin.");
						if (i != -1) {
							// For example, "Plugin.Clock" in Clock.sos is written as
							// "Clock:Clock.sos".
							listWriter.WriteLine(T.FullName.Replace("Plugin.", "") + ":" + Path.GetFileName(flist[q]));
						}
					} catch {}
				}
			}
			} catch {
				// A file that fails to load or list its types is reported, and the scan moves on.
				MessageBox.Show("Error Loading Plugins - " + flist[q]);
			}

		}
		listWriter.Close();
		#endregion
	}
}
