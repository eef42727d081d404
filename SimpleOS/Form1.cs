/*
 * Shows a full-screen splash with a random picture and a timer-driven progress bar, then starts
 * helper programs on a Windows CE device. The constructor first moves package files into the bin
 * folder. If the Compact Framework 2.0 runtime DLL is present, it deletes the paths listed in each
 * *.uninstall manifest and starts ipkz.exe. Otherwise it copies the matching framework CAB to
 * \Temp, runs wceload on it and exits. Each Timer2 tick advances the bar, runs slowly while the
 * ToolHelp snapshot wrapper finds ipkz.exe, and launches programs at fixed bar values; at the
 * maximum it may start bin\kernel.exe and then exits.
 */
namespace SimpleOS
{
    using System;
    using System.ComponentModel;
    using System.Drawing;
    using System.Reflection;
    using System.Runtime.InteropServices;
    using System.Windows.Forms;
    using OpenNETCF.Win32;
    using System.Threading;
    using System.IO;
    using ToolHelp;
    using System.Text;

    // Laid out as the PROCESS_INFORMATION that CreateProcess fills (Mono marshals no class without it).
    [StructLayout(LayoutKind.Sequential)]
    public class ProcessInfo
    {
        /// <summary>
        /// Sequential layout maps these fields by position, so their order must stay as the native
        /// structure expects.
        /// </summary>
        public int Process;
        public int Thread;
        public int ProcessID;
        public int ThreadID;
    }

    public class Form1 : System.Windows.Forms.Form
    {
        /// <summary>
        /// Every call in this file ignores the return value. The ProcessInfo reference is
        /// marshalled as a pointer and receives the new process's handles and IDs. The byte array
        /// only fills the slot before it and is never read back.
        /// </summary>
        [DllImport("coredll.Dll")]
        private static extern int CreateProcess(string strImageName, string strCmdLine, IntPtr pProcessAttributes, IntPtr pThreadAttributes,int bInheritsHandle, int wCreationFlags, IntPtr pEnvironment, IntPtr pCurrentDir, byte[] bArray, ProcessInfo oProc);

        internal System.Windows.Forms.ProgressBar ProgressBar1;
        internal System.Windows.Forms.Timer Timer2;
        internal System.Windows.Forms.PictureBox PictureBox1;
        private RegistryKey registryKey;
        /// <summary>
        /// Both paths end in a backslash: apppath is the bin subfolder and apppath2 is the program
        /// folder.
        /// </summary>
        public string apppath; 
        public string apppath2; 
        /// <summary>
        /// Shared by most launches, so each CreateProcess call overwrites what the previous one
        /// stored.
        /// </summary>
        private ProcessInfo pi = new ProcessInfo();
		/// <summary>
		/// Loop index shared by the constructor's manifest loop and the tick-20 package loop;
		/// InitializeComponent shadows it with a local of the same name.
		/// </summary>
		private int i=0;

