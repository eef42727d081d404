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
    /// Credits panel showing bin\credits.art.
    /// </summary>
    public class About : Control
    {
	private Image Image1;
	private PictureBox Im;  
	
	public About()
    	{
		API.INIT();
	        this.Name = "About SimpleOS";
		
		Image1 = new Bitmap(API.AppPath + "bin\\credits.art");
		Im = new PictureBox();
		Im.Image = Image1; Im.SizeMode = PictureBoxSizeMode.StretchImage;
		Rectangle rc = Screen.PrimaryScreen.Bounds;
		if(rc.Width > 479){
		Im.Size = new Size(Image1.Width , Image1.Height);
		API._i = 50;
		}else{
		// Smaller screens scale the image by 1/1.8. For example, 360 px becomes 200.
		Im.Size = new Size((int)(Image1.Width / 1.8), (int)(Image1.Height / 1.8)); 
		API._i = 20;
		}
		this.Controls.Add(Im);
		
		// Panel height is the screen height minus a third of the image height.
		Size = new Size(Im.Width , (rc.Height - (Im.Height / 3))); 
		
	        // "|" lists the panel in the config panel. The last field is the image height.
	        Text = (Width + "," + Height + "," + "20," + API._i+ ",1,0,0,0,1,|," + Im.Height);
	}
    }
}
