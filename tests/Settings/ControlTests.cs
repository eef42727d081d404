/*
 * Exercises the custom controls the panels build on, each after Login has set up the kernel and
 * API. It covers Cursor2's frames, Scroll2's painted track and its scroll events, and the paths
 * that Tree and TreeView raise through TreeSelect. Private fields and protected input handlers are
 * reached by reflection.
 */
using System.Collections.Generic;
using System.Drawing;
using System.Reflection;
using System.Windows.Forms;
using Xunit;

public class ControlTests : PanelTest
{
    [Fact]
    public void Cursor2TurnsThroughItsEightFramesAndPaintsThemAfterAnotherPanelOpens()
    {
        Login();
        Controls.Cursor2 cursor = new Controls.Cursor2();
        // frame is private; it is read after each RotateImg, and eight turns must give eight
        // different values.
        FieldInfo frame = typeof(Controls.Cursor2).GetField("frame", BindingFlags.NonPublic | BindingFlags.Instance);
        // Another panel is opened first, and every frame is then painted to a bitmap, which must
        // not throw.
        Open("Settings.About");
        HashSet<int> frames = new HashSet<int>();
        for (int i = 0; i < 8; i++)
        {
            cursor.RotateImg();
            frames.Add((int)frame.GetValue(cursor));
            cursor.DrawToBitmap(new Bitmap(cursor.Width, cursor.Height), new Rectangle(0, 0, cursor.Width, cursor.Height));
        }
        Assert.Equal(8, frames.Count);
    }

    [Fact]
    public void Scroll2PaintsItsTrackUnderTheThumb()
    {
        Login();
        Controls.Scroll2 scroll = new Controls.Scroll2(0);
        scroll.Resize1(100, 200, 0);
        using (Bitmap b = new Bitmap(scroll.Width, scroll.Height))
        {
            scroll.DrawToBitmap(b, new Rectangle(0, 0, b.Width, b.Height));
            // Pixel (5, 30) is expected on the track and must be painted white.
            Assert.Equal(Color.White.ToArgb(), b.GetPixel(5, 30).ToArgb());
        }
    }

    [Fact]
    public void Scroll2RaisesScrollDownAndUpAsItsThumbIsDragged()
    {
        Login();
        Controls.Scroll2 scroll = new Controls.Scroll2(0);
        scroll.Resize1(100, 200, 0);
        scroll.SetValue = 50;
        List<string> seen = new List<string>();
        scroll.ScrollUp += delegate { seen.Add("up"); };
        scroll.ScrollDown += delegate { seen.Add("down"); };
        // The thumb follows Cursor.Position while dragged, so the cursor is moved before each
        // raised move: down to y=105 gives "down", back to y=55 gives "up", and the thumb ends at
        // Top 50.
        Raise(scroll.Scroller, "OnMouseDown", At(5, 0));
        foreach (int y in new int[] { 105, 55 })
        {
            Cursor.Position = new Point(5, y);
            Raise(scroll.Scroller, "OnMouseMove", At(5, 0));
        }
        Assert.Equal(new[] { "down", "up" }, seen);
        Assert.Equal(50, scroll.Scroller.Top);
    }

    [Fact]
    public void TreeRaisesTreeSelectWithThePathOfTheChosenNode()
    {
        Login();
        Controls.Tree tree = new Controls.Tree();
        Desk.Controls.Add(tree);
        Desk.Show();
        List<string> seen = new List<string>();
        tree.TreeSelect += delegate (string path) { seen.Add(path); };
        tree.Node("home");
        tree.TREE.SelectedNode = tree.TREE.Nodes[0];
        tree.Add(new TreeNode("user1"));
        tree.TREE.SelectedNode = tree.TREE.Nodes[0].Nodes[0];
        Assert.Equal(new[] { "home", @"home\user1" }, seen);
    }

    [Fact]
    public void TreeViewRaisesTreeSelectWithThePathOfTheChosenNode()
    {
        Login();
        Controls.TreeView view = new Controls.TreeView(0);
        Desk.Controls.Add(view);
        Desk.Show();
        List<string> seen = new List<string>();
        view.TreeSelect += delegate (string path) { seen.Add(path); };
        view.Nodes.Node("bin");
        // TreeView passes its inner Tree's selection on through its own TreeSelect with the same
        // path.
        view.Nodes.TREE.SelectedNode = view.Nodes.TREE.Nodes[0];
        Assert.Equal(new[] { "bin" }, seen);
    }
}
