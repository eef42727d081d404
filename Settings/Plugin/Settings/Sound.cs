///////////////////////////////////////
///
/// Adds custom control to the OS.
/// Config panel and desktop
/// We give the control a text parameters which makes the control appear in the PathArea(config Panel).
/// 
/// How the Control Var Text Works:
/// 
/// Control(width, height, top , left, 1, 0, 0, 0, 1, Config Panel Reference, z,)
////


using System.Drawing;
using System.Windows.Forms;
using System.Drawing.Imaging;
using OpenNETCF.Media;

namespace Plugin.Settings {
/// <summary>
/// Placeholder panel that only shows a notice.
/// </summary>
public class Sound : Control
{
    public Sound()
    {
 	API.INIT();
	
	Width = 240;
	Height = 200;
	
	this.Name = "Sound";
	
	// Fixed size 240x200 at top 20, left 50.
	Text = (Width + "," + Height + "," + "20,50,1,0,0,0,1,,");
	Paint += new PaintEventHandler(M_Paint);
    }
	
   private void M_Paint(object sender,PaintEventArgs e)
    {
	Font _ff; SolidBrush _brush = new SolidBrush(Color.Black);
		 // Font and brush are created on each paint, and disposed after it.
		 _ff = new Font("Tahoma", 8, FontStyle.Regular);
		  e.Graphics.DrawString("Module not installed", _ff, _brush, 15 ,10);					
		  _ff.Dispose(); _brush.Dispose();

	}   

}


}
