/*
 * Hosts a server as a Windows service that can install or uninstall itself, run under the service
 * control manager, or run in the foreground, depending on the single command-line switch given.
 * Main parses the arguments with CommandLine.Parse and runs at most one switch. The -i and -u
 * switches call ManagedInstallerClass.InstallHelper with this assembly's path. With no switches,
 * Main runs Start directly. With -service, it hands a MainService to ServiceBase.Run, whose
 * OnStart runs Start on a new thread. Start launches LServer on its own thread, waits on the
 * shared static m_evtTerminate until OnStop sets it, then exits the process.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.Configuration.Install;
using System.ServiceProcess;
using System.Threading;
using System.Reflection;
using Quameza;

namespace Quameza.RenveVio
{
	public class MainService : System.ServiceProcess.ServiceBase
	{
		/// <summary>
		/// 必需的设计器变量。
		/// </summary>
		private System.ComponentModel.IContainer components = null;
        /// <summary>
        /// Shared signal from OnStop to Start. Because it is auto-reset, one Set releases one
        /// waiting WaitOne.
        /// </summary>
        public static AutoResetEvent m_evtTerminate = new AutoResetEvent(false);

		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if(components != null)
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		/// <summary> 
		/// 设计器支持所需的方法 - 不要使用代码编辑器 
		/// 修改此方法的内容。
		/// </summary>
		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			this.ServiceName = "RenveVio";
		}
        /// <summary>
        /// Used only in the install and uninstall console messages; the name registered with the
        /// service manager is the one set in InitializeComponent.
        /// </summary>
        public static string MainServiceName
        {
            get
            {
                return "renveVio";
            }
        }
        private static Thread m_hServerThread = null;
		// 程序的主入口点
		static void Main(string[] args)
		{
            Hashtable ht = CommandLine.Parse(args);
            // More than one parsed switch stops the run before anything executes, so each
            // invocation performs at most one command.
            if (ht != null && ht.Count > 1)
            {
                Console.WriteLine("Only allow execute one command at one time, {0}", String.Join(",", args));
                return;
            }
            if (ht != null)
            {
                foreach (CommandInfo cmd in ht.Values)
                {
                    string cmdName = cmd.Command;
                    switch (cmdName.ToLower())
                    {
                        case "-e":{
                            continue;
                        }
                        case "-u":
                        case "-i":
                            {
                                string name = "";
                                if (cmdName == "-i")
                                {
                                    name = "Install";
                                }
                                else
                                {
                                    name = "UnInstall";
                                }
                                // The executing assembly's path is the last installer argument, so
                                // InstallHelper installs from this assembly; the extra "/u" entry
                                // makes it uninstall instead.
                                string commandLine = System.Reflection.Assembly.GetExecutingAssembly().Location;
                                string[] parameters = null;
                                if (cmdName == "-i")
                                {
                                    parameters = new string[3];
                                    parameters[0] = "/LogFile";
                                    parameters[1] = "/LogToConsole=false";
                                    parameters[2] = commandLine;
                                }
                                else
                                {
                                    parameters = new string[4];
                                    parameters[0] = "/LogFile";
                                    parameters[1] = "/LogToConsole=false";
                                    parameters[2] = "/u";
                                    parameters[3] = commandLine;
                                }
                                try
                                {
                                    Console.WriteLine("{2} service {0} at {1}", MainServiceName, commandLine, name);
                                    ManagedInstallerClass.InstallHelper(parameters);
                                    Console.WriteLine("{0} service success", name);
                                }
                                catch (Exception exc)
                                {
                                    // A failure is only printed. Main then falls through to the
                                    // dispatch below, where a lone -i or -u reaches Log.CloseLog
                                    // and returns.
                                    Console.WriteLine("{0} service fail with exception {1}", name, exc.Message);
                                }
                                break;
                            }
                    }
                }
            }
            args = null;
            // A null or empty table means no switches were given, so Start runs in the foreground
            // on the main thread and blocks until m_evtTerminate is set.
            if (ht == null || ht.Count == 0)
            {
				Start();
			} else if (ht.Contains("-service")) {
                System.ServiceProcess.ServiceBase[] ServicesToRun;
                ServicesToRun = new System.ServiceProcess.ServiceBase[] { new MainService() };

                System.ServiceProcess.ServiceBase.Run(ServicesToRun);
            } else {
                // Any other single switch, including -e, -i and -u, only closes the log before
                // Main returns.
                Log.CloseLog();
            }
		}

		public MainService()
		{
			// 该调用是 Windows.Forms 窗体设计器所必需的。
			InitializeComponent();
		}
		protected override void OnStart(string[] args)
		{
			Log.WriteLog(LogLevel.MESSAGE_ALL, MethodBase.GetCurrentMethod().DeclaringType.Name, "RenveVio starting . . .");
            // OnStart has to return to the service manager, so the blocking Start loop runs on a
            // separate thread.
            m_hServerThread = new Thread(new ThreadStart(Start));
            m_hServerThread.Start();
            Log.WriteLog(LogLevel.MESSAGE_ALL, MethodBase.GetCurrentMethod().DeclaringType.Name, "RenveVio started");
		}

		protected override void OnStop()
		{
			Log.WriteLog(LogLevel.MESSAGE_ALL, MethodBase.GetCurrentMethod().DeclaringType.Name, "LService stopped");
			// Wakes the wait in Start, whose finally block then ends the whole process.
			m_evtTerminate.Set();
		}

		private static void Start()
		{
			try
			{
                int logLevel = 0;
                Function.AppSetting(ref logLevel, "LogLevel");
                Log.LogLevels = logLevel;
                int port = logLevel;
                Function.AppSetting(ref port, "Port");

                {
                    LServer hServer = new LServer(port);
                    Thread hThread = new Thread(new ThreadStart(hServer.Start));
                    hThread.Start();
                    bool bTerminated = false;
                    // WaitOne without a timeout returns only once the event is signalled, so the
                    // loop ends after its first wait.
                    while (!bTerminated)
                    {
                        if (m_evtTerminate.WaitOne())
                        {
                            bTerminated = true;
                        }
                    }
                }
			}
			catch (Exception exc)
			{
				Log.WriteLog(32768, MethodBase.GetCurrentMethod().DeclaringType.Name, "Error in MainService Proess: " + exc.Message);
			}
			finally
			{
                Log.WriteLog(32768, MethodBase.GetCurrentMethod().DeclaringType.Name, "MainService Proess Closed");
				
				// Runs after both normal termination and an exception, so the process always ends
				// with exit code 0, which also stops the LServer thread.
				System.Environment.Exit(0);
			}
		}
	}
}
