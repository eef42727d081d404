// The WiFi panels (bin\WiFi.sos), opened through the kernel as the shell opens them, with the
// access points written into the radio stand-in's file (ce\Windows\wlan.txt).
using System;
using System.Drawing;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using OpenNETCF.Net;
using Plugin.Application;
using SimpleOS;
using Xunit;

/// <summary>
/// Each test builds its own Kernel and closes all its windows at the end, but the WiFi statics
/// (m_currentAdapter, m_nearbyAPs) and the files in the tree outlive a test, which is why
/// Support.cs turns off parallel test runs.
/// </summary>
public class WiFiTests : TreeTest
{
    /// <summary>
    /// The field must be declared on the object's own runtime type, since private fields of base
    /// classes aren't found this way; if it isn't, GetField gives null and the call throws.
    /// </summary>
    static object Get(object o, string field)
    {
        return o.GetType().GetField(field, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(o);
    }

    static void Raise(Control c, string on, EventArgs e)
    {
        // Invoking the protected On… method runs the control's own override directly, as if the
        // input had arrived, with no message loop needed.
        typeof(Control).GetMethod(on, BindingFlags.NonPublic | BindingFlags.Instance).Invoke(c, new object[] { e });
    }

    // The height of a row of the list.
    static int Z
    {
        // Read fresh on every use rather than cached, so a test that rewrites the conf sees the
        // new row height.
        get { return (int)typeof(WiFi).Assembly.GetType("CORE").GetField("_z").GetValue(null); }
    }

    /// <summary>
    /// True at the first pixel in r that isn't opaque white; an empty rectangle gives false.
    /// </summary>
    static bool Ink(Bitmap b, Rectangle r)
    {
        for (int x = r.Left; x < r.Right; x++)
            for (int y = r.Top; y < r.Bottom; y++)
                if (b.GetPixel(x, y).ToArgb() != Color.White.ToArgb())
                    return true;
        return false;
    }

    // Inside row i of the list, its frame left out.
    static Rectangle Row(Bitmap b, int i)
    {
        // For example, with Z = 24, row 1 is Rectangle(3, 26, width − 6, 20): 2 pixels top and
        // bottom and 3 at each side stay out, so the blue frame drawn around a tapped row doesn't
        // count as ink.
        return new Rectangle(3, i * Z + 2, b.Width - 6, Z - 4);
    }

    static void Hear(params string[] aps)
    {
        string lines = "";
        foreach (string ap in aps)
            lines += WiFi.m_currentAdapter.Name + "," + ap + "\n";
        File.WriteAllText(Tree.File(@"ce\Windows\wlan.txt"), lines);
        // Cleared first, so the wait below sees a scan of the new file and not the list left over
        // from before.
        WiFi.m_nearbyAPs = null;
        // With no access points given, the file is empty and this waits for an empty list.
        Assert.True(Ui.Until(() => WiFi.m_nearbyAPs != null && WiFi.m_nearbyAPs.Count == aps.Length));
    }

    // Opens the WiFi panel, its first adapter hearing these access points, and waits for a scan.
    // (The helpers take no type of the tree in their signatures: the tests are found before the
    // tree's assemblies are hooked up.)
    static Control OpenWiFi(object k, params string[] aps)
    {
        Window w = ((Kernel)k).Open("Application.WiFi");
        ((Kernel)k).Show();
        // The scan is awaited after Show, so the panel is already up when the list fills.
        Hear(aps);
        return (Control)Get(w.Plugin, "ScanAP");
    }

    // Closes every window, the last one closing the kernel.
    static void Close(object k)
    {
        // Loops over a copy, so it doesn't rely on Windows staying unchanged while windows are
        // disposed.
        foreach (Window w in ((Kernel)k).Windows.ToArray())
            w.Dispose();
    }

    [Fact]
    public void WiFiListsTheAdaptersAccessPointsOneRowEachInTheirOrder()
    {
        Kernel k = new Kernel();
        Control scan = OpenWiFi(k, "HomeNet,-45", "CoffeeShop,-78");
        Assert.Equal("HomeNet", WiFi.m_nearbyAPs[0].Name);
        Assert.Equal("CoffeeShop", WiFi.m_nearbyAPs[1].Name);
        Bitmap bmp = (Bitmap)Get(scan, "bmp");
        Assert.True(Ink(bmp, Row(bmp, 0)));
        Assert.True(Ink(bmp, Row(bmp, 1)));
        // A third row with no ink shows that nothing is drawn past the two access points.
        Assert.False(Ink(bmp, Row(bmp, 2)));
        Close(k);
    }

