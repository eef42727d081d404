/*
 * Shared static helpers for the viewer. INIT resolves the application directory, picks fonts by
 * screen width and loads user paths. ReadXY then loads fonts and numbered rectangles from a
 * key=value config into the parallel x, xx, y and yy arrays, which XYTopology tests points
 * against. ReadFromINI and SaveToINI read and rewrite key=value lines, and WriteLog appends to a
 * log file. INIT has to run before the other methods because every path is built on AppPath.
 */
using System;
using System.IO;
using System.Windows.Forms;
using System.Reflection;
using System.Text;
using System.Drawing;
using System.Drawing.Imaging;
internal class CORE
{
    public static string AppPath;
    public static string ImgPath;
    public static string ArtPath;
    public static string HomeDir;

    /// <summary>
    /// Holds two fonts after INIT; ReadXY replaces the array with five slots when it is given a
    /// plain name.
    /// </summary>
    public static Font[] FontSize = new Font[2];
    public static SolidBrush C_Black = new SolidBrush(Color.Black);
    private static char[] dchar1 = { ',', ':' };
    private static char[] dchar2 = { ':' };
    /// <summary>
    /// x, xx, y and yy are parallel: slot n holds the left, right, top and bottom of rectangle n,
    /// filled by ReadXY from key xyn.
    /// </summary>
    public static int[] x;
    public static int[] y;
    public static int[] xx;
    public static int[] yy;
    /// <summary>
    /// Slot 0 names the file the cache belongs to; later slots are compared as key=value lines.
    /// </summary>
    public static string[] IniCache = new string[1];
    /// <summary>
    /// Pending ':'-separated key=value entries that SaveToINI writes when called with an empty
    /// Value, and then clears.
    /// </summary>
    public static string IniValues;

    public static int _X;
    public static int _Y;
    /// <summary>
    /// _i and _z are the loop and flag state of SaveToINI, shared by every caller.
    /// </summary>
    public static int _i;
    public static int _z;
    public static string _txt;
    public static ImageAttributes m_mattr = new ImageAttributes();

    public static void INIT()
    {
        AppPath = Path.GetDirectoryName(Assembly.GetExecutingAssembly().GetName().CodeBase);
        // Drops the last three characters; the paths below are built by appending straight onto
        // AppPath, so it must end in a separator.
        AppPath = AppPath.Substring(0, AppPath.Length - 3);

        // Screens wider than 479 pixels get smaller point sizes (5 and 6) than narrower ones (9
        // and 8).
        if (Screen.PrimaryScreen.Bounds.Width >479 )
        {
            FontSize[0] = new Font("Arial", 5, FontStyle.Regular);
            FontSize[1] = new Font("Arial", 6, FontStyle.Bold);
        }
        else
        {
            FontSize[0] = new Font("Arial", 9, FontStyle.Regular);
            FontSize[1] = new Font("Arial", 8, FontStyle.Bold);
        }
        try
        {
            // The user file gives _txt, HomeDir and ArtPath on its first three lines; if it cannot
            // be read the error is swallowed and the fields keep their previous values.
            StreamReader Str = File.OpenText(AppPath + "tmp\\user");
            _txt = Str.ReadLine();
            HomeDir = Str.ReadLine();
            ArtPath = Str.ReadLine();
            Str.Close();
        }
        catch { }
        // Low and high key are the same colour, so only pixels of exactly that colour become
        // transparent wherever m_mattr is used.
        m_mattr.SetColorKey(Color.FromArgb(255,0,206), Color.FromArgb(255,0,206));
    }

    public static void ReadXY(string app)
    {
        int i;
        // A plain name maps to usr\name\ for images and usr\name.conf for settings; a value
        // containing a backslash is used as the config path unchanged and keeps the current fonts.
        if (app.IndexOf("\\") == -1)
        {
            ImgPath = AppPath + "usr\\" + app + "\\";
            app = AppPath + "usr\\" + app + ".conf";

            FontSize = new Font[5];

            for (i = 0; i <= 4; i++)
            {
                try
                {
                    // Each fontN value is name,size,style split on ',' or ':'; a missing or
                    // malformed entry leaves that slot null.
                    string[] f = ReadFromINI(app, "font" + i).Split(dchar1);
                    FontSize[i] = new Font(f[0], float.Parse(f[1]), GetFontStyle(int.Parse(f[2])));
                }
                catch { }
            }
        }

        if (File.Exists(app))
        {
            StreamReader Str = new StreamReader(new FileInfo(app).FullName);
            int n = 0;

            // Counts every line, font lines included, so the arrays get one slot per line and
            // slots without an xy key stay zero.
            while (!Str.EndOfStream)
            {
                Str.ReadLine();
                n++;
            }
            Str.Close();

            x = new int[n];
            xx = new int[n];
            y = new int[n];
            yy = new int[n];

            for (i = 0; i <= n - 1; i++)
            {
                try
                {
                    // Zeroing first means a missing or bad xyN entry gives an empty rectangle; for
                    // example xy2=10,50,20,60 gives x 10 to 50 and y 20 to 60.
                    x[i] = 0;
                    xx[i] = 0;
                    y[i] = 0;
                    yy[i] = 0;
                    string[] f = ReadFromINI(app, "xy" + i).Split(dchar1);
                    x[i] = int.Parse(f[0]);
                    xx[i] = int.Parse(f[1]);
                    y[i] = int.Parse(f[2]);
                    yy[i] = int.Parse(f[3]);
                }
                catch { }
            }
        }
    }

