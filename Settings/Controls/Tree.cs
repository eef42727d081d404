/*
 * Wraps a TreeView that uses a single folder icon and hides plus/minus and root lines. After each
 * selection it raises TreeSelect with the node's full path. It also keeps that selection's event
 * arguments so Add can append child nodes under the last selected node.
 */
using System.Windows.Forms;
using System.Drawing;
namespace Controls
{
    public class Tree : Control
    {
        public System.Windows.Forms.TreeView TREE;
        public Work TreeSelectHandler;
        private TreeViewEventArgs cache;
        private ImageList ImgList;
        public Tree()
        {
            ImgList = new ImageList();
            ImgList.Images.Clear();
            ImgList.Images.Add(new Bitmap(API.ArtPath + "ext\\2\\folder.png"));
            TREE = new System.Windows.Forms.TreeView();
            TREE.Font = API.FontSize[0];
            // The inner tree is offset by -2 and, in Resize2, made 1 wider and 4 taller than this
            // control, so its border falls outside the visible area.
            TREE.Location = new Point(-2, -2);
            TREE.ShowPlusMinus = false;
            TREE.ShowRootLines = false;
            TREE.ImageList = ImgList;
            this.Controls.Add(TREE);
            TREE.AfterSelect += new TreeViewEventHandler(TREE_AfterSelect);

        }
        public void Resize2(int w, int h)
        {
            Size = new Size(w, h);
            TREE.Size = new Size(w+1, h+4);
        }



        public delegate void Work(string val);
        public event Work TreeSelect
        {
            add { TreeSelectHandler += value; }
            remove { TreeSelectHandler -= value; }
        }

        public void RaiseEvent(string val)
        {
            if (TreeSelectHandler != null)
            {
                TreeSelectHandler(val);
            }
        }
        public void Node(string n)
        {
            TREE.Nodes.Add(n);
            TREE.SelectedImageIndex = 0;
        }
        /// <summary>
        /// A node must have been selected first, because the parent comes from the event arguments
        /// cached by the last AfterSelect.
        /// </summary>
        public void Add(TreeNode n)
        {
            cache.Node.Nodes.Add(n);
        }
        public void Remove()
        {

        }
        /// <summary>
        /// The arguments are cached before the event is raised, so a TreeSelect handler that calls
        /// Add puts the child under the node just selected.
        /// </summary>
        private void TREE_AfterSelect(object sender, TreeViewEventArgs e)
        {
            cache = e;
            RaiseEvent(e.Node.FullPath);
        }
    }
}
