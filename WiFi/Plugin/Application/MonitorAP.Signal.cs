using System;
using System.Drawing;
using System.Windows.Forms;
using OpenNETCF.Net;

namespace Plugin.Application
{
	public partial class MonitorAP : Control
	{
		public MonitorAP()
		{
			CORE.INIT();
			CORE.ReadXY("WiFi", 1);
			// usr\WiFi\1.gif (no signal) to 5.gif (strong).
			Img = new Image[5];
			for (t = 0; t <= 4; t++)
				Img[t] = new Bitmap(CORE.ImgPath + Convert.ToString(t + 1) + ".gif");
			Width = Img[0].Width;
			Height = Img[0].Height;
			this.Name = "Monitor AP";
			Text = Convert.ToString(this.Width) + "," + Convert.ToString(this.Height) + ",10,25,1,0,0,0,1,,";

			// The access point chosen in ScanForAP (row CORE._X) is followed by its name.
			try
			{
				m_AP = WiFi.m_nearbyAPs[CORE._X];
				AP = m_AP.Name;
			}
			catch (Exception)
			{
			}

			PBox = new PictureBox();
			PBox.Size = new Size(Width, Height);
			PBox.Image = Img[0];
			this.Controls.Add(PBox);

			Disposed += new EventHandler(M_Disposed);
			T1 = new Timer();
			T1.Interval = 1000;
			T1.Enabled = true;
		}

		private void T1_Tick(object sender, EventArgs e)
		{
			// An access point the adapter no longer hears shows the first picture.
			t = 0;
			try
			{
				m_APs = WiFi.m_currentAdapter.NearbyAccessPoints;
				foreach (AccessPoint a in m_APs)
					if (a.Name == AP)
					{
						m_AP = a;
						// One picture each 10 dBm: up to -81 dBm 1.gif, from -50 dBm 5.gif.
						t = Math.Max(0, Math.Min(4, (m_AP.SignalStrengthInDecibelMilliwatts + 90) / 10));
					}
			}
			catch (Exception)
			{
			}
			PBox.Image = Img[t];
		}
	}
}
