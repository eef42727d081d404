/*
 * Partial control holding the state for monitoring an access point: a timer whose Tick runs
 * T1_Tick, plus image, drawing and access point fields.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;
using OpenNETCF.Net;

namespace Plugin.Application
{
	public partial class MonitorAP : Control
	{
		
		
		private Timer _T1;
		private System.Drawing.Graphics e;
		
		private Image[] Img;
		
		private int t;
		
		private string AP;
		private AccessPoint m_AP;
		private AccessPointCollection m_APs;
		
		/// <summary>
		/// Setting T1 unhooks T1_Tick from the old timer before hooking the new one, so a replaced
		/// timer stops calling it.
		/// </summary>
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
		
		private void M_Disposed(object sender, EventArgs e)
		{
			T1.Dispose();
			
		}

        private PictureBox PBox;
    }
}
