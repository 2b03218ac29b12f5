using System;
using System.Configuration;
using System.Diagnostics;

namespace Quameza
{
	/// <summary>
	/// Settings and external program helpers.
	/// </summary>
	public class Function
	{
		/// <summary>
		/// Sets value from the program's .config appSettings key; a missing key leaves it as it is.
		/// </summary>
		public static void AppSetting(ref int value, string key)
		{
			string setting = ConfigurationManager.AppSettings[key];
			if (setting != null)
			{
				value = int.Parse(setting);
			}
		}

		/// <summary>
		/// Runs the program with the arguments and returns what it wrote to standard output.
		/// </summary>
		public static string ExternalExecuteToString(string program, string arguments)
		{
			ProcessStartInfo startInfo = new ProcessStartInfo(program, arguments);
			startInfo.UseShellExecute = false;
			startInfo.RedirectStandardOutput = true;
			startInfo.CreateNoWindow = true;
			using (Process process = Process.Start(startInfo))
			{
				string output = process.StandardOutput.ReadToEnd();
				process.WaitForExit();
				return output;
			}
		}
	}
}
