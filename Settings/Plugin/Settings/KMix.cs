/*
 * Shows a volume slider: a track image inside a PictureBox, with a knob image drawn over it. At
 * construction the knob is placed from the current system volume. Moving the mouse over the track
 * sets one of six volume levels and repaints the knob. A message queue named "control" is watched,
 * and a "Dispose" command addressed to "KMix" or "*" closes the queue and disposes the parent.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using System.MessagingCE;
using System.Text;
using System.Drawing.Imaging;

namespace Plugin.Settings
{
public class KMix : Control
{	
  private PictureBox b;
  private int _Y;
  /// <summary>
  /// Opened in the constructor and read one message at a time in mQue_DataOnQueueChanged.
  /// </summary>
  private DLLMessageQueue mQue;
  private System.Drawing.Image[] Im = new System.Drawing.Image[2];

  public KMix()
  {
 	API.INIT();
	
	Im[0] = new Bitmap(API.ArtPath + "15.png");
	Width = Im[0].Width;
	Height = Im[0].Height;
	// Shorter layout string than the other settings panels: width, height, 0, 0 and the tag KMIX.
	Text = (Width + "," + Height + "," + "0,0,KMIX");
	
	b = new PictureBox();
        b.Image = Im[0];
        b.Size = new Size(Im[0].Width, Im[0].Height);
        this.Controls.Add(b);
	
	Im[1] = new Bitmap(API.ArtPath + "16.png");
	
	b.Paint += new PaintEventHandler(M_Paint);	
	b.MouseMove += new MouseEventHandler(M_MouseMove);		
	
	mQue = new DLLMessageQueue(true, "control", 32, 0);
	mQue.DataOnQueueChanged += new EventHandler(mQue_DataOnQueueChanged);
	
	API._i = OpenNETCF.Media.SystemSound.GetVolume(); 
	// The track height is split into six bands, and each of the six known volume readings puts the
	// knob centre on one band boundary. The last level puts the knob bottom on the track bottom.
	// Example: a 120 px track with a 10 px knob gives _z = 20, so _Y = 15 for the first reading
	// and 110 for the last. A reading that matches none leaves _Y at 0.
	API._z = Im[0].Height / 6;
	if(API._i == -1){_Y = API._z - (Im[1].Height / 2); }
	if(API._i == -858993460){_Y = ((API._z * 2) - (Im[1].Height / 2)); }
	if(API._i == -1717986919){_Y = ((API._z * 3) - (Im[1].Height / 2)); }
	if(API._i == 1717986918){_Y = ((API._z * 4) - (Im[1].Height / 2)); }
	if(API._i == 858993459){_Y = ((API._z * 5) - (Im[1].Height / 2)); }
	if(API._i == 0){_Y = ((API._z * 6) - (Im[1].Height));}
  }  

private void mQue_DataOnQueueChanged(object sender, System.EventArgs e)
{
 try {
 
    System.MessagingCE.Message m =  new System.MessagingCE.Message();
    
	        // A timeout of 0 makes Receive return at once rather than wait.
	        mQue.Receive(m, 0); 
		
		 string str;
		 string[] strSplit;
		
		byte[] DATA = m.MessageBytes;		
		// The message is decoded with the default encoding and split on ':'. The first field is
		// the target ("*" or "KMix") and the second is the command.
		str = System.Text.Encoding.Default.GetString(DATA, 0, DATA.GetLength(0));
		
		strSplit = str.Split(':');
		
		if(strSplit[0] == "*" | strSplit[0] == "KMix"){
		
		    // Kill goes through Invoke so the parent is disposed on the control's own thread.
		    if(strSplit[1] == "Dispose"){mQue.Close(); Invoke(new FormUpdate(Kill));}
		}		

 }catch {} 
}

/// <summary>
/// Disposing the parent also removes this control with it.
/// </summary>
private void Kill(){
  this.Parent.Dispose();
}

 public delegate void FormUpdate();  

    private void M_MouseMove(object sender,MouseEventArgs e)
    {
	_Y=e.Y;
	// The mouse y is divided by 6 to give a step. Steps 0–2 set the first level, 3–5 the second,
	// and so on up to 15–19 for the last. Example: y = 40 gives step 6, the third level. From y =
	// 120 on, no level is set.
	API._i = e.Y / 6;
		
	// The volume only changes while the knob would still fit inside the track.
	if(_Y >= 0 & _Y <= Im[0].Height - Im[1].Height){		
	        if(API._i < 3){OpenNETCF.Media.SystemSound.SetVolume(-1); }
	        if(API._i >= 3 & API._i < 6){OpenNETCF.Media.SystemSound.SetVolume(-858993460); }
	        if(API._i >= 6 & API._i < 9){OpenNETCF.Media.SystemSound.SetVolume(-1717986919); }
	        if(API._i >= 9 & API._i < 12){OpenNETCF.Media.SystemSound.SetVolume(1717986918); }
	        if(API._i >= 12 & API._i < 15){OpenNETCF.Media.SystemSound.SetVolume(858993459); }
	        if(API._i >= 15 & API._i < 20){OpenNETCF.Media.SystemSound.SetVolume(0); }
		
	        b.Invalidate(); 
	}
    }

   private void M_Paint(object sender,PaintEventArgs e)
    {   
		// The knob is centred horizontally at _Y and drawn with the shared image attributes.
		e.Graphics.DrawImage(Im[1],new Rectangle(Width / 2 - (Im[1].Width / 2),_Y,Im[1].Width ,Im[1].Height),0,0,Im[1].Width ,Im[1].Height,GraphicsUnit.Pixel,API.m_mattr);
	}

}
}