    [Fact]
    public void AnotherAdapterChosenThatHearsNoAccessPointListsNone()
    {
        Kernel k = new Kernel();
        Control scan = OpenWiFi(k, "HomeNet,-45");
        ComboBox adapters = (ComboBox)Get(scan.Parent, "_cboAdapters");
        // wlan.txt names only the first adapter, so the last one hears nothing.
        adapters.SelectedIndex = adapters.Items.Count - 1;
        Assert.Same(adapters.SelectedItem, WiFi.m_currentAdapter);
        WiFi.m_nearbyAPs = null;
        Assert.True(Ui.Until(() => WiFi.m_nearbyAPs != null));
        Assert.Empty(WiFi.m_nearbyAPs);
        Bitmap bmp = (Bitmap)Get(scan, "bmp");
        Assert.False(Ink(bmp, Row(bmp, 0)));
        Close(k);
    }

    [Fact]
    public void ATapFramesTheRowUnderItAndADoubleTapMonitorsItsAccessPoint()
    {
        Kernel k = new Kernel();
        Control scan = OpenWiFi(k, "HomeNet,-45", "CoffeeShop,-78");
        Bitmap bmp = (Bitmap)Get(scan, "bmp");
        // y = Z/2 lies in row 0, so its frame's top edge turns pixel (20, 0) blue.
        Raise(scan, "OnMouseDown", new MouseEventArgs(MouseButtons.Left, 1, 20, Z / 2, 0));
        Assert.Equal(Color.Blue.ToArgb(), bmp.GetPixel(20, 0).ToArgb());
        // The lower half of the second row is still that row.
        Raise(scan, "OnMouseDown", new MouseEventArgs(MouseButtons.Left, 1, 20, Z * 7 / 4, 0));
        Assert.Equal(Color.White.ToArgb(), bmp.GetPixel(20, 0).ToArgb());
        Assert.Equal(Color.Blue.ToArgb(), bmp.GetPixel(20, Z).ToArgb());

        // The double tap opens a MonitorAP window for the framed row, making two windows.
        Raise(scan, "OnDoubleClick", EventArgs.Empty);
        Assert.Equal(2, k.Windows.Count);
        Assert.Equal("CoffeeShop", Get((MonitorAP)k.Windows[1].Plugin, "AP"));
        Close(k);
    }

    [Fact]
    public void MonitorAPShowsTheLastPictureForAStrongSignalAndTheFirstForAWeakOne()
    {
        Kernel k = new Kernel();
        Control scan = OpenWiFi(k, "HomeNet,-45");
        Raise(scan, "OnMouseDown", new MouseEventArgs(MouseButtons.Left, 1, 20, Z / 2, 0));
        Raise(scan, "OnDoubleClick", EventArgs.Empty);
        MonitorAP monitor = (MonitorAP)k.Windows[1].Plugin;
        Image[] img = (Image[])Get(monitor, "Img");
        PictureBox box = (PictureBox)Get(monitor, "PBox");
        Assert.True(Ui.Until(() => box.Image == img[4]));
        // Rewriting the file to a weak -88 must move the picture from the last image to the first.
        Hear("HomeNet,-88");
        Assert.True(Ui.Until(() => box.Image == img[0]));
        Close(k);
    }

    [Fact]
    public void AConfWithoutFontLinesOpensThePanelsAtTheSizesItSets()
    {
        // The conf is written and the panels' cache of conf lines emptied, as before a kernel starts.
        string conf = Tree.File(@"usr\WiFi.conf");
        string shipped = File.ReadAllText(conf);
        File.WriteAllText(conf, "xy0=0,300,0,300\r\nxy1=30,0,24,0\r\n");
        // A one-element array stands for an emptied cache, so the panels read the new conf.
        typeof(WiFi).Assembly.GetType("CORE").GetField("IniCache").SetValue(null, new string[1]);
        Kernel k = new Kernel();
        Control scan = OpenWiFi(k);
        Assert.Equal(new Size(300, 300), scan.Parent.Size);
        Assert.Equal(new Size(300, 300), scan.Size);
        Assert.Equal(24, Z);
        Close(k);
        File.WriteAllText(conf, shipped);
    }

    [Fact]
    public void NetworkIPShowsEachAdaptersAddressTheLoopbacksAmongThem()
    {
        Kernel k = new Kernel();
        Control ip = k.Open("Application.NetworkIP").Plugin;
        bool loopback = false;
        foreach (Adapter a in (AdapterCollection)Get(ip, "m_adapters"))
            loopback |= a.CurrentIpAddress == "127.0.0.1";
        Assert.True(loopback);
        Bitmap b = new Bitmap(ip.Width, ip.Height);
        Graphics g = Graphics.FromImage(b);
        g.Clear(Color.White);
        Raise(ip, "OnPaint", new PaintEventArgs(g, ip.ClientRectangle));
        // The rectangle spans from a third of the width to the right edge, where the addresses are
        // drawn.
        Assert.True(Ink(b, new Rectangle(ip.Width / 3, 0, ip.Width * 2 / 3, ip.Height)));
        Close(k);
    }
}
