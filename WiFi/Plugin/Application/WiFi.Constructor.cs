using System;
using System.Drawing;
using System.Windows.Forms;
using Microsoft.VisualBasic.CompilerServices;
using OpenNETCF.Net;

namespace Plugin.Application
{
	public partial class WiFi : Control
	{
		public WiFi()
		{
			CORE.INIT();
			// usr\WiFi.conf: xy0 is the panel (x,xx,y,yy); x of xy1 is the height of the adapter list.
			CORE.ReadXY("WiFi", 1);
			Width = Conversions.ToInteger(CORE.xx[0]);
			Height = Conversions.ToInteger(CORE.yy[0]);
			this.Name = "WiFi";
			Text = Conversions.ToString(this.Width) + "," + Conversions.ToString(this.Height) + ",10,25,1,0,0,0,1,,";

			m_adapters = new AdapterCollection();
			cboAdapters = new ComboBox();
			cboAdapters.DropDownStyle = ComboBoxStyle.DropDownList;
			foreach (Adapter a in m_adapters)
				cboAdapters.Items.Add(a);
			this.Controls.Add(cboAdapters);

			// The access points of the chosen adapter are listed below it.
			ScanAP = new ScanForAP();
			ScanAP.Location = new Point(0, Conversions.ToInteger(CORE.x[1]));
			this.Controls.Add(ScanAP);

			Paint += new PaintEventHandler(M_Paint);
			cboAdapters.SelectedIndex = 0;
		}
	}
}
