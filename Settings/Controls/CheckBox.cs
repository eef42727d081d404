/*
 * Draws a two-state image toggle that flips on each click and reports its new state with its name.
 * The constructor loads the unchecked and checked images and picks the starting one from the
 * initial state. It also sizes the control to the unchecked image. A click goes to DOCheck, which
 * flips chk, swaps the shown image, raises CheckME and requests a repaint.
 */
using System;
using System.Windows.Forms;
using System.Drawing;
namespace Controls
{
    public class CheckBox : Control
    {
        /// <summary>
        /// IM[0] holds the unchecked image, IM[1] the checked one, and IM[2] points at whichever of
        /// the two is shown now, so painting never has to test chk.
        /// </summary>
        private Image[] IM = new Image[3];
        private bool chk;
        private string CName;
        public CheckBox(Color cl,bool ch,string n)
        {
            BackColor = cl;
            IM[0] = new Bitmap(API.ArtPath + "5.png");
            IM[1] = new Bitmap(API.ArtPath + "6.png");
            chk = ch;
            if (chk)
            {
                IM[2] = IM[1];
            }
            else
            {
                IM[2] = IM[0];
            }
            CName = n;
            Width = IM[0].Width;
            Height = IM[0].Height;
            Paint += new PaintEventHandler(CheckBox_Paint);
            Click +=new EventHandler(CheckBox_Click);
        }
        private void CheckBox_Click(object sender, EventArgs e)
        {
            DOCheck();
        }
        private void CheckBox_Paint(object sender, PaintEventArgs e)
        {
            e.Graphics.DrawImage(IM[2], new Rectangle(0, 0, IM[2].Width, IM[2].Height), 0, 0, IM[2].Width, IM[2].Height, System.Drawing.GraphicsUnit.Pixel, API.m_mattr);
        }
        public delegate void Work( bool val, string name);
        /// <summary>
        /// The event's add and remove only forward to the public CheckMEHandler field, so handlers
        /// can also be attached to that field directly and still fire.
        /// </summary>
        public event Work CheckME
        {
            add { CheckMEHandler += value; }
            remove { CheckMEHandler -= value; }
        }
        private void RaiseEvent( bool val,string name)
        {
            if (CheckMEHandler != null)
            {
                CheckMEHandler(val,name);
            }
        }

        public Work CheckMEHandler;
        /// <summary>
        /// The flag, the shown image and the event value are all changed together, so the event
        /// always reports the state just entered, and Invalidate makes the next paint show the new
        /// image.
        /// </summary>
        private void DOCheck()
        {
            if (chk)
            {
                chk = false;
                IM[2] = IM[0];
                RaiseEvent(false,CName);
            }
            else
            {
                chk = true;
                IM[2] = IM[1];
                RaiseEvent(true, CName);
            }
            Invalidate();
        }

    }
}