        public Form1()
        {
            
			// Together with no border and no control box, this makes the form cover the whole
			// screen.
			WindowState = FormWindowState.Maximized;
            FormBorderStyle = FormBorderStyle.None;
            // Maximizing takes a window manager; where there is none (an X server alone) the form,
            // sized to the screen below, is placed over it all the same.
            StartPosition = FormStartPosition.Manual;
            Location = new Point(0, 0);
			ControlBox = false;
            Menu = null;


            // These must be set before InitializeComponent, which reads apppath to find the splash
            // folder. CodeBase gives the assembly path, and GetDirectoryName strips the file name
            // from it.
            apppath=Path.GetDirectoryName(Assembly.GetExecutingAssembly().GetName().CodeBase)+"\\bin\\";
            apppath2=Path.GetDirectoryName(Assembly.GetExecutingAssembly().GetName().CodeBase)+"\\";

          
			InitializeComponent();


            DirectoryInfo d = new DirectoryInfo(Path.GetDirectoryName(Assembly.GetExecutingAssembly().GetName().CodeBase)+"\\");
            foreach (FileInfo fi in d.GetFiles())
            {
                // IndexOf matches the text anywhere in the name, so "a.ipkg.bak" is moved too, not
                // only files with that extension.
                if (fi.Name.IndexOf(".ipkg") != -1 || fi.Name.IndexOf(".ipkz") != -1)
                {
                    try
                    {
                        // File.Move throws if the target already exists or the file is in use; the
                        // empty catch leaves that file where it is and continues with the rest.
                        File.Move(Path.GetDirectoryName(Assembly.GetExecutingAssembly().GetName().CodeBase) + "\\" + fi.Name, Path.GetDirectoryName(Assembly.GetExecutingAssembly().GetName().CodeBase) + "\\bin\\" + fi.Name);
                    }
                    catch
                    {
                    }
                }
            }
            


            // The runtime's presence is judged only by this fixed DLL path.
            if (File.Exists("\\Windows\\MSCOREE2_0.dll")) 
            {
                string[] files = Directory.GetFileSystemEntries(apppath, "*.uninstall");

                for (i = 0; i < files.Length; i++)
                {

                    // First pass: delete each listed file. myline starts as "_" so the loop runs
                    // at least once. The final ReadLine yields null, which is still passed on, and
                    // its exception is swallowed.
                    FileStream fs = new FileStream(files[i], FileMode.Open, FileAccess.ReadWrite);
                    StreamReader st = new StreamReader(fs);
                    string myline = "_";
                    while (!(myline == null))
                    {
                        myline = st.ReadLine();
                        try
                        {
                            File.Delete(myline);
                        }
                        catch
                        {
                        }
                    }

                    st.Close();
                    fs.Close();

                    // Second pass over the same manifest: delete each listed file's parent folder.
                    // Directory.Delete fails on a non-empty folder, so this runs only after all
                    // files are gone; failures are ignored.
                    fs = new FileStream(files[i], FileMode.Open, FileAccess.ReadWrite);
                    st = new StreamReader(fs);
                    myline = "_";
                    while (!(myline == null))
                    {
                        myline = st.ReadLine();
                        try
                        {
                            Directory.Delete(Path.GetDirectoryName(myline));
                        }
                        catch
                        {
                        }
                    }


                    st.Close();
                    fs.Close();

                    // The manifest is removed only after both passes, so its list stays available
                    // to the second pass.
                    File.Delete(files[i]);
                }


                Thread.Sleep(500);


                // The timer ticks look for this process by name and slow the bar while it runs.
                CreateProcess(apppath + "ipkz.exe", "", IntPtr.Zero, IntPtr.Zero, 0, 0, IntPtr.Zero, IntPtr.Zero, new byte[128], pi);
                Cursor.Current = Cursors.Default;
            }
            else
            {
                
                // Without the runtime, the splash sequence never advances; this branch ends by
                // exiting instead.
                Timer2.Enabled = false;
                
                // A file named "install" in bin makes the form show the Error1 dialog modally and
                // exit rather than set up the runtime.
                if (File.Exists(apppath+"install"))
                {
                    Error1 dlg = new Error1();
                    dlg.ShowDialog();
                    System.Windows.Forms.Application.Exit();
                }
                else
                {
                    

                    // Major version 5 or later picks the wm armv4i CAB, anything lower the ppc
                    // armv4 one. File.Copy throws if the target already exists, so an earlier copy
                    // in \Temp is kept and reused.
                    if (System.Environment.OSVersion.Version.Major >= 5)
                    {
                        try
                        {
                            File.Copy(apppath2 + "cf\\NETCFv2.wm.armv4i.cab", "\\Temp\\NETCFv2.wm.armv4i.cab");
                        }
                        catch
                        {
                        }
                    }
                    else
                    {
                        try
                        {
                            File.Copy(apppath2 + "cf\\NETCFv2.ppc.armv4.cab", "\\Temp\\NETCFv2.ppc.armv4.cab");
                        }
                        catch
                        {
                        }
                    }

                    // Modal, so wceload starts only after this dialog closes.
                    Setup dlg = new Setup();
                    dlg.ShowDialog();



                    if (System.Environment.OSVersion.Version.Major >= 5)
                    {
                        // Each command line matches the CAB chosen above; the flags and their
                        // order differ between the two.
                        CreateProcess("\\Windows\\wceload.exe", "\\Temp\\NETCFv2.wm.armv4i.cab /silent /noui", IntPtr.Zero, IntPtr.Zero, 0, 0, IntPtr.Zero, IntPtr.Zero, new byte[512], new ProcessInfo());
                    }
                    else
                    {
                        CreateProcess("\\Windows\\wceload.exe", "/noaskdest /noui \\Temp\\NETCFv2.ppc.armv4.cab", IntPtr.Zero, IntPtr.Zero, 0, 0, IntPtr.Zero, IntPtr.Zero, new byte[512], new ProcessInfo());
                    }

                    

                    // Exits without waiting for wceload to finish.
                    System.Windows.Forms.Application.Exit(); 
                }
            }

            // Reached after either branch: creates the key under HKLM if absent and sets the
            // string value "1".
            registryKey = Registry.LocalMachine.CreateSubKey("Security\\Policies");
            registryKey.SetValue("Policies", "1"); 
            registryKey.Close();
        }

