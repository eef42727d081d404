/*
 * Copies the skeleton menu tree into root's menu folder, then into the menu folder of each
 * directory under home.
 */
using System.IO;
using System.Runtime.Serialization.Json;
using System.Timers;

public class Install {
    public static void Main() {
        API.CheckResolution();
        API.Synconize(API.AppPath + "etc\\skel\\menu\\", API.AppPath + "root\\menu\\");
        DirectoryInfo dir = new DirectoryInfo(API.AppPath + "home\\");
        // Each user folder gets its own Synconize call.
        foreach(DirectoryInfo d in dir.GetDirectories()) {
            API.Synconize(API.AppPath + "etc\\skel\\menu\\", API.AppPath + "home\\" + d.Name + "\\menu\\");
        }
    }
}
