/*
 * Shows a task list: TaskMan picks a size from the screen width and hosts a TProcess of the same
 * size. TProcess draws the names of running processes into a bitmap once at construction, and
 * every paint just copies that bitmap.
 */
using OpenNETCF;
using System.Drawing;
using System.Windows.Forms;
using System.Net.Sockets;
namespace Plugin.Settings
{
    public class TaskMan : Control
    {
      
        TProcess pr;
        public TaskMan()
        {
            API.INIT();

            // Screens wider than 479 pixels get a 280 by 350 panel, and narrower ones get 150 by
            // 200.
            if (Screen.PrimaryScreen.Bounds.Width > 479)
            {
                Width = 280;
                Height = 350;
            }
            else
            {
                Width = 150;
                Height = 200;
            }

            Name = "Task Manager";

            base.Text = this.Width + "," + this.Height + ",20,50,1,0,0,0,1,,";

            pr = new TProcess(this.Width,this.Height);

            this.Controls.Add(pr);
           
        }
        
    }
}
public class TProcess : Control
{
    Image[] Im = new Image[1];
    public TProcess(int w, int h)
    {
        Width = w;
        Height = h;

        Im[0] = GetBitmap1();
        Paint += new PaintEventHandler(M_Paint);

    }
    /// <summary>
    /// Each process gets a 20-pixel row on a white bitmap, counted with the shared API._i. Rows
    /// past the bottom are clipped: at height 200 only rows 0 to 9 are visible. If listing fails,
    /// the catch leaves whatever rows were already drawn.
    /// </summary>
    private Image GetBitmap1()
    {
        Bitmap bmp1 = new Bitmap(Width, Height);
        Graphics g = Graphics.FromImage(bmp1);
        g.FillRectangle(new SolidBrush(Color.White), 0, 0, bmp1.Width, bmp1.Height);
        try
        {
            OpenNETCF.ToolHelp.ProcessEntry[] procs = OpenNETCF.ToolHelp.ProcessEntry.GetProcesses();
            API._i = 0;
            foreach (OpenNETCF.ToolHelp.ProcessEntry proc in procs)
            {
                g.DrawString(proc.ExeFile, API.FontSize[0], API.C_Black, 10, API._i * 20);
                API._i++;
            }
        }
        catch
        {

        }
        g.Dispose();

        return bmp1;
    }
    private void M_Paint(object sender, PaintEventArgs e)
    {

        e.Graphics.DrawImage(Im[0], 0, 0);
    }
}
