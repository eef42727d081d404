using System;
using System.Text;
using System.IO;
using System.Windows.Forms;
using System.Reflection;
using System.Security.Cryptography;
using OpenNETCF;
using System.Diagnostics;
using System.Net.Sockets;
using System.Drawing;

public class API
{
    public static string AppPath;
    public static bool LOGIN = false;
    public static string ArtPath;
    public static string HomeDir;
    public static string WPaper;
    public static string Skin;
    public static System.Drawing.Imaging.ImageAttributes m_mattr = new System.Drawing.Imaging.ImageAttributes();
    public static string USER;
    public static int _i;
    public static int _z;
    public static string _txt;
    public static int _X;
    public static int _Y;
    static public char[] dchar1 = new char[2] { ',', ':' };
    static public char[] dchar2 = new char[1] { ':' };
    public static int[] x;
    public static int[] y;
    public static int[] xx;
    public static int[] yy;
    public static int IconIndex;
    public static string[] IniCache = new string[1];
    public static string IniValues;
    public static System.Drawing.SolidBrush C_Black = new System.Drawing.SolidBrush(Color.Black);
    public static Font[] FontSize;
    public static int LocationX;
    public static int LocationY;
    public static StreamReader tty;
    public static StreamWriter tts;
    public static void INIT()
    {
        // Later calls return at once, because AppPath is already set by the first one.
        if (API.AppPath == null)
        {

            API.AppPath = Path.GetDirectoryName(Assembly.GetExecutingAssembly().GetName().CodeBase);
            // Drops the last three characters of the assembly folder. Every later path is appended
            // straight onto AppPath, so what remains must end with a separator.
            API.AppPath = API.AppPath.Substring(0, API.AppPath.Length - 3);
            API.FontSize = new Font[2];
            if (Screen.PrimaryScreen.Bounds.Width > 479)
            {
                API.FontSize[0] = new Font("Arial", 5, FontStyle.Regular);
                API.FontSize[1] = new Font("Arial", 6, FontStyle.Bold);
            }
            else
            {
                FontSize[0] = new Font("Arial", 9, FontStyle.Regular);
                FontSize[1] = new Font("Arial", 8, FontStyle.Bold);
            }
            try
            {
                // The user file gives user, home folder, art path and wallpaper on its first four
                // lines. If it is missing or short, the fields stay null and the error is
                // swallowed.
                tty = File.OpenText(API.AppPath + "tmp\\user");
                API.USER = tty.ReadLine();
                API.HomeDir = tty.ReadLine();
                API.ArtPath = tty.ReadLine();
                API.WPaper = tty.ReadLine();
                tty.Close();
                // For example, an ArtPath of AppPath + "art\Blue\" gives "Blue\.conf", which the
                // next line turns into "Blue.conf".
                API.Skin = API.ArtPath.Replace(API.AppPath + "art\\", "") + ".conf";
                API.Skin = API.Skin.Replace("\\.conf", ".conf");
            }
            catch { }
            // With equal low and high keys, only that exact colour is made transparent wherever
            // m_mattr is used.
            m_mattr.SetColorKey(Color.FromArgb(255, 0, 206), Color.FromArgb(255, 0, 206));
        }


    }
    public static void ReadXY(string app)
    {
        // The file is read twice: first to count lines so there is one rectangle slot per line,
        // then to parse them.
        tty = new StreamReader(ArtPath + app);
        API._z = 0;
        while (tty.EndOfStream != true)
        {
            tty.ReadLine();
            API._z++;
        }
        tty.Close();
        x = new int[_z];
        xx = new int[_z];
        y = new int[_z];
        yy = new int[_z];
        tty = new StreamReader(ArtPath + app);
        API._i = 0;
        while (API._i <= API._z-1)
        {
            // Zeroed first, so a bad line leaves 0,0,0,0, which XYTopology can never match,
            // because no point is both above and below 0.
            x[API._i] = 0;
            xx[API._i] = 0;
            y[API._i] = 0;
            yy[API._i] = 0;
            try
            {
                // Each line is left:right:top:bottom with colons only, e.g. "10:50:200:240"
                // matches points with 10<X<50 and 200<Y<240.
                string[] split = tty.ReadLine().Split(API.dchar2);
                x[API._i] = int.Parse(split[0]);
                xx[API._i] = int.Parse(split[1]);
                y[API._i] = int.Parse(split[2]);
                yy[API._i] = int.Parse(split[3]);
            }
            catch { }
            API._i++;

        }
        tty.Close();
    }
    public static bool XYTopology(int cx, int cy, int n)
    {
        // The comparisons are strict, so points on an edge fall outside. n must index the loaded
        // arrays.
        if (cx > x[n] && cx < xx[n] && cy > y[n] && cy < yy[n])
        {
            return true;
        }
        else
        {
            return false;
        }
    }
    /// <summary>
    /// Hashes a password
    /// </summary>
    /// <param name="input">String</param>
    /// <returns>String</returns>
    /// 
    public static String HashPassword(string input)
    {
        MD5 md5 = MD5.Create();
        // Encoding.Default makes the hashed bytes depend on the device code page, so non-ASCII
        // passwords hash per that page.
        byte[] hash = md5.ComputeHash(Encoding.Default.GetBytes(input));
        StringBuilder sb = new StringBuilder();
        for (int i = 0; i < hash.Length; i++)
        {
            // Two lowercase hex digits per byte give a 32-character string for the 16-byte MD5
            // hash.
            sb.Append(hash[i].ToString("x2"));
        }
        return sb.ToString();
    }
    public static void Debug(string t)
    {
        MessageBox.Show(t);
    }

