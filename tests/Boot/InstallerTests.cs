/*
 * The tests run each installer as a program of the tree through Tree.Run and check the files it
 * places, its own .install list and bin\ipkg.uninstall. Every installer except MenuSync is
 * expected to append its own path as the last line of that uninstall list. LastQueued maps that
 * last line to a path here through Device.List. Queued returns the list's raw text, or "" when
 * there is no list, so comparing it before and after a run shows whether anything was added.
 */
using System;
using System.Drawing;
using System.IO;
using System.Linq;
using Xunit;

/// <summary>The installers 003 (MenuSync), 005 (SimpleZip), 014 (SimpleOS) and the plugins' 007
/// (ImageViewer), 012 (SimpleMail) and 015 (WiFi), each run as a program of the tree.</summary>
public class InstallerTests : TreeTest
{
    private static string LastQueued()
    {
        return Device.List(@"bin\ipkg.uninstall").Last();
    }

    private static string Queued()
    {
        string list = Tree.File(@"bin\ipkg.uninstall");
        return File.Exists(list) ? File.ReadAllText(list) : "";
    }

    [Fact]
    public void SimpleOSMakesTheTreesFoldersQueuesItselfAndRemovesItsLists()
    {
        // Directory.Delete with recursion throws when a folder is missing, so the tree must
        // already hold all of these. Deleting them first proves the installer recreates them.
        string[] made = { "dev", "lib", @"etc\init.d", @"root\Folder", @"root\.trash", @"home\user1\.trash" };
        foreach (string d in made)
        {
            Directory.Delete(Tree.File(d), true);
        }
        // Empty lists are written beforehand so that the check for no SimpleOS*.install files
        // shows the installer removing them.
        File.WriteAllText(Tree.File(@"bin\SimpleOS.vga.install"), "");
        File.WriteAllText(Tree.File(@"bin\SimpleOS.qvga.install"), "");
        Assert.Equal(0, Tree.Run(@"bin\SimpleOS.ipkg"));
        foreach (string d in made.Concat(new[] { "art", "home", @"home\user1\desktop", "root", @"root\desktop", "usr", "etc", @"etc\skel\desktop", "var", "tmp" }))
        {
            Assert.True(Directory.Exists(Tree.File(d)), d);
        }
        Assert.Empty(Directory.GetFiles(Tree.File("bin"), "SimpleOS*.install"));
        Assert.Equal(Tree.File("bin/SimpleOS.ipkg"), LastQueued());
    }

    private static void ForgetSimpleZip()
    {
        File.Delete(Tree.File(@"bin\SimpleZip.install"));
        File.Delete(Tree.File(@"usr\SimpleZip.conf"));
        if (Directory.Exists(Tree.File(@"usr\SimpleZip")))
        {
            Directory.Delete(Tree.File(@"usr\SimpleZip"), true);
        }
    }

    /// <summary>
    /// picture is the expected size of usr\SimpleZip\1010.png: 480×64 when bin\bios.vga exists and
    /// 240×32 when it has been moved aside. ForgetSimpleZip runs first so every checked file comes
    /// from this run.
    /// </summary>
    private static void InstallSimpleZip(Size picture)
    {
        ForgetSimpleZip();
        Assert.Equal(0, Tree.Run(@"bin\SimpleZip.ipkg"));
        // ipkg.SimpleZip.sos has no source: the installer logs it all the same and goes on.
        Assert.Equal(new[] { Tree.File("bin/ipkg.SimpleZip.sos"), Tree.File("usr/SimpleZip.conf"), Tree.File("usr/SimpleZip/1010.png") }, Device.List(@"bin\SimpleZip.install"));
        Assert.False(File.Exists(Tree.File(@"bin\ipkg.SimpleZip.sos")));
        Assert.StartsWith("font0=", File.ReadAllText(Tree.File(@"usr\SimpleZip.conf")));
        using (Bitmap b = new Bitmap(Tree.File(@"usr\SimpleZip\1010.png")))
        {
            Assert.Equal(picture, b.Size);
        }
        Assert.Equal(Tree.File("bin/SimpleZip.ipkg"), LastQueued());
    }

    [Fact]
    public void SimpleZipPutsTheVgaFilesBesideBiosVgaAndLogsTheMissingPlugin()
    {
        Assert.True(File.Exists(Tree.File(@"bin\bios.vga")));
        InstallSimpleZip(new Size(480, 64));
    }

