using System;
using System.Drawing;
using System.Windows.Forms;
using System.IO;
using System.Reflection;
namespace SimpleOS {
	/// <summary>
	/// The page shown before the Compact Framework is installed: Form1 has copied the cab to
	/// \Temp and, once this page is tapped away, hands it to wceload and exits.
	/// </summary>
	public class Setup : System.Windows.Forms.Form
	{
		/// <summary>
		/// Folder holding the executing assembly, taken from its CodeBase; the install marker path
		/// below is built from it.
		/// </summary>
		public string AppPath = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().GetName().CodeBase);
		public Setup()
		{
			WindowState  = FormWindowState.Maximized;
			FormBorderStyle = FormBorderStyle.None;
			ControlBox = false;
			Menu = null;
			BackColor = Color.Black;
			// The fixed text offsets in M_Paint assume a screen about 240x320; maximizing then
			// fills whatever screen the device has.
			ClientSize = new System.Drawing.Size(240,320);
			Location = new Point(0,0);
			WindowState = FormWindowState.Maximized;
			// Maximizing takes a window manager; where there is none (an X server alone) the page
			// is laid over the whole screen all the same.
			StartPosition = FormStartPosition.Manual;
			Bounds = Screen.PrimaryScreen.Bounds;
			Paint +=new PaintEventHandler(M_Paint);
			// A tap anywhere on the form closes the page; Form1 then starts the install.
			MouseDown += new MouseEventHandler(M_Click);
			// The install marker: if the next start still finds no Compact Framework, Form1 shows
			// Error1, which removes it. A failure to write it is swallowed so the page still shows.
			try 
			{
				File.Create(AppPath + "\\bin\\install").Close(); 
			}
			catch 
			{ 
			}
		}
		protected override void Dispose( bool disposing )
		{
			base.Dispose( disposing );
		}
		private void M_Click(object sender, MouseEventArgs e) 
		{
			Close();
		}
		private void M_Paint(object sender, PaintEventArgs e) 
		{
			Font font_1 = new Font("Tahoma",8F, FontStyle.Regular);
			Font font_2 = new Font("Tahoma",8F, FontStyle.Bold);
			SolidBrush solidBrush_silver = new SolidBrush(Color.Silver);
			SolidBrush solidBrush_yellow = new SolidBrush(Color.Yellow);
			SolidBrush solidBrush_lightgreen = new SolidBrush(Color.LightGreen);
			e.Graphics.DrawString("SimpleOS setup", font_2, solidBrush_silver, 5, 10);
			e.Graphics.DrawString("Missing:", font_1, solidBrush_yellow, 5, 30);
			e.Graphics.DrawString("SimpleOS needs Compact Framework 2.0,\nwhich is not on your PocketPC yet.", font_1, solidBrush_silver, 5, 45);
			e.Graphics.DrawString("Install:", font_1, solidBrush_lightgreen, 5, 80);
			// The same choice of package as Form1 makes: an OS major version of 5 or higher gets
			// the wm armv4i one, anything lower the ppc armv4 one.
			if (Environment.OSVersion.Version.Major >= 5)
			{
				e.Graphics.DrawString("/cf/NETCFv2.wm.armv4i.cab", font_2, solidBrush_silver, 5, 95);
			}
			else
			{
				e.Graphics.DrawString("/cf/NETCFv2.ppc.armv4.cab", font_2, solidBrush_silver, 5, 95);
			}
			e.Graphics.DrawString("Tap the screen to install it. When it is done,\nstart SimpleOS again.", font_1, solidBrush_silver, 5, 120);
			font_1.Dispose(); font_2.Dispose(); solidBrush_silver.Dispose(); solidBrush_yellow.Dispose(); solidBrush_lightgreen.Dispose();
		}

	}
}
