// What the tests share: the device tree they run in (a copy of out/ named by SIMPLEOS_TREE, set up
// by build.sh), its assemblies loaded from that tree as the programs load them, a pump for the UI
// and a watcher that reads and answers the message boxes the programs show.
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

public static class Tree
{
    public static readonly string Root = Environment.GetEnvironmentVariable("SIMPLEOS_TREE");

    static Tree()
    {
        AppDomain.CurrentDomain.AssemblyResolve += delegate (object s, ResolveEventArgs e)
        {
            string name = new AssemblyName(e.Name).Name;
            foreach (string f in new string[] { "bin/" + name + ".dll", "bin/" + name + ".exe", "bin/" + name + ".sos", "bin/" + name + ".vga", name + ".exe" })
            {
                if (System.IO.File.Exists(Path.Combine(Root, f)))
                {
                    return Assembly.LoadFrom(Path.Combine(Root, f));
                }
            }
            return null;
        };
    }

    public static void Init()
    {
    }

    /// <summary>A path in the tree, given as the device writes it (backslashes).</summary>
    public static string File(string rel)
    {
        return Path.Combine(Root, rel.Replace('\\', '/'));
    }

    /// <summary>Runs a program of the tree in its own process, as the device starts it; returns its exit code.</summary>
    public static int Run(string rel, string args = "", int timeout = 60000)
    {
        ProcessStartInfo psi = new ProcessStartInfo("mono", "\"" + File(rel) + "\" " + args);
        psi.UseShellExecute = false;
        using (Process p = Process.Start(psi))
        {
            if (!p.WaitForExit(timeout))
            {
                p.Kill();
                throw new TimeoutException(rel);
            }
            return p.ExitCode;
        }
    }
}

/// <summary>A test that runs in the tree: its constructor hooks the tree's assemblies up first.</summary>
public abstract class TreeTest
{
    protected TreeTest()
    {
        Tree.Init();
    }
}

public static class Ui
{
    /// <summary>Pumps this thread's messages until the condition holds or the time is up.</summary>
    public static bool Until(Func<bool> condition, int ms = 5000)
    {
        DateTime end = DateTime.Now.AddMilliseconds(ms);
        while (DateTime.Now < end)
        {
            Application.DoEvents();
            if (condition())
            {
                return true;
            }
            Thread.Sleep(20);
        }
        return condition();
    }

    public static void Pump(int ms = 200)
    {
        Until(() => false, ms);
    }
}

/// <summary>
/// While it lives, reads each message box that opens on this thread into Seen and answers it.
/// </summary>
public class Boxes : IDisposable
{
    public List<string> Seen = new List<string>();
    public DialogResult Answer = DialogResult.OK;
    private System.Windows.Forms.Timer timer = new System.Windows.Forms.Timer();
    private static Type boxType = typeof(MessageBox).GetNestedType("MessageBoxForm", BindingFlags.NonPublic);

    public Boxes()
    {
        timer.Interval = 100;
        timer.Tick += delegate
        {
            foreach (Form f in new List<Form>(ListForms()))
            {
                if (f.GetType() == boxType && f.Visible)
                {
                    Seen.Add((string)boxType.GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(f));
                    f.DialogResult = Answer;
                }
            }
        };
        timer.Start();
    }

    private static IEnumerable<Form> ListForms()
    {
        foreach (Form f in Application.OpenForms)
        {
            yield return f;
        }
    }

    public void Dispose()
    {
        timer.Dispose();
    }
}
