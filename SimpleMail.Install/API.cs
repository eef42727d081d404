/*
 * Installs a package by unpacking resources embedded in the running assembly into folders under
 * the application root and recording each written path in an install log. CheckResolution must run
 * first: it sets the root path, the screen-size tag used to pick resource names, and opens the
 * shared log writer that SaveEResource appends to and Remove closes. Menu and art helpers repeat
 * one resource across every subfolder, then mirror the menu template tree into the root and
 * per-user menu folders without overwriting files already present.
 */
using System;
using System.IO;
using System.Reflection;
public class API{
  public static string VGA;
  public static string Res;
  public static string ZIPPath;
  public static string AppPath;
  public static StreamWriter objWriter;
  public static void CheckResolution(){
    AppPath = Path.GetDirectoryName(Assembly.GetExecutingAssembly().GetName().CodeBase);
    // Drops the last three characters of the assembly folder, so a folder such as "\Apps\bin"
    // becomes "\Apps\", the root that every other path is appended to.
    AppPath = AppPath.Substring(0,AppPath.Length -3);
   	// The presence of a bios.vga marker file selects the VGA set; otherwise the QVGA set is used.
   	if(System.IO.File.Exists(AppPath + "bin\\bios.vga")){VGA = "VGA"; Res="64";}
   	else {VGA = "QVGA"; Res="32";}
    // This writer is shared by SaveEResource, which logs every target path into it, until Remove
    // closes it.
    try{objWriter = File.AppendText(AppPath + "bin\\" + Install.TName +".install");}catch{}
  }
  public static void Remove(){
    try{
      // Adds this package's ipkg path to a shared uninstall list.
      StreamWriter uWriter = File.AppendText(AppPath + "bin\\ipkg.uninstall");
      uWriter.WriteLine(AppPath + "bin\\" + Install.TName +".ipkg");
      uWriter.Close();
    }catch{}
    try{objWriter.Close();}catch{}
  }
  public static void SaveEResource(string res, string path, int param, string replace){
	try{ 
		if(param == 0){System.IO.Directory.CreateDirectory(API.AppPath + path);}
		using(Stream st = Assembly.GetExecutingAssembly().GetManifestResourceStream(res))
		{
			if(st != null)
			{
				byte[] data = new byte[st.Length];
				st.Position = 0;
				st.Read(data,0,(int)st.Length);
				// Strips the prefix and tag from the resource name to get the file name; for
				// example, "ipkg.VGA.app.592.png" with replace ".app." becomes "592.png".
				if(replace != ""){res = res.Replace("ipkg." + VGA + replace,"");res = res.Replace("ipkg." + replace , "");}
				res = res.Replace("ipkg." + VGA + ".", "");
				res = res.Replace("ipkg.", "");
				using(FileStream fs = new FileStream(AppPath + path + res, FileMode.Create))
					fs.Write(data,0,data.Length);
			}
		}
		// Logs the target path to the install log opened by CheckResolution.
		objWriter.WriteLine(AppPath + path + res);
	}catch{}
  }
  public void SaveZIP(string res, string path, int param){
  	if(param == 0){System.IO.Directory.CreateDirectory(path);}
    Stream st = Assembly.GetExecutingAssembly().GetManifestResourceStream(res);
    // Unlike SaveEResource, this takes an absolute path and does not log the file.
    byte[] data = new byte[st.Length + 1];
    st.Read(data,0,(int)st.Length);
    st.Close();
    res = res.Replace("ipkg." + VGA + ".", "");
    res = res.Replace("ipkg.", "");
    using(FileStream fs = new FileStream(path + res, FileMode.Create))
      fs.Write(data,0,data.Length - 1);
  }
  public static void SyncMenu(string rs){
  	try{
	  	DirectoryInfo dir = new DirectoryInfo(API.AppPath + "etc\\skel\\menu\\");
	    foreach(DirectoryInfo d in dir.GetDirectories())
			SaveEResource("ipkg." + API.VGA + "." + rs, "etc\\skel\\menu\\" + d.Name + "\\Built-in Apps\\",0,".menu.");
		// Copies the template tree to the root menu and then to each folder under home.
		Synconize(API.AppPath + "etc\\skel\\menu\\",API.AppPath + "root\\menu\\");
		dir = new DirectoryInfo(API.AppPath + "home\\");
	    foreach(DirectoryInfo d in dir.GetDirectories())
			Synconize(API.AppPath + "etc\\skel\\menu\\",API.AppPath + "home\\" + d.Name + "\\menu\\");
  	}catch{}
  }
  public static void SyncResource(string s, string p, string r){
    // Writes the same resource into the given subpath of each folder under art.
    DirectoryInfo dir = new DirectoryInfo(AppPath + "art\\");
    foreach(DirectoryInfo d in dir.GetDirectories())
      SaveEResource(s,"art\\" + d.Name + p,0,r);
  }
  /// <summary>
  /// Only subfolders of p1 are mirrored; files directly in p1 are not copied.
  /// </summary>
  public static void Synconize(string p1, string p2){
    try{
    DirectoryInfo dir = new DirectoryInfo(p1);
    foreach(DirectoryInfo d in dir.GetDirectories()){
		System.IO.Directory.CreateDirectory(p2 + d.Name);
		SynconizeDIR(p1,d.Name,p2);
		SyncronizeFILE(p1,d.Name,p2);
	}
   }catch{}
  }
  /// <summary>
  /// Recurses depth-first, creating each destination folder before its files are copied.
  /// </summary>
  public static void SynconizeDIR(string p1, string d, string p2){
    DirectoryInfo dir = new DirectoryInfo(p1 + d + "\\");
    foreach(DirectoryInfo di in dir.GetDirectories()){
		System.IO.Directory.CreateDirectory(p2 + d + "\\" + di.Name);
		SynconizeDIR(p1,d + "\\" + di.Name,p2);
		SyncronizeFILE(p1,d + "\\" + di.Name,p2);
	}
  }
  public static void SyncronizeFILE(string p1, string f, string p2){
	try{
	    DirectoryInfo dir = new DirectoryInfo(p1 + f + "\\");
	    foreach(FileInfo fi in dir.GetFiles()){
			// Existing destination files are kept, so earlier user edits survive.
			if(!System.IO.File.Exists(p2 + f + "\\" + fi.Name)){System.IO.File.Copy(p1 + f + "\\" + fi.Name,p2 +f + "\\" + fi.Name);}
		}
	}catch{}
  }
}
