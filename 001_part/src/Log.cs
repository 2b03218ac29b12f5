/*
 * Writes daily log files through NSpring FileLogger objects cached in a static Hashtable keyed by
 * file-name prefix. WriteLog and WriteAllotMentLog drop messages below the LogLevels threshold and
 * create their logger on first use. On the first write after the calendar date changes they close
 * the old file, reread the archive period from web.config, prune old logs with ArchieveLog and
 * open a new dated file. LogPath should be set before the first write, because every file path is
 * built from it. Any exception inside a write or an archive pass is caught and discarded.
 */
using System;
using System.IO;
using System.Text;
using System.Web;
using System.Diagnostics;
using System.Configuration;
using System.Reflection;
using System.Collections;
using NSpring.Logging;
using System.Threading;
using System.Web.Configuration;

public class Log
{
    /// <summary>
    /// Underlying values are Debug 0, Info 1, Warning 2, Config 3, PROCESS 4 and Exception 5; the
    /// upper-case and Error/EXCEP names are aliases of these. The numeric value is what the
    /// LogLevel threshold compares against.
    /// </summary>
    public enum Type { Debug=0,Info,Warning,Config,Exception=5,DEBUG=Debug,INFO=Info,PROCESS=4,ERROR=Exception,EXCEP=Exception,Error=Exception};
    /// <summary>
    /// Minimum Type value that gets written. For example, 2 drops Debug and Info but keeps Warning,
    /// Config, PROCESS and Exception.
    /// </summary>
    static private int LogLevel = 0;
    /// <summary>
    /// Directory that the log files are written to. With the default empty value, the built path
    /// begins with a backslash.
    /// </summary>
    static private string m_sLogPath = "";
    static private string m_sLogPrefix = "TMS_";
    /// <summary>
    /// Days of logs to keep. It is overwritten from the ArchieveLogPeriod appSetting at each date
    /// rollover.
    /// </summary>
    static private int ArchieveLogPeriod = 7;
    /// <summary>
    /// Maps a key prefix ("TMS_" or "TMS_AllotMent_") to its LogClass. Check-and-add in InitLog
    /// runs under a Monitor lock on this table.
    /// </summary>
    static private Hashtable m_htLogger = new Hashtable();
    static private object m_oMonitor = new Object();
    public static int LogLevels
    {
        set
        {
           
           LogLevel = value;
        }
    }

    public static string LogPath
    {
        set
        {
            m_sLogPath = value; 
        }
    }

    /// <summary>
    /// PROCESS has no case of its own, so it falls to the default and is written at Info level.
    /// </summary>
    private static Level Int2Level(Log.Type LogLevel)
    {
        switch (LogLevel)
        {
            case Log.Type.Debug:
                return Level.Debug;
            case Log.Type.Config:
                return Level.Config;
            case Log.Type.Info:
                return Level.Info;
            case Log.Type.Warning:
                return Level.Warning;
            case Log.Type.Exception:
                return Level.Exception;
            default:
                return Level.Info;
        }
    }

    private class LogClass
    {
        public NSpring.Logging.Loggers.FileLogger Logger;
        /// <summary>
        /// Captured when the entry is created. The write methods compare it with today's date to
        /// detect a rollover.
        /// </summary>
        public string LogDate = System.DateTime.Now.ToString("yyyyMMdd");
    }

    /// <summary>
    /// Returns "" for a null assembly or name, so callers can use the result directly as a table
    /// key.
    /// </summary>
    private static string GetAssemblyName(Assembly oCallingAssembly)
    {
        if (oCallingAssembly == null)
        {
            return "";
        }

        AssemblyName oName = oCallingAssembly.GetName();
        if (oName == null)
        {
            return "";
        }

        return oName.Name;
    }

    /// <summary>
    /// The file name is the key plus today's yyyyMMdd, e.g. "TMS_" plus eight digits plus ".log".
    /// It is placed under m_sLogPath, not under the sLogPath argument.
    /// </summary>
    private static NSpring.Logging.Loggers.FileLogger CreateLog(String sLogPath, String sKey)
    {
        String sFileName = "";
        sFileName = sKey + DateTime.Now.ToString("yyyyMMdd");

        String sPath = m_sLogPath + "\\" + sFileName + ".log";
        NSpring.Logging.Loggers.FileLogger oLog = Logger.CreateFileLogger(sPath, "{ts} [{ln:1w}] {msg}");

        // The logger itself accepts every level, so all filtering is done by the LogLevel check in
        // the write methods.
        oLog.Level = Level.Debug;
        oLog.Encoding = Encoding.UTF8;
        oLog.Open();

        return oLog;
    }

