// Stand-in for ComponentAce's ZipForge.NET: only the members the extractor (IPKZ/IPKZ.cs)
// uses, handing the real work on to System.IO.Compression. Paths are built as the device builds
// them (BaseDir + StoredPath + "\" + FileName); the device stand-in maps them onto this machine.
using System;
using System.IO;
using System.IO.Compression;
using System.Text;
using System.Text.RegularExpressions;
using ComponentAce.Compression.Archiver;

namespace ComponentAce.Compression.Archiver
{
    public enum CompressionLevel { clDefault }

    public enum SpanningMode { smNone }

    public enum Zip64Mode { Enabled }

    /// <summary>One stored file: the folder it is stored under (backslashes, no trailing one; "" at
    /// the top) and its name.</summary>
    public class ArchiveItem
    {
        public string StoredPath = "";
        public string FileName = "";
    }
}

namespace ComponentAce.Compression.ZipForge
{
    public class ZipForge : IDisposable
    {
        // Settings the extractor sets; System.IO.Compression needs none of them.
        public bool Active { get; set; }
        public Archiver.CompressionLevel CompressionLevel { get; set; }
        public byte CompressionMode { get; set; }
        public bool ExtractCorruptedFiles { get; set; }
        public bool InMemory { get; set; }
        public bool OpenCorruptedArchives { get; set; }
        public string SFXStub { get; set; }
        public SpanningMode SpanningMode { get; set; }
        public string TempDir { get; set; }
        public bool UnicodeFilenames { get; set; }
        public Zip64Mode Zip64Mode { get; set; }
        /// <summary>Kept but not used: System.IO.Compression reads no encrypted archive.</summary>
        public string Password { get; set; }

        public string FileName { get; set; }
        /// <summary>The folder files are extracted under.</summary>
        public string BaseDir { get; set; }
        /// <summary>The archive comment ("" when there is none); read by OpenArchive.</summary>
        public string Comment { get; private set; }

        private ZipArchive archive;
        private Regex findMask;
        private int findNext;

        public void OpenArchive(FileMode mode)
        {
            archive = new ZipArchive(new FileStream(FileName, mode, FileAccess.Read), ZipArchiveMode.Read, false, Encoding.UTF8);
            Comment = ReadComment(FileName);
        }

        public bool FindFirst(string mask, ref ArchiveItem item)
        {
            findMask = Mask(mask);
            findNext = 0;
            return FindNext(ref item);
        }

        public bool FindNext(ref ArchiveItem item)
        {
            while (findNext < archive.Entries.Count)
            {
                ArchiveItem found = Item(archive.Entries[findNext++]);
                if (found != null && findMask.IsMatch(found.FileName))
                {
                    item = found;
                    return true;
                }
            }
            return false;
        }

        public void ExtractFiles(string mask)
        {
            Regex match = Mask(mask);
            foreach (ZipArchiveEntry entry in archive.Entries)
            {
                ArchiveItem item = Item(entry);
                if (item == null || !match.IsMatch(item.FileName))
                {
                    continue;
                }
                string dir = BaseDir + item.StoredPath;
                Directory.CreateDirectory(dir);
                using (Stream from = entry.Open())
                using (Stream to = new FileStream(dir + "\\" + item.FileName, FileMode.Create))
                {
                    from.CopyTo(to);
                }
            }
        }

        public void CloseArchive()
        {
            if (archive != null)
            {
                archive.Dispose();
                archive = null;
            }
        }

        public void Dispose()
        {
            CloseArchive();
        }

        /// <summary>A file entry as the device lists it; null for a folder entry.</summary>
        private static ArchiveItem Item(ZipArchiveEntry entry)
        {
            string path = entry.FullName.Replace('/', '\\');
            if (path.EndsWith("\\"))
            {
                return null;
            }
            int cut = path.LastIndexOf('\\');
            ArchiveItem item = new ArchiveItem();
            item.StoredPath = cut < 0 ? "" : path.Substring(0, cut);
            item.FileName = path.Substring(cut + 1);
            return item;
        }

        /// <summary>A file mask as the device reads it: * and ?, and *.* for every name.</summary>
        private static Regex Mask(string mask)
        {
            if (mask == "*.*")
            {
                mask = "*";
            }
            return new Regex("^" + Regex.Escape(mask).Replace(@"\*", ".*").Replace(@"\?", ".") + "$", RegexOptions.IgnoreCase);
        }

        /// <summary>The comment in the end-of-central-directory record (System.IO.Compression on
        /// net48 does not expose it).</summary>
        private static string ReadComment(string file)
        {
            byte[] tail;
            using (FileStream fs = new FileStream(file, FileMode.Open, FileAccess.Read))
            {
                int n = (int)Math.Min(fs.Length, 22 + 0xFFFF);
                tail = new byte[n];
                fs.Seek(-n, SeekOrigin.End);
                fs.Read(tail, 0, n);
            }
            for (int i = tail.Length - 22; i >= 0; i--)
            {
                if (BitConverter.ToUInt32(tail, i) == 0x06054b50)
                {
                    int length = BitConverter.ToUInt16(tail, i + 20);
                    if (i + 22 + length <= tail.Length)
                    {
                        return Encoding.UTF8.GetString(tail, i + 22, length);
                    }
                }
            }
            return "";
        }
    }
}
