/*
 * Opens each settings panel by name through PanelTest and checks what it shows and what it writes.
 * It covers About, Welcome, Accounts with auto login, deletion and creation, the notice panels,
 * KMix, Run, ShutDown, Skin, TaskMan and the API INI helpers. Input goes through the protected
 * WinForms handlers, and files a panel writes are read back from the tree. Programs a panel starts
 * are replaced by tracers that leave their names in tmp\trace. Users, Tap and Delete find account
 * icons by their full text and act on them as a tap does.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using SimpleOS;
using Xunit;

public class PanelTests : PanelTest
{
    [Fact]
    public void AboutShowsTheCreditsPicture()
    {
        Image credits = new Bitmap(Tree.File(@"bin\credits.art"));
        Control w = Open("Settings.About");
        PictureBox im = (PictureBox)Plugin(w).Controls[0];
        Assert.Equal(credits.Size, im.Image.Size);
        Assert.Equal(credits.Size, im.Size);
        // The window keeps the credits picture's width and is 640 less a third of its height tall:
        // a 300-high picture gives 540.
        Assert.Equal(new Rectangle(50, 20, credits.Width, 640 - credits.Height / 3), w.Bounds);
    }

    [Fact]
    public void WelcomeLinksHelpAndRegisterShowTheirMessages()
    {
        Control picture = Plugin(Open("Settings.Welcome")).Controls[0];
        using (Boxes boxes = new Boxes())
        {
            // Of the four taps down the welcome picture, only two bring a message box, and the
            // texts come in tap order.
            foreach (int y in new int[] { 65, 125, 185, 245 })
            {
                Raise(picture, "OnMouseDown", At(10, y));
            }
            Assert.Equal(new[] { "Visit: simpleos.vendor.example", "Visit: www.vendor.example" }, boxes.Seen);
        }
    }

    /// <summary>The users that Accounts shows, by their icons.</summary>
    private static List<string> Users(Control accounts)
    {
        List<string> users = new List<string>();
        foreach (Control c in accounts.Controls)
        {
            // Only Icon1 controls count; the check box and other children are skipped.
            if (c is Controls.Icon1)
            {
                users.Add(((Controls.Icon1)c).FullText());
            }
        }
        return users;
    }

    /// <summary>Taps the user's icon (its picture).</summary>
    private static Control Tap(Control accounts, string user)
    {
        foreach (Control c in accounts.Controls)
        {
            if (c is Controls.Icon1 && ((Controls.Icon1)c).FullText() == user)
            {
                // The tap goes to the icon's first child, its picture, and that control is
                // returned so a test can raise more on it.
                Raise(c.Controls[0], "OnMouseDown", At(5, 5));
                return c.Controls[0];
            }
        }
        throw new ArgumentException(user);
    }

    private static void Delete(Control accounts, string user)
    {
        Tap(accounts, user);
        // Delete acts on the user tapped last; the delete spot is taken 10 pixels in from the
        // plugin's right edge.
        Raise(accounts, "OnMouseDown", At(accounts.Width - 10, 10));
    }

    [Fact]
    public void AccountsShowsTheUsersSavesAutoLoginAndDeletesAnotherUser()
    {
        Control accounts = Plugin(Open("Settings.Accounts"));
        Assert.Equal(new[] { "root", "user1" }, Users(accounts));

        // Tapping user1 and then clicking the check box saves auto login for that user to the
        // skin's conf.
        Tap(accounts, "user1");
        foreach (Control c in accounts.Controls)
        {
            if (c is Controls.CheckBox)
            {
                Raise(c, "OnClick", EventArgs.Empty);
            }
        }
        string[] conf = File.ReadAllLines(Tree.File(@"art\default.conf"));
        Assert.Contains("login=1", conf);
        Assert.Contains("user=user1", conf);

        Delete(accounts, "user1");
        // Deleting removes the user's passwd line, the home folder and the icon.
        Assert.DoesNotContain(File.ReadAllLines(Tree.File(@"etc\.passwd")), l => l.StartsWith("user1:"));
        Assert.False(Directory.Exists(Tree.File(@"home\user1")));
        Assert.Equal(new[] { "root" }, Users(accounts));
    }

    [Fact]
    public void AccountsDeletesAUserWhoseHomeIsMissing()
    {
        // bob gets a passwd line but no home folder; deleting him must still remove the line and
        // leave the other users.
        File.AppendAllText(Tree.File(@"etc\.passwd"), "bob:x:home\\bob\\\n");
        Control accounts = Plugin(Open("Settings.Accounts"));
        Delete(accounts, "bob");
        Assert.DoesNotContain(File.ReadAllLines(Tree.File(@"etc\.passwd")), l => l.StartsWith("bob:"));
        Assert.Equal(new[] { "root", "user1" }, Users(accounts));
    }

    [Fact]
    public void AccountsRefusesToDeleteRootOrTheLoggedInUser()
    {
        string passwd = File.ReadAllText(Tree.File(@"etc\.passwd"));
        // This conf auto-logs in user1, making user1 the logged-in user that may not be deleted.
        File.WriteAllText(Tree.File(@"art\default.conf"), "home=bg\\wall1.png\nbar=bg\\1.png\nlogin=1\nuser=user1\n");
        Control accounts = Plugin(Open("Settings.Accounts"));
        using (Boxes boxes = new Boxes())
        {
            Delete(accounts, "root");
            Delete(accounts, "user1");
            Assert.Equal(new[] { "Permission Denied", "Permission Denied" }, boxes.Seen);
        }
        Assert.Equal(passwd, File.ReadAllText(Tree.File(@"etc\.passwd")));
        Assert.True(Directory.Exists(Tree.File(@"home\user1")));
    }

    /// <summary>Fills NewAccount's boxes (the name unless null) and taps it.</summary>
    private static void Type(Control newAccount, string name, string password)
    {
        // A null name leaves the first box as it is, for a user opened for editing whose name box
        // is disabled.
        if (name != null)
        {
            newAccount.Controls[0].Text = name;
        }
        newAccount.Controls[1].Text = password;
        Raise(newAccount, "OnClick", EventArgs.Empty);
    }

    [Fact]
    public void NewAccountAddsAUserWithAHomeFromSkelAndAccountsReloads()
    {
        Control accounts = Plugin(Open("Settings.Accounts"));
        // A tap 70 pixels in from the right edge must open NewAccount as the last window.
        Raise(accounts, "OnMouseDown", At(accounts.Width - 70, 10));
        Control w = Last();
        Assert.Equal("Plugin.Settings.NewAccount", Plugin(w).GetType().FullName);

        Type(Plugin(w), "alice", "secret");
        Assert.True(w.IsDisposed);
        // A passwd line reads name, password hash and home folder, separated by colons.
        Assert.Contains("alice:" + API.HashPassword("secret") + @":home\alice\", File.ReadAllLines(Tree.File(@"etc\.passwd")));
        // Every file one folder down in etc\skel must be copied to the new home under the same
        // folder name.
        foreach (string dir in Directory.GetDirectories(Tree.File(@"etc\skel")))
        {
            foreach (string f in Directory.GetFiles(dir))
            {
                Assert.True(File.Exists(Tree.File(@"home\alice\" + Path.GetFileName(dir) + "\\" + Path.GetFileName(f))), f);
            }
        }
        // Accounts reloads on its own after the save, so the test waits for a third icon.
        Assert.True(Ui.Until(() => Users(accounts).Count == 3));

        // Set to auto login, the new user (no desktop.conf yet) is logged in with the skin that logs it in.
        Tap(accounts, "alice");
        foreach (Control c in accounts.Controls)
        {
            if (c is Controls.CheckBox)
            {
                Raise(c, "OnClick", EventArgs.Empty);
            }
        }
        // Disposing the kernel and clearing API state with Fresh makes the next Open start a new
        // kernel that logs in as at start.
        Desk.Dispose();
        Fresh();
        Open("Settings.Skin");
        string[] user = File.ReadAllLines(Tree.File(@"tmp\user"));
        Assert.Equal("alice", user[0]);
        Assert.EndsWith(@"art\default\", user[2]);
    }

    [Fact]
    public void NewAccountRefusesRootOrNoNameAndRewritesAUserOpenedByADoubleClick()
    {
        string passwd = File.ReadAllText(Tree.File(@"etc\.passwd"));
        Control w = Open("Settings.NewAccount");
        // root is refused: the window still closes, but passwd is unchanged and no home is made.
        Type(Plugin(w), "root", "x");
        Assert.True(w.IsDisposed);
        Assert.Equal(passwd, File.ReadAllText(Tree.File(@"etc\.passwd")));
        Assert.False(Directory.Exists(Tree.File(@"home\root")));
        // An empty name writes nothing and makes no folder under home.
        Type(Plugin(Open("Settings.NewAccount")), "", "x");
        Assert.Equal(passwd, File.ReadAllText(Tree.File(@"etc\.passwd")));
        Assert.False(Directory.Exists(Tree.File(@"home\.trash")));

        Control accounts = Plugin(Open("Settings.Accounts"));
        // A double tap on an icon opens NewAccount with the name filled in and its box disabled.
        Raise(Tap(accounts, "user1"), "OnDoubleClick", EventArgs.Empty);
        w = Plugin(Last());
        Assert.Equal("user1", w.Controls[0].Text);
        Assert.False(w.Controls[0].Enabled);
        Type(w, null, "new");
        string[] lines = File.ReadAllLines(Tree.File(@"etc\.passwd"));
        // Editing rewrites user1's line in place with the new hash, keeping the first line as it
        // was and adding none.
        Assert.Equal(new[] { lines[0], "user1:" + API.HashPassword("new") + @":home\user1\" }, lines);
    }

    [Fact]
    public void NoticePanelsShowTheirNotice()
    {
        foreach (string name in new[] { "Display", "Keyboard", "Memory", "Password", "Power", "Sound" })
        {
            Control w = Open("Settings." + name);
            Assert.Equal(new Rectangle(50, 20, 240, 200), w.Bounds);
            // Ink looks for dark pixels in the top 40 rows, where each notice is drawn.
            Assert.True(Ink(Plugin(w), 0, 40), name);
        }
    }

    [Fact]
    public void KMixOpensAtTheVolumeSetsTheBandsValueAndClosesOnItsMessage()
    {
        FieldInfo thumb = typeof(global::Plugin.Settings.KMix).GetField("_Y", BindingFlags.NonPublic | BindingFlags.Instance);
        // band is a sixth of the track picture's height, half is half the thumb picture's height,
        // and _Y is expected at a band boundary less half a thumb.
        int band = new Bitmap(Tree.File(@"art\default\15.png")).Height / 6, half = new Bitmap(Tree.File(@"art\default\16.png")).Height / 2;
        // The volume is set before opening, as KMix places its thumb from the volume it reads when
        // it opens.
        OpenNETCF.Media.SystemSound.SetVolume(-1717986919);
        Control w = Open("Settings.KMix");
        Assert.Equal(band * 3 - half, thumb.GetValue(Plugin(w)));

        Control track = Plugin(w).Controls[0];
        // A move over the track at y=80 puts _Y at 80 and sets the volume; a move on the track's
        // last row leaves the volume as it was.
        Raise(track, "OnMouseMove", At(5, 80));
        Assert.Equal(80, thumb.GetValue(Plugin(w)));
        Assert.Equal(858993459, OpenNETCF.Media.SystemSound.GetVolume());
        Raise(track, "OnMouseMove", At(5, track.Height - 1));
        Assert.Equal(858993459, OpenNETCF.Media.SystemSound.GetVolume());

        ((Kernel)Desk).Post("KMix:Dispose");
        Assert.True(Ui.Until(() => w.IsDisposed));
        // Reopened, the thumb starts five bands down less half a thumb, placed from the volume the
        // moves set.
        w = Open("Settings.KMix");
        Assert.Equal(band * 5 - half, thumb.GetValue(Plugin(w)));
        ((Kernel)Desk).Post("*:Dispose");
        Assert.True(Ui.Until(() => w.IsDisposed));
    }

    [Fact]
    public void RunStartsANameFoundInTheWindowsFolder()
    {
        // A tracer named hello.exe stands in the Windows folder, so starting it leaves "hello" in
        // tmp\trace.
        Tracer(@"ce\Windows\hello.exe", "hello");
        Control run = Plugin(Open("Settings.Run"));
        run.Controls[0].Text = "hello";
        // OnClick runs the name typed in the first box, looked up in the Windows folder.
        Raise(run, "OnClick", EventArgs.Empty);
        Assert.Equal(new[] { "hello" }, Trace(1));
        using (Boxes boxes = new Boxes())
        {
            run.Controls[0].Text = "nothere";
            Raise(run, "OnClick", EventArgs.Empty);
            Assert.Equal(new[] { "File not found" }, boxes.Seen);
        }
    }

    [Fact]
    public void ShutDownStartsShutdownAndRebootAndAsksTheDevice()
    {
        Tracer(@"bin\shutdown.exe", "shutdown");
        Tracer(@"bin\reboot.exe", "reboot");
        Control w = Open("Settings.ShutDown");
        Control tabs = Plugin(w).Controls[0];
        // The tab strip is split in thirds; each action is tapped 5 pixels into its third at y=50.
        int third = tabs.Width / 3;
        // The pointer passing over the second tab and its buttons, with no button held, does nothing.
        Assert.Equal("", Stderr(delegate
        {
            Raise(tabs, "OnMouseMove", new MouseEventArgs(MouseButtons.None, 0, tabs.Width - 5, 5, 0));
            Raise(tabs, "OnMouseMove", new MouseEventArgs(MouseButtons.None, 0, third + 5, 50, 0));
        }));
        // The first third starts shutdown.exe.
        Raise(tabs, "OnMouseDown", At(5, 50));
        Assert.Equal(new[] { "shutdown" }, Trace(1));
        using (Boxes boxes = new Boxes())
        {
            // The second third shows "Cannot Lock" and starts nothing.
            Raise(tabs, "OnMouseDown", At(third + 5, 50));
            Assert.Equal(new[] { "Cannot Lock" }, boxes.Seen);
        }
        // The third third starts reboot.exe; the sorted trace then holds reboot and shutdown
        // twice.
        Raise(tabs, "OnMouseDown", At(third * 2 + 5, 50));
        Assert.Equal(new[] { "reboot", "shutdown", "shutdown" }, Trace(3).OrderBy(l => l));

        // A tap near the right end of the top row opens the other tab, where the same three thirds
        // call the device; their calls are read from stderr.
        Raise(tabs, "OnMouseDown", At(tabs.Width - 5, 5));
        string said = Stderr(delegate
        {
            Raise(tabs, "OnMouseDown", At(third + 5, 50));
            Raise(tabs, "OnMouseDown", At(third * 2 + 5, 50));
            Raise(tabs, "OnMouseDown", At(5, 50));
        });
        Assert.Contains("SetCleanRebootFlag", said);
        Assert.Equal(2, said.Split('\n').Count(l => l.Contains("IOCTL_HAL_REBOOT")));
        Assert.Contains("GwesPowerOffSystem", said);
        // The last of those taps closes the window.
        Assert.True(w.IsDisposed);

        w = Open("Settings.ShutDown");
        // A click on the plugin itself also closes the window.
        Raise(Plugin(w), "OnClick", EventArgs.Empty);
        Assert.True(w.IsDisposed);
    }

    [Fact]
    public void SkinAppliesTheChosenSkinAndWallpaper()
    {
        Control w = Open("Settings.Skin");
        // Controls[0] is the list and Controls[1] the picture that takes the taps.
        ComboBox list = (ComboBox)Plugin(w).Controls[0];
        Control picture = Plugin(w).Controls[1];
        Assert.Equal(new[] { "default", "plain" }, list.Items.Cast<string>().OrderBy(s => s));
        list.SelectedItem = "plain";
        // The tap at (150, 10) swaps the list from skins to the chosen skin's wallpapers.
        Raise(picture, "OnMouseDown", At(150, 10));
        Assert.Equal(new[] { "wall1.png", "wall2.png" }, list.Items.Cast<string>().OrderBy(s => s));
        list.SelectedItem = "wall2.png";

        // The tap at (190, 235) applies the choice: desktop.conf names the skin's conf, the conf
        // gets the wallpaper and its bar picture, and the kernel's ArtPath and WPaper follow.
        Raise(picture, "OnMouseDown", At(190, 235));
        Assert.Contains("Skin=plain.conf", File.ReadAllLines(Tree.File(@"root\desktop.conf")));
        string[] conf = File.ReadAllLines(Tree.File(@"art\plain.conf"));
        Assert.Contains(@"home=bg\wall2.png", conf);
        Assert.Contains(@"bar=bg\2.png", conf);
        Assert.EndsWith(@"art\plain\", ((Kernel)Desk).ArtPath);
        Assert.Equal(@"bg\wall2.png", ((Kernel)Desk).WPaper);

        // The tap at (260, 235) closes the window.
        Raise(picture, "OnMouseDown", At(260, 235));
        Assert.True(w.IsDisposed);
    }

    [Fact]
    public void SkinAppliesANewSkinWithItsOwnWallpaperWhenItsWallpapersWereNotShown()
    {
        string plain = File.ReadAllText(Tree.File(@"art\plain.conf"));
        Control w = Open("Settings.Skin");
        ((ComboBox)Plugin(w).Controls[0]).SelectedItem = "plain";
        // Applying straight after choosing a skin, with no wallpaper list shown, switches the skin
        // but leaves plain.conf untouched.
        Raise(Plugin(w).Controls[1], "OnMouseDown", At(190, 235));
        Assert.Contains("Skin=plain.conf", File.ReadAllLines(Tree.File(@"root\desktop.conf")));
        Assert.Equal(plain, File.ReadAllText(Tree.File(@"art\plain.conf")));
    }

    [Fact]
    public void TaskManListsTheDevicesProgramsAfterAnotherPanel()
    {
        // A real kernel process is started, so TaskMan has a program to list.
        Process kernel = Process.Start(new ProcessStartInfo("mono", "\"" + Tree.File(@"bin\kernel.exe") + "\"") { UseShellExecute = false });
        try
        {
            Assert.True(Ui.Until(() => File.Exists(Tree.File(@"tmp\kernel.pid")), 20000));
            // Another panel opens first, and TaskMan's list must still draw after it.
            Open("Settings.About");
            Control list = Plugin(Open("Settings.TaskMan")).Controls[0];
            Assert.True(Ink(list, 0, 20));
            Assert.True(Lists(list, "kernel.exe"));
        }
        finally
        {
            kernel.Kill();
            // The pid file is removed so a later wait for it cannot find this run's file.
            File.Delete(Tree.File(@"tmp\kernel.pid"));
        }
    }

    // Whether a row of TaskMan's list (20 pixels each) reads name, drawn as TaskMan draws it.
    private static bool Lists(Control list, string name)
    {
        // Im is private; its first image is taken as what the list shows.
        Bitmap shown = (Bitmap)((Image[])list.GetType().GetField("Im", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(list))[0];
        using (Bitmap row = new Bitmap(shown.Width, 20))
        using (Graphics g = Graphics.FromImage(row))
        {
            g.FillRectangle(Brushes.White, 0, 0, row.Width, row.Height);
            // The reference row is drawn as the list draws one: white, with the name in API's
            // first font and black brush, 10 pixels in.
            g.DrawString(name, API.FontSize[0], API.C_Black, 10, 0);
            // Each whole 20-pixel row of the list is compared pixel by pixel with the drawn row; a
            // partial row at the bottom is skipped.
            for (int top = 0; top + row.Height <= shown.Height; top += row.Height)
            {
                if (Enumerable.Range(0, row.Width * row.Height).All(p => shown.GetPixel(p % row.Width, top + p / row.Width) == row.GetPixel(p % row.Width, p / row.Width)))
                {
                    return true;
                }
            }
        }
        return false;
    }

    [Fact]
    public void SaveToINIRewritesAPresentKeyAddsAMissingOneAndCreatesAMissingFile()
    {
        string f = Tree.File(@"tmp\a.conf");
        File.Delete(f);
        // Pairs are split on ':'; a missing file is created with each pair on its own line.
        API.SaveToINI(f, "a=1:b=2");
        Assert.Equal(new[] { "a=1", "b=2" }, File.ReadAllLines(f));
        API.SaveToINI(f, "b=3");
        Assert.Equal(new[] { "a=1", "b=3" }, File.ReadAllLines(f));
        File.AppendAllText(f, "\n");
        // A present key is rewritten in place, and a missing one is appended after the blank line
        // the append left.
        API.SaveToINI(f, "c=4:a=2");
        Assert.Equal(new[] { "a=2", "b=3", "", "c=4" }, File.ReadAllLines(f));
    }

    [Fact]
    public void ReadFromINIReadsAFileItReadBeforeAnew()
    {
        string f = Tree.File(@"tmp\b.conf");
        File.WriteAllText(f, "a=1\nb=2\n");
        Assert.Equal("1", API.ReadFromINI(f, "a"));
        Assert.Equal("2", API.ReadFromINI(f, "b"));
        // ReadFromINI must not reuse the text it read before: after SaveToINI it returns the new
        // value.
        API.SaveToINI(f, "a=5");
        Assert.Equal("5", API.ReadFromINI(f, "a"));
    }
}
