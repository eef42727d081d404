/*
 * Shows an eight-frame animation that moves one frame forward each time RotateImg is called,
 * wrapping from frame 7 back to 0.
 */
using System.Windows.Forms;
using System.Drawing;
namespace Controls
{
    public class Cursor2 : Control
    {
        private Image[] Image = new Image[8];
        private int frame;
        public Cursor2()
        {

            for (frame = 0; frame <= 7; frame++)
            {
                Image[frame] = new Bitmap(API.ArtPath + "ico\\cursor2." + frame + ".gif");
            }
            frame = 0;
            Width = Image[0].Width;
            Height = Image[0].Height;
            Paint += new PaintEventHandler(M_Paint);

        }
        /// <summary>
        /// Invalidate only queues a repaint, so the paint that follows sees the already advanced
        /// frame; setting -1 at frame 7 makes the increment land on 0.
        /// </summary>
        public void RotateImg()
        {
            if (frame == 7)
            {
                frame = -1;
            }
            Invalidate();
            frame++;
        }
        private void M_Paint(object sender, PaintEventArgs e)
        {
            e.Graphics.DrawImage(Image[frame], 0, 0);

        }
    }
}
