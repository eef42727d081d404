/*
 * Sets up the SimpleOS folder tree next to the program's bin folder and unpacks embedded resources
 * and template folders into it. Main calls API.CheckResolution first because it sets AppPath,
 * which every later path is built from. CheckResolution also picks the VGA or QVGA variant and
 * opens an install log. SaveEResource records each extracted path in that log, and Remove closes
 * it. The Sync helpers copy skeleton folders into user folders without overwriting files that
 * already exist.
 */
using System;
using System.IO;
using System.Reflection;
using System.Security.Cryptography;

 
public class Install

{
    /// <summary>
    /// Base name of the bin\&lt;TName&gt;.install log and the bin\&lt;TName&gt;.ipkg package path.
    /// </summary>
    public static String

 TName = "SimpleOS";
    public static void Main()
    {
        API.CheckResolution();

// Paths are joined by plain concatenation, so AppPath must end with a separator, which
// CheckResolution arranges.
Directory.CreateDirectory(API.AppPath + "art");
Directory.CreateDirectory(API.AppPath + "dev");
Directory.CreateDirectory(API.AppPath + "home");
    Directory.CreateDirectory(API.AppPath + "home\\user1");
    Directory.CreateDirectory(API.AppPath + "home\\user1\\.trash");
 Directory.CreateDirectory(API.AppPath + "home\\user1\\desktop");
Directory.CreateDirectory(API.AppPath + "root");
    Directory.CreateDirectory(API.AppPath + "root\\Folder");
    Directory.CreateDirectory(API.AppPath + "root\\.trash");
    Directory.CreateDirectory(API.AppPath + "root\\desktop");
Directory.CreateDirectory(API.AppPath + "lib");
Directory.CreateDirectory(API.AppPath + "usr");


Directory.CreateDirectory(API.AppPath + "etc");
    Directory.CreateDirectory(API.AppPath + "etc\\skel");
        Directory.CreateDirectory(API.AppPath + "etc\\skel\\desktop");
    Directory.CreateDirectory(API.AppPath + "etc\\init.d");



Directory.CreateDirectory(API.AppPath + "var");
Directory.CreateDirectory(API.AppPath + "tmp");
// Remove closes the log writer before these deletes, and the first deleted file is that same
// SimpleOS.install log.
API.Remove();
System.IO.File.Delete(API.AppPath + "bin\\SimpleOS.install");
System.IO.File.Delete(API.AppPath + "bin\\SimpleOS.vga.install");
System.IO.File.Delete(API.AppPath + "bin\\SimpleOS.qvga.install");




}
}

public class API
{
/// <summary>
/// Either "VGA" or "QVGA", inserted into resource-name prefixes to select the matching variant.
/// </summary>
public static String VGA;
public static String Res;
public static String ZIPPath; 
public static String AppPath; 
/// <summary>
/// Append-mode log of installed file paths; stays null if opening it fails.
/// </summary>
public static StreamWriter objWriter;


    public static void CheckResolution()
    {    	AppPath =System.IO.Path.GetDirectoryName(  System.Reflection.Assembly.GetExecutingAssembly().GetName().CodeBase );
    	
	// Drops the trailing "bin", so ...\SimpleOS\bin becomes ...\SimpleOS\.
	AppPath = AppPath.Substring(0,AppPath.Length-3);

if (System.IO.File.Exists(AppPath + "bin\\bios.vga"))
{ 
   VGA="VGA" ; Res="64";
  
}
else
{VGA="QVGA"; Res="32"; 

}

try
{
objWriter = System.IO.File.AppendText(AppPath + "bin\\"+Install.TName+".install");
}
catch{}

		
    }




    public static void Remove()
    {
            try{

            StreamWriter uninstallWriter = System.IO.File.AppendText(AppPath + "bin\\ipkg.uninstall");
		uninstallWriter.WriteLine(AppPath + "bin\\"+Install.TName+".ipkg");
		uninstallWriter.Close();
	}
	catch{}

	
	try{
	
		objWriter.Close();

}
		 catch{}

    }



public static void SaveEResource(String res, String path, int param,String replace) 
{


try{



        // Only param 0 creates the target folder; other values assume it exists.
        if (param == 0)
        {
               System.IO.Directory.CreateDirectory(AppPath + path);  //just in case not made yet
        }


            using (System.IO.Stream s = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(res))
            {
                if (s != null)
                {

                    Byte[] data = new Byte[s.Length];
                    s.Position = 0;
                    s.Read(data, 0, (int)s.Length);
                  
                    // Strips the prefix to get the file name: with VGA "VGA" and replace ".menu.",
                    // "ipkg.VGA.menu.Clock.lnk" becomes "Clock.lnk".
                    if (replace != "") 
                         {
                          res = res.Replace("ipkg." + VGA + replace, "");
                          res = res.Replace("ipkg." + replace, "");
                     }

                    res = res.Replace("ipkg." + VGA + ".", "");
                    res = res.Replace("ipkg.", "");



                    System.IO.FileStream fs = new System.IO.FileStream(AppPath + path + res, System.IO.FileMode.Create);
                    fs.Write(data, 0, data.Length);
                    fs.Close();
                }
            }

       

// Runs even when the resource is missing, logging a path that was never written; any exception,
// including a null writer, is swallowed.
objWriter.WriteLine(AppPath  + path + res);
}
catch{}


}