    /// <summary>
    /// Returns the text after "key=" for the given key, or an empty string when no line matches; if
    /// the key appears more than once the last line wins.
    /// </summary>
    public static string ReadFromINI(string sFile, string Value)
    {
        string RValue = "";
        int i;

        // try to get value from RAM
        try
        {
            if (IniCache[0] == sFile)
            {
                for (i = 1; i <= IniCache.Length; i++)
                {
                    if (IniCache[i].Substring(0, IniCache[i].IndexOf("=")) == Value)
                        return (IniCache[i].Replace(Value + "=", ""));
                }
            }
            else // new file, so replace RAM file and read values
                IniCache[0] = sFile;
        }
        catch { }

        // get value from file
        StreamReader sr;
        // Opened outside the try, so a missing file throws to the caller.
        sr = File.OpenText(sFile);
        try
        {
            string A;
            i = 1;
            while (sr.Peek() != -1)
            {
                A = sr.ReadLine();
                try
                {
                    // A line without '=' makes Substring throw and is skipped.
                    if (A.Substring(0, A.IndexOf("=")) == Value)
                        RValue = A.Replace(Value + "=", "");
                }
                catch { }
                IniCache = new string[i];
                i++;
            }
            sr.Close();
        }
        catch
        {

            sr.Close();
        }
        return RValue;
    }

    /// <summary>
    /// Value holds ':'-separated key=value entries. For an existing file, each line whose key
    /// matches an entry is replaced in a .tmp copy, which then takes the file's place; keys not
    /// already in the file are not added. Example: a=1:b=2 applied to lines a=0 and c=3 gives a=1
    /// and c=3.
    /// </summary>
    public static void SaveToINI(string File, string Value)
    {
        string[] StreamValue;
        if (Value == "")
            StreamValue = IniValues.Split(dchar2);
        else
            StreamValue = Value.Split(dchar2);

        if (System.IO.File.Exists(File))
        {
            StreamReader Str = null;
            StreamWriter Stw = null;
            try
            {
                Str = System.IO.File.OpenText(File);
                Stw = System.IO.File.CreateText(File + ".tmp");

                string A;
                while (Str.Peek() != -1)
                {
                    A = Str.ReadLine();
                    if (A != null)
                        for (_i = 0; _i <= StreamValue.Length - 1; _i++)
                        {
                            // A file line or entry without '=' throws here and lands in the catch,
                            // which discards the .tmp copy.
                            if (A.Substring(0, A.IndexOf("=")) == StreamValue[_i].Substring(0, StreamValue[_i].IndexOf("=")))
                            {
                                Stw.WriteLine(StreamValue[_i]);
                                _z = 0;
                                break;
                            }
                            _z = 1;
                        }
                    // _z is 1 only when no entry matched, so the original line is copied through.
                    if (_z == 1)
                        Stw.WriteLine(A);
                }
                Str.Close();
                Stw.Close();

                System.IO.File.Delete(File);
                System.IO.File.Move(File + ".tmp", File);
            }
            catch
            {
                if (Str != null) Str.Close();
                if (Stw != null) Stw.Close();
                System.IO.File.Delete(File + ".tmp");
            }
        }
        else
        {
            // A new file simply gets each entry on its own line.
            StreamWriter Stw = System.IO.File.CreateText(File);
            for (_i = 0; _i <= StreamValue.Length - 1; _i++)
                Stw.WriteLine(StreamValue[_i]);
            Stw.Close();
        }
        IniValues = "";
    }

    /// <summary>
    /// Builds size letters from A to Z: 26 times a value in [0,1) plus 65, floored, falls in
    /// 65..90.
    /// </summary>
    public string RandomString(int size, bool lowerCase)
    {
        StringBuilder builder = new StringBuilder();
        Random random = new Random();
        char ch;
        for (int i = 0; i < size; i++)
        {
            ch = System.Convert.ToChar(System.Convert.ToInt32(Math.Floor(26 * random.NextDouble() + 65)));
            builder.Append(ch);
        }
        if (lowerCase)
            return builder.ToString().ToLower();
        return builder.ToString();
    }

    public static void WriteLog(string _t)
    {
        try
        {
            StreamWriter stw = File.AppendText(AppPath + "var\\app.log");
            // WriteLine already ends the line, so the extra '\n' leaves a blank line after each
            // entry.
            stw.WriteLine(_t + '\n');
            stw.Close();
        }
        catch { }
    }

    private static FontStyle GetFontStyle(int p)
    {
        if (p == 1) return FontStyle.Bold;
        return FontStyle.Regular;
    }

    /// <summary>
    /// Strict comparisons exclude the edges: for a rectangle spanning x 10 to 50, a point at x 10
    /// is outside.
    /// </summary>
    public static bool XYTopology(int x, int y, int n)
    {
        if (x > CORE.x[n] && x < xx[n] && y > CORE.y[n] && y < yy[n])
            return true;

        return false;
    }
}
