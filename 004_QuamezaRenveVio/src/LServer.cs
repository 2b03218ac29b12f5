using System;
using System.Collections;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Threading;

namespace Quameza.RenveVio
{
	/// <summary>
	/// LServer listens on its port and runs one LSession per client on the thread pool.
	/// </summary>
	public class LServer
	{
		private int			m_Port;
		private int			m_MaxBadCommands		= 8;
		private int			m_SessionIdleTimeOut	= 60000;
		private int			m_CommandIdleTimeOut	= 10000;
		private bool		m_LogCommands			= false;
		private Hashtable	m_htSessions			= Hashtable.Synchronized(new Hashtable());

		public LServer(int port)
		{
			m_Port = port;
			Function.AppSetting(ref m_MaxBadCommands, "MaxBadCommands");
			Function.AppSetting(ref m_SessionIdleTimeOut, "SessionIdleTimeOut");
			Function.AppSetting(ref m_CommandIdleTimeOut, "CommandIdleTimeOut");
		}

		/// <summary>
		/// Accepts clients until the process ends.
		/// </summary>
		public void Start()
		{
			try
			{
				TcpListener listener = new TcpListener(IPAddress.Any, m_Port);
				listener.Start();
				Log.WriteLog(Log.Info, MethodBase.GetCurrentMethod().DeclaringType.Name, "Listening on port " + m_Port);
				while (true)
				{
					Socket clientSocket = listener.AcceptSocket();
					string sessionID = Guid.NewGuid().ToString();
					LSession session = new LSession(clientSocket, this, sessionID);
					m_htSessions.Add(sessionID, session);
					ThreadPool.QueueUserWorkItem(new WaitCallback(session.StartProcessing));
				}
			}
			catch (Exception exc)
			{
				Log.WriteLog(Log.Exception, MethodBase.GetCurrentMethod().DeclaringType.Name, "Error in LServer: " + exc.Message);
				throw;
			}
		}

		public void RemoveSession(string sessionID)
		{
			m_htSessions.Remove(sessionID);
		}

		public int MaxBadCommands
		{
			get { return m_MaxBadCommands; }
			set { m_MaxBadCommands = value; }
		}

		/// <summary>
		/// Milliseconds a session may stay silent before it is closed.
		/// </summary>
		public int SessionIdleTimeOut
		{
			get { return m_SessionIdleTimeOut; }
			set { m_SessionIdleTimeOut = value; }
		}

		/// <summary>
		/// Milliseconds a started command line may wait for its next data.
		/// </summary>
		public int CommandIdleTimeOut
		{
			get { return m_CommandIdleTimeOut; }
			set { m_CommandIdleTimeOut = value; }
		}

		public bool LogCommands
		{
			get { return m_LogCommands; }
			set { m_LogCommands = value; }
		}
	}
}
