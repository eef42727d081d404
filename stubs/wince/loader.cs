// loader.cs - part of the device stand-in (stubs/wince): it stands in for the device starting the
// boot loader. The device is WinCE, and the boot loader's Main refuses any other platform; Mono
// reports Unix. For the program's start this loader makes Environment.OSVersion report
// PlatformID.WinCE (with Mono's own version number), runs the named assembly in this process, and
// gives Mono's own value back as soon as the program's message loop runs.
//   mono loader.exe program.exe [arguments]
using System;
using System.Reflection;
using System.Windows.Forms;

public static class Loader
{
    static int Main(string[] args)
    {
        // Windows Forms chooses its X11 driver from the platform: it chooses before the value changes.
        new Control().Dispose();
        FieldInfo os = typeof(Environment).GetField("os", BindingFlags.Static | BindingFlags.NonPublic);
        OperatingSystem mono = Environment.OSVersion;
        os.SetValue(null, new OperatingSystem(PlatformID.WinCE, mono.Version));
        // While the platform reads as Windows, Windows Forms would draw text through GDI calls.
        EventHandler restore = null;
        restore = delegate
        {
            Application.Idle -= restore;
            os.SetValue(null, mono);
        };
        Application.Idle += restore;
        string[] rest = new string[args.Length - 1];
        Array.Copy(args, 1, rest, 0, rest.Length);
        return AppDomain.CurrentDomain.ExecuteAssembly(args[0], rest);
    }
}
