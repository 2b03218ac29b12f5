/*
 * Installs the Windows service, rewrites its ImagePath registry value so the quoted executable
 * path is followed by " -service", and then sets failure actions that restart the service after
 * each of its first three failures. Install runs the base installation before touching the
 * registry, and the AfterInstall handler then opens the service manager, locks its database, opens
 * the service and applies the failure actions.
 */
using System;
using System.ComponentModel;
using System.Configuration.Install;
using System.Collections;
using Microsoft.Win32;

namespace Quameza.RenveVio
{
	/// <summary>
	/// Installs the service and configures its failure actions.
	/// </summary>
	[RunInstaller(true)]
	public partial class ProjectInstaller : System.Configuration.Install.Installer
	{
		private System.ServiceProcess.ServiceProcessInstaller serviceProcessInstaller1;
		private System.ServiceProcess.ServiceInstaller serviceInstaller1;

		public ProjectInstaller()
		{
			// This call is required by the Designer.
			InitializeComponent();

			// Setting failure actions in AfterInstall means the service already exists in the
			// service manager when it is opened by name.
			this.AfterInstall += new System.Configuration.Install.InstallEventHandler(this.ProjectInstaller_AfterInstall);

		}

		public override void Install(IDictionary stateServer)
		{
			string oPath = "", path = "";
			
			try
			{
				// This must run first, because the service's registry key read below is created by
				// the base installation.
				base.Install(stateServer);

				RegistryKey oSystem = Registry.LocalMachine.OpenSubKey("System");
				RegistryKey oCurrentControlSet = oSystem.OpenSubKey("CurrentControlSet");
				RegistryKey oServices = oCurrentControlSet.OpenSubKey("Services");
				RegistryKey oService = oServices.OpenSubKey(serviceInstaller1.ServiceName, true);

				oPath = oService.GetValue("ImagePath").ToString();
				path = oPath;
				// Quoting keeps a path with spaces as one token; for example, C:\x\svc.exe becomes
				// "C:\x\svc.exe" -service.
				if(!path.StartsWith("\""))
					path = "\"" + path + "\"";

				path += " -service";
				oService.SetValue("ImagePath", path);

			}
			catch(Exception ex)
			{
				// Errors here are written to the console and not rethrown, so the installation
				// carries on.
				Console.WriteLine("An exception was thrown during service installation:\n" + ex.ToString());
			}
		}

		public override void Uninstall(IDictionary stateServer)
		{
			try
			{
			}
			finally
			{

				base.Uninstall(stateServer);
			}


		}


		private void ProjectInstaller_AfterInstall(object sender, System.Configuration.Install.InstallEventArgs e)
		{
			// Each handle is kept as an int; a value below 1 is treated as a failure by the checks
			// below.
			int SCMHandle = 0, hLock = 0, svcHandle = 0;
			bool bRunning = false;
			modAPI.SERVICE_FAILURE_ACTIONS uFailures;
			modAPI.SC_ACTION[] Action = new modAPI.SC_ACTION[3];
			IntPtr lptr = IntPtr.Zero;


			try
			{
				SCMHandle = modAPI.OpenSCManagerA(null, null, modAPI.ServiceControlManagerType.SC_MANAGER_ALL_ACCESS);
				if(SCMHandle < 1) throw new Exception("Unable to open the Services Manager.");

				hLock =  modAPI.LockServiceDatabase(SCMHandle);
				if(hLock < 1) throw new Exception("Unable to lock the Services Manager.");

				svcHandle = modAPI.OpenServiceA(SCMHandle, serviceInstaller1.ServiceName, modAPI.ACCESS_TYPE.SERVICE_ALL_ACCESS);
				if(svcHandle < 1) throw new Exception("Unable to open the Service for modification.");

				//Failure actions
				uFailures.dwResetPeriod	= 0;
				uFailures.lpRebootMsg	= "";
				uFailures.lpCommand		= "";
				// The service manager reads this count from the array, so it must match the three
				// entries filled in next.
				uFailures.cActions		= Action.Length;

				Action[0].Delay = 60000;
				Action[0].SCActionType = modAPI.SC_ACTION_TYPE.SC_ACTION_RESTART;

				Action[1].Delay = 60000;
				Action[1].SCActionType = modAPI.SC_ACTION_TYPE.SC_ACTION_RESTART;
    
				Action[2].Delay = 60000;
				Action[2].SCActionType = modAPI.SC_ACTION_TYPE.SC_ACTION_RESTART;

				// Room is allocated for exactly three SC_ACTION structures, and their address is
				// passed as lpsaActions.
				lptr =  System.Runtime.InteropServices.Marshal.AllocHGlobal(System.Runtime.InteropServices.Marshal.SizeOf(Action[0])*3);
				modAPI.CopyMemory(lptr, Action, System.Runtime.InteropServices.Marshal.SizeOf(Action[0])*3);
				uFailures.lpsaActions	= lptr.ToInt32();
				bRunning = modAPI.ChangeServiceConfig2A(svcHandle, modAPI.InfoLevel.SERVICE_CONFIG_FAILURE_ACTIONS, ref uFailures);
				if(!bRunning) throw new Exception("Unable to set the Service Failure Actions.");

			}
			catch(Exception ex)
			{
				throw new Exception(ex.Message);
			}
			finally
			{

				// Resources are released in reverse order of acquisition, and only those actually
				// obtained are closed.
				System.Runtime.InteropServices.Marshal.FreeHGlobal(lptr);
				if(svcHandle > 0) modAPI.CloseServiceHandle(svcHandle);
				if(hLock > 0) modAPI.UnlockServiceDatabase(hLock);
				if(SCMHandle != 0) modAPI.CloseServiceHandle(SCMHandle);
			}
		}	
	}
}
