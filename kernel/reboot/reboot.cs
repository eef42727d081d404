// bin\reboot.exe: started by the ShutDown panel beside shutdown.exe, it starts the boot loader
// again once the kernel has ended.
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
        while (Process.GetProcessesByName("kernel").Length > 0)
        {
            Thread.Sleep(200);
        }
        Process.Start(AppPath + "SimpleOS.exe", "");
    }
}