    public void SaveZIP(String res, String path, int param)
    {


        if (param == 0)
        {
            System.IO.Directory.CreateDirectory(path);  //just in case not made yet
        }

        System.IO.Stream s = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(res);
        // One spare byte is allocated but not written; path is used without AppPath and errors are
        // not caught.
        Byte[] data = new Byte[s.Length + 1];
        s.Read(data, 0, (int)s.Length);


        res = res.Replace("ipkg." + VGA + ".", "");
        res = res.Replace("ipkg.", "");



        System.IO.FileStream fs = new System.IO.FileStream(path + res, System.IO.FileMode.Create);
        fs.Write(data, 0, data.Length - 1);
        fs.Close();

    }




public static void SyncMenu(String rs)//special sync to handle module menu and architecture
	{

	
	
	
      try{
      System.IO.DirectoryInfo dir = new System.IO.DirectoryInfo(AppPath + "etc\\skel\\menu\\");
        foreach (System.IO.DirectoryInfo d in dir.GetDirectories())
        {

      	// Each skeleton menu folder receives the resource in its Built-in Apps subfolder.
      	SaveEResource("ipkg."+VGA+"."+rs,"etc\\skel\\menu\\" + d.Name+"\\Built-in Apps\\",0,".menu.");

         }
	
      // Root and each home folder then get copies of the updated skeleton.
      Synconize(AppPath +"etc\\skel\\menu\\",AppPath +"root\\menu\\");
      
      dir = new System.IO.DirectoryInfo(AppPath + "home\\");
        foreach (System.IO.DirectoryInfo d in dir.GetDirectories())
        {
        Synconize(AppPath +"etc\\skel\\menu\\",AppPath +"home\\"+d.Name+"\\menu\\");
        }

}
catch{}
}



public static void SyncResource(String s,String p,String r)
	{


      
      // No try block, so a missing art folder throws to the caller.
      System.IO.DirectoryInfo dir = new System.IO.DirectoryInfo(AppPath + "art\\");

        foreach (System.IO.DirectoryInfo d in dir.GetDirectories())
        {
       	SaveEResource(s,"art\\" + d.Name+p,0,r);
}
}



public static void Synconize(String p1,String p2)
	{
      try{
      System.IO.DirectoryInfo dir = new System.IO.DirectoryInfo(p1);
        // Only subfolders of p1 are copied; files lying directly in p1 are not.
        foreach (System.IO.DirectoryInfo d in dir.GetDirectories())
        {
        System.IO.Directory.CreateDirectory(p2 + d.Name);
        SynconizeDIR(p1,d.Name,p2);
        SyncronizeFILE(p1,d.Name,p2);
        }
}
catch{}
}



public static void SynconizeDIR(String p1,String d,String p2)
	{
      // Recurses depth first, so deeper folders are filled before this level's files; exceptions
      // rise to Synconize's catch and end the whole sync.
      System.IO.DirectoryInfo dir = new System.IO.DirectoryInfo(p1 + d + "\\");
        foreach (System.IO.DirectoryInfo sub in dir.GetDirectories())
        {
        System.IO.Directory.CreateDirectory(p2 + d + "\\" + sub.Name);
        SynconizeDIR(p1,d + "\\" + sub.Name,p2);
        SyncronizeFILE(p1,d + "\\" + sub.Name,p2);
        }
}



public static void SyncronizeFILE(String p1,String f,String p2)
	{
      try{
      System.IO.DirectoryInfo dir = new System.IO.DirectoryInfo(p1 + f + "\\");
        // The catch sits outside the loop, so one failed copy skips the rest of this folder.
        foreach (System.IO.FileInfo file in dir.GetFiles())
        {
        // Existing destination files are never overwritten.
        if (!System.IO.File.Exists(p2 + f + "\\" + file.Name))
        {
        System.IO.File.Copy(p1 + f + "\\" + file.Name,p2 + f + "\\" + file.Name);
        }
        }
}
catch{}
}

 
}
