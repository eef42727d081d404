// Stand-in for OpenNETCF.ToolHelp.ProcessEntry of the outside OpenNETCF library: the device's
// running processes, through toolhelp.dll (the device stand-in, stubs/wince, names them).
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Text;

namespace OpenNETCF.ToolHelp
{
    public class ProcessEntry
    {
        [DllImport("toolhelp.dll")]
        private static extern IntPtr CreateToolhelp32Snapshot(uint flags, uint processid);
        [DllImport("toolhelp.dll")]
        private static extern int CloseToolhelp32Snapshot(IntPtr handle);
        [DllImport("toolhelp.dll")]
        private static extern int Process32First(IntPtr handle, byte[] pe);
        [DllImport("toolhelp.dll")]
        private static extern int Process32Next(IntPtr handle, byte[] pe);

        private const uint TH32CS_SNAPPROCESS = 2;
        // PROCESSENTRY32: its size first, the program's file name (UTF-16, MAX_PATH) at 36.
        private const int Size = 564;
        private const int ExeFileOffset = 36;

        private string exeFile;

        private ProcessEntry(string exeFile)
        {
            this.exeFile = exeFile;
        }

        /// <summary>The file name of the process's program.</summary>
        public string ExeFile
        {
            get { return exeFile; }
        }

        public static ProcessEntry[] GetProcesses()
        {
            List<ProcessEntry> entries = new List<ProcessEntry>();
            IntPtr snapshot = CreateToolhelp32Snapshot(TH32CS_SNAPPROCESS, 0);
            byte[] pe = new byte[Size];
            BitConverter.GetBytes(Size).CopyTo(pe, 0);
            for (int more = Process32First(snapshot, pe); more == 1; more = Process32Next(snapshot, pe))
            {
                string name = Encoding.Unicode.GetString(pe, ExeFileOffset, Size - ExeFileOffset - 8);
                entries.Add(new ProcessEntry(name.Substring(0, name.IndexOf('\0'))));
            }
            CloseToolhelp32Snapshot(snapshot);
            return entries.ToArray();
        }
    }
}
