using System.Windows.Forms;
using System.Drawing;
namespace Controls
{
    public class Cursor2 : Control
    {
        private Image[] Image = new Image[8];
        private int n;
        public Cursor2()
        {

            for (n = 0; n <= 7; n++)
            {
                Image[n] = new Bitmap(API.ArtPath + "ico\\cursor2." + n + ".gif");
            }
            n = 0;
            Width = Image[0].Width;
            Height = Image[0].Height;
            Paint += new PaintEventHandler(M_Paint);

        }
        public void RotateImg()
        {
            if (n == 7)
            {
                n = -1;
            }
            Invalidate();
            n++;
        }
        private void M_Paint(object sender, PaintEventArgs e)
        {
            e.Graphics.DrawImage(Image[n], 0, 0);

        }
    }
}
