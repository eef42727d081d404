/*
 * Installs the WiFi package by unpacking resources embedded in this assembly into a directory tree
 * rooted one level above the program's folder. `CheckResolution` must run first, because it sets
 * `AppPath`, picks the VGA or QVGA resource set and opens the `.install` log. Each `SaveEResource`
 * call then writes a file and appends its path to that log. Menu entries and icons are copied into
 * every skeleton menu, user home and art folder. `Remove` runs last: it records the package in the
 * uninstall list and closes the log.
 */
using System;
using System.IO;
using System.Reflection;

public class API
{
    public static string VGA;
    public static string Res;
    public static string ZIPPath;
    public static string AppPath;
    public static StreamWriter objWriter;
    public static void CheckResolution()
    {
        API.AppPath = System.IO.Path.GetDirectoryName(Assembly.GetExecutingAssembly().GetName().CodeBase);
        // Drops the last three characters, so a folder ending in `\bin` becomes its parent with a
        // trailing backslash, and `"bin\\"` can then be appended.
        API.AppPath = API.AppPath.Substring(0, API.AppPath.Length - 3);
        // A `bios.vga` marker file selects the VGA resource set; without it the QVGA set is used.
        if (File.Exists(API.AppPath + "bin\\bios.vga"))
        {
            API.VGA = "VGA";
            API.Res = "64";
        }
        else
        {
            API.VGA = "QVGA";
            API.Res = "32";
        }
        try
        {
            // Opens `bin\WiFi.install` for appending. If this fails, `objWriter` stays null, and
            // every later log write throws inside its caller's empty catch.
            API.objWriter = System.IO.File.AppendText(API.AppPath + "bin\\" + Install.TName + ".install");
        }
        catch
        {
        }
    }
    public static void Remove()
    {
        try
        {
            // Appends the package's `.ipkg` path to the shared uninstall list.
            StreamWriter uninstallWriter = System.IO.File.AppendText(API.AppPath + "bin\\ipkg.uninstall");
            uninstallWriter.WriteLine(API.AppPath + "bin\\" + Install.TName + ".ipkg");
            uninstallWriter.Close();
        }
        catch
        {
        }
        try
        {
            API.objWriter.Close();
        }
        catch
        {
        }
    }
    public static void SaveEResource(string res, string path, int param, string replace)
    {
        try
        {
            // A `param` of 0 creates the target directory first; any other value expects it to
            // exist.
            if (param == 0)
            {
                Directory.CreateDirectory(API.AppPath + path);
            }
            using (System.IO.Stream stream = Assembly.GetExecutingAssembly().GetManifestResourceStream(res))
            {
                if (stream != null)
                {
                    byte[] bytes = new byte[stream.Length];
                    stream.Position = 0;
                    stream.Read(bytes, 0, (int)stream.Length);
                    // Turns the resource name into a file name. For example,
                    // `ipkg.VGA.app.2.6680.png` with replace `.app.2.` becomes `6680.png`, and
                    // `ipkg.VGA.1.gif` loses its prefix at the next step to become `1.gif`.
                    if (replace != "")
                    {
                        res = res.Replace("ipkg." + API.VGA + replace, "");
                        res = res.Replace("ipkg." + replace, "");
                    }
                    res = res.Replace("ipkg." + API.VGA + ".", "");
                    res = res.Replace("ipkg.", "");
                    System.IO.FileStream fs = new System.IO.FileStream(API.AppPath + path + res, System.IO.FileMode.Create);
                    fs.Write(bytes, 0, bytes.Length);
                    fs.Close();
                }
            }
            // Sits outside the null check, so the target path is logged even when no resource by
            // that name exists.
            API.objWriter.WriteLine(API.AppPath + path + res);
        }
        catch
        {
        }
    }
    public void SaveZIP(string res, string path, int param)
    {
        if (param == 0)
        {
            Directory.CreateDirectory(path);
        }
        System.IO.Stream stream = Assembly.GetExecutingAssembly().GetManifestResourceStream(res);

        // The buffer is one byte longer than the resource, and only `bytes.Length - 1` bytes are
        // written. Unlike `SaveEResource`, `path` is used without the `AppPath` prefix and nothing
        // is caught.
        byte[] bytes = new byte[stream.Length + 1];
        stream.Read(bytes, 0, (int)stream.Length);
        res = res.Replace("ipkg." + API.VGA + ".", "");
        res = res.Replace("ipkg.", "");
        System.IO.FileStream fs = new System.IO.FileStream(path + res, System.IO.FileMode.Create);
        fs.Write(bytes, 0, bytes.Length - 1);
        fs.Close();
    }
    public static void SyncMenu(string rs)
    {
        try
        {
            DirectoryInfo id1 = new DirectoryInfo(API.AppPath + @"etc\skel\menu\");
            foreach (DirectoryInfo i in id1.GetDirectories())
            {
                // With replace `.menu.`, nothing matches `ipkg.VGA.WiFi.ln`, so the file is saved
                // as `WiFi.ln` in each skeleton menu's Built-in Apps folder.
                API.SaveEResource("ipkg." + API.VGA + "." + rs, @"etc\skel\menu\" + i.Name + @"\Built-in Apps\", 0, ".menu.");
            }
            // Copies the updated skeleton into root's menu and then into each home folder's menu,
            // adding only files that are missing.
            API.Synconize(API.AppPath + @"etc\skel\menu\", API.AppPath + @"root\menu\");
            id1 = new DirectoryInfo(API.AppPath + @"home\");
            foreach (DirectoryInfo i in id1.GetDirectories())
            {
                API.Synconize(API.AppPath + @"etc\skel\menu\", API.AppPath + @"home\" + i.Name + @"\menu\");
            }
        }
        catch
        {
        }
    }
    public static void SyncResource(String s, String p, String r)
    {
        DirectoryInfo id1 = new DirectoryInfo(API.AppPath + @"art\");
        foreach (DirectoryInfo i in id1.GetDirectories())
        {
            API.SaveEResource(s, @"art\" + i.Name + p, 0, r);
        }
    }
    /// <summary>
    /// Mirrors only the subdirectories of `p1` into `p2`; files directly in `p1` are not copied. An
    /// exception anywhere in the recursion ends the whole pass.
    /// </summary>
    public static void Synconize(String p1, String p2)
    {
        try
        {
            DirectoryInfo id1 = new DirectoryInfo(p1);
            foreach (DirectoryInfo i in id1.GetDirectories())
            {
                Directory.CreateDirectory(p2 + i.Name);

                API.SynconizeDIR(p1, i.Name, p2);
                API.SyncronizeFILE(p1, i.Name, p2);
            }
        }
        catch
        {
        }
    }
    public static void SynconizeDIR(String p1, string d, String p2)
    {
        DirectoryInfo id1 = new DirectoryInfo(p1 + d + @"\");
        foreach (DirectoryInfo i in id1.GetDirectories())
        {
            Directory.CreateDirectory(p2 + d + @"\" + i.Name);

            API.SynconizeDIR(p1, d + @"\" + i.Name, p2);
            API.SyncronizeFILE(p1, d + @"\" + i.Name, p2);
        }
    }
    public static void SyncronizeFILE(String p1, string f, String p2)
    {
        try
        {
            DirectoryInfo id1 = new DirectoryInfo(p1 + f + @"\");
            foreach (FileInfo i in id1.GetFiles())
            {
                // Existing files are never overwritten, so user changes survive a reinstall.
                if (!File.Exists(p2 + f + @"\" + i.Name))
                {
                    File.Copy(p1 + f + @"\" + i.Name, p2 + f + @"\" + i.Name);
                }
            }
        }
        catch
        {
        }
    }
}
public class Install
{
    public static string TName = "WiFi";

    public static void Main()
    {
        API.CheckResolution();
        API.SaveEResource("ipkg.WiFi.sos", @"bin\", 0, "");

        API.SaveEResource("ipkg." + API.VGA + ".WiFi.conf", @"usr\", 0, "");
        API.SaveEResource("ipkg." + API.VGA + ".1.gif", @"usr\WiFi\", 0, "");
        API.SaveEResource("ipkg." + API.VGA + ".2.gif", @"usr\WiFi\", 0, "");
        API.SaveEResource("ipkg." + API.VGA + ".3.gif", @"usr\WiFi\", 0, "");
        API.SaveEResource("ipkg." + API.VGA + ".4.gif", @"usr\WiFi\", 0, "");
        API.SaveEResource("ipkg." + API.VGA + ".5.gif", @"usr\WiFi\", 0, "");

        API.SyncMenu("WiFi.ln");

        // Installs each icon into the matching subfolder of every theme under `art`.
        API.SyncResource("ipkg." + API.VGA + ".app.6680.png", @"\app\", ".app.");
        API.SyncResource("ipkg." + API.VGA + ".app.2.6680.png", @"\app\2\", ".app.2.");

        API.Remove();
    }
}
