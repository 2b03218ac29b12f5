using System;
using System.IO;
using System.Reflection;
using NSpring.Logging;
using NSpring.Logging.Loggers;

namespace Quameza.RenveVio
{
	/// <summary>
	/// Log에 대한 요약 설명입니다.
	/// </summary>
	public class Log
	{
		//로그레벨
		public const int Debug			= 1;
		public const int Verbose	= 8;
		public const int Config			= 64;
		public const int Info			= 512;
		public const int Warning		= 4096;
		public const int Exception	= 32768;

		private static int LogLevel = 0;

		//화일명 맴버
	    private static System.Collections.Hashtable		m_htLogger			= new System.Collections.Hashtable();
		private static object															m_oMonitor			= new object();

		public Log()
		{
		}

		#region Properties

		/// <summary>
		/// 로그레벨을 설정한다.
		/// Debug			= 1;
		/// Verbose	= 8;
		/// Config		= 64;
		/// Info			= 512;
		/// Warning		= 4096;
		/// Exception	= 32768;
		/// </summary>
		public static int LogLevels
		{
			set
			{
				LogLevel = value;
			}
		}
		#endregion

		private static string  GetAssemblyName(Assembly oCallingAssembly)
		{
			if(oCallingAssembly == null)
			{
				return "";
			}

			AssemblyName oAssemblyName = oCallingAssembly.GetName();
			if(oAssemblyName == null)
			{
				return "";
			}

			return oAssemblyName.Name;
		}		
		
		private static NSpring.Logging.Level  Int2Level(int iLogLevel)
		{
			switch(iLogLevel)
			{
				case Debug:
					return NSpring.Logging.Level.Debug;
				case Verbose:
					return NSpring.Logging.Level.Verbose;
				case Config:
					return NSpring.Logging.Level.Config;
				case Info:
					return NSpring.Logging.Level.Info;
				case Warning:
					return NSpring.Logging.Level.Warning;
				case Exception:
					return NSpring.Logging.Level.Exception;
				default:
					return NSpring.Logging.Level.Info;
			}
		}
		/// <summary>
		/// 지정된 위치에 로그 화일을 생성한다.
		/// </summary>
		/// <param name="sLogPath">로그가 생성될 절대경로</param>
		/// <param name="oCallingAssembly">호출자의 Assembly</param>
		/// <returns></returns>
		private static FileLogger CreateLog(string sLogPath, Assembly oCallingAssembly)
		{
			//현재 어셈블리명(프로그램명)을 가져온다.
			string sAssemblyName = GetAssemblyName(oCallingAssembly);
			if(sAssemblyName.Length == 0)
			{
				return null;
			}

			//로그패스가 넘겨지지 않았으면 호출자의 패스정보에서 가져온다.
			if(sLogPath.Length == 0)
			{
				//호출자의 경로정보를 가져온다.
				string  sCallingAssemblyPath = oCallingAssembly.Location;
				if(!File.Exists(sCallingAssemblyPath))
					return null;

				FileInfo oFileInfo = new FileInfo(sCallingAssemblyPath);
				if(oFileInfo == null)
				{
					return null;
				}

				sLogPath = oFileInfo.Directory.Parent.FullName+"\\Log\\";
			}

			//패스명뒤에 year + month 를 추가한다.
			sLogPath = sLogPath+DateTime.Now.ToString("yyyyMM");

			//파일명을 조립한다.(path + assemblyname + current date)
			string  sFilePathName = sLogPath + "\\" + sAssemblyName + System.DateTime.Now.ToString("yyyyMMdd") + ".log";

			//파일로그를 생성하여 리턴한다.
			FileLogger oFileLogger = Logger.CreateFileLogger(sFilePathName, "{ts} [{ln:1w}] {msg}");
			oFileLogger.Level = NSpring.Logging.Level.Debug;
			oFileLogger.Encoding = System.Text.Encoding.UTF8;
			oFileLogger.Open();
		
			return oFileLogger;
		}
		
		/// <summary>
		/// 로그화일을 닫는다.
		/// </summary>
		public static void CloseLog()
		{
			Assembly oCallingAssembly = System.Reflection.Assembly.GetCallingAssembly();
			string  sAssemblyName = GetAssemblyName(oCallingAssembly);

			if(m_htLogger.Contains(sAssemblyName))
			{
				LogClass oLogClass = (LogClass) m_htLogger[sAssemblyName];

				FileLogger oLogger = oLogClass.Logger;
				oLogger.Close();
			}
		}

		/// <summary>
		/// 지정된 위치에 로그 화일을 생성한다.
		/// </summary>
		/// <param name="sLogPath"></param>
		public static void InitLog(string sLogPath)
		{
			Assembly oCallingAssembly = System.Reflection.Assembly.GetCallingAssembly();
			InitLog(sLogPath, oCallingAssembly);
		}
		private static void InitLog(string sLogPath, Assembly oCallingAssembly)
		{
			FileLogger oLogger = null;

			//어셈블리 명을 가져온다.
			string  sAssemblyName = GetAssemblyName(oCallingAssembly);
			if(sAssemblyName.Length == 0)
			{
				return;
			}

			System.Threading.Monitor.Enter(m_htLogger);
			try
			{
				if(!m_htLogger.Contains(sAssemblyName))
				{
					//로그파일을 생성한다.
					oLogger = CreateLog(sLogPath, oCallingAssembly);

					LogClass oLogClass = new LogClass();
					oLogClass.Logger = oLogger;

					//파일로거를 해쉬테이블에 저장한다.
					m_htLogger.Add(sAssemblyName, oLogClass);
				}
			}
			finally
			{
				System.Threading.Monitor.Exit(m_htLogger);
			}
		}		
		
