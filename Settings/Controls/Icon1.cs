/*
 * Draws a draggable icon with a caption on an inner PictureBox that covers the control and
 * receives its paint and mouse events. The constructor sizes the control from the icon image and
 * picks a horizontal text offset from the caption. Mouse down marks this icon as selected, raises
 * SelectMe with its index and records the grab offset. Mouse move with the left button then drags
 * the control.
 */
using System;
using System.Windows.Forms;
using System.Drawing;
namespace Controls
{
    public class Icon1 : Control
    {
        #region Declare
        private string _Text;
        private string _FullText;
        private string _Key;
        private string _Shell;
        private Image ICN;
        private int _Index;
        private int _Param;
        public PictureBox b;
        private int tx;
        private int rtext;
        private int _x;
        private int _y;
        #endregion
        #region Event
        public delegate void Work(int val);
        public Work SelectMe;
        #endregion
        /// <summary>
        /// Width and height scale the icon by 1.8 and 1.5 with truncation; a 32-pixel icon gives a
        /// 57 by 48 control.
        /// </summary>
        public Icon1(int num,string cico,string txt,string key,string shell,int param)
        {
            b = new PictureBox();
            ICN = new Bitmap(cico);
            
            Width = (int)(ICN.Width*1.8);
            Height = (int)(ICN.Height*1.5);
            b.Size = new Size(Width,Height);
            _Index = num;
            _Key = key;
            _FullText = txt;
            _Text = txt;
            _Shell = shell;
            _Param = param;
            this.Controls.Add(b);
            // The caption offset tx goes down as the text gets longer. Multi-line text gets 0,
            // under 4 characters 15, 4–5 characters 12, 6–7 characters 5, and longer text 0;
            // "Mail" (4 characters) gets 12.
            if (_FullText.IndexOf("\n") != -1)
            {
                this.tx = 0;
            }
            else
            {
                if (_FullText.Length < 4)
                {
                    this.tx = 15;
                }
                else
                {
                    if (_FullText.Length < 6)
                    {
                        this.tx = 12;
                    }
                    else
                    {
                        if (_FullText.Length < 8)
                        {
                            this.tx = 5;
                        }
                        else
                        {
                            this.tx = 0;
                        }
                    }
                }
            }
            b.MouseMove+=new MouseEventHandler(b_MouseMove);
            b.MouseDown+=new MouseEventHandler(b_MouseDown);
            b.Paint+=new PaintEventHandler(b_Paint);
        }
        public string Key()
        {
            return _Key;
        }
        public string Shell()
        {
            return _Shell;
        }
        public string FullText()
        {
            return _FullText;
        }
        public string Text1()
        {
            return _Text;
        }
        /// <summary>
        /// The icon is centred horizontally at the top, and the caption starts 2 pixels above the
        /// icon's bottom edge at offset tx.
        /// </summary>
        private void b_Paint(object sender, PaintEventArgs e)
        {
            e.Graphics.DrawImage(ICN, new Rectangle((Width - ICN.Width) / 2, 0, ICN.Width, ICN.Height), 0, 0, ICN.Width, ICN.Height, System.Drawing.GraphicsUnit.Pixel, API.m_mattr);
            e.Graphics.DrawString(_Text, API.FontSize[0], API.C_Black, tx, ICN.Height - 2);

        }

        /// <summary>
        /// Besides the global API.IconIndex, this records the pointer position plus the parent and
        /// grandparent offsets, with _Param added to Y. Both Parent and Parent.Parent must exist
        /// when the button goes down.
        /// </summary>
        private void b_MouseDown(object sender, MouseEventArgs e)
        {
            API.IconIndex = _Index;
            if (this.rtext == 1)
            {
                this.rtext = 0;
            }
            this.BringToFront();
            if (this.SelectMe != null)
            {
                this.SelectMe(this._Index);
            }
            this._x = e.X + this.Parent.Parent.Location.X;
            this._y = e.Y + this._Param + this.Parent.Parent.Location.Y + this.Parent.Location.Y;

        }
        /// <summary>
        /// Subtracting the grab offsets stored on mouse down from the screen pointer position keeps
        /// the grabbed point under the pointer while dragging.
        /// </summary>
        private void b_MouseMove(object sender, MouseEventArgs e)
        {
            if (e.Button != MouseButtons.Left) return;
            this.Location = new Point(MousePosition.X - this._x, MousePosition.Y - this._y);
        }
        
    }
}