        protected override void Dispose( bool disposing )
        {
            base.Dispose( disposing );
        }

        /// <summary>
        /// Builds the bar, timer and picture box. The timer starts at 40 ms. The picture is a
        /// random file from bin\splash: Next(i) returns 0 to count-1, and for an empty folder
        /// Next(0) returns 0, so myFiles[0] throws and cat.art is used. The same fallback applies
        /// when a file fails to load as a bitmap. A picture taller than the screen is boxed to the
        /// screen minus 15 and 10 pixels. The form's back colour is the picture's bottom-left
        /// pixel. The progress bar sits 35 pixels above the bottom.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(Form1));
            this.ProgressBar1 = new System.Windows.Forms.ProgressBar();
            this.Timer2 = new System.Windows.Forms.Timer();
            this.PictureBox1 = new System.Windows.Forms.PictureBox();
            
            this.ProgressBar1.Location = new System.Drawing.Point(30, System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height - 35);
            this.ProgressBar1.Size = new System.Drawing.Size(185, 14);

            this.Timer2.Enabled = true;
            this.Timer2.Interval = 40;
            this.Timer2.Tick += new System.EventHandler(this.Timer2_Tick);
            Bitmap myPix;
               
            DirectoryInfo d = new DirectoryInfo(apppath+"splash\\");
            
            int i = 0;
            FileInfo[] splashFiles = d.GetFiles();
            string[] myFiles = new string[splashFiles.Length];
            foreach (FileInfo fi in splashFiles)
            {
               myFiles[i]=fi.Name;
                i++;
            }


            Random myRandom = new Random();

            int pick = myRandom.Next(i);

            try
            {
                myPix = new Bitmap(apppath + "splash\\"+myFiles[pick]);
            }
            catch
            {
                myPix = new Bitmap(apppath + "splash\\cat.art"); 
            }

            this.PictureBox1.Image = myPix;
             
            if (myPix.Height > Screen.PrimaryScreen.Bounds.Height)
            {
                this.PictureBox1.Size = new Size(Screen.PrimaryScreen.Bounds.Width - 15, Screen.PrimaryScreen.Bounds.Height - 10);
            }
            else
            {
                this.PictureBox1.Size = new Size(myPix.Width, myPix.Height);
            }

            this.BackColor = myPix.GetPixel(0, myPix.Height - 1);
                        
            this.ClientSize = new Size(Screen.PrimaryScreen.Bounds.Width, Screen.PrimaryScreen.Bounds.Height);
            this.Controls.Add(ProgressBar1);
            this.Controls.Add(PictureBox1);
            
            this.PictureBox1.Paint += new PaintEventHandler(this.M_Paint);
            

            this.Text = "Booting ...";
        }

        /// <summary>
        /// Runs on every repaint of the picture box, including the Refresh after each tick. Fonts
        /// and brushes are created and disposed within each call.
        /// </summary>
        private void M_Paint(object sender, PaintEventArgs e)
        {
            Font f = new Font("Arial", 8, FontStyle.Regular);
            SolidBrush b = new SolidBrush(Color.FromArgb(64, 64, 64));
            Font f6 = new Font("Arial", 6, FontStyle.Regular);
            SolidBrush white = new SolidBrush(Color.White);
            SolidBrush red = new SolidBrush(Color.Red);

            e.Graphics.DrawString("v 2.0.79", f6, white, Screen.PrimaryScreen.Bounds.Width - 38, 5);
            // The red first-run notice stays while SimpleOS.ipkz remains in bin, the same check
            // that withholds kernel.exe at the end of the bar.
            if (File.Exists(apppath + "SimpleOS.ipkz"))
            {
                e.Graphics.DrawString("Running SimpleOS first time ... be patient", f, red, 20, Screen.PrimaryScreen.Bounds.Height - 20);
            }
            else
            {
                e.Graphics.DrawString("Developed by: galviZo Design Studios", f, b, 30, Screen.PrimaryScreen.Bounds.Height - 20);
            }
            f.Dispose(); b.Dispose(); f6.Dispose(); white.Dispose(); red.Dispose();
        }