		/// <summary>
		/// 로그화일의 패스를 가져온다.
		/// </summary>
		public static string Path
		{
			get
			{
				Assembly oCallingAssembly = System.Reflection.Assembly.GetCallingAssembly();
				string  sAssemblyName = GetAssemblyName(oCallingAssembly);

				if(m_htLogger.Contains(sAssemblyName))
				{
					LogClass oLogClass = (LogClass) m_htLogger[sAssemblyName];

					FileLogger oLogger = oLogClass.Logger;
					if(File.Exists(oLogger.FilePath))
					{
						FileInfo oFileInfo = new FileInfo(oLogger.FilePath);
						return oFileInfo.DirectoryName;
					}
				}

				return "";				
			}
		}
		
		/// <summary>
		/// 로그메시지를 화일에 기록한다.
		/// </summary>
		/// <param name="iLogLevel">로그레벨</param>
		/// <param name="sMethod">메소드명</param>
		/// <param name="sFormat">포맷</param>
		/// <param name="args">가변인자</param>
		public static void WriteLog(int iLogLevel, string sMethod, string sFormat, params object[] args)
		{
			string  sLogMessage = string.Format(sFormat, args);
		
			Assembly oCallingAssembly = System.Reflection.Assembly.GetCallingAssembly();

			//로그를 기록한다.
			WriteLog(iLogLevel, sMethod, sLogMessage, oCallingAssembly) ;
		}

		/// <summary>
		/// 로그메시지를 화일에 기록한다.
		/// </summary>
		/// <param name="iLogLevel">로그레벨</param>
		/// <param name="sMethod">메소드명</param>
		/// <param name="sLogMessage">로그메시지</param>
		public static void WriteLog(int iLogLevel, string sMethod, string sLogMessage)
		{
			Assembly oCallingAssembly = System.Reflection.Assembly.GetCallingAssembly();

			//로그를 기록한다.
			WriteLog(iLogLevel, sMethod, sLogMessage, oCallingAssembly) ;
		}		
		
		private class LogClass
		{
			internal FileLogger Logger;
			internal string LogDate = System.DateTime.Now.ToString("yyyyMMdd");
		}			
		
		/// <summary>
		/// 로그화일에 로그출력
		/// </summary>
		/// <param name="iLogLevel">로그레벨</param>
		/// <param name="sMethod">메소드명</param>
		/// <param name="sLogMessage">로그메시지</param>
		/// <param name="oCallingAssembly">호출자의 Assembly</param>
		private static void WriteLog(	int iLogLevel,
			string  sMethod,
			string  sLogMessage,
			Assembly oCallingAssembly)
		{
			try
			{
				//로그레벨이 설정된 로그레벨보다 낮으면 리턴한다.
				if(iLogLevel < LogLevel) 
					return;

				FileLogger oLogger = null;

				string  sAssemblyName = GetAssemblyName(oCallingAssembly);

				//지정된 이름의 화일로거가 없으면 로그화일을 생성한다.
				if(!m_htLogger.Contains(sAssemblyName))
				{
					InitLog("", oCallingAssembly);	
				}
				//지정된 아이디의 화일로거가 있으면
				if(m_htLogger.Contains(sAssemblyName))
				{
					//로그정보를 클래스에 저장한다.(파일로거, 오늘날짜)
					LogClass oLogClass = (LogClass) m_htLogger[sAssemblyName];

					oLogger = oLogClass.Logger;
	
					//해쉬테이블에 저장된 날짜를 가져와 오늘날짜와 비교한다.
					if(oLogClass.LogDate != System.DateTime.Now.ToString("yyyyMMdd"))
					{
						//참조를 끊는다.
						if(oLogger.IsOpen)
						{
							oLogger.Close();
						}
						
						m_htLogger.Remove(sAssemblyName);

						//로그를 생성한다.
						InitLog("", oCallingAssembly);

						// 해싱테이블에서 로그화일을 가져온다.
						if(m_htLogger.Contains(sAssemblyName))
						{
							oLogClass = (LogClass) m_htLogger[sAssemblyName];
							oLogger = oLogClass.Logger;
						}			
					}			
				}
				
				//로거가 지정되어 있으면
				if(oLogger != null)
				{
					//로그를 출력한다.
					sLogMessage += "\r\n";
					Console.WriteLine(sLogMessage);
					
					oLogger.Log(Int2Level(iLogLevel), sMethod + "\t" + sLogMessage);
					oLogger.Flush();
				}	
			}
			catch
			{
			}
		}
	}
}
