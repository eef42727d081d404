// What the boot, extractor and installer tests share: device paths read back on this machine, the
// programs the boot starts in the tree, a UI thread of its own per boot and a tapper for the
// boot's full-screen pages.
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.IO.Compression;
using System.Reflection;
using System.Runtime.ExceptionServices;
using System.Text.RegularExpressions;
using System.Threading;
using System.Windows.Forms;
using Xunit;

public static class Device
{
    /// <summary>The file a path that a program of the tree wrote (file:, backslashes) names here.</summary>
    public static string Local(string path)
    {
        int cut = path.IndexOf("file:");
        if (cut >= 0)
        {
            path = path.Substring(cut + 5);
        }
        return Regex.Replace(path.Replace('\\', '/'), "/+", "/");
    }

    /// <summary>The lines of a list in the tree (an .install or ipkg.uninstall), as files here.</summary>
    public static List<string> List(string rel)
    {
        List<string> files = new List<string>();
        foreach (string line in File.ReadAllLines(Tree.File(rel)))
        {
            files.Add(Local(line));
        }
        return files;
    }

    /// <summary>Writes a package (.ipkz): a zip of the named files, with the archive comment when
    /// one is given.</summary>
    public static void Package(string rel, string comment, IDictionary<string, byte[]> files)
    {
        MemoryStream zip = new MemoryStream();
        using (ZipArchive a = new ZipArchive(zip, ZipArchiveMode.Create, true))
        {
            foreach (KeyValuePair<string, byte[]> f in files)
            {
                using (Stream s = a.CreateEntry(f.Key).Open())
                {
                    s.Write(f.Value, 0, f.Value.Length);
                }
            }
        }
        byte[] bytes = zip.ToArray();
        if (comment != null)
        {
            // The end record closes the zip: its last two bytes are the comment's length.
            byte[] text = System.Text.Encoding.ASCII.GetBytes(comment);
            bytes[bytes.Length - 2] = (byte)text.Length;
            bytes[bytes.Length - 1] = (byte)(text.Length >> 8);
            Array.Resize(ref bytes, bytes.Length + text.Length);
            text.CopyTo(bytes, bytes.Length - text.Length);
        }
        File.WriteAllBytes(Tree.File(rel), bytes);
    }

    /// <summary>Processes other than this one running a program of the tree: pid and command line.</summary>
    public static Dictionary<int, string> Running()
    {
        string root = Path.GetFullPath(Tree.Root).TrimEnd('/') + "/";
        Dictionary<int, string> found = new Dictionary<int, string>();
        foreach (string dir in Directory.GetDirectories("/proc"))
        {
            int pid;
            if (!int.TryParse(Path.GetFileName(dir), out pid) || pid == Process.GetCurrentProcess().Id)
            {
                continue;
            }
            try
            {
                string cmd;
                using (StreamReader r = new StreamReader(dir + "/cmdline"))
                {
                    cmd = r.ReadToEnd();
                }
                foreach (string arg in cmd.Split('\0'))
                {
                    if (arg.StartsWith(root))
                    {
                        found[pid] = cmd.Replace('\0', ' ').Trim();
                        break;
                    }
                }
            }
            catch (IOException)
            {
            }
            catch (UnauthorizedAccessException)
            {
            }
        }
        return found;
    }

    /// <summary>Waits until no program of the tree runs but those whose command line holds one of keep.</summary>
    public static bool Settle(int ms, params string[] keep)
    {
        DateTime end = DateTime.Now.AddMilliseconds(ms);
        while (true)
        {
            bool busy = false;
            foreach (string cmd in Running().Values)
            {
                busy |= Array.FindIndex(keep, k => cmd.Contains(k)) < 0;
            }
            if (!busy)
            {
                return true;
            }
            if (DateTime.Now > end)
            {
                return false;
            }
            Thread.Sleep(100);
        }
    }

    /// <summary>Ends every program of the tree still running.</summary>
    public static void KillAll()
    {
        foreach (int pid in Running().Keys)
        {
            try
            {
                using (Process p = Process.GetProcessById(pid))
                {
                    p.Kill();
                }
            }
            catch
            {
            }
        }
        Settle(10000);
    }

    /// <summary>Runs body on a UI thread of its own (a boot ends in Application.Exit, which leaves
    /// its thread quitting), rethrowing what it throws.</summary>
    public static void OnUiThread(Action body, int ms = 120000)
    {
        Exception failure = null;
        Thread t = new Thread(() =>
        {
            try
            {
                body();
            }
            catch (Exception e)
            {
                failure = e;
            }
        });
        t.SetApartmentState(ApartmentState.STA);
        t.Start();
        Assert.True(t.Join(ms), "the UI thread did not finish");
        if (failure != null)
        {
            ExceptionDispatchInfo.Capture(failure).Throw();
        }
    }
}

/// <summary>
/// While it lives, taps once (a mouse-down, as a finger on the screen) each form of the named types
/// that shows on this thread, and lists their type names in Seen.
/// </summary>
public class Taps : IDisposable
{
    public List<string> Seen = new List<string>();
    private System.Windows.Forms.Timer timer = new System.Windows.Forms.Timer();
    private static MethodInfo down = typeof(Control).GetMethod("OnMouseDown", BindingFlags.NonPublic | BindingFlags.Instance);

    public Taps(params string[] types)
    {
        List<Form> tapped = new List<Form>();
        timer.Interval = 100;
        timer.Tick += delegate
        {
            List<Form> open = new List<Form>();
            foreach (Form f in Application.OpenForms)
            {
                open.Add(f);
            }
            foreach (Form f in open)
            {
                if (Array.IndexOf(types, f.GetType().Name) >= 0 && f.Visible && !tapped.Contains(f))
                {
                    tapped.Add(f);
                    Seen.Add(f.GetType().Name);
                    down.Invoke(f, new object[] { new MouseEventArgs(MouseButtons.Left, 1, 100, 100, 0) });
                }
            }
        };
        timer.Start();
    }

    public void Dispose()
    {
        timer.Dispose();
    }
}