		/// <summary>
		/// The main entry point for the application.
		/// </summary>
		static void Main() 
		{
           
            // Any platform other than WinCE shows the error and returns before a form is created.
            if (Environment.OSVersion.Platform.ToString() != "WinCE")
            {
                MessageBox.Show("Wrong CPU (ARM4)!\n\n- You must run this from your PocketPC.\n", "error", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1);
                return;
            }

		    Application.Run(new Form1());
            
            
		}

        /// <summary>
        /// Returns the text after "key=" on the first line whose part before the first '=' equals
        /// Value exactly; otherwise "". Replace removes every "key=", so line "a=a=1" with Value
        /// "a" gives "1". Lines without '=' make Substring throw, and that line is skipped. A
        /// missing file is reported in a message box. Neither ref argument is changed.
        /// </summary>
        public static string ReadFromINI(ref string sFile, ref string Value)
        {
            StreamReader strmread = null;
            string strValue = "";
            string AllofIt = null;
            try
            {

                strmread = File.OpenText(sFile);

                while (strmread.Peek() != -1)
                {
                    AllofIt = strmread.ReadLine();
                    try
                    {
                        if (AllofIt.Substring(0, AllofIt.IndexOf("=")) == Value)
                        {
                            strValue = AllofIt.Replace(Value + "=", "");
                            strmread.Close();
                            return strValue;
                        }
                    }
                    catch
                    {
                    }
                }
                strmread.Close();

            }
            catch (Exception e)
            {
                MessageBox.Show(sFile + ":" + e.Message);
            }

            return strValue;
        }
        
		/// <summary>
		/// While the bar is below Maximum (default 100), each tick adds 1. With no ipkz.exe running
		/// the interval is 60 ms, so about 100 ticks take about 6 s; while ipkz.exe runs, each step
		/// waits 3000 ms. A failed process snapshot counts as absent.
		/// </summary>
		private void Timer2_Tick(object sender, System.EventArgs e)
		{
			// Update progress if not maxxed out
			if (ProgressBar1.Value != ProgressBar1.Maximum) 
			{
                bool ipkzPresent = false;
                try
                {
                    Process[] myProcesses = Process.GetProcesses();
                    //Check if the supplied process is running
                    foreach (Process p in myProcesses)
                    {
                        if ("ipkz.exe" == p.ProcessName)
                        {
                            ipkzPresent = true;
                            Timer2.Interval = 3000;
                            break;
                        }
                    }
                }
                catch
                {
                    
                }
                if (!ipkzPresent)
                {
                    Timer2.Interval = 60;
                }
                ProgressBar1.Value += 1;
				Refresh();
			} 
			else if (ProgressBar1.Value == ProgressBar1.Maximum)
			{
				// Turn off timer
				Timer2.Enabled = false;
			    // kernel.exe is started from both license branches; a missing license.key only
			    // adds the message first. Nothing starts while SimpleOS.ipkz is still in bin.
			    if (!File.Exists(apppath + @"SimpleOS.ipkz"))
			    {
			        if (File.Exists(apppath + @"license.key"))
			        {
			            CreateProcess(Path.GetDirectoryName(Assembly.GetExecutingAssembly().GetName().CodeBase) + "\\bin\\kernel.exe", "",
                                      IntPtr.Zero, IntPtr.Zero, 0, 0, IntPtr.Zero, IntPtr.Zero,
			                          new byte[128], pi);
			        }
			        else
			        {
			            MessageBox.Show("License not found!\n\nPlease purchase a license.\n\nVisit www.galvizo.example", @"SECURITY");

			            CreateProcess(Path.GetDirectoryName(Assembly.GetExecutingAssembly().GetName().CodeBase) + "\\bin\\kernel.exe", "",
                                      IntPtr.Zero, IntPtr.Zero, 0, 0, IntPtr.Zero, IntPtr.Zero,
                                      new byte[128], pi);

			        }

			    }

			    Cursor.Current = Cursors.Default;
				Application.Exit();
			    
			}

		    // Checked after the increment, so each of these launches fires once, on the tick that
		    // reaches 10 or 20.
		    if (ProgressBar1.Value == 10)
			{
                try
                {
                    // Both bios files are attempted and neither result is checked, so a missing
                    // one does not stop the other.
                    CreateProcess(apppath + @"bios.vga", "", IntPtr.Zero, IntPtr.Zero, 0, 0, IntPtr.Zero, IntPtr.Zero, new byte[128], pi);
                }
                catch
                {
                }

                try
                {
                    CreateProcess(apppath + @"bios.qvga", "", IntPtr.Zero, IntPtr.Zero, 0, 0, IntPtr.Zero, IntPtr.Zero, new byte[128], pi);
                }
                catch
                {
                }
			}
		    else if (ProgressBar1.Value == 20)
		    {
		        // Starts every .ipkg in bin, including those the constructor moved there.
		        string[] files = Directory.GetFileSystemEntries(apppath, "*.ipkg");

                for (i = 0; i < files.Length; i++)
                {

                    try
                    {
						
				        CreateProcess(files[i], "", IntPtr.Zero, IntPtr.Zero, 0, 0, IntPtr.Zero, IntPtr.Zero, new byte[256], pi);
					    
					    Cursor.Current = Cursors.Default;
    				        
				    }
				    catch
				    {    			
				    }
                }
		    }
		}
	}
}
namespace ToolHelp
{
	using System;
	using System.Runtime.InteropServices;

