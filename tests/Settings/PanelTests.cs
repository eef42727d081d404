using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Windows.Forms;
using SimpleOS;
using Xunit;

public class PanelTests : PanelTest
{
    [Fact]
    public void AboutShowsTheCreditsPicture()
    {
        Image credits = new Bitmap(Tree.File(@"bin\credits.art"));
        Window w = Open("Settings.About");
        PictureBox im = (PictureBox)w.Plugin.Controls[0];
        Assert.Equal(credits.Size, im.Image.Size);
        Assert.Equal(credits.Size, im.Size);
        Assert.Equal(new Rectangle(50, 20, credits.Width, 640 - credits.Height / 3), w.Bounds);
    }

    [Fact]
    public void WelcomeLinksHelpAndRegisterShowTheirMessages()
    {
        Window w = Open("Settings.Welcome");
        Control picture = w.Plugin.Controls[0];
        using (Boxes boxes = new Boxes())
        {
            foreach (int y in new int[] { 65, 125, 185, 245 })
            {
                Raise(picture, "OnMouseDown", At(10, y));
            }
            Assert.Equal(new[] { "Visit: simpleos.vendor.example", "Visit: www.vendor.example" }, boxes.Seen);
        }
    }

    private static List<Controls.Icon1> Icons(Window w)
    {
        return w.Plugin.Controls.OfType<Controls.Icon1>().ToList();
    }

    private static Controls.Icon1 Icon(Window w, string user)
    {
        return Icons(w).First(i => i.FullText() == user);
    }

    private static void Delete(Window w, string user)
    {
        Raise(Icon(w, user).b, "OnMouseDown", At(5, 5));
        Raise(w.Plugin, "OnMouseDown", At(w.Plugin.Width - 10, 10));
    }

    [Fact]
    public void AccountsShowsTheUsersSavesAutoLoginAndDeletesAnotherUser()
    {
        Window w = Open("Settings.Accounts");
        Assert.Equal(new[] { "root", "user1" }, Icons(w).Select(i => i.FullText()));

        Raise(Icon(w, "user1").b, "OnMouseDown", At(5, 5));
        Raise(w.Plugin.Controls.OfType<Controls.CheckBox>().Single(), "OnClick", System.EventArgs.Empty);
        string[] conf = File.ReadAllLines(Tree.File(@"art\default.conf"));
        Assert.Contains("login=1", conf);
        Assert.Contains("user=user1", conf);

        Delete(w, "user1");
        Assert.DoesNotContain(File.ReadAllLines(Tree.File(@"etc\.passwd")), l => l.StartsWith("user1:"));
        Assert.False(Directory.Exists(Tree.File(@"home\user1")));
        Assert.Equal(new[] { "root" }, Icons(w).Select(i => i.FullText()));
    }

    [Fact]
    public void AccountsRefusesToDeleteRootOrTheLoggedInUser()
    {
        string passwd = File.ReadAllText(Tree.File(@"etc\.passwd"));
        File.WriteAllText(Tree.File(@"art\default.conf"), "home=bg\\wall1.png\nbar=bg\\1.png\nlogin=1\nuser=user1\n");
        Window w = Open("Settings.Accounts");
        using (Boxes boxes = new Boxes())
        {
            Delete(w, "root");
            Delete(w, "user1");
            Assert.Equal(new[] { "Permission Denied", "Permission Denied" }, boxes.Seen);
        }
        Assert.Equal(passwd, File.ReadAllText(Tree.File(@"etc\.passwd")));
        Assert.True(Directory.Exists(Tree.File(@"home\user1")));
    }

    private static void Type(Window w, string name, string password)
    {
        TextBox[] box = w.Plugin.Controls.OfType<TextBox>().ToArray();
        if (name != null)
        {
            box[0].Text = name;
        }
        box[1].Text = password;
        Raise(w.Plugin, "OnClick", System.EventArgs.Empty);
    }

