/*
 * Keeps a list of network adapters in m_adapters, which UpdateAdapters rebuilds before
 * invalidating the control, and paints one row per adapter: its name at the left and its IP
 * address at a third of the width.
 */
using System.Drawing;
using System.Windows.Forms;
using OpenNETCF.Net;

namespace Plugin.Application
{
	public partial class NetworkIP : Control
	{
		private void UpdateAdapters()
		{
			m_adapters = new AdapterCollection();
			this.Invalidate();
		}

		// One line an adapter: its name, then its IP address.
		private void M_Paint(object sender, PaintEventArgs e)
		{
			for (int i = 0; i < m_adapters.Count; i++)
			{
				m_currentAdapter = m_adapters[i];
				// Rows are spaced by the larger font plus 2 pixels: with a font height of 12, row
				// 0 starts at y 2 and row 1 at y 16.
				e.Graphics.DrawString(m_currentAdapter.Name, CORE.FontSize[1], CORE.C_Black, 5, 2 + i * (CORE.FontSize[1].Height + 2));
				e.Graphics.DrawString(m_currentAdapter.CurrentIpAddress, CORE.FontSize[0], CORE.C_Black, Width / 3, 2 + i * (CORE.FontSize[1].Height + 2));
			}
		}
	}
}
