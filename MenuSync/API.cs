/*
 * Mirrors one folder tree into another: Synconize visits each top-level subfolder, SynconizeDIR
 * recurses deeper, and SyncronizeFILE copies files missing at the target, ignoring errors on
 * create or copy.
 */
using System.IO;
using System.Runtime.Serialization.Json;
using System.Reflection;
using System.Timers;

public class API {
    public static string Res;
    public static string AppPath;
    public static void CheckResolution() {
        // Install builds every sync path from AppPath, so this runs first.
        AppPath = Path.GetDirectoryName(Assembly.GetExecutingAssembly().GetName().CodeBase);
        AppPath = AppPath.Substring(0, AppPath.Length - 3);
    }
    /// <summary>
    /// Paths are joined by plain concatenation, so p1 and p2 must end with a backslash.
    /// </summary>
    public static void Synconize(string p1, string p2) {
        DirectoryInfo dir = new DirectoryInfo(p1);
        foreach(DirectoryInfo d in dir.GetDirectories()) {
            try { 
                Directory.CreateDirectory(p2 + d.Name);
            } catch {}
            SynconizeDIR(p1, d.Name, p2);
            SyncronizeFILE(p1, d.Name, p2);
        }
    }
    public static void SynconizeDIR(string p1, string d, string p2) {
        DirectoryInfo dir = new DirectoryInfo(p1 + d + "\\");
        foreach (DirectoryInfo di in dir.GetDirectories()) {

            try {               
                Directory.CreateDirectory(p2 + d + "\\" + di.Name);
            } catch {}
            // Example: d "x" with subfolder "y" creates p2 + "x\y", then recurses with d = "x\y".
            SynconizeDIR(p1, d + "\\" + di.Name, p2);
            SyncronizeFILE(p1, d + "\\" + di.Name, p2);
        }
    }
    public static void SyncronizeFILE(string p1, string f, string p2) {
        DirectoryInfo dir = new DirectoryInfo(p1 + f + "\\");
        foreach (FileInfo fi in dir.GetFiles()) {
            try {                
                // A file that already exists at the target is never overwritten, even if the
                // source changed.
                if (!File.Exists(p2 + f + "\\" + fi.Name)) {
                    File.Copy(p1 + f + "\\" + fi.Name, p2 + f + "\\" + fi.Name);
                }
            } catch {}
        }
    }
}
