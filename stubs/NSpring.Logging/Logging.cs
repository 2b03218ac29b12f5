// Stand-in for the NSpring logging library (not served by NuGet): only what the project's Log.cs
// files call. A FileLogger writes each entry, formatted by its pattern, to its file, one entry a line.
using System;
using System.IO;
using System.Text;

namespace NSpring.Logging
{
    /// <summary>Entry levels, lowest first.</summary>
    public enum Level { Debug, Verbose, Config, Info, Warning, Exception }

    public static class Logger
    {
        /// <summary>A file logger for the path. The format's {ts} is the time, {ln:1w} the level's
        /// name cut to one letter and {msg} the text.</summary>
        public static Loggers.FileLogger CreateFileLogger(string filePath, string format)
        {
            return new Loggers.FileLogger(filePath, format);
        }
    }
}

namespace NSpring.Logging.Loggers
{
    public class FileLogger
    {
        private readonly string _format;
        private StreamWriter _writer;

        public FileLogger(string filePath, string format)
        {
            FilePath = filePath;
            _format = format;
            Level = Level.Debug;
            Encoding = Encoding.UTF8;
        }

        public string FilePath { get; private set; }
        /// <summary>Entries below this level are left out.</summary>
        public Level Level { get; set; }
        public Encoding Encoding { get; set; }
        public bool IsOpen { get { return _writer != null; } }

        /// <summary>Opens the file for appending, creating its folder when missing.</summary>
        public void Open()
        {
            if (IsOpen) return;
            string dir = Path.GetDirectoryName(Path.GetFullPath(FilePath));
            Directory.CreateDirectory(dir);
            FileStream stream = new FileStream(FilePath, FileMode.Append, FileAccess.Write, FileShare.ReadWrite);
            _writer = new StreamWriter(stream, Encoding);
        }

        public void Close()
        {
            if (!IsOpen) return;
            _writer.Close();
            _writer = null;
        }

        /// <summary>Writes one entry as the format gives it, followed by a line end ("\n").</summary>
        public void Log(Level level, string text)
        {
            if (level < Level) return;
            if (!IsOpen) Open();
            string entry = _format
                .Replace("{ts}", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff"))
                .Replace("{ln:1w}", level.ToString().Substring(0, 1))
                .Replace("{msg}", text);
            lock (_writer) _writer.Write(entry + "\n");
        }

        public void Flush()
        {
            if (IsOpen) _writer.Flush();
        }
    }
}
