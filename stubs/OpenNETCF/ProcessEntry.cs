// Stand-in for OpenNETCF.ToolHelp.ProcessEntry of the outside OpenNETCF library: the running
// processes of this machine, through System.Diagnostics.Process.
using System.Diagnostics;

namespace OpenNETCF.ToolHelp
{
    public class ProcessEntry
    {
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
            Process[] procs = Process.GetProcesses();
            ProcessEntry[] entries = new ProcessEntry[procs.Length];
            for (int i = 0; i < procs.Length; i++)
            {
                entries[i] = new ProcessEntry(procs[i].ProcessName);
            }
            return entries;
        }
    }
}
