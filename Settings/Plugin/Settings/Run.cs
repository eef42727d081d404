/*
 * Shows a background image with a text box and starts the named program when the panel itself is
 * clicked. The program must exist in \Windows, either as typed or with ".exe" added.
 */
using System;
using System.IO;
using OpenNETCF;
using System.Drawing;
using System.Windows.Forms;
using System.Diagnostics;
using System.Net.Sockets;
namespace Plugin.Settings
{
     public class Run : Control
    {
        Image Image1;
        TextBox TXT;
        public Run()
        {
            API.INIT();
            Image1 = new Bitmap(API.ArtPath + "1040.png");
            Width = Image1.Width;
            Height = Image1.Height;

            Name = "Run";

            // Unlike the other settings panels, the third and fourth fields here are "-" instead
            // of 20 and 50.
            base.Text = this.Width + "," + this.Height + ",-,-,1,0,0,0,1,,";

            TXT = new TextBox();
            TXT.Width = Width - 20;
            // The text box is inset 10 pixels on each side and placed one third of the way down
            // the image.
            TXT.Location = new Point(10, Height / 3);
            this.Controls.Add(TXT);


            Paint += new PaintEventHandler(M_Paint);
            Click += new EventHandler(M_Click);
        }
        /// <summary>
        /// Only clicks on the panel outside the text box reach here. The exact name is tried first,
        /// then the name with ".exe"; typing "calc" with only \Windows\calc.exe present starts
        /// "calc.exe".
        /// </summary>
        private void M_Click(object sender, EventArgs e)
        {
            if (File.Exists("\\Windows\\" + TXT.Text))
            {
                Process.Start(TXT.Text, "");
            }
            else if (File.Exists("\\Windows\\" + TXT.Text + ".exe"))
            {
                Process.Start(TXT.Text + ".exe", "");
            }
            else
            {
                MessageBox.Show("File not found");
            }
        }

        private void M_Paint(object sender, PaintEventArgs e)
        {
            e.Graphics.DrawImage(Image1, new Rectangle(0, 0, Image1.Width, Image1.Height), 0, 0, Image1.Width, Image1.Height, System.Drawing.GraphicsUnit.Pixel, API.m_mattr);

        }
    }
}
