///////////////////////////////////////
/// CONTROLS ON THE DESKTOP USED FOR THE OS
/////////
/// 
/// Adds a control to Desktop and Config Panel
///
/// 
/// ///// ADD CONTROL TO CONFIG PANEL: 1. add "|," after named text.
////
using System.Drawing;
using System.Windows.Forms;
using System.Drawing.Imaging;

namespace Plugin.Settings {
public class Welcome : Control
{
	 private System.Reflection.Assembly asm = System.Reflection.Assembly.GetExecutingAssembly();
	private Image Image1,Image2;
	private PictureBox PictureBox1;
	/// <summary>
	/// Both the top of the first label and the gap between labels: 60 on wide screens, 30
	/// otherwise.
	/// </summary>
	private int CTop;
 	public Welcome()
    	{
		API.INIT();
	        this.Name = "Welcome to SimpleOS";
		
		// Used only by DrawBT, then disposed.
		Image1 = new Bitmap(API.AppPath + "bin\\splash\\cat.art");

		BackColor = Color.Black;
		
		PictureBox1 = new PictureBox();
		Rectangle rc = Screen.PrimaryScreen.Bounds;
		// Screens wider than 479 px get full-size art. Smaller ones get half size with a narrower
		// margin.
		if(rc.Width > 479){
		 PictureBox1.Location = new Point(40, 0);
	         Size = new Size(Image1.Width + 60 ,Image1.Height);
		}else{
		 PictureBox1.Location = new Point(10, 0);
	         Size = new Size((Image1.Width/2) + 30 ,Image1.Height/2);
		}
		Text = (Width + "," + Height + "," + "-,-,1,0,0,0,1,,");
		
		// The PictureBox keeps the full image size even in the half-size layout.
		PictureBox1.Size = new Size(Image1.Width, Image1.Height );
		this.Controls.Add(PictureBox1);
		
		// DrawBT must run before Image1 is disposed, because it draws from it.
		Image2 = DrawBT(); Image1.Dispose();
		PictureBox1.Paint += new PaintEventHandler(M_Paint);		
		
		PictureBox1.MouseDown += new MouseEventHandler(M_Click);
	}
	
    private Image DrawBT()
    {
    	// The bitmap matches the control size and is painted whole on each repaint.
    	Bitmap img = new Bitmap(Width, Height);
    	Graphics gr = Graphics.FromImage(img);
	Font _ff; SolidBrush _brush = new SolidBrush(Color.White);
		 _ff = new Font("Arial", 7, FontStyle.Regular);
	
		  gr.FillRectangle(new SolidBrush(Color.Black), 0, 0, Width ,Height);
		  
		  Rectangle rc = Screen.PrimaryScreen.Bounds;
		  if(rc.Width > 479){CTop = 60;
// The art is scaled to 230×318, or to half that in the small layout.
gr.DrawImage(Image1, new Rectangle(0, 0, 230 ,318),0, 0, Image1.Width, Image1.Height, GraphicsUnit.Pixel, API.m_mattr);
		  }else{
		  gr.DrawImage(Image1, new Rectangle(0, 0, 115 ,159),0, 0, Image1.Width, Image1.Height, GraphicsUnit.Pixel, API.m_mattr);
		  CTop = 30;}
		  // Labels sit at one to four times CTop, which are the rows M_Click tests.
		  gr.DrawString("Help", _ff, _brush, 8 ,CTop);
		  gr.DrawString("Explore", _ff, _brush, 8 ,CTop * 2);
		  gr.DrawString("Register", _ff, _brush, 8 ,CTop * 3);
		  gr.DrawString("About", _ff, _brush, 8 ,CTop * 4);
		  
	gr.Dispose();
    return img;
    }
   private void M_Paint(object sender,PaintEventArgs e)
    	{
		e.Graphics.DrawImage(Image2, 0, 0);
	}   




    private void M_Click(object sender,MouseEventArgs e)
    {
	// A hit needs x from 6 to 99 and y just inside a 20 px band below a label's top. Example: with
	// CTop 30, "Help" takes y 31–49. The first and third rows show a message box; the second and
	// fourth do nothing.
	if(e.X > 5 & e.X < 100 & e.Y > CTop & e.Y < (CTop + 20))
	{MessageBox.Show("Visit: simpleos.vendor.example");
	}else if(e.X > 5 & e.X < 100 & e.Y > (CTop * 2) & e.Y < ((CTop * 2) + 20))
	{
		
	}else if(e.X > 5 & e.X < 100 & e.Y > (CTop * 3) & e.Y < ((CTop * 3) + 20))
	{MessageBox.Show("Visit: www.vendor.example");
	}else if(e.X > 5 & e.X < 100 & e.Y > (CTop * 4) & e.Y < ((CTop * 4) + 20))
	{
		
	}
    }


}
}
