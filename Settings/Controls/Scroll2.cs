/*
 * Draws a vertical scroll bar from four images (track, thumb, top cap, bottom cap) with a
 * draggable thumb. Movement is reported through the ScrollUp and ScrollDown delegates, each given
 * a step size. SetValue turns the content size into that step and resets the thumb to the top.
 * Dragging the thumb passes the step as is, and moving over the track passes ten times the step.
 * Resize1 places the bar at the right edge and sets its height.
 */
using System.Windows.Forms;
using System.Drawing;

namespace Controls
{
    public class Scroll2 : Control
    {
        private Image[] Image = new Image[4];
        public PictureBox Scroller;
        /// <summary>
        /// VscrollY is the pointer offset inside the thumb recorded on mouse down, and TopCutOff is
        /// the fixed height cut from the bar, taken from the constructor.
        /// </summary>
        private int VscrollY;
        private double dcalc;
        private int TY;
        private int TopCutOff;
        public Scroll2(int _t)
        {
            Scroller = new PictureBox();

            Image[0] = new Bitmap(API.ArtPath + "2009.gif");
            Image[1] = new Bitmap(API.ArtPath + "2013.gif");
            Image[2] = new Bitmap(API.ArtPath + "2010.gif");
            Image[3] = new Bitmap(API.ArtPath + "2011.gif");

            Width = Image[0].Width;
            TopCutOff = _t;
            VscrollY = 0;
            Scroller.Size = new Size(Image[1].Width, Image[1].Height);
            Scroller.Image = Image[1];
            this.Controls.Add(Scroller);

            Paint += new PaintEventHandler(Me_Paint);
            Scroller.MouseDown += new MouseEventHandler(Scroller_MouseDown);
            Scroller.MouseMove += new MouseEventHandler(Scroller_MouseMove);
            MouseMove += new MouseEventHandler(Scroll2_MouseMove);
        }
        public double SetValue
        {
            set
            {
                // The value is divided by the free track length and scaled by 2.6. For example,
                // with 200 pixels of track and a value of 400, the step is 2 × 2.6 = 5.2.
                dcalc = value / (Height - Image[1].Height - Image[2].Height - Image[3].Height);

                dcalc *= 2.6;
                Scroller.Location = new Point(0, Image[2].Height);
            }
            get { return dcalc; }
        }

        public void Scroller_MouseMove(object sender, MouseEventArgs e)
        {
            if (e.Button != MouseButtons.Left) return;

            // TY turns the screen pointer Y into a thumb top inside this bar by removing the grab
            // offset, API.LocationY and TopCutOff.
            TY = MousePosition.Y - VscrollY - API.LocationY - TopCutOff;
            // The thumb only moves while it stays between the top cap and the point where it would
            // overlap the bottom cap; the direction comes from comparing TY with the current thumb
            // top.
            if (TY >= Image[2].Height && TY <= Height - (Image[1].Height + Image[3].Height))
            {
                if (TY < Scroller.Location.Y)
                {
                    if (ScrollUp != null)
                    {
                        ScrollUp(dcalc);
                    }
                }
                else
                {
                    if (ScrollDown != null)
                    {
                        ScrollDown(dcalc);
                    }
                }
                Scroller.Location = new Point(1, TY);
            }
        }
        public delegate void WorkUp(double val);

        public WorkUp ScrollUp;
        public delegate void WorkDown(double val);

        public WorkDown ScrollDown;
        /// <summary>
        /// This fires on every pointer move over the track itself, with the direction set by
        /// whether the pointer is above or below the thumb.
        /// </summary>
        private void Scroll2_MouseMove(object sender, MouseEventArgs e)
        {
            if (e.Y < Scroller.Location.Y)
            {
                if (ScrollUp != null)
                {
                    ScrollUp(dcalc * 10);
                }
            }
            else
            {
                if (ScrollDown != null)
                {
                    ScrollDown(dcalc * 10);
                }
            }
        }
        private void Me_Paint(object sender, PaintEventArgs e)
        {
            e.Graphics.DrawImage(Image[0], new Rectangle(0, 0, this.Width, this.Height), 0, 0, Image[0].Width, Image[0].Height, System.Drawing.GraphicsUnit.Pixel, API.m_mattr);
            e.Graphics.DrawImage(Image[2], 0, 0);
            e.Graphics.DrawImage(Image[3], 0, Height - Image[3].Height);
        }
        private void Scroller_MouseDown(object sender, MouseEventArgs e)
        {
            // The recorded grab offset adds 5 to the pointer Y inside the thumb.
            VscrollY = e.Y + 5;
        }
        /// <summary>
        /// Only the height comes from _h minus TopCutOff; _t sets the top position but does not
        /// change TopCutOff.
        /// </summary>
        public void Resize1(int _w, int _h, int _t)
        {
            Location = new Point(_w - Image[1].Width, _t);
            Height = _h - TopCutOff;
            Scroller.Invalidate();
        }
    }
}
