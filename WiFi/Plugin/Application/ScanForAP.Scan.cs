using System;
using System.Drawing;
using System.Windows.Forms;
using Microsoft.VisualBasic.CompilerServices;

namespace Plugin.Application
{
	public partial class ScanForAP : Control
	{
		public ScanForAP()
		{
			CORE.INIT();
			// usr\WiFi.conf: xy0 is the panel (x,xx,y,yy); y of xy1 is the height of a row.
			CORE.ReadXY("WiFi", 1);
			CORE._z = Conversions.ToInteger(CORE.y[1]);
			Width = Conversions.ToInteger(CORE.xx[0]);
			Height = Conversions.ToInteger(CORE.yy[0]);
			this.Name = "Scan for AP";
			Text = Conversions.ToString(this.Width) + "," + Conversions.ToString(this.Height) + ",10,25,1,0,0,0,1,,";

			bmp = new Bitmap(Width, Height);
			e = Graphics.FromImage(bmp);
			e.FillRectangle(CORE.C_White, 0, 0, bmp.Width, bmp.Height);
			e.Dispose();

			Paint += new PaintEventHandler(M_Paint);
			MouseDown += new MouseEventHandler(ScanForAP_MouseDown);
			DoubleClick += new EventHandler(ScanForAP_DoubleClick);

			T1 = new Timer();
			T1.Interval = 1000;
			T1.Enabled = true;
		}

		// Each tick scans again: the current adapter's access points, one row of CORE._z pixels
		// each with name and signal, then the frame of the selected row.
		private void T1_Tick(object sender, EventArgs e)
		{
			try
			{
				WiFi.m_nearbyAPs = WiFi.m_currentAdapter.NearbyAccessPoints;
				this.e = Graphics.FromImage(bmp);
				this.e.FillRectangle(CORE.C_White, 0, 0, bmp.Width, bmp.Height);
				for (int i = 0; i < WiFi.m_nearbyAPs.Count; i++)
				{
					this.e.DrawString(WiFi.m_nearbyAPs[i].Name, CORE.FontSize[1], CORE.C_Black, 5, i * CORE._z + 3);
					this.e.DrawString(WiFi.m_nearbyAPs[i].SignalStrengthInDecibelMilliwatts + " dBm", CORE.FontSize[0], CORE.C_Black, bmp.Width * 2 / 3, i * CORE._z + 3);
				}
				this.e.Dispose();
				DrawBT_Select(Color.Blue);
			}
			catch (Exception)
			{
			}
			this.Invalidate();
		}

		private void DrawBT_Select(Color c)
		{
			e = Graphics.FromImage(bmp);
			e.DrawRectangle(new Pen(c), 1, CORE._X * CORE._z, bmp.Width - 3, CORE._z - 1);
			e.Dispose();
		}
	}
}
