using System;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Threading;
using System.Text;
using System.Security.Cryptography;


namespace Quameza.RenveVio
{
	/// <summary>
	/// LSession handles one client connection and can run on its own thread.
	/// </summary>
	public class LSession
	{
		private const int m_MAXBUFFUT = 512;

		//--- Internal variables -------------------------------------
		private Socket			m_pClientSocket;

		private LServer	m_LServer;
		private string			m_SessionID = "";
		private string			m_UserName = "";
		private string			m_ConnectedIp = "";
		private string			m_ConnectedHostName = "";
		private int				m_BadCmdCount;
		private DateTime		m_SessionStartTime;
		private object			m_Tag;

		private string			m_BodyType = "";
		private bool			m_Helo_ok;
		private bool			m_MailFrom_ok;
		private bool			m_RcptTo_ok;
		private bool			m_BdatLast_ok;
		private int				iForwordCount;

		/// <summary>
		/// This is called from LServer
		/// </summary>
		/// <param name="clientSocket">Socket object which is used for client communications</param>
		/// <param name="server">LServer object who owns this session</param>
		/// <param name="sessionID">Session ID.</param>
		internal LSession(Socket clientSocket, LServer server, string sessionID)
		{
			m_pClientSocket = clientSocket;
			m_LServer     = server;
			m_SessionID	  = sessionID;
			m_SessionStartTime = DateTime.Now;
		}

		/// <summary>
		/// Reads and processes client commands until the session ends.
		/// </summary>
		/// <param name="stateInfo">Thread pool state (unused).</param>
		public void StartProcessing(Object stateInfo)
		{
			try
			{
				m_ConnectedIp = Core.ParseIP_from_EndPoint(m_pClientSocket.RemoteEndPoint.ToString());
				m_ConnectedHostName = Core.GetHostName(m_ConnectedIp);
				if (m_ConnectedHostName != "")
				{
					SendData(m_ConnectedIp + " is connected, reply = 0\r\n");

					Log.WriteLog(Log.Info, MethodInfo.GetCurrentMethod().DeclaringType.Name, AddSessionStatement(m_ConnectedIp + " is connected, reply = " + "0"));
					
					long StartTick = DateTime.Now.Ticks;
					string readCommand = "";
					while (true)
					{
						// Check if we have data in socket
						if (m_pClientSocket.Available > 0)
						{
							try
							{
								readCommand = ReadLine(true);
								
								string temp_readCommand = "";
								if (readCommand.Length > 10)
								{
									temp_readCommand = readCommand.Replace(readCommand.Substring(readCommand.Length - 10, 10), "XXXXXXXXXXXXXXXXXXXX");
								}
								else
								{
									temp_readCommand = readCommand;
								}								
									
								Log.WriteLog(Log.Debug, MethodInfo.GetCurrentMethod().DeclaringType.Name, AddSessionStatement(temp_readCommand));
								if (SwitchCommand(readCommand)) break;
							}
							catch (ReadException rX)
							{
								if (m_BadCmdCount > m_LServer.MaxBadCommands - 1)
								{
									SendData("421 Too many bad commands, closing transmission channel\r\n");
									break;
								}
								m_BadCmdCount++;
								switch (rX.ReadReplyCode)
								{
									case ReadReplyCode.LengthExceeded :
										SendData("500 Line too long.\r\n");
										Log.WriteLog(Log.Exception, MethodInfo.GetCurrentMethod().DeclaringType.Name, AddSessionStatement("500 Line too long"));
										break;
									case ReadReplyCode.TimeOut :
										SendData("500 Command timeout.\r\n");
										Log.WriteLog(Log.Exception, MethodInfo.GetCurrentMethod().DeclaringType.Name, AddSessionStatement("500 Command timeout"));
										break;
									case ReadReplyCode.UnKnownError :
										SendData("500 UnKnown Error.\r\n");
										Log.WriteLog(Log.Exception, MethodInfo.GetCurrentMethod().DeclaringType.Name, AddSessionStatement("500 UnKnown Error"));
										break;
								}

							}
							catch (Exception x)
							{
								Log.WriteLog(Log.Exception, MethodInfo.GetCurrentMethod().DeclaringType.Name, AddSessionStatement(x.Message));
								if (!m_pClientSocket.Connected)
								{
									break;
								}
								SendData("500 Unkown temp error\r\n");
								Log.WriteLog(Log.Exception, MethodInfo.GetCurrentMethod().DeclaringType.Name, AddSessionStatement("500 Unkown temp error"));
							}
							finally
							{
								StartTick = DateTime.Now.Ticks;
							}
						}
						#region Session timeout
						else
						{
							// No data in receive buffer
							// Determine if session timeout exceeded
							// IMPORTANT: DateTime::Ticks are 100 ns precision, SessionIdleTimeOut in ms, we need to multiple by 10000

							if (DateTime.Now.Ticks > StartTick + (m_LServer.SessionIdleTimeOut * 10000L))
							{
								SendData("421 Session timeout, closing transmission channel\r\n");
								break;
							}

							System.Threading.Thread.Sleep(100); // Don't consume all CPU time
						}
						#endregion
					}
				}
			}
			catch (ThreadInterruptedException x)
			{
				string Dummy = x.Message;
			}
			catch (Exception)
			{
				if (m_pClientSocket.Connected)
				{
					SendData("421 Service not available, closing transmission channel\r\n");
				}
				else
				{
					Log.WriteLog(Log.Exception, MethodInfo.GetCurrentMethod().DeclaringType.Name, AddSessionStatement("Connection is aborted by client machine"));
				}
			}
			finally
			{
				m_LServer.RemoveSession(SessionID);

				Log.WriteLog(Log.Exception, MethodInfo.GetCurrentMethod().DeclaringType.Name, AddSessionStatement("Connection closed"));
				if (m_pClientSocket.Connected)
				{
					m_pClientSocket.Close();
				}
			}
		}

