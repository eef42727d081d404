using System.Windows.Forms;
using System.Drawing;
namespace Controls
{
    public class Cursor2 : Control
    {
        private Image[] Image = new Image[8];
        public Cursor2()
        {

            for (API._i = 0; API._i <= 7; API._i++)
            {
                Image[API._i] = new Bitmap(API.ArtPath + "ico\\cursor2." + API._i + ".gif");
            }
            API._i = 0;
            Width = Image[0].Width;
            Height = Image[0].Height;
            Paint += new PaintEventHandler(M_Paint);

        }
        public void RotateImg()
        {
            if (API._i == 7)
            {
                API._i = -1;
            }
            Invalidate();
            API._i++;
        }
        private void M_Paint(object sender, PaintEventArgs e)
        {
            e.Graphics.DrawImage(Image[API._i], 0, 0);

        }
    }
}
