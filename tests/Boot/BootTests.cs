using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Windows.Forms;
using SimpleOS;
using Xunit;

/// <summary>
/// The boot loader, run as the device runs it: Form1 constructed and run here, in the tree, under
/// the stand-in. bin\license.key is never made: the boot goes through "License not found".
/// </summary>
public class BootTests : TreeTest
{
    private static string Marker
    {
        get { return Tree.File(@"ce\Windows\MSCOREE2_0.dll"); }
    }

    private static string Policies()
    {
        using (Microsoft.Win32.RegistryKey k = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"Security\Policies"))
        {
            return k == null ? null : (string)k.GetValue("Policies");
        }
    }

    private static void ForgetPolicies()
    {
        Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree(@"Security\Policies", false);
        Assert.Null(Policies());
    }

    [Fact]
    public void MainRefusesToRunOffTheDevice()
    {
        Device.OnUiThread(() =>
        {
            using (Boxes boxes = new Boxes())
            {
                typeof(Form1).GetMethod("Main", BindingFlags.NonPublic | BindingFlags.Static).Invoke(null, null);
                Assert.Equal(new[] { "Wrong CPU (ARM4)!\n\n- You must run this from your PocketPC.\n" }, boxes.Seen);
            }
        });
        Assert.Empty(Device.Running());
    }

    [Fact]
    public void BootsThroughLicenseNotFoundIntoTheKernel()
    {
        string kernel = Path.GetFullPath(Tree.File(@"bin\kernel.exe"));
        Assert.True(File.Exists(Marker));
        Assert.True(File.Exists(kernel));
        Assert.False(File.Exists(Tree.File(@"bin\license.key")));
        // Waiting at the root: an installer and a package.
        File.Move(Tree.File(@"bin\MenuSync.ipkg"), Tree.File("MenuSync.ipkg"));
        if (Directory.Exists(Tree.File(@"root\menu")))
        {
            Directory.Delete(Tree.File(@"root\menu"), true);
        }
        Device.Package("Boot.ipkz", null, new Dictionary<string, byte[]> { { "usr/Boot/boot.txt", Encoding.ASCII.GetBytes("booted") } });
        // An uninstall list, as the installers write it: an old installer and a file in a folder of its own.
        File.WriteAllText(Tree.File(@"bin\Old.ipkg"), "old");
        Directory.CreateDirectory(Tree.File(@"var\old"));
        File.WriteAllText(Tree.File(@"var\old\old.conf"), "old");
        File.WriteAllLines(Tree.File(@"bin\ipkg.uninstall"), new[] { "file:" + Tree.Root + @"/bin\Old.ipkg", "file:" + Tree.Root + @"/var\old\old.conf" });
        File.Delete(Tree.File(@"bin\plugins.lst"));
        ForgetPolicies();
        try
        {
            Device.OnUiThread(() =>
            {
                using (Boxes boxes = new Boxes())
                {
                    Form1 boot = new Form1();
                    // Before the first tick: the root's packages are in bin, the uninstall list has run.
                    Assert.True(File.Exists(Tree.File(@"bin\MenuSync.ipkg")));
                    Assert.False(File.Exists(Tree.File("MenuSync.ipkg")));
                    Assert.False(File.Exists(Tree.File("Boot.ipkz")));
                    Assert.False(File.Exists(Tree.File(@"bin\Old.ipkg")));
                    Assert.False(Directory.Exists(Tree.File(@"var\old")));
                    Assert.False(File.Exists(Tree.File(@"bin\ipkg.uninstall")));
                    Assert.Equal("1", Policies());
                    // The splash: a picture of bin\splash, the form's colour its bottom left pixel.
                    PictureBox splash = boot.Controls.OfType<PictureBox>().Single();
                    Bitmap picture = (Bitmap)splash.Image;
                    Assert.Contains(picture.Size, Directory.GetFiles(Tree.File(@"bin\splash")).Select(f => new Bitmap(f).Size));
                    Assert.Equal(picture.GetPixel(0, picture.Height - 1), boot.BackColor);
                    ProgressBar progress = boot.Controls.OfType<ProgressBar>().Single();

                    Application.Run(boot);
                    Assert.Equal(progress.Maximum, progress.Value);
                    Assert.Equal(1, boxes.Seen.Count);
                    Assert.StartsWith("License not found!", boxes.Seen[0]);
                }
            });
            // Last of all the kernel, which stays; what the boot started before it ends by itself.
            Assert.True(Device.Settle(30000, kernel) && Device.Running().Values.Any(c => c.Contains(kernel)), "kernel.exe is not running");
            // ipkz.exe extracted the package, bios.vga listed the plugins, MenuSync.ipkg synced the menus.
            Assert.Equal("booted", File.ReadAllText(Tree.File(@"usr\Boot\boot.txt")));
            Assert.Equal(new[] { Tree.File("usr/Boot/boot.txt") }, Device.List(@"bin\Boot.install"));
            Assert.False(File.Exists(Tree.File(@"bin\Boot.ipkz")));
            Assert.True(File.Exists(Tree.File(@"bin\plugins.lst")));
            Assert.True(Directory.Exists(Tree.File(@"root\menu\ARMV4I\Built-in Apps")));
            Assert.False(File.Exists(Tree.File(@"bin\license.key")));
        }
        finally
        {
            Device.KillAll();
            if (File.Exists(Tree.File("MenuSync.ipkg")))
            {
                File.Move(Tree.File("MenuSync.ipkg"), Tree.File(@"bin\MenuSync.ipkg"));
            }
        }
    }

    [Fact]
    public void SplashPicksAmongMoreThanTenPictures()
    {
        string[] extra = Enumerable.Range(1, 9).Select(n => Tree.File(@"bin\splash\extra" + n + ".art")).ToArray();
        Assert.True(Directory.GetFiles(Tree.File(@"bin\splash")).Length + extra.Length > 10);
        // The installers' uninstall list stays for a boot that runs them again.
        string list = Tree.File(@"bin\ipkg.uninstall");
        File.Move(list, list + ".aside");
        try
        {
            foreach (string f in extra)
            {
                File.Copy(Tree.File(@"bin\splash\cat.art"), f);
            }
            Device.OnUiThread(() =>
            {
                using (Form1 boot = new Form1())
                {
                    Assert.NotNull(boot.Controls.OfType<PictureBox>().Single().Image);
                }
            });
        }
        finally
        {
            Device.KillAll();
            File.Move(list + ".aside", list);
            foreach (string f in extra)
            {
                File.Delete(f);
            }
        }
    }

    [Fact]
    public void WithoutTheCompactFrameworkSetupComesFirstThenError1()
    {
        string aside = Marker + ".aside";
        File.Move(Marker, aside);
        File.Delete(Tree.File(@"bin\install"));
        ForgetPolicies();
        try
        {
            // The first start asks to install it: Setup's page, which leaves bin\install behind.
            Device.OnUiThread(() =>
            {
                using (Taps taps = new Taps("Setup", "Error1"))
                {
                    new Form1().Dispose();
                    Assert.Equal(new[] { "Setup" }, taps.Seen);
                }
            });
            Assert.True(File.Exists(Tree.File(@"bin\install")));
            Assert.Equal("1", Policies());
            // A start that still finds none: Error1's page, which takes bin\install away.
            Device.OnUiThread(() =>
            {
                using (Taps taps = new Taps("Setup", "Error1"))
                {
                    new Form1().Dispose();
                    Assert.Equal(new[] { "Error1" }, taps.Seen);
                }
            });
            Assert.False(File.Exists(Tree.File(@"bin\install")));
            // Neither start went on to boot.
            Assert.Empty(Device.Running());
        }
        finally
        {
            File.Move(aside, Marker);
            Device.KillAll();
        }
    }
}
