/*
 * Hosts a Tree and raises its own TreeSelect event with the selected path that Tree reports, so
 * users of this control only see this layer. Resize1 sizes this control and the inner Tree
 * together.
 */
using System.Windows.Forms;
using System.Drawing;
namespace Controls
{
    public class TreeView : Control
    {
        public Tree Nodes;
        public Work TreeSelectHandler;
        private int topcut;
        public TreeView(int cutoff)
        {
            Nodes = new Tree();
            Nodes.Location = new Point(0, -2);
            this.Controls.Add(Nodes);
            topcut = cutoff;
            // The inner Tree's selection is forwarded through Nodes_TreeSelect to RaiseEvent,
            // which calls the handlers of this TreeView's own TreeSelect.
            Nodes.TreeSelect += new Tree.Work(Nodes_TreeSelect);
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

        public void Resize1(int w, int h)
        {
            Width = w;
            Height = h;
            Nodes.Resize2(w, h);
        }
        private void M_Paint(object sender, PaintEventArgs e)
        {
            
        }

        private void Nodes_TreeSelect(string val)
        {
            RaiseEvent(val);
        }
    }
}
