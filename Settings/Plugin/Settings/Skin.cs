///////////////////////////////////////
/// CONTROLS ON THE DESKTOP USED FOR THE OS
/////////
using System;
using System.Drawing;
using System.Windows.Forms;
using System.IO;
using System.Drawing.Imaging;
using OpenNETCF.Media;

namespace Plugin.Settings
{
    public class Skin : Control
    {
        
        /// <summary>
        /// Holds the skin tab frame, the wallpaper tab frame and the current wallpaper image.
        /// </summary>
        private Image[] img = new Image[3];
        private string wallpaper;
        private string skinName,wallpaperName;
        private PictureBox BG;
	private Graphics g;
	/// <summary>
	/// 1 lists skins and 2 lists the chosen skin's wallpapers.
	/// </summary>
	private int TAB = 1;
	private ComboBox Dbox;
	
	public Skin()
	{
		API.INIT();
		// Loads the coordinate tables read below: slot 0 places the combo box and slot 5 the
		// wallpaper preview.
		API.ReadXY("1050.xy");
		
		img[0] = new Bitmap(API.ArtPath + "1050.1.png");
		Width = img[0].Width; Height = img[0].Height; 
		this.Name = "Skin";
		
		Text = (Width + "," + Height + "," + "-,-,1,0,0,0,1,,");
		
		img[1] = new Bitmap(API.ArtPath + "1050.2.png");
		
		BG = new PictureBox(); 
		// Drawing goes onto a copy, so img[0] stays unchanged for the next redraw.
		BG.Image = new Bitmap(img[0]);

		BG.Size = new Size(img[0].Width, img[0].Height); 
		
		Dbox = new ComboBox();
		Dbox.Location = new Point(API.x[0], API.xx[0]);
		Dbox.Width = API.y[0];

		this.Controls.Add(Dbox);
		this.Controls.Add(BG);
		
		// Names are kept without ".conf" and without "bg\", the same form the lists show.
		skinName = API.Skin.Replace(".conf",""); wallpaperName = API.WPaper.Replace("bg\\",""); 
		
		DrawBG();

		BG.MouseDown += new MouseEventHandler(BG_MouseDown);
		Dbox.SelectedValueChanged += new EventHandler(Dbox_SelectedValueChanged);
	}

	private void Dbox_SelectedValueChanged(object sender, EventArgs e)
	{	
		if(TAB == 1)
		{
		          // Choosing a new skin clears the wallpaper, so the wallpaper tab starts at that
		          // skin's first file.
		          skinName = Dbox.SelectedItem.ToString(); wallpaperName = "";
		}else if(TAB == 2)
		{
		    wallpaperName = Dbox.SelectedItem.ToString();
		}

		    DrawBG();
	}
	
	private void DrawBG()
	{
	
		// The list is refilled on every redraw from the current tab's folder.
		Dbox.Items.Clear();
		
		g = Graphics.FromImage(BG.Image);
		
		if(TAB == 1)
		{
		
			DirectoryInfo di = new DirectoryInfo(API.AppPath + "art");
			// Any file name containing ".conf" is listed as a skin.
			foreach (FileInfo fi in di.GetFiles()){if(fi.Name.IndexOf(".conf") != -1){Dbox.Items.Add(fi.Name.Replace(".conf", ""));}}			
			
			// The skin's .gif preview is drawn first, then the frame over it.
			using(Bitmap preview = new Bitmap(API.AppPath + "art\\" + skinName + ".gif")){g.DrawImage(preview,10, 50);}
			g.DrawImage(img[0],new Rectangle(0, 0, img[0].Width ,img[0].Height),0,0,img[0].Width ,img[0].Height,GraphicsUnit.Pixel,API.m_mattr);
		}else if(TAB == 2)
		{
			DirectoryInfo di = new DirectoryInfo(API.AppPath + "art\\" + skinName + "\\bg"); 
			// With no wallpaper chosen, the first listed file name is taken.
			foreach (FileInfo fi in di.GetFiles()){if(fi.Name.Length > 5 ){Dbox.Items.Add(fi.Name);if(wallpaperName == ""){wallpaperName = fi.Name;}}}
			
			// The previous wallpaper bitmap is freed before the next one is loaded.
			if(img[2] != null){img[2].Dispose();}
			img[2] = new Bitmap(API.AppPath + "art\\" + skinName + "\\bg\\" + wallpaperName);

			// The wallpaper is scaled into the rectangle from slot 5, and the frame is drawn over
			// it.
			g.DrawImage(img[2],new Rectangle(API.x[5], API.xx[5], API.y[5] ,API.yy[5]),0,0,img[2].Width ,img[2].Height,GraphicsUnit.Pixel,API.m_mattr);
			g.DrawImage(img[1],new Rectangle(0, 0, img[1].Width ,img[1].Height),0,0,img[1].Width ,img[1].Height,GraphicsUnit.Pixel,API.m_mattr);			
		}
		
	g.Dispose(); BG.Invalidate();	
	}
	

	/// <summary>
	/// XYTopology regions: 1 applies, 2 closes, 3 shows the skin tab and 4 shows the wallpaper tab.
	/// </summary>
	private void BG_MouseDown(object sender, MouseEventArgs e)
	{
		if(API.XYTopology(e.X, e.Y, 1) == true)
		{
   		         // Apply. This writes the skin choice to the user's desktop.conf and the wallpaper
   		         // into the skin's own .conf. A new skin whose wallpapers were not shown keeps its own.
   		         if(wallpaperName == ""){wallpaperName = API.ReadFromINI(API.AppPath + "art\\" + skinName + ".conf", "home").Replace("bg\\","");}
   		         API.SaveToINI(API.HomeDir + "desktop.conf", "Skin=" + skinName + ".conf");
                         API.SaveToINI(API.AppPath + "art\\" + skinName + ".conf", "home=bg\\" + wallpaperName);
		         // The bar entry is the last five characters of the wallpaper name, for example
		         // "lake1.png" gives "1.png". Listed wallpapers are longer than five characters.
		         API.SaveToINI(API.AppPath + "art\\" + skinName + ".conf", "bar=bg\\" + wallpaperName.Substring(wallpaperName.Length - 5,5));
                         // Sets Text to "o," and hands focus back to the parent.
                         Text = "o,"; this.Parent.Focus();
		}else if(API.XYTopology(e.X, e.Y, 2) == true){this.Parent.Dispose();
		}else if(API.XYTopology(e.X, e.Y, 3) == true){TAB = 1; DrawBG();
		}else if(API.XYTopology(e.X, e.Y, 4) == true){TAB = 2; DrawBG(); 
		}
	}
		
    }
}
