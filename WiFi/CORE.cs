using System;
using System.IO;
using System.Text;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO.Compression;
using System.Windows.Forms;
using Microsoft.VisualBasic.CompilerServices;

internal static class CORE
{
	public static string AppPath;
	public static string ImgPath;
	public static string ARTPath;
	public static string HomeDir;
	public static string TMPVar;
	
	public static string[] x;
	public static string[] y;
	public static string[] xx;
	public static string[] yy;
	public static string IniValues;
	public static Font[] FontSize = new Font[5];
	public static int _X;
	public static int _Y;
	public static int _i;
	public static int _z;
	public static string _txt;
	
	public static bool _bool;
	public static SolidBrush C_Black = new SolidBrush(Color.Black);
	public static SolidBrush C_White = new SolidBrush(Color.White);
	
	public static string[] IniCache = new string[1];
	public static ImageAttributes m_mattr = new ImageAttributes();
	
	public static void INIT()
	{
		// The body runs only once; after AppPath is set, later calls do nothing.
		if (AppPath == null)
		{
			AppPath = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().GetName().CodeBase);
			AppPath = AppPath.Substring(0, AppPath.Length - 3);

			if (Screen.PrimaryScreen.Bounds.Width > 479)
			{
				FontSize[0] = new Font("Arial", 5, FontStyle.Regular);
				FontSize[1] = new Font("Arial", 6, FontStyle.Bold);
			}
			else
			{
				FontSize[0] = new Font("Arial", 9, FontStyle.Regular);
				FontSize[1] = new Font("Arial", 8, FontStyle.Bold);
			}

			// tmp\user lists, one a line, TMPVar, HomeDir and ARTPath; without it they stay unset.
			try
			{
				System.IO.StreamReader f = File.OpenText(AppPath + "tmp\\user");
				TMPVar = f.ReadLine();
				HomeDir = f.ReadLine();
				ARTPath = f.ReadLine();
				f.Close();
			}
			catch (Exception)
			{
			}

			m_mattr.SetColorKey(Color.FromArgb(255, 0, 206), Color.FromArgb(255, 0, 206));
		}
	}

	public static void ReadXY(string app, int ixy)
	{
		int i;
		string key;
		string[] myActions;

		// A name containing a backslash is used as a path as it stands, and no fonts are loaded.
		if (app.IndexOf("\\") == -1)
		{
			ImgPath = AppPath + "usr\\" + app + "\\";
			app = AppPath + "usr\\" + app + ".conf";

			for (i = 0; i <= 4; i++)
			{
				// Each fontN is "name,size,style", e.g. "Arial,9,1" gives Arial 9 pt Bold.
				try
				{
					key = "font" + i;
					myActions = ReadFromINI(ref app, ref key).Split(',');
					FontSize[i] = new Font(myActions[0], Conversions.ToInteger(myActions[1]), (FontStyle) Conversions.ToInteger(myActions[2]));
				}
				catch (Exception)
				{
				}
			}
		}

		if (File.Exists(app))
		{
			// ixy + 1 entries per array: ixy = 1 reads xy0 and xy1.
			x = (string[]) Utils.CopyArray(x, new string[ixy + 1]);
			xx = (string[]) Utils.CopyArray(xx, new string[ixy + 1]);
			y = (string[]) Utils.CopyArray(y, new string[ixy + 1]);
			yy = (string[]) Utils.CopyArray(yy, new string[ixy + 1]);

			for (i = 0; i <= ixy; i++)
			{
				x[i] = "0";
				xx[i] = "0";
				y[i] = "0";
				yy[i] = "0";

				// Each xyN is "x,xx,y,yy", which XYTopology uses as left, right, top and bottom.
				try
				{
					key = "xy" + i;
					myActions = ReadFromINI(ref app, ref key).Split(',');
					x[i] = myActions[0];
					xx[i] = myActions[1];
					y[i] = myActions[2];
					yy[i] = myActions[3];
				}
				catch (Exception)
				{
				}
			}
		}
	}

	// **********************************************************************
	// LECTURE D'UN FICH.INI OU AUTRE
	// **********************************************************************
	public static string ReadFromINI(ref string sFile, ref string Value)
	{
		int i;
		string OneLine;
		string @return;
		try
		{
			// The cache holds one file at a time: slot 0 is the file name and slots 1 onward are
			// its raw lines, so asking for a different file discards the previous cache.
			if (IniCache[0] == sFile)
			{
				// Si le FICHIER et DEJA LU ON ETRANGLE LA LECTURE ET EXTRAIT LA VALEUR
				// The loop runs to Length inclusive, so a key that is not cached ends in an
				// out-of-range exception, which the catch below swallows before the file is read
				// again from disk.
				for (i = 1; i <= IniCache.Length; i++)
					if (IniCache[i].Substring(0, IniCache[i].IndexOf("=")).Equals(Value))
					{
						// Replace removes every occurrence of "key=" in the line, not just the
						// leading one, so a value that itself contains "key=" comes back altered.
						return IniCache[i].Replace(Value + "=", "");
					}
			}
			else
			{
				// Shrinking to one slot while keeping slot 0 resets the cache before it is
				// refilled for the new file.
				IniCache = (string[]) Microsoft.VisualBasic.CompilerServices.Utils.CopyArray(IniCache, new string[1]);
				IniCache[0] = sFile; // IDENTIFi LE FICHIER COMME DEJA LU
			}
		}
		catch (Exception)
		{
		}

		// An empty string is returned when the key is not found; a missing file throws out of this
		// method instead.
		@return = "";

        using (System.IO.StreamReader sr = File.OpenText(sFile))
		{
			try
			{
				i = 1;
				// STOCKE DANS UN TABLEAU CONTENANT T TOUS LES PARAMETRES
				while (sr.Peek() != -1)
				{
					OneLine = sr.ReadLine();

					try
					{
						// A line with no "=" makes Substring throw; it is skipped for matching but
						// still cached. When a key appears more than once, the last line wins.
						if (OneLine.Substring(0, OneLine.IndexOf("=")).Equals(Value)) // EXTRAIT UNIQUEMENT LA VALEUR RECHERCHEE 
							@return = OneLine.Replace(Value + "=", "");
					}
					catch (Exception)
					{
					}

					// The array grows by one slot per line, so after reading N lines it holds N+1
					// entries with the file name in slot 0.
					IniCache = (string[]) Microsoft.VisualBasic.CompilerServices.Utils.CopyArray(IniCache, new string[i + 1]);
	                IniCache[i] = OneLine;

					i++;
				}
			}
			catch (Exception ex)
			{
				MessageBox.Show("READ " + sFile + ":" + ex.Message);
			}
        }
		// ON RENVOIE LA VALEUR RECHERCHEE
		return @return;
	}
	// **********************************************************************
	// GENERATION AUTO D'UN IDENTIFIANT RANDOM.
	public static string RandomString(int size, bool lowerCase)
	{
		StringBuilder builder = new StringBuilder();
		char ch;
		int i;
		// A new Random is seeded from the clock, so two calls made in quick succession can return
		// the same string.
		Random random = new Random();
		for (i = 0; i < size; i++)
		{
			// The values fall in 65..90, which is "A".."Z"; for example NextDouble 0.5 gives
			// floor(78.0) = 78, "N".
			ch = Convert.ToChar(Convert.ToInt32(Math.Floor((26.0 * random.NextDouble() + 65.0))));
			builder.Append(ch);
		}
		if (lowerCase)
			return builder.ToString().ToLower();
		return builder.ToString();
	}
	// ** SYSTEM *************************************
	// ECRIT UN TXT POUR GENERER UN LOG (DEBUG)
	public static void WriteLog(string _t)
	{
        System.IO.StreamWriter w = null;

		try
		{

            // Logging failures are ignored so that debug output never breaks the caller.
            w = File.AppendText(AppPath + "var\\app.log");
            w.WriteLine(_t + "\r\n");
            w.Close();

        }

		catch (Exception)
		{
		}
	}

    public static bool XYTopology(ref int x, ref int y, ref int n)
	{
		// The bounds are strict on both sides, so a point lying exactly on an edge of rectangle n
		// is outside it.
		if (x > Conversions.ToDouble(CORE.x[n]) & x < Conversions.ToDouble(xx[n]) & (y > Conversions.ToDouble(CORE.y[n]) & y < Conversions.ToDouble(yy[n])))
			return true;
		else
			return false;
	}
}
