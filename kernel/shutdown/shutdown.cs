// bin\shutdown.exe: started by the ShutDown panel, it ends the running kernel (tmp\kernel.pid).
using System.Diagnostics;
using System.IO;
using System.Reflection;

public class ShutDown
{
    static void Main()
    {
        string AppPath = Path.GetDirectoryName(Assembly.GetExecutingAssembly().GetName().CodeBase);
        AppPath = AppPath.Substring(0, AppPath.Length - 3);
        Process.GetProcessById(int.Parse(File.ReadAllText(AppPath + "tmp\\kernel.pid"))).Kill();
        File.Delete(AppPath + "tmp\\kernel.pid");
    }
}
