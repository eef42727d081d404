///////////////////////////////////////
///
/// FILE USED FOR USER PASSWORD, USERNAME AND HOMEDIR
/// 
/// located: /etc/.passwd
/// 
/// USER NAME: PASSWORD: HOMEDIR
/// 
/// password is stored as MD5 hash code
/// home\user\ - user home directory
/// 

using System;
using System.Drawing;
using System.Windows.Forms;
using System.IO;
using System.Drawing.Imaging;

namespace Plugin.Settings
{
    /// <summary>
    /// Shows one icon per line of etc\.passwd and keeps the selected name in cuser. Clicks delete
    /// an account, open NewAccount for a new account, or open it to edit the selected one.
    /// </summary>
    public class Accounts : Control
    {
        /// <summary>
        /// Filled from index 0 upward by LoadUsers. A passwd line past the seventh hits the
        /// per-line catch, so it gets no icon.
        /// </summary>
        private Controls.Icon1[] ico = new Controls.Icon1[7];
	/// <summary>
	/// Starts as the skin config "user" value. It is changed by icon selection and used by paint,
	/// delete, edit and the auto-login save.
	/// </summary>
	private string cuser;
	public string[][] tmp = new string[7][];
	private Controls.CheckBox ckbox;   

	/// <summary>
	/// The delete and add buttons. M_Paint and Accounts_MouseDown use the same 1.8 and 3.5 width
	/// offsets, so the drawn buttons match the click zones.
	/// </summary>
	private Image[] img = new Image[2];

	
     	public Accounts()
        {
            	API.INIT();

	        this.Name = "User Managment";
	        Rectangle rc = Screen.PrimaryScreen.Bounds;
	        	if(rc.Width > 479){
				Size = new Size(380,220);
		}else{
				Size = new Size(230,140);
		}
		
	        // The layout string gives "-,-" in place of the top and left positions.
	        Text = (Width + "," + Height + "," + "-,-,1,0,0,0,1,,");
	        
		img[0] = new Bitmap(API.ArtPath + "2017.png");
		img[1] = new Bitmap(API.ArtPath + "2018.png");
		
		cuser = API._txt = API.ReadFromINI(API.AppPath + "art\\" + API.Skin, "user");
		// Only the value "1" turns auto-login on; any other value leaves API.LOGIN as it was.
		API._txt = API.ReadFromINI(API.AppPath + "art\\" + API.Skin, "login"); if(API._txt == "1"){API.LOGIN = true;}

		ckbox = new Controls.CheckBox(Color.White,API.LOGIN,"0");
		ckbox.Location = new Point(10,5);
  		this.Controls.Add(ckbox);
		
		ckbox.CheckME += new Controls.CheckBox.Work(ckbox_CheckME);
		
		  Paint += new PaintEventHandler(M_Paint);
 		  MouseDown += new MouseEventHandler(Accounts_MouseDown);
		
		LoadUsers();
    	}

       /// <summary>
       /// Only x is tested. Example: Width 380 and a 20 px button give the delete zone x 345–379
       /// and the add zone x 311–343.
       /// </summary>
       private void Accounts_MouseDown(object sender,MouseEventArgs e)
      {
      	/// DELETE USER
	/// 
	if(e.X > (int)(Width - (img[0].Width * 1.8)) & e.X < Width)
	{
		// The root account and the user who is logged in cannot be deleted.
		if(cuser == "root" | API.USER == cuser){MessageBox.Show("Permission Denied"); return;}
		
		 API._z = 0;
		 // Every line except the selected user's is copied to .passwd.tmp, and that file then
		 // replaces .passwd.
		 API.tty = new StreamReader(API.AppPath + "etc\\.passwd"); API.tts = new StreamWriter(API.AppPath + "etc\\.passwd.tmp");
		
		while (API.tty.Peek() != -1){	
			
			string[] input = API.tty.ReadLine().Split(API.dchar2); 
			
			if(input[0] == cuser)
			{ 
				// Removes the user's home folder recursively before the line is dropped from
				// passwd. A home folder that is missing or cannot be removed does not stop the deletion.
				try {Directory.Delete(API.AppPath + input[2], true); }catch {}
				// Icons showing the deleted name are disposed but stay in the array.
				foreach(Controls.Icon1 i in ico){if(i != null && i.FullText() == cuser){i.Dispose();}}
				API._z = 0;
			}else{API._z = 1;}
			
			// Kept lines are rewritten with only their first three fields.
			if(API._z == 1){API.tts.WriteLine(input[0] + ":" + input[1] + ":" + input[2]);}			
								
		}
		
		 API.tty.Close(); API.tts.Close(); 
	
	 	// Errors while swapping the files are swallowed.
	 	try {File.Delete(API.AppPath + "etc\\.passwd");File.Move(API.AppPath + "etc\\.passwd.tmp",API.AppPath + "etc\\.passwd"); }catch {}
			
      }else if(e.X > (int)(Width - (img[0].Width * 3.5)) & e.X < (int)(Width - (img[0].Width * 1.8)))
        {
	/// NEW USER
	
   		        NewAccount.EditedUser = "";  Text = "x,Settings.NewAccount";this.Parent.Focus();
	
	}

      }



