// bin\shutdown.exe: started by the ShutDown panel, it ends the running kernel.
using System.Diagnostics;

public class ShutDown
{
    static void Main()
    {
        foreach (Process p in Process.GetProcessesByName("kernel"))
        {
            p.Kill();
        }
    }
}
