/*
 * Hosts the BaxiAgent as a Windows service or as an interactive console process. The constructor
 * sets up the Windows event log source. OnStart can build a tray icon, then resolves the log
 * directory and reads integer ini settings into the static Setting class, with defaults as
 * fallbacks. It then starts a BaxiAgentWorker followed by a BaxiCoreWorker, whose terminal
 * callbacks are forwarded to the agent worker's Core, and OnStop stops both workers. Static fields
 * hold the tray icon, menu items, window handles and configuration windows that the static menu
 * handlers share.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.ServiceProcess;
using System.Reflection;
using MessageToolkit.Log;
using MessageToolkit.Miscellaneous;
using AgentCore;
using System.ComponentModel;
using System.Configuration.Install;
using BaxiCore;
using System.Threading;
using System.Windows.Forms;
using Environment = System.Environment;
using MultiterminalConfiguration;
using System.Runtime.InteropServices;
using BaxiAgentService.PropertyHandlers;
using BaxiAgentService.Properties;
using BaxiOnePayAtTable.Ui;


namespace BaxiAgentService
{
    public class BaxiAgentService : ServiceBase
    {
        /// <summary>
        /// The tray icon and menu items are created only in OnStart's interactive branch, and
        /// ResizeWindow and CleanExit use them without checking for null.
        /// </summary>
        static NotifyIcon notifyIcon;
        /// <summary>
        /// Window handles are filled in OnStart on interactive non-Linux runs and passed to
        /// SetParent by ResizeWindow; otherwise they stay IntPtr.Zero.
        /// </summary>
        static IntPtr processHandle = IntPtr.Zero;
        static IntPtr WinShell = IntPtr.Zero;
        static IntPtr WinDesktop = IntPtr.Zero;
        static MenuItem HideMenu, RestoreMenu, MultiTerminalConfig;
        /// <summary>
        /// Each menu click creates a new configuration window on its own thread and overwrites the
        /// matching field, so the fields hold the most recently opened windows.
        /// </summary>
        static volatile Multiterminal _multiterminal;
        static volatile Main _onePayTableWindow;

        [DllImport("user32.dll", SetLastError = true)]
        static extern IntPtr SetParent(IntPtr hWndChild, IntPtr hWndNewParent);
        [DllImport("user32.dll")]
        static extern IntPtr GetShellWindow();
        [DllImport("user32.dll")]
        static extern IntPtr GetDesktopWindow();

        /// <summary>
        /// Reports state changes for this service's handle to the service control manager.
        /// </summary>
        [DllImport("advapi32.dll", SetLastError = true)]
        static extern bool SetServiceStatus(IntPtr handle, ref ServiceStatus serviceStatus);

        private BaxiAgentWorker baw;
        private BaxiCoreWorker bcw;
        private EventLog eventLog1;
        private IniHandler inihandler;
        private System.ComponentModel.IContainer components;
        /// <summary>
        /// Cleared when the event source cannot be created; every eventLog1.WriteEntry call is
        /// guarded by this flag.
        /// </summary>
        private bool WindowsEventLoggingEnabled = true;

        public BaxiAgentService(string[] args)
        {
            // InitializeComponent sets ServiceName and creates an EventLog, which the Windows
            // branch below replaces with a fresh instance.
            InitializeComponent();

            if (this.inihandler == null)
            {
                this.inihandler = new IniHandler();
            }

            if (Misc.UserInteractive)
            {
                Console.Title = System.Windows.Forms.Application.ProductName;
            }

            if (!Misc.IsRunningLinux())
            {
                WindowsEventLoggingEnabled = true;
                eventLog1 = new EventLog();

                try
                {
                    // Creating an event source needs administrative rights. If SourceExists or
                    // CreateEventSource throws, the catch disables event logging for this run and
                    // shows a message box when interactive.
                    if (!EventLog.SourceExists("BaxiAgent"))
                    {
                        Logger.Msg("BaxiAgentService.BaxiAgentService", "Try to create Log source BaxiAgent");
                        EventLog.CreateEventSource("BaxiAgent", "BaxiAgentServiceLog");
                        Logger.Msg("BaxiAgentService.BaxiAgentService", "Creating log source BaxiAgent OK");
                    }
                }
                catch
                {
                    Logger.Msg("BaxiAgentService.BaxiAgentService", "Error creating Windows Event log. Start at least once as Local Administrator to create log source. Disabling event logging for this session");
                    if (Misc.UserInteractive)
                        System.Windows.Forms.MessageBox.Show("Error creating Windows Event log." + Environment.NewLine
                                                             + "Start at least once as Local Administrator to create log source. " + Environment.NewLine
                                                             + "Disabling event logging for this session", "Info",
                            MessageBoxButtons.OK, MessageBoxIcon.Information);
                    WindowsEventLoggingEnabled = false;
                }

                // Source and Log are assigned even when logging was disabled; the flag, not these
                // properties, stops the writes.
                eventLog1.Source = "BaxiAgent";
                eventLog1.Log = "BaxiAgentServiceLog";
            }
        }

        protected override void OnStart(string[] args)
        {
            // Builds a tray icon with Show, Hide, Multiterminal Config, OnePay@Table and Exit
            // items. ResizeWindow(false) then leaves Show enabled and Hide disabled.
            if (Misc.UserInteractive)
            {
                notifyIcon = new NotifyIcon();
                notifyIcon.Icon = Resources.IconBaxiAgent;
                notifyIcon.Text = "BaxiAgent";
                notifyIcon.Visible = true;
                ContextMenu m = new ContextMenu();
                HideMenu = new MenuItem("Hide", new EventHandler(Minimize_Click));
                RestoreMenu = new MenuItem("Show", new EventHandler(Maximize_Click));
                MultiTerminalConfig = new MenuItem("Multiterminal Config", new EventHandler(Open_Multiterminal_Config));
                m.MenuItems.Add(RestoreMenu);
                m.MenuItems.Add(HideMenu);
                m.MenuItems.Add(MultiTerminalConfig);
                m.MenuItems.Add(new MenuItem("OnePay@Table", new EventHandler(Open_OnePayAtTable_Config)));
                m.MenuItems.Add(new MenuItem("Exit", new EventHandler(CleanExit)));
                notifyIcon.ContextMenu = m;
                if (!Misc.IsRunningLinux())
                {
                // Captures the process's main window handle plus the shell and desktop windows
                // that ResizeWindow uses as new parents.
                processHandle = Process.GetCurrentProcess().MainWindowHandle;
                WinShell = GetShellWindow();
                WinDesktop = GetDesktopWindow();
                }
                ResizeWindow(false);
            }
            if (Misc.IsRunningLinux())
            {
                Logger.DirectoryDelimiter = "/";
            }
            else
            {
                Logger.DirectoryDelimiter = "\\";
            }

            // An empty LogPath entry falls back to a per-platform default directory before the
            // path is handed to Logger.
            Setting.BaxiAgentLogPath = inihandler.GetIniFileEntryValueStr("LogPath");
            if (Setting.BaxiAgentLogPath == string.Empty)
            {
                if (Misc.IsRunningLinux())
                {
                    Setting.BaxiAgentLogPath = "/var/log/baxi.agent/logfiles";
                }
                else
                {
                    Setting.BaxiAgentLogPath = "C:\\baxi\\logfiles";
                }
            }

            Logger.LogDir = Setting.BaxiAgentLogPath;

            if (!Misc.IsRunningLinux())
            {
                // Update the service state to Start Pending.
                ServiceStatus serviceStatus = new ServiceStatus();
                // Tells the service control manager that startup is pending and allows up to
                // 100000 ms before the start would be treated as hung.
                serviceStatus.dwCurrentState = ServiceState.SERVICE_START_PENDING;
                serviceStatus.dwWaitHint = 100000;
                SetServiceStatus(this.ServiceHandle, ref serviceStatus);

                if (WindowsEventLoggingEnabled)
                {
                    eventLog1.WriteEntry("BaxiAgent Started");
                }

                Logger.Msg("BaxiAgentService.OnStart", string.Format("BAXI.Agent - Version {0} <C> ExampleCorp", Assembly.GetExecutingAssembly().GetName().Version));
                Logger.BaxiAgentVersion = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString();

            }

            // The agent worker is started before the ini settings below are read.
            baw = new BaxiAgentWorker();
            baw.Run();

            if (this.inihandler == null)
            {
                this.inihandler = new IniHandler();
            }

            // Each integer setting read as -1 is replaced by a default and the effective value is
            // logged. For example, a missing BaxiCorePort becomes 6004, and an explicit -1 in the
            // file ends up the same way.
            Setting.BaxiCorePort = this.inihandler.GetIniFileEntryValueInt("BaxiCorePort");
            if (Setting.BaxiCorePort == -1)
            {
                Setting.BaxiCorePort = 6004;
            }
            Logger.Msg("BaxiAgentService.OnStart", "BaxiCorePort==" + Setting.BaxiCorePort.ToString());

            Setting.LinkSendMessageDelay = this.inihandler.GetIniFileEntryValueInt("LinkSendMessageDelay");
            if (Setting.LinkSendMessageDelay == -1)
            {
                Setting.LinkSendMessageDelay = 10;
            }
            Logger.Msg("BaxiAgentService.OnStart", "LinkSendMessageDelay==" + Setting.LinkSendMessageDelay.ToString());

            Setting.LinkMaxConnections = this.inihandler.GetIniFileEntryValueInt("LinkMaxConnections");
            if (Setting.LinkMaxConnections == -1)
            {
                Setting.LinkMaxConnections = 500;
            }
            Logger.Msg("BaxiAgentService.OnStart", "LinkMaxConnections==" + Setting.LinkMaxConnections.ToString());

            Setting.LinkTimeoutPolling = this.inihandler.GetIniFileEntryValueInt("LinkTimeoutPolling");
            if (Setting.LinkTimeoutPolling == -1)
            {
                Setting.LinkTimeoutPolling = 1000;
            }
            Logger.Msg("BaxiAgentService.OnStart", "LinkTimeoutPolling==" + Setting.LinkTimeoutPolling.ToString());

            Setting.LinkTimeout = this.inihandler.GetIniFileEntryValueInt("LinkTimeout");
            if (Setting.LinkTimeout == -1)
            {
                Setting.LinkTimeout = 5000;
            }
            Logger.Msg("BaxiAgentService.OnStart", "LinkTimeout==" + Setting.LinkTimeout.ToString());

            Setting.HandShakeTimeout = this.inihandler.GetIniFileEntryValueInt("HandShakeTimeout");
            if (Setting.HandShakeTimeout == -1)
            {
                Setting.HandShakeTimeout = 10000;
            }
            Logger.Msg("BaxiAgentService.OnStart", "HandShakeTimeout==" + Setting.HandShakeTimeout.ToString());

            // EnableTls and PanHashConversion both fall back to 0.
            Setting.EnableTls = this.inihandler.GetIniFileEntryValueInt("EnableTls");
            if (Setting.EnableTls == -1)
            {
                Setting.EnableTls = 0;
            }
            Logger.Msg("BaxiAgentService.OnStart", "EnableTls==" + Setting.EnableTls.ToString());

            Setting.PanHashConversion = this.inihandler.GetIniFileEntryValueInt("PanHashConversion");
            if (Setting.PanHashConversion == -1)
            {
                Setting.PanHashConversion = 0;
            }
            Logger.Msg("BaxiAgentService.OnStart", "PanHashConversion==" + Setting.PanHashConversion.ToString());

            bcw = new BaxiCoreWorker();

            // The core worker's two callbacks route auto-connected terminals and received terminal
            // ids into the agent worker's Core.
            bcw.Run(new TerminalHandlingEvent(HandleAutoConnectedTerminal), new TerminalIdReceivedEventHandler(HandleTerminalIdReceived));

            if (Misc.UserInteractive)
            {
                // Without a form, this runs a message loop on this thread so tray menu events are
                // handled. It returns only after Application.Exit, so in interactive mode the
                // status update below waits until then.
                System.Windows.Forms.Application.Run();
            }

            // Update the service state to Running.
            if (!Misc.IsRunningLinux())
            {
                // Reports Running once the startup steps above have returned.
                ServiceStatus serviceStatus = new ServiceStatus();
                serviceStatus.dwCurrentState = ServiceState.SERVICE_RUNNING;
                SetServiceStatus(this.ServiceHandle, ref serviceStatus);
            }
        }

        /// <summary>
        /// Polls every 100 ms, printing a console line each time, until baw.Core is set, with no
        /// time limit, then passes the terminal and add/remove flag to Core. The null check after
        /// the loop is always true once the loop exits.
        /// </summary>
        private void HandleAutoConnectedTerminal(object term, bool toAdd)
        {
            while (baw.Core == null)
            {
                Thread.Sleep(100);
                Console.WriteLine("baw.Core == null");
            }
            if (baw.Core != null)
            {
                baw.Core.HandleAutoConnectedTerminal(term, toAdd);
            }
        }

        private void HandleTerminalIdReceived(object term)
        {
            // Calls baw.Core directly, without the wait used by HandleAutoConnectedTerminal.
            baw.Core.SetTerminalId(term);
        }

        /// <summary>
        /// Creates C:\baxi\BaxiIniFiles if needed and copies every *.ini file from a BaxiIniFiles
        /// folder beside the executing assembly into it, overwriting existing copies. A \bin\Debug
        /// segment is first removed from the assembly directory. Any exception, such as a missing
        /// source folder, is written to the console and ends the copying.
        /// </summary>
        private void CreateBaxiIniFilesFolder()
        {
            string BaxiIniFilesFolder = "C:\\baxi" + "\\" + "BaxiIniFiles";

            try
            {
                DirectoryInfo BaxiIniFilesDir = new DirectoryInfo(BaxiIniFilesFolder);
                if (!BaxiIniFilesDir.Exists)
                    BaxiIniFilesDir.Create();

                DirectoryInfo iniFilesDir = new DirectoryInfo(Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location).Replace("\\" + "bin" + "\\" + "Debug", "") + "\\" + "BaxiIniFiles");
                foreach (FileInfo f in iniFilesDir.GetFiles("*.ini"))
                {
                    File.Copy(f.FullName, BaxiIniFilesFolder + "\\" + f.Name, true);
                }
            }
            catch (Exception e)
            {
                Console.Write("CreateLogDir failed:" + e.ToString());
            }
        }

        /// <summary>
        /// Stops the agent worker before the core worker, writing event log entries before and
        /// after on Windows when logging is enabled.
        /// </summary>
        protected override void OnStop()
        {
            if (!Misc.IsRunningLinux())
            {
                if (WindowsEventLoggingEnabled)
                {
                    eventLog1.WriteEntry("BaxiAgent Stopping");
                }
            }

            Logger.Msg("BaxiAgentService.OnStop", "OnStop");
            baw.StopListening();
            bcw.StopListening();

            if (!Misc.IsRunningLinux())
            {
                if (WindowsEventLoggingEnabled)
                {
                    eventLog1.WriteEntry("BaxiAgent Stopped");
                }
            }

            Logger.Msg("BaxiAgentService.OnStop", "BaxiAgent Stopped");
        }

        internal void TestStartupAndStop(string[] args)
        {
            // OnStart runs the message loop when interactive, so ReadLine is reached only after
            // that loop exits, and OnStop follows the next console line.
            this.OnStart(args);
            Console.ReadLine();
            this.OnStop();
        }

        private static void CleanExit(object sender, EventArgs e)
        {
            // Hides the tray icon, ends the message loops and then terminates the whole process
            // with exit code 1.
            notifyIcon.Visible = false;
            Logger.Msg("BaxiAgentService.CleanExit", "BaxiAgent CleanExit");
            System.Windows.Forms.Application.Exit();
            Environment.Exit(1);
        }

        private static void Minimize_Click(object sender, EventArgs e)
        {
            ResizeWindow(false);
        }

        private static void Maximize_Click(object sender, EventArgs e)
        {
            ResizeWindow(true);
        }

        private void Open_Multiterminal_Config(object sender, EventArgs e)
        {
            // Windows Forms windows need an STA thread; the background flag keeps this window's
            // thread from holding the process open.
            Thread thread = new Thread(() =>
            {
                StartMultiterminalConfigWindow();
            });
            thread.IsBackground = true;
            thread.SetApartmentState(ApartmentState.STA);
            thread.Start();
        }
        
        private void Open_OnePayAtTable_Config(object sender, EventArgs e)
        {
            // Same threading setup as the multiterminal window: a background STA thread per click.
            Thread thread = new Thread(() =>
            {
                StartOnePayAtTableWindow();
            });
            thread.IsBackground = true;
            thread.SetApartmentState(ApartmentState.STA);
            thread.Start();
        }

        [STAThread]
        private static void StartOnePayAtTableWindow()
        {
            System.Windows.Forms.Application.EnableVisualStyles();
            System.Windows.Forms.Application.SetCompatibleTextRenderingDefault(false);
            // Runs a dedicated message loop for a new Main window until it closes; the apartment
            // comes from SetApartmentState in the caller.
            _onePayTableWindow = new Main();
            _onePayTableWindow.BringToFront();
            System.Windows.Forms.Application.Run(_onePayTableWindow);
        }

        [STAThread]
        private static void StartMultiterminalConfigWindow()
        {
            System.Windows.Forms.Application.EnableVisualStyles();
            System.Windows.Forms.Application.SetCompatibleTextRenderingDefault(false);
            // Passes the server address and port currently held in Setting to the configuration
            // window.
            _multiterminal = new Multiterminal(Setting.MultiTerminalServerIpAddress, Setting.AgentServerPort);
            _multiterminal.BringToFront();
            System.Windows.Forms.Application.Run(_multiterminal);
        }

        /// <summary>
        /// Restore=true enables Hide, disables Show and reparents the process window to the desktop
        /// window; false does the reverse using the shell window. On Linux only the menu states
        /// change.
        /// </summary>
        private static void ResizeWindow(Boolean Restore = true)
        {

            if (Restore)
            {
                RestoreMenu.Enabled = false;
                HideMenu.Enabled = true;
                if (!Misc.IsRunningLinux()) SetParent(processHandle, WinDesktop);

            }
            else
            {
                RestoreMenu.Enabled = true;
                HideMenu.Enabled = false;
                if (!Misc.IsRunningLinux()) SetParent(processHandle, WinShell);
            }
        }

        protected override void Dispose(bool disposing)
        {
            // Disposes the designer container when present, then lets ServiceBase dispose.
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.eventLog1 = new System.Diagnostics.EventLog();
            ((System.ComponentModel.ISupportInitialize)(this.eventLog1)).BeginInit();
            // 
            // BaxiAgentService
            // 
            this.ServiceName = "BaxiAgentService";
            ((System.ComponentModel.ISupportInitialize)(this.eventLog1)).EndInit();
        }
    }
}
