/*
 * Extracts resources embedded in the running assembly into a folder tree rooted at the parent of
 * the assembly's folder, picking the VGA or QVGA variant by whether bin\bios.vga exists.
 * CheckResolution must run first, since it sets AppPath, VGA and the log writer that SaveEResource
 * appends each written path to. SyncMenu and SyncResource write one resource into every subfolder,
 * and Synconize mirrors the menu skeleton into root and each home folder. Remove closes the log.
 */
using System;
using System.IO;
using System.Reflection;
public class API
{
	public static string VGA;
	public static string Res;
	public static string ZIPPath;
	public static string AppPath;
	public static StreamWriter objWriter;

	public static void CheckResolution()
	{
		AppPath = Path.GetDirectoryName(Assembly.GetExecutingAssembly().GetName().CodeBase);
		// Drops the last three characters, so a folder such as ...\bin becomes its parent with a
		// trailing separator, which every concatenation below relies on.
		AppPath = AppPath.Substring(0, AppPath.Length - 3);				
		if (File.Exists(AppPath + @"bin\bios.vga")) {
			VGA = "VGA"; Res = "64";
		}
		else {
			VGA = "QVGA"; Res = "32";
		}
		// If this fails, objWriter stays null and the later WriteLine calls throw inside their own
		// try blocks, so nothing is logged.
		try	{objWriter = File.AppendText(AppPath  + @"bin\" + Install.TName + ".install");}catch{}
	}

	public static void Remove()
	{
		try{
			StreamWriter uninstallWriter = File.AppendText(AppPath + @"bin\ipkg.uninstall");
			uninstallWriter.WriteLine(AppPath + @"bin\" + Install.TName + ".ipkg");
			uninstallWriter.Close();
		}catch{}
		try{objWriter.Close();}catch{}
	}

	public static void SaveEResource(string res, string path, int param, string replace)
	{
		try {
			if (param == 0)	{
				Directory.CreateDirectory(AppPath + path);
			}

			using (Stream stream = Assembly.GetExecutingAssembly().GetManifestResourceStream(res)) {
				if (stream != null) {
					byte[] bytes = new byte[stream.Length];
					stream.Position = 0;
					stream.Read(bytes, 0, (int)stream.Length);
					// Turns the resource name into a file name, e.g. "ipkg.VGA.app.1104.png" with
					// replace ".app." loses "ipkg.VGA.app." and becomes "1104.png".
					if(replace != "") {
						res = res.Replace("ipkg." + VGA + replace, "");
						res = res.Replace("ipkg." + replace, "");
					}					
					res = res.Replace("ipkg." + VGA + ".", "");
					res = res.Replace("ipkg.", "");
					using (FileStream fStream = new FileStream(AppPath + path + res, FileMode.Create))
						fStream.Write(bytes, 0, bytes.Length);
				}
			}
			objWriter.WriteLine(AppPath + path + res);
		}
		catch{}
	}

	public void SaveZIP(string res, string path, int param)
	{
		if (param == 0) {
			Directory.CreateDirectory(path);
		}

		Stream stream = Assembly.GetExecutingAssembly().GetManifestResourceStream(res);		
		byte[] bytes = new byte[stream.Length + 1];
		stream.Read(bytes, 0, (int)stream.Length);		
		stream.Close();
		res = res.Replace("ipkg." + VGA + ".", "");
		res = res.Replace("ipkg.", "");		
		using (FileStream fStream = new FileStream(path + res, FileMode.Create))
			fStream.Write(bytes, 0, bytes.Length - 1);
	}

	public static void SyncMenu(string rs)
	{
		try {
			DirectoryInfo tDir = new DirectoryInfo(AppPath + @"etc\skel\menu\");			
			foreach(DirectoryInfo folder in tDir.GetDirectories()) {				
				// Each menu folder gets the entry in its Built-in Apps subfolder, with ".menu."
				// stripped from the resource name.
				SaveEResource("ipkg." + VGA + "." + rs, @"etc\skel\menu\" + folder.Name + @"\Built-in Apps\", 0, ".menu.");
			}

			Synconize(AppPath + @"etc\skel\menu\", AppPath + @"root\menu\");

			tDir = new DirectoryInfo(AppPath + @"home\");			
			foreach(DirectoryInfo folder in tDir.GetDirectories()) {								
				Synconize(AppPath + @"etc\skel\menu\", AppPath + @"home\" + folder.Name + @"\menu\");
			}
		}
		catch{}
	}

	public static void SyncResource(string s, string p, string r)
	{
		DirectoryInfo tDir = new DirectoryInfo(AppPath + @"art\");
		foreach(DirectoryInfo folder in tDir.GetDirectories()) {
			SaveEResource(s, @"art\" + folder.Name + p, 0, r);
		}
	}

	public static void Synconize(string p1, string p2)
	{
		try {
			DirectoryInfo omenu_tDir = new DirectoryInfo(p1);			
			foreach(DirectoryInfo omenu_folder in omenu_tDir.GetDirectories()) {
				Directory.CreateDirectory(p2 + omenu_folder.Name);						
				SynconizeDIR(p1, omenu_folder.Name, p2);				
				SyncronizeFILE(p1, omenu_folder.Name, p2);	
			}
		}
		catch{}
	}

	/// <summary>
	/// Recurses depth first; having no try of its own, an error ends the caller's whole loop in
	/// Synconize's catch.
	/// </summary>
	public static void SynconizeDIR(string p1, string d, string p2)
	{
		DirectoryInfo tDir = new DirectoryInfo(p1 + d + @"\");
		foreach(DirectoryInfo folder in tDir.GetDirectories()) {			
			Directory.CreateDirectory(p2 + d + @"\" + folder.Name);				
			SynconizeDIR(p1, d + @"\" + folder.Name, p2);
			SyncronizeFILE(p1, d + @"\" + folder.Name, p2);
		}
	}

	public static void SyncronizeFILE(string p1, string f, string p2)
	{
		try{
			DirectoryInfo tDir = new DirectoryInfo(p1 + f + @"\");							
			foreach(FileInfo file in tDir.GetFiles()) {																								
				// Existing files are kept, so entries a user already has are never overwritten.
				if (!File.Exists(p2 + f + @"\" + file.Name)) {
					File.Copy(p1 + f + @"\" + file.Name, p2 + f + @"\" + file.Name);																					
				}															
			}
		}
		catch{}
	}
}
