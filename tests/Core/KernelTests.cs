using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.MessagingCE;
using System.Reflection;
using System.Text;
using System.Windows.Forms;
using SimpleOS;
using Xunit;

public class KernelTests : TreeTest
{
    [Fact]
    public void LogsInTheAutoLoginUserOfTheSkinElseRoot()
    {
        // The skin's conf is changed below, so its text is saved first and written back in finally
        // whatever assertion fails.
        string conf = Tree.File(@"art\default.conf");
        string saved = File.ReadAllText(conf);
        try
        {
            new Kernel().Dispose();
            string[] user = File.ReadAllLines(Tree.File(@"tmp\user"));
            Assert.Equal("root", user[0]);
            Assert.EndsWith(@"root\", user[1]);

            // Turning login=0 into login=1 and user=root into user=user1 makes the kernel log in
            // user1; lines three and four then name the skin folder and the wallpaper.
            File.WriteAllText(conf, saved.Replace("login=0", "login=1").Replace("user=root", "user=user1"));
            new Kernel().Dispose();
            user = File.ReadAllLines(Tree.File(@"tmp\user"));
            Assert.Equal("user1", user[0]);
            Assert.EndsWith(@"home\user1\", user[1]);
            Assert.EndsWith(@"art\default\", user[2]);
            Assert.Equal(@"bg\wall1.png", user[3]);
        }
        finally
        {
            File.WriteAllText(conf, saved);
        }
    }

    [Fact]
    public void OpensAPluginByNameSizedAndPlacedFromItsText()
    {
        using (Kernel k = new Kernel())
        {
            Window w = k.Open("Settings.Display");
            Assert.Equal("Plugin.Settings.Display", w.Plugin.GetType().FullName);
            Assert.Equal(new Rectangle(50, 20, 240, 200), w.Bounds);
            Window c = k.Open("Settings.NewAccount");
            // NewAccount is centred on a 480 by 640 screen: a window 200 wide and 100 high, for
            // example, would sit at (140, 270).
            Assert.Equal(new Point((480 - c.Width) / 2, (640 - c.Height) / 2), c.Location);
        }
    }

    [Fact]
    public void XOpensTheNamedPluginAndAWindowClosesWhenDisposed()
    {
        Kernel k = new Kernel();
        Window accounts = k.Open("Settings.Accounts");
        k.Show();
        Ui.Pump();
        Image add = new Bitmap(Tree.File(@"art\default\2018.png"));
        MethodInfo down = typeof(Control).GetMethod("OnMouseDown", BindingFlags.NonPublic | BindingFlags.Instance);
        // The tap lands 3.5 widths of that picture in from the plugin's right edge, plus 2: a
        // 240-wide plugin and a 40-wide picture give x = 240 - 140 + 2 = 102.
        int x = (int)(accounts.Plugin.Width - add.Width * 3.5) + 2;
        // OnMouseDown is protected, so it is called by reflection to raise the tap as WinForms
        // would.
        down.Invoke(accounts.Plugin, new object[] { new MouseEventArgs(MouseButtons.Left, 1, x, 10, 0) });
        Assert.Equal(2, k.Windows.Count);
        Assert.Equal("Plugin.Settings.NewAccount", k.Windows[1].Plugin.GetType().FullName);

        // Disposing the second window drops it from Windows; after the last one goes the kernel
        // disposes itself, which needs pumped messages, hence Until.
        k.Windows[1].Dispose();
        Assert.Single(k.Windows);
        accounts.Dispose();
        Assert.True(Ui.Until(() => k.IsDisposed));
    }

    [Fact]
    public void APostedMessageReachesAReadingQueueAndNotAClosedOne()
    {
        // Two readers on the "control" name; the second is closed before the post, so only the
        // first may see data.
        DLLMessageQueue reading = new DLLMessageQueue(true, "control", 32, 0);
        DLLMessageQueue closed = new DLLMessageQueue(true, "control", 32, 0);
        int seen = 0, seenClosed = 0;
        reading.DataOnQueueChanged += delegate { seen++; };
        closed.DataOnQueueChanged += delegate { seenClosed++; };
        closed.Close();
        new Kernel().Post("KMix:Dispose");
        Assert.True(Ui.Until(() => seen == 1));
        System.MessagingCE.Message m = new System.MessagingCE.Message();
        Assert.True(reading.Receive(m, 0));
        Assert.Equal("KMix:Dispose", Encoding.Default.GetString(m.MessageBytes));
        // A second Receive with no wait finds nothing, as the post puts exactly one message on the
        // queue.
        Assert.False(reading.Receive(m, 0));
        Assert.Equal(0, seenClosed);
        reading.Close();
    }

    [Fact]
    public void ShutdownEndsTheKernelAndRebootStartsTheBootLoaderAfter()
    {
        Process kernel = Start(@"bin\kernel.exe");
        try
        {
            // The kernel writes its process id to tmp\kernel.pid; waiting for this process's id
            // rules out a file left by an earlier run.
            Assert.True(Ui.Until(() => File.Exists(Tree.File(@"tmp\kernel.pid")) && File.ReadAllText(Tree.File(@"tmp\kernel.pid")) == kernel.Id.ToString(), 20000));
            Process reboot = Start(@"bin\reboot.exe");
            // reboot.exe gets two seconds in which it must not start the boot loader while the
            // kernel still runs.
            Ui.Pump(2000);
            Assert.Null(Booted());
            Assert.Equal(0, Tree.Run(@"bin\shutdown.exe"));
            Assert.True(kernel.WaitForExit(20000));
            Assert.True(reboot.WaitForExit(20000));
            Assert.True(Ui.Until(() => Booted() != null, 20000));
        }
        finally
        {
            // The boot loader outlives the test, so it is killed here if it was found.
            if (Booted() != null)
            {
                Booted().Kill();
            }
        }
    }

    // The boot loader that reboot.exe started, found by its command line.
    private static Process Booted()
    {
        // Entries that vanish, have no readable cmdline or are not process ids throw and are
        // skipped, so the loop goes on to the next one.
        foreach (string dir in Directory.GetDirectories("/proc"))
        {
            try
            {
                if (File.ReadAllText(dir + "/cmdline").Contains(Tree.File("SimpleOS.exe")))
                {
                    return Process.GetProcessById(int.Parse(Path.GetFileName(dir)));
                }
            }
            catch
            {
            }
        }
        return null;
    }

    private static Process Start(string rel)
    {
        // Programs of the tree are .NET assemblies run under mono; the path is quoted so spaces in
        // it do not split the argument.
        ProcessStartInfo psi = new ProcessStartInfo("mono", "\"" + Tree.File(rel) + "\"");
        psi.UseShellExecute = false;
        return Process.Start(psi);
    }
}