    [Fact]
    public void NewAccountAddsAUserWithAHomeFromSkelAndAccountsReloads()
    {
        Window accounts = Open("Settings.Accounts");
        Raise(accounts.Plugin, "OnMouseDown", At(accounts.Plugin.Width - 70, 10));
        Window w = K.Windows.Last();
        Assert.Equal("Plugin.Settings.NewAccount", w.Plugin.GetType().FullName);

        Type(w, "alice", "secret");
        Assert.True(w.IsDisposed);
        Assert.Contains("alice:" + API.SHA256("secret") + @":home\alice\", File.ReadAllLines(Tree.File(@"etc\.passwd")));
        foreach (string dir in Directory.GetDirectories(Tree.File(@"etc\skel")))
        {
            foreach (string f in Directory.GetFiles(dir))
            {
                Assert.True(File.Exists(Tree.File(@"home\alice\" + Path.GetFileName(dir) + "\\" + Path.GetFileName(f))), f);
            }
        }
        Assert.True(Ui.Until(() => Icons(accounts).Count == 3));
    }

    [Fact]
    public void NewAccountOpenedByADoubleClickRewritesThatUserAndRefusesRoot()
    {
        Window accounts = Open("Settings.Accounts");
        Raise(Icon(accounts, "user1").b, "OnMouseDown", At(5, 5));
        Raise(Icon(accounts, "user1").b, "OnDoubleClick", System.EventArgs.Empty);
        Window w = K.Windows.Last();
        TextBox name = w.Plugin.Controls.OfType<TextBox>().First();
        Assert.Equal("user1", name.Text);
        Assert.False(name.Enabled);
        Type(w, null, "new");
        string[] passwd = File.ReadAllLines(Tree.File(@"etc\.passwd"));
        Assert.Equal(new[] { passwd[0], "user1:" + API.SHA256("new") + @":home\user1\" }, passwd);

        Controls.NewAccount.u = "";
        w = Open("Settings.NewAccount");
        Type(w, "root", "x");
        Assert.True(w.IsDisposed);
        Assert.Equal(passwd, File.ReadAllLines(Tree.File(@"etc\.passwd")));
        Assert.False(Directory.Exists(Tree.File(@"home\root")));
    }

    [Fact]
    public void NoticePanelsShowTheirNotice()
    {
        foreach (string name in new[] { "Display", "Keyboard", "Memory", "Password", "Power", "Sound" })
        {
            Window w = Open("Settings." + name);
            Assert.Equal(new Rectangle(50, 20, 240, 200), w.Bounds);
            Assert.True(Ink(w.Plugin, 0, 40), name);
        }
    }

    [Fact]
    public void KMixOpensAtTheVolumeSetsTheBandsValueAndClosesOnItsMessage()
    {
        FieldInfo thumb = typeof(Plugin.Settings.KMix).GetField("_Y", BindingFlags.NonPublic | BindingFlags.Instance);
        OpenNETCF.Media.SystemSound.SetVolume(-1717986919);
        Window w = Open("Settings.KMix");
        int band = new Bitmap(Tree.File(@"art\default\15.png")).Height / 6, half = new Bitmap(Tree.File(@"art\default\16.png")).Height / 2;
        Assert.Equal(band * 3 - half, thumb.GetValue(w.Plugin));

        Control track = w.Plugin.Controls[0];
        Raise(track, "OnMouseMove", At(5, 80));
        Assert.Equal(80, thumb.GetValue(w.Plugin));
        Assert.Equal(858993459, OpenNETCF.Media.SystemSound.GetVolume());
        Raise(track, "OnMouseMove", At(5, track.Height - 1));
        Assert.Equal(858993459, OpenNETCF.Media.SystemSound.GetVolume());

        K.Post("KMix:Dispose");
        Assert.True(Ui.Until(() => w.IsDisposed));
        w = Open("Settings.KMix");
        Assert.Equal(band * 5 - half, thumb.GetValue(w.Plugin));
        K.Post("*:Dispose");
        Assert.True(Ui.Until(() => w.IsDisposed));
    }

    [Fact]
    public void RunStartsANameFoundInTheWindowsFolder()
    {
        Tracer(@"ce\Windows\hello.exe", "hello");
        Window w = Open("Settings.Run");
        TextBox name = w.Plugin.Controls.OfType<TextBox>().Single();
        name.Text = "hello";
        Raise(w.Plugin, "OnClick", System.EventArgs.Empty);
        Assert.Equal(new[] { "hello" }, Trace(1));
        using (Boxes boxes = new Boxes())
        {
            name.Text = "nothere";
            Raise(w.Plugin, "OnClick", System.EventArgs.Empty);
            Assert.Equal(new[] { "File not found" }, boxes.Seen);
        }
    }

    [Fact]
    public void ShutDownStartsShutdownAndRebootAndAsksTheDevice()
    {
        Tracer(@"bin\shutdown.exe", "shutdown");
        Tracer(@"bin\reboot.exe", "reboot");
        Window w = Open("Settings.ShutDown");
        Control tabs = w.Plugin.Controls[0];
        int third = tabs.Width / 3;
        Raise(tabs, "OnMouseMove", At(5, 50));
        Assert.Equal(new[] { "shutdown" }, Trace(1));
        using (Boxes boxes = new Boxes())
        {
            Raise(tabs, "OnMouseMove", At(third + 5, 50));
            Assert.Equal(new[] { "Cannot Lock" }, boxes.Seen);
        }
        Raise(tabs, "OnMouseMove", At(third * 2 + 5, 50));
        Assert.Equal(new[] { "reboot", "shutdown", "shutdown" }, Trace(3).OrderBy(l => l));

        Raise(tabs, "OnMouseMove", At(tabs.Width - 5, 5));
        string said = Stderr(delegate
        {
            Raise(tabs, "OnMouseMove", At(third + 5, 50));
            Raise(tabs, "OnMouseMove", At(third * 2 + 5, 50));
            Raise(tabs, "OnMouseMove", At(5, 50));
        });
        Assert.Contains("SetCleanRebootFlag", said);
        Assert.Equal(2, said.Split('\n').Count(l => l.Contains("IOCTL_HAL_REBOOT")));
        Assert.Contains("GwesPowerOffSystem", said);
        Assert.True(w.IsDisposed);

        w = Open("Settings.ShutDown");
        Raise(w.Plugin, "OnClick", System.EventArgs.Empty);
        Assert.True(w.IsDisposed);
    }

    [Fact]
    public void SkinAppliesTheChosenSkinAndWallpaper()
    {
        Window w = Open("Settings.Skin");
        ComboBox list = w.Plugin.Controls.OfType<ComboBox>().Single();
        Control picture = w.Plugin.Controls.OfType<PictureBox>().Single();
        Assert.Equal(new[] { "default", "plain" }, list.Items.Cast<string>().OrderBy(s => s));
        list.SelectedItem = "plain";
        Raise(picture, "OnMouseDown", At(150, 10));
        Assert.Equal(new[] { "wall1.png", "wall2.png" }, list.Items.Cast<string>().OrderBy(s => s));
        list.SelectedItem = "wall2.png";

        Raise(picture, "OnMouseDown", At(190, 235));
        Assert.Contains("Skin=plain.conf", File.ReadAllLines(Tree.File(@"root\desktop.conf")));
        string[] conf = File.ReadAllLines(Tree.File(@"art\plain.conf"));
        Assert.Contains(@"home=bg\wall2.png", conf);
        Assert.Contains(@"bar=bg\2.png", conf);
        Assert.EndsWith(@"art\plain\", K.ArtPath);
        Assert.Equal(@"bg\wall2.png", K.WPaper);

        Raise(picture, "OnMouseDown", At(260, 235));
        Assert.True(w.IsDisposed);
    }

    [Fact]
    public void TaskManListsTheRunningProcessesAfterAnotherPanel()
    {
        Open("Settings.About");
        Window w = Open("Settings.TaskMan");
        Assert.True(Ink(w.Plugin.Controls[0], 0, 20));
    }

    [Fact]
    public void SaveToINIRewritesAPresentKeyAndCreatesAMissingFile()
    {
        string f = Tree.File(@"tmp\a.conf");
        File.Delete(f);
        API.SaveToINI(f, "a=1:b=2");
        Assert.Equal(new[] { "a=1", "b=2" }, File.ReadAllLines(f));
        API.SaveToINI(f, "b=3");
        Assert.Equal(new[] { "a=1", "b=3" }, File.ReadAllLines(f));
    }

    [Fact]
    public void ReadFromINIReadsAFileItReadBeforeAnew()
    {
        string f = Tree.File(@"tmp\b.conf");
        File.WriteAllText(f, "a=1\nb=2\n");
        Assert.Equal("1", API.ReadFromINI(f, "a"));
        Assert.Equal("2", API.ReadFromINI(f, "b"));
        API.SaveToINI(f, "a=5");
        Assert.Equal("5", API.ReadFromINI(f, "a"));
    }
}