    [Fact]
    public void SimpleZipPutsTheQvgaFilesWithoutBiosVga()
    {
        // bios.vga is moved rather than deleted, and the finally block puts it back so later tests
        // still see the VGA screen.
        File.Move(Tree.File(@"bin\bios.vga"), Tree.File(@"bin\bios.vga.aside"));
        try
        {
            InstallSimpleZip(new Size(240, 32));
        }
        finally
        {
            File.Move(Tree.File(@"bin\bios.vga.aside"), Tree.File(@"bin\bios.vga"));
        }
    }

    [Theory]
    [InlineData("ImageViewer", @"usr\ImageViewer\1010.png", "ScreenCapture.ln", @"app\1104.png")]
    [InlineData("WiFi", @"usr\WiFi\5.gif", "WiFi.ln", @"app\2\6680.png")]
    [InlineData("SimpleMail", @"bin\nsoftware.IPWorksSSLCF.Pops.dll", "SimpleMail.ln", @"app\3\592.2.png")]
    public void APluginsInstallerPutsItsPackageInPlaceListsItAndQueuesItself(string name, string file, string link, string icon)
    {
        const string apps = @"\menu\ARMV4I\Built-in Apps\";
        // File.Delete does nothing for a missing file, so each of these can be cleared whether or
        // not an earlier run placed it.
        string[] placed = { @"bin\" + name + ".sos", @"usr\" + name + ".conf", file, @"bin\nsoftware.IPWorksSSLCF.Smtps.dll", @"bin\" + name + ".install",
            @"etc\skel" + apps + link, "root" + apps + link, @"home\user1" + apps + link, @"art\default\" + icon, @"art\plain\" + icon };
        foreach (string f in placed)
        {
            File.Delete(Tree.File(f));
        }
        Assert.Equal(0, Tree.Run(@"bin\" + name + ".ipkg"));
        // The .sos file must load as an assembly named after the plugin, for example "WiFi".
        Assert.Equal(name, System.Reflection.AssemblyName.GetAssemblyName(Tree.File(@"bin\" + name + ".sos")).Name);
        Assert.StartsWith("font0=", File.ReadAllText(Tree.File(@"usr\" + name + ".conf")));
        Assert.True(File.Exists(Tree.File(file)));
        foreach (string home in new[] { "root", @"home\user1" })
        {
            Assert.True(File.Exists(Tree.File(home + apps + link)), home);
        }
        foreach (string skin in new[] { "default", "plain" })
        {
            Assert.True(File.Exists(Tree.File(@"art\" + skin + @"\" + icon)), skin);
        }
        // Only the .sos entry of the plugin's list is checked, not the whole list.
        Assert.Contains(Tree.File("bin/" + name + ".sos"), Device.List(@"bin\" + name + ".install"));
        Assert.Equal(Tree.File("bin/" + name + ".ipkg"), LastQueued());
    }

    [Fact]
    public void MenuSyncCopiesTheMenuSkeletonToRootAndEachHomeKeepingTheirOwnFiles()
    {
        const string apps = @"\menu\ARMV4I\Built-in Apps\";
        string skel = Tree.File(@"etc\skel" + apps);
        File.WriteAllText(skel + "Test.ln", "test");
        File.WriteAllText(skel + "Kept.ln", "skel");
        Directory.CreateDirectory(Tree.File(@"home\user2"));
        Directory.CreateDirectory(Tree.File("root" + apps));
        File.WriteAllText(Tree.File("root" + apps + "Kept.ln"), "mine");
        // The uninstall list is captured before the run so the later comparison proves MenuSync
        // appended nothing.
        string queued = Queued();
        try
        {
            Assert.Equal(0, Tree.Run(@"bin\MenuSync.ipkg"));
            foreach (string home in new[] { "root", @"home\user1", @"home\user2" })
            {
                Assert.Equal("test", File.ReadAllText(Tree.File(home + apps + "Test.ln")));
            }
            Assert.Equal("mine", File.ReadAllText(Tree.File("root" + apps + "Kept.ln")));
            Assert.Equal("skel", File.ReadAllText(Tree.File(@"home\user1" + apps + "Kept.ln")));
            // MenuSync keeps no list and queues nothing: it runs again at every boot.
            Assert.False(File.Exists(Tree.File(@"bin\MenuSync.install")));
            Assert.Equal(queued, Queued());
        }
        finally
        {
            File.Delete(skel + "Test.ln");
            File.Delete(skel + "Kept.ln");
            Directory.Delete(Tree.File(@"home\user2"), true);
        }
    }
}
