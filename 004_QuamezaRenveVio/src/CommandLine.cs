using System;
using System.Collections;

namespace Quameza
{
	public class CommandInfo
	{
		private string m_Command;

		public CommandInfo(string command)
		{
			m_Command = command;
		}

		public string Command
		{
			get
			{
				return m_Command;
			}
		}
	}

	/// <summary>
	/// Picks the program's commands out of its arguments.
	/// </summary>
	public class CommandLine
	{
		private static readonly string[] m_Commands = { "-i", "-u", "-e", "-service" };

		/// <summary>
		/// The known commands among args, lower-cased, keyed by command.
		/// </summary>
		public static Hashtable Parse(string[] args)
		{
			Hashtable ht = new Hashtable();
			foreach (string arg in args)
			{
				string command = arg.ToLower();
				if (Array.IndexOf(m_Commands, command) >= 0)
				{
					ht[command] = new CommandInfo(command);
				}
			}
			return ht;
		}
	}
}
