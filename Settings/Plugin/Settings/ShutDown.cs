/*
 * A full-screen power menu that stretches a background bitmap from \Temp\1.bmp over the control,
 * or shows black if that file cannot be loaded, with a centered picture box showing one of two tab
 * images. Touches in the box's top strip pick the tab, and touches below it pick one of three
 * columns whose action depends on that tab. Tab 0 starts bin\shutdown.exe, shows a message, or
 * starts reboot.exe then shutdown.exe. Tab 1 powers off, hard resets or soft resets through
 * Coredll. A click on the control outside the box disposes the parent.
 */
using System;
using OpenNETCF;
using System.Drawing;
using System.Windows.Forms;
using System.Diagnostics;
using System.Net.Sockets;
using System.Runtime.InteropServices;
namespace Plugin.Settings
{
    public class ShutDown : Control
    {
        [DllImport("Coredll.dll")]
        extern static int KernelIoControl(int dwIoControlCode, IntPtr lpInBuf, int nInBufSize, IntPtr lpOutBuf, int nOutBufSize, ref int lpBytesReturned);

        [DllImport("Coredll.dll")]
        extern static void SetCleanRebootFlag();

        [DllImport("Coredll.dll")]
        public static extern void GwesPowerOffSystem();
        private Bitmap bmp;
        Image[] img = new Image[2];
        PictureBox b;
        /// <summary>
        /// 0 selects the launcher actions and 1 the direct power calls. It starts at 0, matching
        /// img[0], which is shown first.
        /// </summary>
        private int tab;
        public ShutDown()
        {
            API.INIT();
            try
            {
                bmp = new Bitmap("\\Temp\\1.bmp");
            }
            catch
            {
                this.BackColor = Color.Black;

            }
            img[0] = new Bitmap(API.ArtPath + "2.1.png");
            img[1] = new Bitmap(API.ArtPath + "2.2.png");
            this.Width = (Screen.PrimaryScreen.Bounds.Width);
            this.Height = Screen.PrimaryScreen.Bounds.Height;
            base.Text = this.Width + "," + this.Height + ",0,0";
            b = new PictureBox();
            b.Location = new Point((Width - img[0].Width) / 2, (Height - img[0].Height) / 2);
            b.Size = new Size(img[0].Width, img[0].Height);
            b.Image = img[0];
            this.Controls.Add(b);

            Paint += new PaintEventHandler(M_Paint);
            Click += new EventHandler(M_Click);
            b.MouseDown += new MouseEventHandler(M_MouseDown);
        }
        private void M_MouseDown(object sender, MouseEventArgs e)
        {
            // The top 23 px of the box are the tab strip. The left half picks tab 0 and the right
            // half tab 1.
            if (e.Y < 23)
            {
                if (e.X < b.Width / 2)
                {
                    tab = 0;
                    b.Image = img[0];
                }
                else
                {
                    tab = 1;
                    b.Image = img[1];
                }
            }
            else
            {
                // Below the strip, the box is split into thirds by integer division. For example,
                // a 240 px wide box gives bounds of 80 and 160.
                if (e.X < b.Width / 3)
                {
                    if (tab == 0)
                    {
                        Process.Start(API.AppPath + "bin\\shutdown.exe", "");
                    }
                    else
                    {
                        // The parent is disposed before the power-off call is made.
                        this.Parent.Dispose();
                        this.PowerOff();
                    }
                }
                else if (e.X < b.Width / 3 * 2)
                {
                    if (tab == 0)
                    {
                        MessageBox.Show("Cannot Lock");
                    }
                    else
                    {
                        this.HardReset();
                    }
                }

                else
                {
                    if (tab == 0)
                    {
                        Process.Start(API.AppPath + "bin\\reboot.exe", "");
                        // Both starts return without waiting, so reboot.exe and shutdown.exe are
                        // launched back to back.
                        Process.Start(API.AppPath + "bin\\shutdown.exe", "");
                    }
                    else
                    {
                        SoftReset();
                    }
                }
            }

        }
        private void M_Click(object sender, EventArgs e)
        {
            this.Parent.Dispose();
        }

        private void M_Paint(object sender, PaintEventArgs e)
        {
            try
            {
                // If the bitmap failed to load, bmp is null and DrawImage throws, so the empty
                // catch leaves the black background.
                e.Graphics.DrawImage(bmp, new Rectangle(0, 0, this.Width, this.Height), 0, 0, bmp.Width, bmp.Height, System.Drawing.GraphicsUnit.Pixel, API.m_mattr);
            }
            catch
            {
            }

        }
        private void PowerOff()
        {
            GwesPowerOffSystem();
        }
        private void SoftReset()
        {
            int IOCTL_HAL_REBOOT = 0x101003C;
            int bytesReturned = 0;
            KernelIoControl(IOCTL_HAL_REBOOT, IntPtr.Zero, 0, IntPtr.Zero, 0, ref bytesReturned);
        }
        private void HardReset()
        {
            int IOCTL_HAL_REBOOT = 0x101003C;
            int bytesReturned = 0;
            // Setting the clean reboot flag before the same reboot control call is the only
            // difference from SoftReset.
            SetCleanRebootFlag();
            KernelIoControl(IOCTL_HAL_REBOOT, IntPtr.Zero, 0, IntPtr.Zero, 0, ref bytesReturned);
        }
    }
}
