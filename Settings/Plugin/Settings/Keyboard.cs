/*
 * Shows a fixed 240 by 200 panel named "Keyboard" that only paints the message "Module not
 * installed". Its Text holds the width and height, followed by fixed comma-separated fields.
 */
using OpenNETCF;
using System.Drawing;
using System.Reflection;
using System.Windows.Forms;
using System.Net.Sockets;
namespace Plugin.Settings
{
    public class Keyboard : Control
    {
        public Keyboard()
        {
            API.INIT();
            this.Width = 240;
            this.Height = 200;
            this.Name = "Keyboard";

            base.Text = this.Width + "," + this.Height + ",20,50,1,0,0,0,1,,";

            Paint += new PaintEventHandler(M_Paint);
        }
        private void M_Paint(object sender, PaintEventArgs e)
        {
            // A new brush and font are created on every paint.
            SolidBrush mybrush = new SolidBrush(Color.Black);
            Font elFont = new Font("Tahoma", 8, FontStyle.Regular);
            e.Graphics.DrawString("Module not installed", elFont, mybrush, 15, 10);
        }
    }
}