    /// <summary>
    /// Returns the text after "key=", or "" when no line has that key. A missing file throws from
    /// OpenText.
    /// </summary>
    public static string ReadFromINI(string sFile, string Value)
    {
        int i = 0;
        try
        {
            if (IniCache[0] == sFile)
            {
                i = 1;
                for (; i <= IniCache.Length; i++)
                {
                    if (IniCache[i].Substring(0, IniCache[i].IndexOf("=")) == Value)
                    {
                        return IniCache[i].Replace(Value + "=", "");
                    }
                }
            }
            else
            {
                IniCache[0] = sFile;
            }
        }
        catch
        {
        }

        StreamReader sr;

        string Results = "", sText = "";

        sr = File.OpenText(sFile);
        try
        {
            i = 1;
            // The loop never stops early, so when a key repeats, its last line wins.
            while (sr.Peek() != -1)
            {
                sText = sr.ReadLine();

                try
                {
                    // A line without '=' makes Substring throw, and that line is skipped.
                    if (sText.Substring(0, sText.IndexOf("=")) == Value)
                    {
                        Results = sText.Replace(Value + "=", "");
                    }
                }
                catch
                {
                }
                IniCache = new string[i];
                i++;
            }
            sr.Close();
        }
        catch
        {
            sr.Close();
        }
        return Results;
    }
    /// <summary>
    /// Value holds key=value pairs joined by ':'. An empty Value uses IniValues instead, which is
    /// cleared on exit.
    /// </summary>
    public static void SaveToINI(string File, string Value)
    {
        string[] split;
        if (Value == "")
        {
            split = IniValues.Split(dchar2);
        }
        else
        {
            split = Value.Split(dchar2);
        }
        string sText;
        StreamReader sr;
        StreamWriter sw;
        // Marks which pairs replaced an existing line, so the rest can be appended after the copy.
        bool[] found = new bool[split.Length];
        if (System.IO.File.Exists(File))
        {
            try
            {
                sr = System.IO.File.OpenText(File);

                sw = System.IO.File.CreateText(File + ".tmp");


                while (sr.Peek() != -1)
                {
                    sText = sr.ReadLine();
                    if (sText != null)
                    {
                        for (API._i = 0; API._i <= split.Length - 1; API._i++)
                        {
                            // Split('=') does not throw on a line without '=', which is compared
                            // as a whole-line key and copied unchanged.
                            if (sText.Split('=')[0] == split[API._i].Split('=')[0])
                            {
                                sw.WriteLine(split[API._i]);
                                found[API._i] = true;
                                // 0 means the line was replaced by a new pair, so the old line is
                                // not copied.
                                API._z = 0;
                                break;
                            }
                            else
                                API._z = 1;
                        }
                    }
                    if (API._z == 1)
                    {
                        sw.WriteLine(sText);
                    }



                }
                // Unlike the ReadXY-style plug-in copy, pairs whose key was not in the file are
                // added at the end.
                for (API._i = 0; API._i <= split.Length - 1; API._i++)
                {
                    if (!found[API._i])
                    {
                        sw.WriteLine(split[API._i]);
                    }
                }
                sr.Close();
                sw.Close();
                // The file is rewritten into .tmp and then swapped in. An exception before the
                // delete leaves the original untouched.
                System.IO.File.Delete(File);
                System.IO.File.Move(File + ".tmp", File);

            }
            catch
            {
                System.IO.File.Delete(File + ".tmp");
            }
        }
        else
        {
            // A new file gets every pair in the order given.
            sw = System.IO.File.CreateText(File);
            for (API._i = 0; API._i <= split.Length - 1; API._i++)
            {
                sw.WriteLine(split[API._i]);
            }
            sw.Close();
        }

        IniValues = "";
    }

    public static string RandomString(int size, bool lowerCase)
    {
        StringBuilder builder = new StringBuilder();
        Random random = new Random();
        char ch;
        for (int i = 0; i < size; i++)
        {
            // 65 + floor(26 × [0,1)) gives 65..90, that is, A to Z.
            ch = Convert.ToChar(Convert.ToInt32(Math.Floor(26 * random.NextDouble() + 65)));
            builder.Append(ch);
        }

        if (lowerCase)
            return builder.ToString().ToLower();

        return builder.ToString();
    }
}
namespace Plugin.Settings
{
    /// <summary>
    /// Placeholder panel that only paints a notice in place of the real power settings.
    /// </summary>
    public class Power : Control
    {
        public Power()
        {
            API.INIT();
            this.Width = 240;
            this.Height = 200;
            this.Name = "Power";

            // Text starts with the panel's width and height, followed by the same fixed
            // comma-separated layout fields the other panels use.
            base.Text = this.Width + "," + this.Height + ",20,50,1,0,0,0,1,,";

            Paint += new PaintEventHandler(M_Paint);
        }
        private void M_Paint(object sender, PaintEventArgs e)
        {
            SolidBrush mybrush = new SolidBrush(Color.Black);
            // The brush and font are created and disposed on every paint.
            Font elFont = new Font("Tahoma", 8, FontStyle.Regular);
            e.Graphics.DrawString("Module not installed", elFont, mybrush, 15, 10);
            mybrush.Dispose(); elFont.Dispose();
        }
    }
}
