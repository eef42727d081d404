/*
 * Each test writes one or more packages into bin with Device.Package, runs bin\ipkz.exe through
 * Tree.Run and expects exit code 0. It then checks what landed in the tree, reads back the
 * package's .install list with Device.List, and checks that the package file is gone. Stored paths
 * such as "usr/Zt.conf" are expected under the tree root unless the archive comment names another
 * folder.
 */
using System.Collections.Generic;
using System.IO;
using System.Text;
using Xunit;

/// <summary>The extractor, bin\ipkz.exe, run as a program of the tree on its 480-wide screen.</summary>
public class ExtractorTests : TreeTest
{
    private static byte[] Text(string s)
    {
        return Encoding.ASCII.GetBytes(s);
    }

    [Fact]
    public void ExtractsUnderTheRootListsTheFilesRunsThePackagesExeAndDeletesIt()
    {
        // Deleting root\menu first means its presence after the run can only come from running the
        // packaged bin/Zt.exe, which is a copy of MenuSync.ipkg.
        if (Directory.Exists(Tree.File(@"root\menu")))
        {
            Directory.Delete(Tree.File(@"root\menu"), true);
        }
        // The package's own program: here the menu sync, whose run shows in root\menu.
        Device.Package(@"bin\Zt.ipkz", null, new Dictionary<string, byte[]>
        {
            { "usr/Zt.conf", Text("font0=Tahoma,8,0") },
            { "usr/Zt/", new byte[0] },
            { "usr/Zt/readme.txt", Text("zt") },
            { "bin/Zt.exe", File.ReadAllBytes(Tree.File(@"bin\MenuSync.ipkg")) },
        });
        Assert.Equal(0, Tree.Run(@"bin\ipkz.exe"));
        Assert.Equal("font0=Tahoma,8,0", File.ReadAllText(Tree.File(@"usr\Zt.conf")));
        Assert.Equal("zt", File.ReadAllText(Tree.File(@"usr\Zt\readme.txt")));
        // Three files in archive order are expected, so the folder entry "usr/Zt/" yields no line
        // of its own.
        Assert.Equal(new[] { Tree.File("usr/Zt.conf"), Tree.File("usr/Zt/readme.txt"), Tree.File("bin/Zt.exe") }, Device.List(@"bin\Zt.install"));
        Assert.True(Directory.Exists(Tree.File(@"root\menu\ARMV4I\Built-in Apps")));
        // The package's program is expected to be run and then deleted, so bin\Zt.exe is gone
        // although the list still names it.
        Assert.False(File.Exists(Tree.File(@"bin\Zt.exe")));
        Assert.False(File.Exists(Tree.File(@"bin\Zt.ipkz")));
    }

    [Fact]
    public void TheArchiveCommentNamesTheFolderWithTildeForTheRoot()
    {
        // The comment "~usr\Zc\" sends the entries "a.txt" and "sub/b.txt" to usr\Zc\a.txt and
        // usr\Zc\sub\b.txt.
        Device.Package(@"bin\Zc.ipkz", @"~usr\Zc\", new Dictionary<string, byte[]>
        {
            { "a.txt", Text("a") },
            { "sub/b.txt", Text("b") },
        });
        Assert.Equal(0, Tree.Run(@"bin\ipkz.exe"));
        Assert.Equal("a", File.ReadAllText(Tree.File(@"usr\Zc\a.txt")));
        Assert.Equal("b", File.ReadAllText(Tree.File(@"usr\Zc\sub\b.txt")));
        Assert.Equal(new[] { Tree.File("usr/Zc/a.txt"), Tree.File("usr/Zc/sub/b.txt") }, Device.List(@"bin\Zc.install"));
        Assert.False(File.Exists(Tree.File(@"bin\Zc.ipkz")));
    }

    [Fact]
    public void OnTheVgaScreenAQvgaPackageIsDeletedUnopened()
    {
        // Both packages are present for a single run. The .qvga one must be deleted without
        // extraction or list, and the .vga one handled as usual.
        Device.Package(@"bin\Zq.qvga.ipkz", null, new Dictionary<string, byte[]> { { "usr/Zq/q.txt", Text("q") } });
        Device.Package(@"bin\Zv.vga.ipkz", null, new Dictionary<string, byte[]> { { "usr/Zv/v.txt", Text("v") } });
        Assert.Equal(0, Tree.Run(@"bin\ipkz.exe"));
        Assert.False(File.Exists(Tree.File(@"bin\Zq.qvga.ipkz")));
        Assert.False(File.Exists(Tree.File(@"bin\Zq.qvga.install")));
        Assert.False(Directory.Exists(Tree.File(@"usr\Zq")));
        Assert.Equal("v", File.ReadAllText(Tree.File(@"usr\Zv\v.txt")));
        Assert.Equal(new[] { Tree.File("usr/Zv/v.txt") }, Device.List(@"bin\Zv.vga.install"));
        Assert.False(File.Exists(Tree.File(@"bin\Zv.vga.ipkz")));
    }
}