		private bool SwitchCommand(string commandTxt)
		{
			// Split command to parts
			string[] commandTokens = commandTxt.TrimStart(new char[] {}).Split(new char[]{' '});
			
			// Retrieve first parameter which is command
			string command = commandTokens[0].ToUpper().Trim();

			// Retrieve command arguments(Note: this doesn't include command name).
			string argsText = Core.GetArgsText(commandTxt, command);

			switch (command.ToUpper())
			{
				case "READRP.EXE" :
				case "READRP" :
					HandleReadRP(argsText);
					break;
				case "CLOSESERVER" :
					MainService.m_evtTerminate.Set();
					break;
				default:
					SendData("500 command unrecognized\r\n");
					Log.WriteLog(Log.Exception, MethodInfo.GetCurrentMethod().DeclaringType.Name, AddSessionStatement("500 command unrecognized"));
					Log.WriteLog(Log.Exception, MethodInfo.GetCurrentMethod().DeclaringType.Name, AddSessionStatement(command));
					if (m_BadCmdCount > m_LServer.MaxBadCommands - 1)
					{
						SendData("421 Too many bad commands, closing transmission channel\r\n");
						return true;
					}
					m_BadCmdCount++;
					break;
			}

			return false;
		}

		private void HandleReadRP(string sArgText)
		{
			string  sExecutePath = "READRP.EXE";

			string sResult = "";

			try
			{
				sResult = Function.ExternalExecuteToString(sExecutePath, sArgText);

				string temp_sResult = "";
				if (sResult.Length > 25)
				{
					temp_sResult = sResult.Replace(sResult.Substring(10, 15), "XXXXXXXXXXXXXXXXXXXX");
				}
				else
				{
					temp_sResult = sResult;
				}

				Log.WriteLog(Log.Debug, MethodInfo.GetCurrentMethod().DeclaringType.Name, AddSessionStatement(temp_sResult));
				SendData(sResult);
			}
			catch (Exception e)
			{
				Log.WriteLog(Log.Debug, MethodInfo.GetCurrentMethod().DeclaringType.Name, AddSessionStatement(e.Message));
			}
		}

		private void ResetState()
		{
			m_BodyType		= "BodyType_7_bit";
			m_Helo_ok		= true;
			m_MailFrom_ok	= false;
			m_RcptTo_ok		= false;
			m_BdatLast_ok	= false;
		}

		/// <summary>
		/// 패딩한 상태로 SendData를 한다.
		/// </summary>
		/// <param name="data"></param>
		private void SendData(string data)
		{
			string sPaddingData = new string(' ',m_MAXBUFFUT);

			data += sPaddingData;
			data = data.Substring(0,m_MAXBUFFUT);

			byte[] byteStreamData = Encoding.ASCII.GetBytes(data.ToCharArray());
			int    iSendBytes = m_pClientSocket.Send(byteStreamData, byteStreamData.Length, SocketFlags.None);

			if (iSendBytes != byteStreamData.Length)
			{
				throw new Exception("SendData sent less data than requested !");
			}
			if (m_LServer.LogCommands)
			{
				data = data.Replace("\r\n","<CRLF>");
			}
		}

		/// <summary>
		/// 지정된 갯수만큼 문자열을 읽어들인다.
		/// </summary>
		/// <param name="isUnicode"></param>
		/// <returns></returns>
		private string ReadLine(bool isUnicode)
		{
			string strMessage = Core.ReadLine(m_pClientSocket,m_MAXBUFFUT,m_LServer.CommandIdleTimeOut,true,isUnicode);

			return strMessage;
		}

		/// <summary>
		/// Gets session id.
		/// </summary>
		public string SessionID
		{
			get
			{
				return m_SessionID;
			}
		}

		/// <summary>
		/// Gets session user or null if user has not logged in yet.
		/// </summary>
		public string UserName
		{
			get
			{
				return m_UserName;
			}
		}

		/// <summary>
		/// Returns EndPoint data.
		/// </summary>
		public EndPoint LocalEndPoint
		{
			get
			{
				return m_pClientSocket.LocalEndPoint;
			}
		}

		/// <summary>
		/// Returns EndPoint data.
		/// </summary>
		public EndPoint RemoteEndPoint
		{
			get
			{
				return m_pClientSocket.RemoteEndPoint;
			}
		}

		/// <summary>
		/// Gets session start time.
		/// </summary>
		public DateTime SessionStartTime
		{
			get
			{
				return m_SessionStartTime;
			}
		}

		public string BodyType
		{
			get
			{
				return m_BodyType;
			}
		}
		/// <summary>
		/// Gets/Sets session tag. You can associate some object to the session by using this property.
		/// </summary>
		public object Tag
		{
			get
			{
				return m_Tag;
			}
			set
			{
				m_Tag = value;
			}
		}

		private string  AddSessionStatement(string text)
		{
			StringBuilder sB = new StringBuilder();
			sB.Append("<<");
			sB.Append(m_SessionID);
			sB.Append(">> - ");
			sB.Append(text);
			sB.Append("\r\n");		

			return sB.ToString();
		}
	}
}