    /// <summary>
    /// Looks up the calling assembly's simple name as the key. It closes only a logger stored under
    /// that exact name, and the entry stays in the table.
    /// </summary>
    public static void CloseLog()
    {
        Assembly oCallingAssembly = Assembly.GetCallingAssembly();
        String sKey = GetAssemblyName(oCallingAssembly);
        if (m_htLogger.Contains(sKey))
        {   
            Log.LogClass oClass = (Log.LogClass)m_htLogger[sKey];
            NSpring.Logging.Loggers.FileLogger oLog = oClass.Logger;
            oLog.Close();
        }
    }

    /// <summary>
    /// Keys the logger by m_sLogPrefix rather than by the calling assembly, so this creates the
    /// same "TMS_" logger that WriteLog uses.
    /// </summary>
    public static void InitLog(String sLogPath)
    {
        Assembly oCallingAssembly = Assembly.GetCallingAssembly();
        InitLog(sLogPath, oCallingAssembly);
    }

    static private void InitLog(String sLogPath, String sKey)
    {
        NSpring.Logging.Loggers.FileLogger oLog = null;
        // An empty key creates nothing, and the caller then finds no logger and skips the write.
        if (sKey.Length == 0)
        {
            return;
        }
        
        try
        {
            // The lock keeps two threads from both seeing the key absent and adding it twice,
            // which would make Hashtable.Add throw.
            Monitor.Enter(m_htLogger);
            if (!m_htLogger.Contains(sKey))
            {
                oLog = CreateLog(sLogPath, sKey);	
                Log.LogClass oClass = new Log.LogClass();
                oClass.Logger = oLog;
                m_htLogger.Add(sKey, oClass);
            }			
        }
        finally
        {
            Monitor.Exit(m_htLogger);
        }
        
    }

    /// <summary>
    /// The assembly argument is not used; the key is always m_sLogPrefix.
    /// </summary>
    static private void InitLog(String sLogPath, Assembly oCallingAssembly)
    {
        NSpring.Logging.Loggers.FileLogger oLog = null;
        String sKey = m_sLogPrefix;
        if (sKey.Length == 0)
        {
            return;
        }

        try
        {
            Monitor.Enter(m_htLogger);
            if (!m_htLogger.Contains(sKey))
            {
                oLog = CreateLog(sLogPath, sKey);
                Log.LogClass oClass = new Log.LogClass();
                oClass.Logger = oLog;
                m_htLogger.Add(sKey, oClass);
            }
        }
        finally
        {
            Monitor.Exit(m_htLogger);
        }
    }

    /// <summary>
    /// The calling assembly is read but not passed on, so every caller shares the one "TMS_" file.
    /// </summary>
    static public void WriteLog(Type LogLevel, String sMethod, String sLogMessage)
    {
        Assembly oCallingAssembly = Assembly.GetCallingAssembly();
        WriteLog1(LogLevel, sMethod, sLogMessage);
    }

    static public void WriteAllotMentLog(Type LogLevel, String sMethod, String sLogMessage)
    {
        Assembly oCallingAssembly = Assembly.GetCallingAssembly();
        WriteAllotLog(LogLevel, sMethod, sLogMessage);
    }

    static private void WriteLog1(Type eType, String sMethod, String sLogMessage)
    {        
        try
        {
            // The enum's integer value is compared with LogLevel; anything below the threshold
            // returns before any file work.
            if (Convert.ToInt16(eType) < LogLevel)
            {
                return;
            }
            NSpring.Logging.Loggers.FileLogger oLog = null;
            String sKey = m_sLogPrefix;
            if (!m_htLogger.Contains(sKey))
            {
                InitLog("", sKey);
            }
            if (m_htLogger.Contains(sKey))
            {
                Log.LogClass oClass = (Log.LogClass)m_htLogger[sKey];
                oLog = oClass.Logger;
                //檢查日期是否跨Day2.1
                if (oClass.LogDate != DateTime.Now.ToString("yyyyMMdd"))
                {
                    if (oLog.IsOpen)
                    {
                        oLog.Close();
                    }
                    // Removing the entry makes the InitLog call below create a fresh logger with
                    // today's date in both its file name and its LogDate.
                    m_htLogger.Remove(sKey);
                    System.Configuration.Configuration rootWebConfig1 =   System.Web.Configuration.WebConfigurationManager.OpenWebConfiguration(System.Web.HttpRuntime.AppDomainAppVirtualPath);
                    // If the setting is missing or not a number, the exception reaches the outer
                    // catch. This message is then lost, and the next call re-creates the logger
                    // without archiving.
                    ArchieveLogPeriod = Convert.ToInt32(rootWebConfig1.AppSettings.Settings["ArchieveLogPeriod"].Value);
                    if (ArchieveLogPeriod < 1)
                    {
                        ArchieveLogPeriod = 7;
                    }

                    // Pruning runs only on a date rollover, not when the first logger is created.
                    ArchieveLog();
                    InitLog("", sKey);
                    if (m_htLogger.Contains(sKey))
                    {
                        oClass = (Log.LogClass)m_htLogger[sKey];
                        oLog = oClass.Logger;
                    }
                }
            }

            if (oLog != null)
            {


            // The "\r" is appended before both the console echo and the file write, so both
            // outputs carry it.
            sLogMessage = sLogMessage + "\r";
                System.Console.WriteLine(sLogMessage);
                // The method name and the message are joined by a tab. The logger is flushed after
                // each line, so the entry is on disk even if the process stops.
                oLog.Log(Int2Level(eType), sMethod + "\t" + sLogMessage);
                oLog.Flush();
            }
        }
        catch (Exception oException)
        {
        }
    }

