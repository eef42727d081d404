/*
 * Main sets up paths and the log, extracts the program, its config and its icon for the chosen
 * resolution, then queues the package for uninstall and closes the log.
 */
using System.IO;

public class Install {
	public static string TName = "SimpleZip";
	public static void Main() {
		API.CheckResolution();
		API.SaveEResource("ipkg."+TName+".sos", "bin" + Path.DirectorySeparatorChar, 0, "");
		API.SaveEResource("ipkg."+API.VGA+"."+TName+".conf", "usr" + Path.DirectorySeparatorChar, 0, "");
		API.SaveEResource("ipkg."+API.VGA+".1010.png", "usr" + Path.DirectorySeparatorChar + TName + Path.DirectorySeparatorChar, 0, "");
		API.Remove();
	}
}
