// What the settings tests share: a kernel that opens the panels by name, the files the panels
// change put back after each test, and a person's input raised as WinForms raises it.
using System;
using System.CodeDom.Compiler;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using Microsoft.CSharp;
using SimpleOS;
using Xunit;

public abstract class PanelTest : TreeTest, IDisposable
{
    private static readonly string[] Kept = { @"etc\.passwd", @"art\default.conf", @"art\plain.conf", @"root\desktop.conf", @"home\user1\desktop.conf" };
    private Dictionary<string, string> kept = new Dictionary<string, string>();
    // The kernel, kept as its Form: the test classes name no type of the tree in their members, as
    // xunit reads those before the tree's assemblies can be found.
    protected Form Desk;

    protected PanelTest()
    {
        foreach (string f in Kept)
        {
            kept[f] = File.ReadAllText(Tree.File(f));
        }
        Fresh();
        if (Directory.Exists(Tree.File(@"tmp\trace")))
        {
            Directory.Delete(Tree.File(@"tmp\trace"), true);
        }
    }

    // Each test starts as a new kernel process does: the plugin reads tmp\user again. (Apart from
    // the constructor, which runs before the tree's assemblies can be found.)
    [MethodImpl(MethodImplOptions.NoInlining)]
    protected static void Fresh()
    {
        API.AppPath = null;
        API.LOGIN = false;
        global::Plugin.Settings.NewAccount.EditedUser = "";
    }

    /// <summary>Logs in, as the kernel does, for the controls that the panels build on.</summary>
    protected void Login()
    {
        Desk = new Kernel();
        API.INIT();
    }

    /// <summary>Logs in (a new kernel, unless one is running) and opens the panel by name: its window.</summary>
    protected Control Open(string name)
    {
        if (Desk == null || Desk.IsDisposed)
        {
            Desk = new Kernel();
            Desk.Show();
        }
        Control w = ((Kernel)Desk).Open(name);
        Ui.Pump();
        return w;
    }

    /// <summary>The plugin of a window, the last window opened.</summary>
    protected static Control Plugin(Control w)
    {
        return ((Window)w).Plugin;
    }

    protected Control Last()
    {
        List<Window> windows = ((Kernel)Desk).Windows;
        return windows[windows.Count - 1];
    }

    public void Dispose()
    {
        if (Desk != null)
        {
            Desk.Dispose();
        }
        foreach (KeyValuePair<string, string> f in kept)
        {
            Directory.CreateDirectory(Path.GetDirectoryName(Tree.File(f.Key)));
            File.WriteAllText(Tree.File(f.Key), f.Value);
        }
    }

    /// <summary>Raises a control's input event (OnMouseDown, OnClick…) as WinForms does.</summary>
    protected static void Raise(Control c, string on, EventArgs e)
    {
        typeof(Control).GetMethod(on, BindingFlags.NonPublic | BindingFlags.Instance).Invoke(c, new object[] { e });
    }

    protected static MouseEventArgs At(int x, int y)
    {
        return new MouseEventArgs(MouseButtons.Left, 1, x, y, 0);
    }

    /// <summary>Whether anything dark is drawn in the control's rows top..bottom.</summary>
    protected static bool Ink(Control c, int top, int bottom)
    {
        using (Bitmap b = new Bitmap(c.Width, c.Height))
        {
            c.DrawToBitmap(b, new Rectangle(0, 0, c.Width, c.Height));
            for (int y = top; y < Math.Min(bottom, b.Height); y++)
            {
                for (int x = 0; x < b.Width; x++)
                {
                    if (b.GetPixel(x, y).GetBrightness() < 0.5)
                    {
                        return true;
                    }
                }
            }
        }
        return false;
    }

    /// <summary>Puts a .NET program at rel that leaves its name in tmp\trace (name.pid) when it runs.</summary>
    protected static void Tracer(string rel, string name)
    {
        CompilerParameters program = new CompilerParameters(new[] { "System.dll" }, Tree.File(rel)) { GenerateExecutable = true };
        string main = "string dir = @\"" + Tree.File(@"tmp\trace") + "\"; System.IO.Directory.CreateDirectory(dir); "
            + "System.IO.File.Create(dir + \"/" + name + ".\" + System.Diagnostics.Process.GetCurrentProcess().Id).Close();";
        Assert.False(new CSharpCodeProvider().CompileAssemblyFromSource(program, "class T { static void Main() { " + main + " } }").Errors.HasErrors);
    }

    /// <summary>The names the tracers left, once there are at least count of them (or the time is up).</summary>
    protected static string[] Trace(int count)
    {
        string dir = Tree.File(@"tmp\trace");
        Func<string[]> names = () => Directory.Exists(dir) ? Directory.GetFiles(dir).Select(Path.GetFileNameWithoutExtension).ToArray() : new string[0];
        Ui.Until(() => names().Length >= count, 10000);
        return names();
    }

    /// <summary>What the device stand-in reports on stderr while a runs.</summary>
    protected static string Stderr(Action a)
    {
        string f = Tree.File(@"tmp\stderr");
        int saved = dup(2);
        using (FileStream s = File.Create(f))
        {
            dup2((int)s.SafeFileHandle.DangerousGetHandle(), 2);
            try
            {
                a();
            }
            finally
            {
                dup2(saved, 2);
            }
        }
        return File.ReadAllText(f);
    }

    [DllImport("libc")]
    private static extern int dup(int fd);
    [DllImport("libc")]
    private static extern int dup2(int fd, int fd2);
}
