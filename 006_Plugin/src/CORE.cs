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
	public static string StreamWriter;
	public static Font[] FontSize = new Font[5];
	public static int _X;
	public static int _Y;
	public static int _i;
	public static int _z;
	public static string _txt;
	
	public static bool _bool;
	public static SolidBrush C_Black = new SolidBrush(Color.Black);
	public static SolidBrush C_White = new SolidBrush(Color.White);
	
	public static string[] StreamReader = new string[1];
	public static ImageAttributes m_mattr = new ImageAttributes();
	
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
			if (StreamReader[0] == sFile)
			{
				// Si le FICHIER et DEJA LU ON ETRANGLE LA LECTURE ET EXTRAIT LA VALEUR
				int StreamReaderMaxLength = StreamReader.Length;
				// The loop runs to Length inclusive, so a key that is not cached ends in an
				// out-of-range exception, which the catch below swallows before the file is read
				// again from disk.
				for (i = 1; i <= StreamReaderMaxLength; i++)
					if (StreamReader[i].Substring(0, StreamReader[i].IndexOf("=")).Equals(Value))
					{
						// Replace removes every occurrence of "key=" in the line, not just the
						// leading one, so a value that itself contains "key=" comes back altered.
						return StreamReader[i].Replace(Value + "=", "");
					}
			}
			else
			{
				// Shrinking to one slot while keeping slot 0 resets the cache before it is
				// refilled for the new file.
				StreamReader = (string[]) Microsoft.VisualBasic.CompilerServices.Utils.CopyArray(StreamReader, new string[1]);
				StreamReader[0] = sFile; // IDENTIFi LE FICHIER COMME DEJA LU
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
					StreamReader = (string[]) Microsoft.VisualBasic.CompilerServices.Utils.CopyArray(StreamReader, new string[i + 1]);
	                StreamReader[i] = String.Concat(StreamReader[i], OneLine);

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
