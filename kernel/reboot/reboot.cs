// bin\reboot.exe: started by the ShutDown panel beside shutdown.exe, it starts the boot loader
// again once the kernel has ended (tmp\kernel.pid is gone).
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Threading;

public class Reboot
{
    static void Main()
    {
        string AppPath = Path.GetDirectoryName(Assembly.GetExecutingAssembly().GetName().CodeBase);
        AppPath = AppPath.Substring(0, AppPath.Length - 3);
        while (File.Exists(AppPath + "tmp\\kernel.pid"))
        {
            Thread.Sleep(200);
        }
        Process.Start(AppPath + "SimpleOS.exe", "");
    }
}
