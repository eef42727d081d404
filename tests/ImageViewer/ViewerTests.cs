/*
 * Opens the image viewer plugin in an in-process kernel and feeds it pictures by posting
 * "59F:<path>" messages. It then checks where the picture box sits, how pointer moves over the
 * toolbar zoom it, how a drag moves it, and that only the first picture is taken. Pictures are
 * plain blue PNGs written to temp files, and Centred computes the expected bounds from the
 * viewer's size and the toolbar picture's height. Dispose closes the window and drains the
 * "control" queue, so a message left unread cannot reach the next test's viewer.
 */
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.MessagingCE;
using System.Reflection;
using System.Windows.Forms;
using Xunit;

// Each test opens the viewer as "kernel.exe FileManager.ImageViewer 59F:<picture>" does.
public class ViewerTests : TreeTest, IDisposable
{
    /// <summary>
    /// Held as Form and cast to Kernel only where needed, so the class's fields name no type from
    /// the tree.
    /// </summary>
    private Form kernel;
    private Control viewer;

    private void Open()
    {
        SimpleOS.Kernel k = new SimpleOS.Kernel();
        kernel = k;
        viewer = k.Open("FileManager.ImageViewer").Plugin;
        k.Show();
        Ui.Pump();
    }

    private void Post(string message)
    {
        ((SimpleOS.Kernel)kernel).Post(message);
    }

    // A true-colour (24-bit) picture, as photos are, blue all over.
    private static string Picture(int width, int height)
    {
        // GetTempFileName creates an empty file; the picture is saved to that name with .png
        // added.
        string f = Path.GetTempFileName() + ".png";
        using (Bitmap b = new Bitmap(width, height, PixelFormat.Format24bppRgb))
        {
            using (Graphics g = Graphics.FromImage(b))
            {
                g.Clear(Color.Blue);
            }
            b.Save(f, ImageFormat.Png);
        }
        return f;
    }

    // The picture box the viewer adds after its toolbar.
    private PictureBox Shown()
    {
        // Controls[0] is the toolbar; a second control exists only once a picture is shown.
        return viewer.Controls.Count > 1 ? (PictureBox)viewer.Controls[1] : null;
    }

    private PictureBox OpenPicture()
    {
        Open();
        Post("59F:" + Picture(200, 100));
        // The post is handled through the message queue, so the test pumps until the box appears
        // and once more for its layout.
        Assert.True(Ui.Until(() => Shown() != null));
        Ui.Pump();
        return Shown();
    }

    private Rectangle Centred(int width, int height)
    {
        int toolbar = ((PictureBox)viewer.Controls[0]).Image.Height;
        // Centred on the viewer, then lifted by the toolbar picture's height: a 200x100 picture in
        // a 240x300 viewer with a 20-high toolbar gives (20, 80).
        return new Rectangle((viewer.Width - width) / 2, (viewer.Height - height) / 2 - toolbar, width, height);
    }

    private static void Raise(Control c, string handler, int x, int y)
    {
        typeof(Control).GetMethod(handler, BindingFlags.NonPublic | BindingFlags.Instance).Invoke(c, new object[] { new MouseEventArgs(MouseButtons.Left, 1, x, y, 0) });
    }

    public void Dispose()
    {
        if (kernel != null)
        {
            viewer.Parent.Dispose();
        }
        // Receiving with no wait until it returns false empties the queue.
        while (new DLLMessageQueue(false, "control", 128, 0).Receive(new System.MessagingCE.Message(), 0))
        {
        }
    }

    [Fact]
    public void ShowsThePictureCentredAboveTheToolbar()
    {
        PictureBox pic = OpenPicture();
        Assert.Equal(Centred(200, 100), pic.Bounds);
        // The picture shows on the screen, not only its place.
        using (Bitmap shot = new Bitmap(pic.Width, pic.Height))
        {
            using (Graphics g = Graphics.FromImage(shot))
            {
                // Copying from the screen checks what is actually drawn; (100, 50) is the middle
                // of the 200x100 picture.
                g.CopyFromScreen(pic.PointToScreen(Point.Empty), Point.Empty, pic.Size);
            }
            Assert.Equal(Color.Blue.ToArgb(), shot.GetPixel(100, 50).ToArgb());
        }
    }

    [Fact]
    public void ZoomsOutOverRectangle6AndInOverRectangle5()
    {
        PictureBox pic = OpenPicture();
        Control toolbar = viewer.Controls[0];
        // A move over rectangle 6 at x=340 shrinks 200x100 to 181x90, one over rectangle 5 at
        // x=290 scales that by 11/10 to 199x99, and a move at x=230 changes nothing.
        Raise(toolbar, "OnMouseMove", 340, 30);
        Assert.Equal(Centred(181, 90), pic.Bounds);
        Raise(toolbar, "OnMouseMove", 290, 30);
        Assert.Equal(Centred(181 * 11 / 10, 90 * 11 / 10), pic.Bounds);
        Raise(toolbar, "OnMouseMove", 230, 30);
        Assert.Equal(Centred(199, 99), pic.Bounds);
    }

    [Fact]
    public void DraggingMovesThePicture()
    {
        PictureBox pic = OpenPicture();
        Point start = pic.Location;
        // The drag reads Cursor.Position, so the cursor is placed along with each raised event;
        // moving 30 right and 20 down must move the box by the same.
        Cursor.Position = pic.PointToScreen(new Point(10, 10));
        Raise(pic, "OnMouseDown", 10, 10);
        Cursor.Position = pic.PointToScreen(new Point(40, 30));
        Raise(pic, "OnMouseMove", 40, 30);
        Assert.Equal(new Point(start.X + 30, start.Y + 20), pic.Location);
    }

    [Fact]
    public void TakesNoSecondPicture()
    {
        PictureBox pic = OpenPicture();
        // A second 59F post is ignored: no third control is added and the box keeps the 200x100
        // picture.
        Post("59F:" + Picture(50, 50));
        Ui.Pump(500);
        Assert.Equal(2, viewer.Controls.Count);
        Assert.Equal(new Size(200, 100), pic.Image.Size);
    }

    [Fact]
    public void OpensNothingForAnotherTargetAndWaitsFor59F()
    {
        Open();
        string pic = Picture(200, 100);
        // A message for another target opens nothing, and the viewer still takes the 59F one after
        // it.
        Post("12A:" + pic);
        Ui.Pump(500);
        Assert.Null(Shown());
        Post("59F:" + pic);
        Assert.True(Ui.Until(() => Shown() != null));
    }
}
