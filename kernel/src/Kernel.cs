///////////////////////////////////////
///
/// The kernel: bin\kernel.exe, started by the boot loader. It logs a user in (tmp\user), and hosts
/// the plugins that bios.vga lists in bin\plugins.lst, each in a window inside one full-screen form.
///
/// kernel.exe Area.Class [message]   opens Plugin.Area.Class; the message goes on the control queue.
/// tmp\kernel.pid holds the running kernel's process id (while it runs), for shutdown.exe and reboot.exe.
///
/// The plugins' protocol: a plugin's Text is "width,height,top,left,..." ("-" centres). Its window
/// is its parent; a plugin that sets its Text to "x,Area.Class" and focuses the window asks for that
/// plugin, "o," says its settings were applied. Disposing the window closes it.
///

using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.MessagingCE;
using System.Reflection;
using System.Text;
using System.Windows.Forms;

namespace SimpleOS
{
    public class Kernel : Form
    {
        public string AppPath;
        public string User, HomeDir, ArtPath, WPaper;
        public List<Window> Windows = new List<Window>();
        // Holds the focus between requests, so that a window focused by its plugin always gets it.
        private Control sink = new Sink();

        public Kernel()
        {
            AppPath = Path.GetDirectoryName(Assembly.GetExecutingAssembly().GetName().CodeBase);
            AppPath = AppPath.Substring(0, AppPath.Length - 3);
            FormBorderStyle = FormBorderStyle.None;
            ControlBox = false;
            StartPosition = FormStartPosition.Manual;
            Bounds = Screen.PrimaryScreen.Bounds;
            BackgroundImageLayout = ImageLayout.Stretch;
            Text = "SimpleOS";
            Controls.Add(sink);
            // The stylus rests lifted until the person taps: the pointer waits in a corner, off the plugins.
            Cursor.Position = new Point(Bounds.Right - 1, Bounds.Bottom - 1);
            Login();
        }

        /// <summary>
        /// Writes tmp\user for the auto-login user of a skin (login=1, user=), else root: the user,
        /// the home folder, the art folder of the skin in the user's desktop.conf (else of the skin
        /// that logged the user in), and its wallpaper.
        /// </summary>
        public void Login()
        {
            User = "root";
            string login = "";
            foreach (string conf in Directory.GetFiles(AppPath + "art\\", "*.conf"))
            {
                if (ReadFromINI(conf, "login") == "1" && ReadFromINI(conf, "user") != "")
                {
                    User = ReadFromINI(conf, "user");
                    login = Path.GetFileNameWithoutExtension(conf);
                    break;
                }
            }
            HomeDir = AppPath + "root\\";
            foreach (string line in File.ReadAllLines(AppPath + "etc\\.passwd"))
            {
                string[] field = line.Split(':');
                if (field[0] == User && field.Length > 2)
                {
                    HomeDir = AppPath + field[2];
                }
            }
            string skin = ReadFromINI(HomeDir + "desktop.conf", "Skin").Replace(".conf", "");
            if (skin == "")
            {
                skin = login;
            }
            ArtPath = AppPath + "art\\" + skin + "\\";
            WPaper = ReadFromINI(AppPath + "art\\" + skin + ".conf", "home");
            File.WriteAllLines(AppPath + "tmp\\user", new string[] { User, HomeDir, ArtPath, WPaper });
            try
            {
                BackgroundImage = new Bitmap(ArtPath + WPaper);
            }
            catch
            {
                BackgroundImage = null;
            }
        }

        /// <summary>
        /// Opens Plugin.Area.Class from the .sos that plugins.lst names for it, in a new window.
        /// </summary>
        public Window Open(string name)
        {
            foreach (string line in File.ReadAllLines(AppPath + "bin\\plugins.lst"))
            {
                if (line.StartsWith(name + ":"))
                {
                    Assembly asm = Assembly.LoadFrom(Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), line.Substring(name.Length + 1)));
                    Window w = new Window(this, (Control)asm.CreateInstance("Plugin." + name));
                    Windows.Add(w);
                    Controls.Add(w);
                    w.BringToFront();
                    sink.Focus();
                    return w;
                }
            }
            throw new ArgumentException("No plugin " + name + " in plugins.lst");
        }

        /// <summary>
        /// Posts a message on the control queue that the plugins read.
        /// </summary>
        public void Post(string message)
        {
            new DLLMessageQueue(false, "control", 128, 0).Send(new System.MessagingCE.Message(Encoding.Default.GetBytes(message)));
        }

        internal void Request(Window w)
        {
            string text = w.Plugin.Text;
            if (text.StartsWith("x,"))
            {
                w.Plugin.Text = w.Descriptor;
                Open(text.Substring(2));
            }
            else if (text.StartsWith("o,"))
            {
                w.Plugin.Text = w.Descriptor;
                Login();
                Invalidate(true);
            }
            sink.Focus();
        }

        internal void Closed(Window w)
        {
            Windows.Remove(w);
            if (Disposing || IsDisposed)
            {
                return;
            }
            if (Windows.Count == 0)
            {
                Close();
            }
            else
            {
                Invalidate(true);
            }
        }

        public static string ReadFromINI(string sFile, string Value)
        {
            try
            {
                foreach (string line in File.ReadAllLines(sFile))
                {
                    if (line.StartsWith(Value + "="))
                    {
                        return line.Substring(Value.Length + 1);
                    }
                }
            }
            catch
            {
            }
            return "";
        }

        [STAThread]
        static void Main(string[] args)
        {
            Kernel kernel = new Kernel();
            File.WriteAllText(kernel.AppPath + "tmp\\kernel.pid", Process.GetCurrentProcess().Id.ToString());
            if (args.Length > 0)
            {
                kernel.Open(args[0]);
            }
            if (args.Length > 1)
            {
                kernel.Shown += delegate { kernel.Post(args[1]); };
            }
            Application.Run(kernel);
            File.Delete(kernel.AppPath + "tmp\\kernel.pid");
        }
    }

    internal class Sink : Control
    {
        public Sink()
        {
            SetStyle(ControlStyles.Selectable, true);
            Size = new Size(0, 0);
        }
    }

    /// <summary>
    /// A plugin's window, sized and placed from the plugin's Text: width,height,top,left ("-" centres).
    /// </summary>
    public class Window : Control
    {
        public Control Plugin;
        public string Descriptor;
        private Kernel kernel;

        public Window(Kernel k, Control plugin)
        {
            kernel = k;
            Plugin = plugin;
            Descriptor = plugin.Text;
            string[] t = Descriptor.Split(',');
            Size = new Size(int.Parse(t[0]), int.Parse(t[1]));
            Rectangle screen = Screen.PrimaryScreen.Bounds;
            Location = new Point(t[3] == "-" ? (screen.Width - Width) / 2 : int.Parse(t[3]), t[2] == "-" ? (screen.Height - Height) / 2 : int.Parse(t[2]));
            Text = plugin.Name;
            plugin.Size = Size;
            Controls.Add(plugin);
            GotFocus += delegate { kernel.Request(this); };
            Disposed += delegate { kernel.Closed(this); };
        }
    }
}
