/*
 * A full-screen control that shows a toolbar image and, once a message on the "control" queue
 * names an image file, displays that image above the toolbar. The constructor loads the layout
 * through CORE. The queue handler loads the file and hands over to OpenImg on the UI thread. Mouse
 * moves over the toolbar grow or shrink the image, depending on which configured rectangle is
 * under the pointer, and dragging with the left button moves it.
 */
using System;
using System.Text;
using System.Windows.Forms;
using System.Drawing;
using System.MessagingCE;

namespace Plugin.FileManager
{
  public class ImageViewer : Control
    {
        DLLMessageQueue mQue;
        System.MessagingCE.Message msg;

        PictureBox Pic1;
        PictureBox Pic2;

        public delegate void FormUpdate();

        /// <summary>
        /// Slot 0 is the toolbar bitmap; slot 1 is the image received over the queue.
        /// </summary>
        Image[] Image = new Image[2];

        public ImageViewer()
        {
            Name = "~";
            // INIT must come first, since ReadXY and the image path below depend on AppPath.
            CORE.INIT();
            CORE.ReadXY("ImageViewer");
            Width = Screen.PrimaryScreen.WorkingArea.Width;
            Height = Screen.PrimaryScreen.WorkingArea.Height;

            Text = Width + "," + Height + "" + ",0,0,1,1,1,0,1,,";

            mQue = new DLLMessageQueue(true, "control", 128, 0);
            mQue.DataOnQueueChanged += new EventHandler(mQue_DataOnQueueChanged);

            BackColor = Color.Silver;

            Image[0] = new Bitmap(CORE.ImgPath + "1010.png");
            
            Pic1 = new PictureBox();
            Pic1.Image = Image[0];

            this.Controls.Add(Pic1);

            Paint += new PaintEventHandler(M_Paint);
            Pic1.MouseMove += new MouseEventHandler(M_MouseMove);

        }

        void mQue_DataOnQueueChanged(object sender, EventArgs e)
        {
            try
            {
                msg = new System.MessagingCE.Message();
                mQue.Receive(msg, 0);

                char[] delim = new char[] { ':' };

                string[] msg_out;
                byte[] b;
                string s;
                b = msg.MessageBytes;
                s = System.Text.Encoding.Default.GetString(b, 0, b.GetLength(0));
                msg_out = s.Split(delim);
                // Only messages of the form 59F:path are acted on; any other text is ignored.
                if (msg_out[0] == "59F")
                {
                    CORE._txt = msg_out[1];
                    // Copies the bitmap so that the one read from the file can be disposed when
                    // the using block ends.
                    using (Bitmap bmp = new Bitmap(CORE._txt))
                        Image[1] = new Bitmap(bmp);
                    
                    // Invoke runs OpenImg on the thread that owns this control.
                    Invoke(new FormUpdate(OpenImg));
                    // Closing the queue means only the first image message is handled.
                    mQue.Close();

                }
            }
            catch { }
        }

        void OpenImg()
        {
            
            try
            {
                Pic2 = new PictureBox();
                Pic2.Image = Image[1];
                // Centred, then raised by the toolbar height: Width 240, Height 300, a 100x80
                // image and a 40-pixel-high toolbar give (70, 70).
                Pic2.Location = new Point((Width - Image[1].Width) / 2, (Height - Image[1].Height) / 2 - Image[0].Height);
                Pic2.Size = new Size(Image[1].Width, Image[1].Height);
                Pic2.SizeMode = PictureBoxSizeMode.StretchImage;

                this.Controls.Add(Pic2);
                Pic2.MouseDown += new MouseEventHandler(Pic2_MouseDown);
                Pic2.MouseMove += new MouseEventHandler(Pic2_MouseMove);
            }
            catch { }
        }


        private void M_Paint(object sender, PaintEventArgs e)
        {
            try
            {
                Pic1.Size = new Size(Width, Image[0].Height);
                // Keeps the toolbar 20 pixels above the bottom edge on every repaint.
                Pic1.Location = new Point((Width - Image[0].Width) / 2, Height - Image[0].Height - 20);
            }
            catch { }
        }

        private void Pic2_MouseDown(object sender, MouseEventArgs e)
        {
            // Stores the grab offset that Pic2_MouseMove subtracts; this needs the control to have
            // both a parent and a grandparent.
            CORE._X = e.X + Parent.Parent.Location.X;
            CORE._Y = e.Y + Parent.Parent.Location.Y;
        }

        private void Pic2_MouseMove(object sender, MouseEventArgs e)
        {
            if (e.Button != MouseButtons.Left) return;
            Pic2.Location = new Point(MousePosition.X - CORE._X, MousePosition.Y - CORE._Y);
        }

        /// <summary>
        /// Rectangles are checked in order and the first hit wins; CORE's arrays need at least nine
        /// slots, because index 8 is read.
        /// </summary>
        private void M_MouseMove(object sender, MouseEventArgs e)
        {
            if (e.X > CORE.x[0] && e.X < CORE.xx[0] && e.Y > CORE.y[0] && e.Y < CORE.yy[0])
                return;

            if (e.X > CORE.x[1] && e.X < CORE.xx[1] && e.Y > CORE.y[1] && e.Y < CORE.yy[1])
                return;

            if (CORE.XYTopology(e.X, e.Y, 2))
                return;

            if (CORE.XYTopology(e.X, e.Y, 3))
                return;

            if (CORE.XYTopology(e.X, e.Y, 4))
                return;

            if (CORE.XYTopology(e.X, e.Y, 5) && Pic2 != null)
            {
                // Grows by 10% with truncation, so 100x80 becomes 110x88, and recentres the image
                // the same way OpenImg does.
                int W = (int)(Pic2.Width*1.1);
                int H = (int)(Pic2.Height * 1.1);
                Pic2.Size = new Size(W, H); 
                Pic2.Location = new Point((Width - W) / 2, (Height - H) / 2 - Image[0].Height);

                return;
            }

            if (CORE.XYTopology(e.X, e.Y, 6) && Pic2 != null)
            {
                // Shrinks by 10% with truncation, so 100x80 becomes 90x72; because of the
                // truncation, a grow followed by a shrink may not restore the size.
                int W = (int)(Pic2.Width / 1.1);
                int H = (int)(Pic2.Height / 1.1);
                Pic2.Size = new Size(W, H);
                Pic2.Location = new Point((Width - W) / 2, (Height - H) / 2 - Image[0].Height);
                return;
            }

            if (CORE.XYTopology(e.X, e.Y, 7))
                return;

            if (CORE.XYTopology(e.X, e.Y, 8))
                return;

        }

    }
}
