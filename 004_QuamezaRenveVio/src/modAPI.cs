/*
 * Declares the Win32 service-control functions and structures from advapi32, plus kernel32's
 * RtlMoveMemory, that are needed to give a Windows service failure actions. The handles are passed
 * as int. SERVICE_FAILURE_ACTIONS holds its action list as a raw address in lpsaActions, so an
 * SC_ACTION array has to be copied into unmanaged memory with CopyMemory, and that memory's
 * address and count (cActions) are then set before ChangeServiceConfig2A is called with
 * SERVICE_CONFIG_FAILURE_ACTIONS.
 */
using System;
using System.Runtime.InteropServices;

namespace Quameza.RenveVio
{
	/// <summary>
	/// advapi32 and kernel32 declarations for the service's failure actions.
	/// </summary>
	public class modAPI
	{
		public enum ServiceControlManagerType
		{
			SC_MANAGER_ALL_ACCESS = 0xF003F
		}

		public enum ACCESS_TYPE
		{
			SERVICE_ALL_ACCESS = 0xF01FF
		}

		public enum InfoLevel
		{
			SERVICE_CONFIG_FAILURE_ACTIONS = 2
		}

		public enum SC_ACTION_TYPE
		{
			SC_ACTION_RESTART = 1
		}

		[StructLayout(LayoutKind.Sequential)]
		public struct SC_ACTION
		{
			public SC_ACTION_TYPE SCActionType;
			/// <summary>
			/// Under the Win32 API, this is the wait in milliseconds before the action runs; with
			/// SC_ACTION_RESTART, the action restarts the service.
			/// </summary>
			public int Delay;
		}

		[StructLayout(LayoutKind.Sequential, CharSet = CharSet.Ansi)]
		public struct SERVICE_FAILURE_ACTIONS
		{
			/// <summary>
			/// The number of seconds without a failure after which Windows resets the failure count
			/// to zero.
			/// </summary>
			public int dwResetPeriod;
			public string lpRebootMsg;
			public string lpCommand;
			public int cActions;
			/// <summary>
			/// The address of the SC_ACTION array in unmanaged memory, not the array itself.
			/// </summary>
			public int lpsaActions;
		}

		[DllImport("advapi32.dll")]
		public static extern int OpenSCManagerA(string lpMachineName, string lpDatabaseName, ServiceControlManagerType dwDesiredAccess);

		[DllImport("advapi32.dll")]
		public static extern int LockServiceDatabase(int hSCManager);

		[DllImport("advapi32.dll")]
		public static extern int OpenServiceA(int hSCManager, string lpServiceName, ACCESS_TYPE dwDesiredAccess);

		[DllImport("advapi32.dll")]
		public static extern bool ChangeServiceConfig2A(int hService, InfoLevel dwInfoLevel, ref SERVICE_FAILURE_ACTIONS lpInfo);

		[DllImport("advapi32.dll")]
		public static extern bool UnlockServiceDatabase(int hSCLock);

		[DllImport("advapi32.dll")]
		public static extern bool CloseServiceHandle(int hSCObject);

		[DllImport("kernel32.dll", EntryPoint = "RtlMoveMemory")]
		public static extern void CopyMemory(IntPtr pDst, SC_ACTION[] pSrc, int byteLen);
	}
}
