/*
 * Extracts resources embedded in the running assembly into folders under the install root, and
 * logs each target path to a ".install" file. CheckResolution must run first: it sets AppPath, the
 * VGA/QVGA choice that picks resource names, and the open log writer that the other methods use.
 * SaveEResource reads a resource, strips its "ipkg." prefixes to get a file name and writes it.
 * The Synconize methods copy a folder tree into user menus without overwriting files. Remove
 * queues the package for uninstall and closes the log.
 */
using System;
using System.IO;
using System.Reflection;
using System.Resources;


public class API
{
	/// <summary>
	/// VGA is "VGA" or "QVGA", and Res is "64" or "32", both set by CheckResolution.
	/// </summary>
	public static string VGA, Res;
	public static string ZIPPath, AppPath;
	public static StreamWriter objWriter;

	#region droid_basic
	public static void CheckResolution() {
		AppPath = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().GetName().CodeBase);
		// Drops the last three characters, so a directory path ending in "bin" becomes its parent
		// with a trailing separator, which every later concatenation relies on.
		AppPath = AppPath.Substring(0, AppPath.Length-3);

		// The presence of a bios.vga file under bin selects the VGA resource set.
		if (File.Exists(AppPath + "bin" + Path.DirectorySeparatorChar + "bios.vga")) {
			VGA = "VGA";
			Res = "64";
		} else {
			VGA = "QVGA";
			Res = "32";
		}
		try {
			// If opening the log fails, objWriter stays null and later WriteLine calls throw
			// inside their own catch blocks.
			objWriter = File.AppendText(AppPath + "bin" + Path.DirectorySeparatorChar + Install.TName + ".install");
		}
		catch {}
	}

	public static void Remove() {
		try {
			// Appends this package's ".ipkg" path to a shared uninstall list.
			StreamWriter uninstallWriter = File.AppendText(AppPath + "bin" + Path.DirectorySeparatorChar + "ipkg.uninstall");
			uninstallWriter.WriteLine(AppPath + "bin" + Path.DirectorySeparatorChar + Install.TName + ".ipkg");
			uninstallWriter.Close();
		}
		catch {}
		try {
			objWriter.Close();
		}
		catch {}
	}

	/// <summary>
	/// Any error is swallowed, so a missing resource or an unwritable path fails silently.
	/// </summary>
	public static void SaveEResource(string res, string path, int param, string replace) {
		try {
			if (param == 0) {
				Directory.CreateDirectory(AppPath + path);
			}

			using (Stream reading = Assembly.GetExecutingAssembly().GetManifestResourceStream(res)) {
				if (reading != null) {    
					byte[] bytestr = new byte[reading.Length];
					reading.Position = 0;
					reading.Read(bytestr, 0, (int)reading.Length);

					// With replace ".menu." and VGA "VGA", "ipkg.VGA.menu.x" becomes "x".
					if (replace != "") {
					  res = res.Replace("ipkg." + VGA + replace, "");
					  res = res.Replace("ipkg." + replace, "");
					}
					// For example, "ipkg.VGA.SimpleZip.conf" becomes "SimpleZip.conf".
					res = res.Replace("ipkg." + VGA + ".", "");
					res = res.Replace("ipkg.", "");

					using (FileStream streamWriter = new FileStream(AppPath + path + res, FileMode.Create))
						streamWriter.Write(bytestr, 0, bytestr.Length);
				}
			}
			// Logged even when the resource was not found, because it sits outside the null check.
			objWriter.WriteLine(AppPath + path + res);
		}
		catch {}
	}

	//       save ZIP
	public void SaveZIP(string res, string path, int param) {
		// Unlike SaveEResource, this method does not prefix the path with AppPath.
		if (param == 0)
			Directory.CreateDirectory(path);

		Stream reading = Assembly.GetExecutingAssembly().GetManifestResourceStream(res);
		byte[] bytestr = new byte[reading.Length+1];
		reading.Read(bytestr, 0, (int)reading.Length);
		reading.Close();

		res = res.Replace("ipkg."+VGA+".", "");
		res = res.Replace("ipkg.", "");

		using (FileStream streamWriter = new FileStream(path + res, FileMode.Create))
			streamWriter.Write(bytestr, 0, bytestr.Length-1);
	}
	#endregion

	#region menu


	public static void SyncMenu(string rs) {
		try {
			DirectoryInfo dir = new DirectoryInfo(AppPath + "etc" + Path.DirectorySeparatorChar + "skel" + Path.DirectorySeparatorChar + "menu" + Path.DirectorySeparatorChar);
			foreach (DirectoryInfo dirinfo in dir.GetDirectories()) {
				// Writes the menu resource into the "Built-in Apps" folder of each skeleton menu,
				// then the skeleton is copied into the root menu and each home menu.
				SaveEResource("ipkg."+VGA+"."+rs, "etc"+Path.DirectorySeparatorChar+"skel"+Path.DirectorySeparatorChar+"menu" + Path.DirectorySeparatorChar + dirinfo.Name + Path.DirectorySeparatorChar + "Built-in Apps" + Path.DirectorySeparatorChar, 0, ".menu.");
			}
			Synconize(AppPath + "etc"+Path.DirectorySeparatorChar+"skel"+Path.DirectorySeparatorChar+"menu"+Path.DirectorySeparatorChar, AppPath + "root" + Path.DirectorySeparatorChar+"menu"+Path.DirectorySeparatorChar);

			dir = new DirectoryInfo(AppPath + "home"+Path.DirectorySeparatorChar);
			foreach (DirectoryInfo dirinfo in dir.GetDirectories()) {
				Synconize(AppPath + "etc"+Path.DirectorySeparatorChar+"skel"+Path.DirectorySeparatorChar+"menu"+Path.DirectorySeparatorChar, AppPath + "home"+Path.DirectorySeparatorChar + dirinfo.Name + Path.DirectorySeparatorChar + "menu"+Path.DirectorySeparatorChar);
			}
		}
		catch {}
	}

	public static void SyncResource(string s, string p, string r) {
		DirectoryInfo dir = new DirectoryInfo(AppPath + "art"+Path.DirectorySeparatorChar);
		foreach (DirectoryInfo dirinfo in dir.GetDirectories()) {
			SaveEResource(s, "art"+Path.DirectorySeparatorChar+dirinfo.Name+p, 0, r);
		}
	}

	#region synconize
	/// <summary>
	/// Copies each subdirectory tree of p1 into p2, adding only the files that are missing, so
	/// files the user already has are kept.
	/// </summary>
	public static void Synconize(string p1, string p2) {
		try {
			DirectoryInfo dir = new DirectoryInfo(p1);
			foreach (DirectoryInfo dirinfo in dir.GetDirectories()) {
				Directory.CreateDirectory(p2 + dirinfo.Name);
				SynconizeDIR(p1, dirinfo.Name, p2);
				SyncronizeFILE(p1, dirinfo.Name, p2);
			}
		} catch {}
	}

	/// <summary>
	/// Has no catch of its own, so a failure here stops the whole Synconize pass.
	/// </summary>
	public static void SynconizeDIR(string p1, string d, string p2) {
		DirectoryInfo dir = new DirectoryInfo(p1 + d + Path.DirectorySeparatorChar);
		foreach (DirectoryInfo dirinfo in dir.GetDirectories()) {
			Directory.CreateDirectory(p2 + d + Path.DirectorySeparatorChar + dirinfo.Name);
			SynconizeDIR(p1, d + Path.DirectorySeparatorChar + dirinfo.Name, p2);
			SyncronizeFILE(p1, d + Path.DirectorySeparatorChar + dirinfo.Name, p2);
		}
	}
	public static void SyncronizeFILE(string p1, string f, string p2) {
		try {
			DirectoryInfo dir = new DirectoryInfo(p1 + f + Path.DirectorySeparatorChar);
			foreach (FileInfo fileinfo in dir.GetFiles()) {
				if (!File.Exists(p2 + f + Path.DirectorySeparatorChar + fileinfo.Name))
					File.Copy(p1 + f + Path.DirectorySeparatorChar + fileinfo.Name, p2 + f + Path.DirectorySeparatorChar + fileinfo.Name);
			}
		}
		catch {}
	}
	#endregion
	#endregion
}
