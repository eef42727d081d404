/*
 * Shows a full-screen black error page saying a runtime could not be installed and which cab file
 * to run, then quits the application on the first mouse press. The constructor covers the primary
 * screen, hooks the paint and mouse-down handlers, and deletes the bin\install file next to the
 * assembly. Any failure of that delete is ignored. All text is drawn in the paint handler, so
 * nothing is kept between repaints.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using System.IO;
using System.Reflection;
namespace SimpleOS {
	public class Error1 : System.Windows.Forms.Form
	{
		public string AppPath = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().GetName().CodeBase);
		public Error1()
		{
			WindowState  = FormWindowState.Maximized;
			FormBorderStyle = FormBorderStyle.None;
			ControlBox = false;
			Menu = null;
			BackColor = Color.Black;
			ClientSize = new System.Drawing.Size(240,320);
			Location = new Point(0,0);
			WindowState = FormWindowState.Maximized;
			// Maximizing takes a window manager; where there is none (an X server alone) the page
			// is laid over the whole screen all the same.
			StartPosition = FormStartPosition.Manual;
			Bounds = Screen.PrimaryScreen.Bounds;
			Paint +=new PaintEventHandler(M_Paint);
			MouseDown += new MouseEventHandler(M_Click);
			try 
			{
				// Any exception, such as a missing file or denied access, is swallowed so the
				// error page still shows.
				File.Delete(AppPath + "\\bin\\install"); 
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
			// Any mouse press ends the whole application, not just this form.
			Application.Exit();
		}
		private void M_Paint(object sender, PaintEventArgs e) 
		{
			Font font_1 = new Font("Tahoma",8F, FontStyle.Regular);
			Font font_2 = new Font("Tahoma",8F, FontStyle.Bold);
			SolidBrush solidBrush_silver = new SolidBrush(Color.Silver);
			SolidBrush solidBrush_red = new SolidBrush(Color.Red);
			SolidBrush solidBrush_lightgreen = new SolidBrush(Color.LightGreen);
			SolidBrush solidBrush_yellow = new SolidBrush(Color.Yellow);
			e.Graphics.DrawString("kernel panic ! > @ address: FA54CFF", font_1, solidBrush_silver, 5, 10);
			e.Graphics.DrawString("Error:", font_1, solidBrush_red, 5, 30);
			e.Graphics.DrawString("SimpleOS could not install Compact Framework\non you PocketPC model.", font_1, solidBrush_silver, 5, 45);
			e.Graphics.DrawString("Solution:", font_1, solidBrush_lightgreen, 5, 80);
			// Major version 5 or higher gets the wm.armv4i cab; a lower version, such as 4, gets
			// the ppc.armv4 cab.
			if (Environment.OSVersion.Version.Major >= 5)
			{
				e.Graphics.DrawString("Run /cf/NETCFv2.wm.armv4i.cab", font_2, solidBrush_silver, 5, 95);
			}
			else
			{
				e.Graphics.DrawString("Run /cf/NETCFv2.ppc.armv4.cab", font_2, solidBrush_silver, 5, 95);
			}
			e.Graphics.DrawString("Fix:", font_1, solidBrush_yellow, 5, 120);
			e.Graphics.DrawString("Please report this error with your PDA model\nto community forum:\n\ncommunity.example/forum", font_1, solidBrush_silver, 5, 135);
			// Fonts and brushes are created on every paint, so each repaint disposes of its own
			// set here.
			font_1.Dispose(); font_2.Dispose(); solidBrush_silver.Dispose(); solidBrush_red.Dispose(); solidBrush_lightgreen.Dispose(); solidBrush_yellow.Dispose();
		}

	}
}
