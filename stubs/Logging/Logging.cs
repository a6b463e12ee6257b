// Stand-in for the maker's logging libraries that EDKB04 imports (bms.Logging and Common.Common):
// each entry is appended with its time and level to the log file EDKB04.log beside the program.
using System;
using System.IO;
using System.Reflection;
using System.Runtime.CompilerServices;

namespace Common
{
    public static class Common
    {
        public enum LogLevel { LowLevelDebug = 0 }

        public enum JobType { Main = 0 }

        public enum JournalEntryType { Information = 1 }
    }
}

namespace bms
{
    public class Logging
    {
        private static readonly object fileLock = new object();
        private readonly int level;
        private readonly string jobType;
        private readonly string filePath;

        [MethodImpl(MethodImplOptions.NoInlining)]
        public Logging(global::Common.Common.LogLevel LogLevel, global::Common.Common.JobType jobType)
        {
            level = (int)LogLevel;
            this.jobType = jobType.ToString();
            filePath = Path.Combine(Path.GetDirectoryName(Assembly.GetCallingAssembly().Location), "EDKB04.log");
        }

        /// <summary>Writes msg when its type (0 debug, 1 information, 2 warning, 3 error) reaches the level</summary>
        public void Log(string msg, int type)
        {
            if (type < level)
                return;
            lock (fileLock)
                File.AppendAllText(filePath, DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") + " [" + type + "] " + msg + Environment.NewLine);
        }

        public void Start() => Log("Job " + jobType + " started", 1);

        public void Ende() => Log("Job " + jobType + " ended", 1);
    }
}