     /// <summary>
     /// Called from M_Paint when NewAccount leaves API._i at 623. It disposes every icon and
     /// rebuilds them from passwd.
     /// </summary>
     public void AddNewIcon() 
	{
		/// Reload users config

		try 
		{
		 	API._i = 0;
		 	// The first empty slot throws, and the catch ends the loop. Slots past it were never
		 	// filled.
		 	while(API._i <= ico.Length - 1)
		 	{
		    			ico[API._i].Dispose(); 
		    			API._i++;
		 	}
		}catch{}


	       LoadUsers();

      }

	private void LoadUsers()
	{

	        API._X = 0;	API._i = 0;

		Rectangle rc = Screen.PrimaryScreen.Bounds;
		
		// _z is both the row height and the right margin, and _Y is the first row's top.
		if(rc.Width > 479){ API._z = 85; API._Y = 50; }else{ API._z = 50; API._Y = 30; }
		
		API.tty = new StreamReader(API.AppPath + "etc\\.passwd");
		
		while (API.tty.Peek() != -1)
		{
		   try
		    {	
		
			tmp[0] = API.tty.ReadLine().Split(API.dchar2); 
		
		        ico[API._i] = new Controls.Icon1(API._i, API.ArtPath + "app\\26.png", tmp[0][0], "", "", 0);
		        
		        //// START ICO CREATION
		        
		            if (API._X > Width - ico[API._i].Width - API._z) {API._X = 10; API._Y = API._Y + API._z;}else if(API._X == 0){API._X = 10;}else if(Screen.PrimaryScreen.Bounds.Width > 479){API._X = API._X + 80;}else{API._X = API._X + 60;}
		
		        ico[API._i].Location = new Point(API._X , API._Y);
		        
		        //// ADD EVENTS
		        ico[API._i].SelectMe += new Controls.Icon1.Work(iconSelect);
                        ico[API._i].b.DoubleClick += new EventHandler(iconClick); 
		
		                // After the loop, API._i holds the number of icons made.
		                this.Controls.Add(ico[API._i]); API._i++;	
		    }catch{}
			        	
		}
        
         API.tty.Close();

	}
	
	private void iconSelect(int o)
    {
         // The name comes from the icon at API.IconIndex, and the repaint shows it in the Auto
         // Login label.
         cuser = ico[API.IconIndex].FullText();
         Invalidate(); 
    }	
	
	
	private void iconClick(object s, EventArgs e)
    {    API._z = 0;
	    API.tty = new StreamReader(new FileInfo(API.AppPath + "etc\\.passwd").FullName);

		while (API.tty.Peek() != -1)
		{	
				
			tmp[API._z] = API.tty.ReadLine().Split(API.dchar2); 
				
			// A match sets EditedUser, so NewAccount opens in edit mode with the name locked.
			if(tmp[API._z][0] == cuser)
			{NewAccount.EditedUser = cuser; Text = "x,Settings.NewAccount"; this.Parent.Focus(); break;}
			
			API._z++;						
		}

 	API.tty.Close(); Invalidate();
    }

	/// <summary>
	/// NewAccount sets API._i to 623 after saving, and the next paint here reloads the icons.
	/// </summary>
	private void M_Paint(object sender,PaintEventArgs e)
    	{
	     	e.Graphics.DrawString("Auto Login [" + cuser.ToUpper() + "]", API.FontSize[1], API.C_Black, 30, 5);

		//// DELETE & ADD USER
		e.Graphics.DrawImage(img[0] ,(int)(Width - (img[0].Width * 1.8)) ,5);
		e.Graphics.DrawImage(img[1] ,(int)(Width - (img[1].Width * 3.5)) ,5);
		
		/// Auto Reload user config
                if(API._i == 623){AddNewIcon();}
        }


	private void ckbox_CheckME(bool val,string name)
	    {
	        if(val == true){API._i = 1; API.LOGIN = true;}else{API._i = 0; API.LOGIN = false;}
		 	// Saves as "login=1:user=name" or "login=0:user=name", pairing the flag with the
		 	// selected user.
		 	API.SaveToINI(API.AppPath + "art\\" + API.Skin, "login="+ API._i + ":user=" + cuser);
	    }
     }
 }
