/*
 * Partial control for network adapter details: the constructor hooks painting, runs CORE.INIT,
 * sizes itself by screen width and loads the adapters.
 */
using System.Drawing.Drawing2D;
using System.Windows.Forms;
using Microsoft.VisualBasic.CompilerServices;
using OpenNETCF.Net;

namespace Plugin.Application
{
	public partial class NetworkIP : Control
	{
		private AdapterCollection m_adapters;
		private Adapter m_currentAdapter;
		
		
		
		public NetworkIP()
		{
			Paint += new PaintEventHandler(M_Paint);
			CORE.INIT();
			if (Screen.PrimaryScreen.Bounds.Width > 479)
			{
				Width = 250;
				Height = 80;
			}
			else
			{
				Width = 160;
				Height = 55;
			}
			this.Name = "Network IP";
			// Text begins with the size, e.g. "250,80,10,25,..." on screens wider than 479 pixels.
			Text = Conversions.ToString(this.Width) + "," + Conversions.ToString(this.Height) + ",10,25,1,0,0,0,1,,";
			
			UpdateAdapters();
		}
	}
}