    static private void WriteAllotLog(Type eType, String sMethod, String sLogMessage)
    {
        try
        {
            if (Convert.ToInt16(eType) < LogLevel)
            {
                return;
            }
            NSpring.Logging.Loggers.FileLogger oLog = null;
            // A separate key, and so a separate daily file, keeps allotment messages apart from
            // the main log while sharing the same level filter and rollover handling.
            String sKey = m_sLogPrefix + "AllotMent_";
            if (!m_htLogger.Contains(sKey))
            {
                InitLog("", sKey);
            }
            if (m_htLogger.Contains(sKey))
            {
                Log.LogClass oClass = (Log.LogClass)m_htLogger[sKey];
                oLog = oClass.Logger;
                //檢查日期是否跨Day2.1
                if (oClass.LogDate != DateTime.Now.ToString("yyyyMMdd"))
                {
                    if (oLog.IsOpen)
                    {
                        oLog.Close();
                    }
                    m_htLogger.Remove(sKey);
                    System.Configuration.Configuration rootWebConfig1 = System.Web.Configuration.WebConfigurationManager.OpenWebConfiguration(System.Web.HttpRuntime.AppDomainAppVirtualPath);
                    ArchieveLogPeriod = Convert.ToInt32(rootWebConfig1.AppSettings.Settings["ArchieveLogPeriod"].Value);
                    if (ArchieveLogPeriod < 1)
                    {
                        ArchieveLogPeriod = 7;
                    }
                    ArchieveLog();
                    InitLog("", sKey);
                    if (m_htLogger.Contains(sKey))
                    {
                        oClass = (Log.LogClass)m_htLogger[sKey];
                        oLog = oClass.Logger;
                    }
                }
            }

            if (oLog != null)
            {
                sLogMessage = sLogMessage + "\r";
                System.Console.WriteLine(sLogMessage);
                oLog.Log(Int2Level(eType), sMethod + "\t" + sLogMessage);
                oLog.Flush();
            }
        }
        catch (Exception oException)
        {
        }
    }

    static private void ArchieveLog()
    {
        try
        {
            // Scans the parent of the log directory, so sibling folders of m_sLogPath are checked
            // as well.
            String sDirPath = Directory.GetParent(m_sLogPath).ToString();
            if (!Directory.Exists(sDirPath))
            {
                return;
            }
            // A positive period is negated so AddDays moves back. For example, 7 becomes -7, and
            // both cutoffs are taken from seven days ago.
            int iday = ArchieveLogPeriod;
            if (ArchieveLogPeriod > 0)
            {
                iday = -1 * iday;
            }
            String sLookBackYYYYMM = DateTime.Now.AddDays(iday).ToString("yyyyMM");
            String sLogPreyyyyMMdd = DateTime.Now.AddDays(iday).ToString("yyyyMMdd");
            String[] sDirs = Directory.GetDirectories(sDirPath);
            for (int i=0; i<sDirs.Length; i++)
            {
                // Uses only the last six characters of each folder path as its name, and rebuilds
                // the path from them. Fixed-width yyyyMM strings compare in date order, so an
                // earlier month sorts lower.
                String sDir = sDirs[i].Substring(sDirs[i].Length - sLookBackYYYYMM.Length);
                if (sDir.CompareTo(sLookBackYYYYMM) < 0)
                {
                    // Folders from months before the cutoff month are deleted recursively, with
                    // all their files.
                    Directory.Delete(sDirPath + "\\" + sDir,true);
                }
                else
                {
                    String[] sFiles = Directory.GetFiles(sDirPath + "\\" + sDir);
                    for (int j=0; j<sFiles.Length; j++)
                    {
                        // Takes the eight characters that end four before the name's end. For
                        // "…yyyyMMdd.log", this is the date, which is compared as a string with
                        // the cutoff day.
                        String sLog = sFiles[j].Substring(sFiles[j].Length-12,8);
                        if (sLog.CompareTo(sLogPreyyyyMMdd) < 0)
                        {
                            File.Delete(sFiles[j]);
                        }
                    }
                }
            }
        }
        catch (Exception oException)
        {
        }
    }
}