	// Represents a Win32 Process
	public class Process
	{
		// API declarations...
		[DllImport("toolhelp.dll")]
		public static extern IntPtr CreateToolhelp32Snapshot(uint flags, uint processid);
		/// <summary>
		/// Every snapshot is closed by this call once GetProcesses has finished enumerating it.
		/// </summary>
		[DllImport("toolhelp.dll")]
		public static extern int CloseToolhelp32Snapshot(IntPtr handle);
		[DllImport("toolhelp.dll")]
		public static extern int Process32First(IntPtr handle,byte[] pe);
		[DllImport("toolhelp.dll")]
		public static extern int Process32Next(IntPtr handle,byte[] pe);
		[DllImport("coredll.dll")]
		static extern IntPtr OpenProcess( int flags, bool fInherit, int PID );
		[DllImport("coredll.dll")]
		static extern bool TerminateProcess( IntPtr hProcess, uint ExitCode );
		[DllImport("coredll.dll")]
		static extern bool CloseHandle( IntPtr handle );

		// Process class implementation....
		const int TH32CS_SNAPPROCESS = 2;
		const int PROCESS_TERMINATE = 1;
		const int INVALID_HANDLE_VALUE = (-1);

		/// <summary>
		/// Set only by the private constructor; the public one leaves it null.
		/// </summary>
		private string processName;
		
		// internal class used to get process info
		private class PROCESSENTRY32
		{
			/// <summary>
			/// Byte offsets into the 564-byte native entry: the name starts at 36 and MemoryBase at
			/// 556, leaving 520 bytes for the name. AccessKey follows at 560, and 560 + 4 = 564.
			/// </summary>
			const int SizeOffset = 0;
			const int UsageOffset = 4;
			const int ProcessIDOffset = 8;
			const int DefaultHeapIDOffset = 12;
			const int ModuleIDOffset = 16;
			const int ThreadsOffset = 20;
			const int ParentProcessIDOffset = 24;
			const int PriClassBaseOffset = 28;
			const int dwFlagsOffset = 32;
			const int ExeFileOffset = 36;
			const int MemoryBaseOffset = 556;
			const int AccessKeyOffset = 560;
			const int Size = 564;
		
			const int MAX_PATH = 260;
			public uint dwSize;
			public uint cntUsage;
			public uint th32ProcessID;
			public uint th32DefaultHeapID;
			public uint th32ModuleID;
			public uint cntThreads;
			public uint th32ParentProcessID;
			public long pcPriClassBase;
			public uint dwFlags;
			public string szExeFile;
			public uint th32MemoryBase;
			public uint th32AccessKey;
			
