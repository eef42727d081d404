/*
 * Installs SimpleMail: detects the screen set, unpacks binaries, configuration, images, menu
 * entries and art for the VGA set, then records the package for uninstall and closes the install
 * log.
 */
using System.IO;
public class Install{
  public static string TName = "SimpleMail";
  public static void Main(){
    // Must run before anything else, since it sets AppPath, VGA and the log writer used by every
    // later call.
    API.CheckResolution();
    // Only the VGA set is installed; on QVGA nothing is unpacked, but Remove still runs.
    if(API.VGA == "VGA"){
      API.SaveEResource("ipkg."+TName+".sos","bin\\",0, "");
      API.SaveEResource("ipkg.Pop.dll", "bin\\",0,"");
      API.SaveEResource("ipkg.Smtp.dll", "bin\\",0,"");
      try{
        // Renames the unpacked assemblies to their expected file names; if the first move throws,
        // the second is skipped.
        System.IO.File.Move(API.AppPath + "bin\\Pop.dll",API.AppPath + "bin\\nsoftware.IPWorksSSLCF.Pops.dll");
        System.IO.File.Move(API.AppPath + "bin\\Smtp.dll",API.AppPath + "bin\\nsoftware.IPWorksSSLCF.Smtps.dll");
      }catch{}
      API.SaveEResource("ipkg."+API.VGA+".SimpleMail.conf","usr\\",0, "");
      API.SaveEResource("ipkg."+API.VGA+".1.png","usr\\SimpleMail\\",0, "");
      API.SaveEResource("ipkg."+API.VGA+".2.png","usr\\SimpleMail\\",0, "");
      API.SaveEResource("ipkg."+API.VGA+".1010.png","usr\\SimpleMail\\",0, "");
      API.SaveEResource("ipkg."+API.VGA+".1011.png","usr\\SimpleMail\\",0, "");
      API.SaveEResource("ipkg."+API.VGA+".1012.png","usr\\SimpleMail\\",0, "");
      API.SaveEResource("ipkg."+API.VGA+".1013.png","usr\\SimpleMail\\",0, "");
      API.SaveEResource("ipkg."+API.VGA+".1014.png","usr\\SimpleMail\\",0, "");
      API.SaveEResource("ipkg."+API.VGA+".1015.png","usr\\SimpleMail\\",0, "");
      API.SaveEResource("ipkg."+API.VGA+".2015.png","usr\\SimpleMail\\",0, "");
      API.SaveEResource("ipkg."+API.VGA+".2016.png","usr\\SimpleMail\\",0, "");
      API.SyncMenu("SimpleMail.ln");
      API.SyncResource("ipkg."+API.VGA+".app.592.png","\\app\\",".app.");
      API.SyncResource("ipkg."+API.VGA+".app.2.592.png","\\app\\2\\",".app.2.");
      // Both of these images end up in app\3, named "592.1.png" and "592.2.png".
      API.SyncResource("ipkg."+API.VGA+".app.3.592.1.png","\\app\\3\\",".app.3.");
      API.SyncResource("ipkg."+API.VGA+".app.3.592.2.png","\\app\\3\\",".app.3.");
	}
    API.Remove();
  }
}
