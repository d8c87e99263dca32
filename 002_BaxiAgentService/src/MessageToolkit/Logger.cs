using System;
using System.IO;

namespace MessageToolkit.Log
{
    /// <summary>
    /// Appends time-stamped lines to one log file a day (BaxiAgent_yyyyMMdd.log) in LogDir, which
    /// starts as the "logfiles" folder beside the program. A failed write never stops the caller.
    /// </summary>
    public static class Logger
    {
        private static readonly object _lock = new object();

        public static string DirectoryDelimiter { get; set; } = Path.DirectorySeparatorChar.ToString();
        public static string LogDir { get; set; } = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "logfiles");
        public static string BaxiAgentVersion { get; set; }

        public static string LogFile
        {
            get { return LogDir.TrimEnd(DirectoryDelimiter[0]) + DirectoryDelimiter + "BaxiAgent_" + DateTime.Now.ToString("yyyyMMdd") + ".log"; }
        }

        public static void Msg(string source, string message)
        {
            try
            {
                lock (_lock)
                {
                    Directory.CreateDirectory(LogDir);
                    File.AppendAllText(LogFile, string.Format("{0:yyyy-MM-dd HH:mm:ss.fff} {1}: {2}{3}", DateTime.Now, source, message, Environment.NewLine));
                }
            }
            catch (Exception)
            {
            }
        }
    }
}
