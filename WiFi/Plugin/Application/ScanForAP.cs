/*
 * Partial control listing access points, shown through a bitmap that Paint copies to the screen. A
 * mouse press moves the highlight to the clicked row, and a double-click writes
 * "x,Application.MonitorAP" into the parent's Text and focuses the grandparent.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;
using OpenNETCF.Net;

namespace Plugin.Application
{
	public partial class ScanForAP : Control
	{
		
		private Timer _T1;
		
		private System.Drawing.Graphics e;
		
		private Image[] Img;
		
		private static char[] hexDigits = {'0', '1', '2', '3', '4', '5', '6', '7', '8', '9', 'A', 'B', 'C', 'D', 'E', 'F'};
		
		private Bitmap bmp;
		
		private Timer T1
		{
			get
			{
				return _T1;
			}
			set
			{
				if (_T1 != null)
					_T1.Tick -= T1_Tick;
				_T1 = value;
				if (_T1 != null)
					_T1.Tick += T1_Tick;
			}
		}
		
		private void ScanForAP_DoubleClick(object sender, EventArgs e)
		{
            Parent.Text = "x,Application.MonitorAP";
            Parent.Parent.Focus();
		}
		
		
		
		private void ScanForAP_MouseDown(object sender, MouseEventArgs e)
		{
            // reset previous selection
            DrawBT_Select(Color.White);

            // determine which line was clicked on; store index in CORE._X
            CORE._X = (int) Math.Floor((double) e.Y / CORE._z);

            // set new selected
            DrawBT_Select(Color.Blue);

            // Repaints so the moved highlight is shown.
            this.Invalidate();
        }
		
		private void M_Paint(object sender, PaintEventArgs e)
		{
			e.Graphics.DrawImage(this.bmp, 0, 0);
		}
	}
}
