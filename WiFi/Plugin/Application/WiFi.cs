/*
 * Partial control for choosing a wireless adapter: the combo box's selection is published through
 * the static m_currentAdapter, and each paint resizes the combo box and the embedded ScanForAP to
 * fit the control.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;
using Microsoft.VisualBasic.CompilerServices;
using OpenNETCF.Net;

namespace Plugin.Application
{
	public partial class WiFi : Control
	{
		private AdapterCollection m_adapters;
		public static Adapter m_currentAdapter;
		public static AccessPointCollection m_nearbyAPs;
		private ComboBox _cboAdapters;
		private ScanForAP ScanAP;
		
		private ComboBox cboAdapters
		{
			get
			{
				return _cboAdapters;
			}
			set
			{
				if (_cboAdapters != null)
					_cboAdapters.SelectedIndexChanged -= cboAdapters_SelectedIndexChanged;
				_cboAdapters = value;
				if (_cboAdapters != null)
					_cboAdapters.SelectedIndexChanged += cboAdapters_SelectedIndexChanged;
			}
		}
		
		private void M_Paint(object sender, PaintEventArgs e)
		{
			// The combo box height comes from CORE.x[1], so CORE.ReadXY must have loaded at least
			// two xy entries (ixy of 1 or more) before the first paint.
			this.cboAdapters.Size = new Size(Width + 2, Conversions.ToInteger(CORE.x[1]));
			ScanAP.Size = new Size(this.Width, this.Height);
		}
		
		private void cboAdapters_SelectedIndexChanged(object sender, EventArgs e)
		{
			m_currentAdapter = (Adapter) this.cboAdapters.SelectedItem;
			
		}
	}
}
