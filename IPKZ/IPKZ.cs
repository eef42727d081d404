/*
 * Unpacks each .ipkz package in a bin folder next to the program, first deleting the .qvga or .vga
 * variants that do not suit the screen width. ExtractZIP lists each archive's entries in a
 * matching .install file, extracts them, starts the matching .exe, then deletes the package and
 * that .exe.
 */
using System;
using System.Windows.Forms;
using System.IO;
using System.Reflection;
using System.Threading;
public class IPKZ
{
    private static void Main()
    {
        Int32 i = 0;

        System.String dir = Path.GetDirectoryName(Assembly.GetExecutingAssembly().GetName().CodeBase);
        // Drops the last three characters of the program's folder; the result is both the parent
        // of the searched bin folder and the extraction root.
        dir = dir.Substring(0, dir.Length - 3);
        string[] dirs = System.IO.Directory.GetFileSystemEntries(dir + "bin\\", "*.ipkz");

        for (i = 0; i < dirs.Length; i++)
        {
            // Screens wider than 478 pixels lose .qvga packages and narrower ones lose .vga;
            // ".vga" never matches a ".qvga" name because the dot must sit right before the v.
            if (System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width > 478)
            {
                if (dirs[i].IndexOf(".qvga") != -1)
                {
                    File.Delete(dirs[i]);
                    continue;
                }
            }
            else
            {
                if (dirs[i].IndexOf(".vga") != -1)
                {
                    File.Delete(dirs[i]);
                    continue;
                }
            }

            ExtractZIP(dirs[i], dir, "");
        }
    }

    static void ExtractZIP(string p, string e, string pwd)
    {
        ComponentAce.Compression.ZipForge.ZipForge Zip1 = new ComponentAce.Compression.ZipForge.ZipForge();

        Zip1.Active = false;
        Zip1.BaseDir = @"";
        Zip1.CompressionLevel = ComponentAce.Compression.Archiver.CompressionLevel.clDefault;
        Zip1.CompressionMode = 1;
        Zip1.ExtractCorruptedFiles = false;
        Zip1.InMemory = false;
        Zip1.OpenCorruptedArchives = true;
        Zip1.SFXStub = "";
        Zip1.SpanningMode = ComponentAce.Compression.Archiver.SpanningMode.smNone;
        Zip1.TempDir = null;
        Zip1.UnicodeFilenames = true;
        Zip1.Zip64Mode = ComponentAce.Compression.Archiver.Zip64Mode.Enabled;
        Zip1.Password = pwd;
        Zip1.FileName = p;
        Zip1.OpenArchive(System.IO.FileMode.Open);
        // A non-empty archive comment sets the target folder, with each ~ replaced by the
        // extraction root.
        if (Zip1.Comment != "")
        {
            Zip1.BaseDir = Zip1.Comment.Replace("~", e);
        }
        else
        {
            Zip1.BaseDir = e;
        }
        ComponentAce.Compression.Archiver.ArchiveItem item = new ComponentAce.Compression.Archiver.ArchiveItem();
        // The list is closed before extraction, so its entries stay written even if ExtractFiles
        // throws.
        StreamWriter installList = System.IO.File.AppendText(p.Replace(".ipkz", ".install"));

        if (Zip1.FindFirst("*.*", ref item))
        {
            do
            {
                installList.WriteLine(Zip1.BaseDir + item.StoredPath + "\\" + item.FileName);
            }
            while (Zip1.FindNext(ref item));
        }
        installList.Close();

        Zip1.ExtractFiles("*.*");

        Zip1.CloseArchive();

        Zip1.Dispose();

        try
        {
            System.Diagnostics.Process.Start(p.Replace(".ipkz", ".exe"), "");
        }
        catch { }

        try
        {
            File.Delete(p);
        }
        catch { }

        // Retries every 600 ms while the started .exe is locked; a successful delete ends the
        // loop.
        do
        {
            try
            {
                File.Delete(p.Replace(".ipkz", ".exe"));
            }
            catch
            {
                System.Threading.Thread.Sleep(600);
                continue;
            }
            break;
        }
        while (File.Exists(p.Replace(".ipkz", ".exe")));
    }
}
