/*
 * Shows a username and password form, and saves it when the control is clicked. ADDUser creates
 * the home and .trash folders and copies missing files from etc\skel's subfolders. Then it either
 * rewrites the user's passwd line through a temp file (edit mode) or appends a new line. After
 * saving, the click handler sets API._i to 623, which makes Accounts reload its icons, and
 * disposes the parent.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using System.IO;
using System.Drawing.Imaging;
using Microsoft.Win32;
using OpenNETCF.Media;


namespace Plugin.Settings
{
   /// <summary>
   /// Add or edit account dialog. A non-empty static EditedUser puts it in edit mode for that user, with the
   /// name field locked.
   /// </summary>
   public class NewAccount : Control
{
   /// <summary>
   /// The left edge shared by both text boxes, set to 40% of the width. Example: 320 / 2.5 = 128,
   /// so each box is 320 - 128 - 5 = 187 wide.
   /// </summary>
   private int[] clc = new int[1];
   public static string EditedUser = "";
   private TextBox[] TBox = new TextBox[2];


    public NewAccount()
   {
	 API.INIT();
	 this.Name = "Info";
	 BackColor = Color.Silver;
	  Rectangle rc = Screen.PrimaryScreen.Bounds;
	if(rc.Width > 479){
	    Size = new Size(320,120);
	}else{ 
	    Size = new Size(210,80);
	}	

	 Text = (Width + "," + Height + "," + "-,-,1,0,0,0,1,,");
         clc[0] = (int)(Width / 2.5);
  	TBox[0] = new TextBox();
          TBox[0].Location = new Point(clc[0], Height/ 8);
          TBox[0].Font = API.FontSize[1];   
	   // In edit mode the name is fixed, so only the password can change.
	   if(EditedUser != ""){TBox[0].Text = EditedUser; TBox[0].Enabled = false;}
	 TBox[0].Width = Width - clc[0] - 5;
          this.Controls.Add(TBox[0]);
	  
   	TBox[1] = new TextBox();
          TBox[1].Location = new Point(clc[0],Height / 2);
          TBox[1].Font = API.FontSize[1]; 
	 TBox[1].Width = Width - clc[0] - 5;
          this.Controls.Add(TBox[1]);


          Paint += new PaintEventHandler(NewAccount_Paint);
          Click += new EventHandler(NewAccount_Click);
   }

   private void NewAccount_Click(object sender, EventArgs e)
   {
			// A click anywhere on the control saves; 623 is the value Accounts.M_Paint checks
			// before reloading its icons.
			ADDUser();  API._i = 623; this.Parent.Dispose();

   }


   private void NewAccount_Paint(object sender, PaintEventArgs e)
   {
          e.Graphics.DrawString("Username:", API.FontSize[1], API.C_Black, 20, Height/ 8);
    	  e.Graphics.DrawString("Password:", API.FontSize[1], API.C_Black, 20, Height / 2);

   }
///
/// SAVE NEW USER TO PASSWD FILE
///

   private void ADDUser()
   {    
	// The root account, and an account with no name, are never created or rewritten here.
	if(TBox[0].Text == "root" | TBox[0].Text == ""){return;}

 // CreateDirectory does nothing if the folder exists, so editing a user leaves their folders in
 // place.
 Directory.CreateDirectory(API.AppPath + "home\\" + TBox[0].Text);
 Directory.CreateDirectory(API.AppPath + "home\\" + TBox[0].Text + "\\.trash");
     Synconize(API.AppPath + "etc\\skel\\",API.AppPath + "home\\" + TBox[0].Text + "\\");

   StreamReader tty; StreamWriter tts;

	///EDIT USER
   if(TBox[0].Text != "" & EditedUser != "")
   {   
	// Every line is copied to .passwd.tmp, and the line matching the name is replaced with the new
	// hash and home path.
	API._z = 0; tty = File.OpenText(API.AppPath + "etc\\.passwd"); tts = File.CreateText(API.AppPath + "etc\\.passwd.tmp");

	while (tty.Peek() != -1){	
	
		string[] input = tty.ReadLine().Split(API.dchar2); 
		
		if(input[0] == TBox[0].Text)
		{tts.WriteLine(TBox[0].Text + ":" + API.HashPassword(TBox[1].Text) + ":" + "home\\" + TBox[0].Text + "\\"); API._z = 0;
		}else{API._z = 1;}
		
		if(API._z == 1){tts.WriteLine(input[0] + ":" + input[1] + ":" + input[2]);}			
							
	}

        tty.Close(); tts.Close();

    	// The temp file replaces passwd, and any error during the swap is swallowed.
    	try {File.Delete(API.AppPath + "etc\\.passwd");File.Move(API.AppPath + "etc\\.passwd.tmp",API.AppPath + "etc\\.passwd"); }catch {}


   }  else
   {/// ADD USER
   
   // Add appends "name:md5:home\name\". Duplicate names are not checked.
   tts = File.AppendText(API.AppPath + "etc\\.passwd"); 
   // The home path is stored relative to AppPath, which is how Accounts finds it when deleting.
   tts.WriteLine(TBox[0].Text + ":" + API.HashPassword(TBox[1].Text) + ":home\\" + TBox[0].Text + "\\");
   tts.Close();
   
   }
     }
     /// <summary>
     /// Only subfolders of p1 are walked, so files that sit directly in p1 are not copied.
     /// </summary>
     private void Synconize(string p1,string p2){
   
        DirectoryInfo di = new DirectoryInfo(p1);

        foreach (DirectoryInfo dir in di.GetDirectories())
        {
                              Directory.CreateDirectory(p2 +  dir.Name);
                              SynconizeDIR(p1,dir.Name,p2);
                              SyncronizeFILE(p1,dir.Name,p2);
	}
     
     }
     
     /// <summary>
     /// d is the path relative to the skel root. It grows one folder per level of recursion, and
     /// the same path is rebuilt under p2.
     /// </summary>
     private void SynconizeDIR(string p1,string d,string p2){
        DirectoryInfo di = new DirectoryInfo(p1 + d + "\\");
        
        foreach (DirectoryInfo dir in di.GetDirectories())
        {
                              Directory.CreateDirectory(p2 + d + "\\" + dir.Name);
                              SynconizeDIR(p1,d + "\\" + dir.Name,p2);
                              SyncronizeFILE(p1,d + "\\" + dir.Name,p2);
        }
     
     }
     
     private void SyncronizeFILE(string p1,string f,string p2){
     
        DirectoryInfo di = new DirectoryInfo(p1 + f + "\\");
        
        foreach (FileInfo fi in di.GetFiles())
        {
                              // Files already in the home folder are kept, so saving again does
                              // not overwrite the user's copies.
                              if(!File.Exists(p2 + f + "\\" + fi.Name)){ File.Copy(p1 + f + "\\" + fi.Name,p2 + f + "\\" + fi.Name);}
        }
     
     }
}
}