			public PROCESSENTRY32()
			{
			}
			/// <summary>
			/// Copies each field out of a filled buffer, so the buffer can be overwritten by the
			/// next enumeration call. pcPriClassBase is read as 4 bytes despite being a long.
			/// </summary>
			public PROCESSENTRY32(byte[] aData)
			{
				dwSize = GetUInt(aData, SizeOffset);
				cntUsage = GetUInt(aData, UsageOffset);
				th32ProcessID = GetUInt(aData, ProcessIDOffset);
				th32DefaultHeapID = GetUInt(aData, DefaultHeapIDOffset);
				th32ModuleID = GetUInt(aData, ModuleIDOffset);
				cntThreads = GetUInt(aData, ThreadsOffset);
				th32ParentProcessID = GetUInt(aData, ParentProcessIDOffset);
				pcPriClassBase = GetUInt(aData, PriClassBaseOffset);
				dwFlags = GetUInt(aData, dwFlagsOffset);
				szExeFile = GetString(aData, ExeFileOffset, MAX_PATH);
				th32MemoryBase = GetUInt(aData, MemoryBaseOffset);
				th32AccessKey = GetUInt(aData, AccessKeyOffset);
			}
			private static uint GetUInt(byte[] aData, int Offset)
			{
				return BitConverter.ToUInt32(aData,Offset);
			}
			private static void SetUInt(byte[] aData, int Offset, int Value)
			{
				byte[] data = BitConverter.GetBytes(Value);
				System.Buffer.BlockCopy(data,0,aData,Offset, data.Length);
			}
			private static ushort GetUShort(byte[] aData, int Offset)
			{
				return BitConverter.ToUInt16(aData,Offset);
			}
			private static void SetUShort(byte[] aData, int Offset, int Value)
			{
				byte[] data = BitConverter.GetBytes((short)Value);
				System.Buffer.BlockCopy(data,0,aData,Offset, data.Length);
			}
			private static string GetString(byte[] aData,int Offset, int Length)
			{
				return System.Text.Encoding.Unicode.GetString(aData, Offset, Length);
			}
			private static void SetString(byte[] aData, int Offset, string Value)
			{
				byte[] data = System.Text.ASCIIEncoding.ASCII.GetBytes(Value);
				System.Buffer.BlockCopy(data,0,aData,Offset,data.Length);
			}
			/// <summary>
			/// Returns a zeroed buffer of Size bytes whose first field holds 564, as the
			/// enumeration calls read it; no other field of this instance is written into it.
			/// </summary>
			public byte[] ToByteArray()
			{
				byte[] aData = new byte[Process.PROCESSENTRY32.Size];
				Process.PROCESSENTRY32.SetUInt(aData, SizeOffset, Process.PROCESSENTRY32.Size);

				return aData;
			}
		
			public string Name
			{
				get 
				{
					// Cuts the name at the first NUL. If none falls in the decoded range, IndexOf
					// gives -1 and Substring throws, which GetProcesses' catch turns into an early
					// end of the list.
					return szExeFile.Substring(0,szExeFile.IndexOf('\0'));
				}
			}
		}

		public Process()
		{
		}

		private Process (string procname)
		{
			this.processName = procname;
		}

		public override string ToString()
		{
			return this.processName;
		}
	
		/// <summary>
		/// Compared case-sensitively with "ipkz.exe" in Timer2_Tick.
		/// </summary>
		public string ProcessName
		{
			get
			{
				return this.processName;
			}
		}
		
		/// <summary>
		/// Takes a process snapshot and reuses one buffer for every entry, copying each into a new
		/// PROCESSENTRY32 before the next call overwrites it. The loop runs while the API returns
		/// 1. An exception keeps the processes already collected, and the snapshot is closed either
		/// way.
		/// </summary>
		public static Process[] GetProcesses()
		{
			// Get Snapshot
			System.Collections.ArrayList returnValue = new System.Collections.ArrayList();
			IntPtr aHandle = CreateToolhelp32Snapshot(TH32CS_SNAPPROCESS,0);

			// Both 0 and INVALID_HANDLE_VALUE (-1) fail this test, which leads to an exception
			// with an empty message instead of a list.
			if (((int)aHandle) > 0)
			{
				try
				{
					PROCESSENTRY32 currentProcess;
					PROCESSENTRY32 curProc = new PROCESSENTRY32();
					byte[] aData = curProc.ToByteArray();

					// Start engine.
					int result = Process32First(aHandle, aData);

					while (result==1)
					{
						currentProcess = new PROCESSENTRY32(aData);
						Process p = new Process(currentProcess.Name);
						returnValue.Add(p);
						result = Process32Next(aHandle,aData);	
					}
				}
				catch
				{
				}

				// Close snapshot.
				CloseToolhelp32Snapshot(aHandle);

				return (Process[])returnValue.ToArray(typeof(Process));
			}
			else
			{
				throw (new Exception(""));
			}
		}

	}
}
