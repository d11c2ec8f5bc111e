using System;
using System.IO;
using log4net;
using log4net.Appender;
using log4net.Core;
using log4net.Layout;
using log4net.Repository.Hierarchy;

namespace VelvoTix.CommonClasses
{
    /// <summary>The shared log4net log of every part. Setlogger starts writing it to a file.</summary>
    public class Logger
    {
        public static ILog log = LogManager.GetLogger(typeof(Logger));

        /// <summary>
        /// Writes the log to "name.log" in the program's folder under the user's application data
        /// (rolled over at 5 MB, 5 old files kept), at level Info; raise it by setting the Level of
        /// (log4net.Repository.Hierarchy.Logger)Logger.log.Logger.
        /// </summary>
        public void Setlogger(string name)
        {
            var hierarchy = (Hierarchy)LogManager.GetRepository(typeof(Logger).Assembly);
            var layout = new PatternLayout("%date [%thread] %-5level %logger - %message%newline");
            layout.ActivateOptions();
            var appender = new RollingFileAppender
            {
                Name = name,
                File = Path.Combine(AppDataFolder.Path, name + ".log"),
                AppendToFile = true,
                RollingStyle = RollingFileAppender.RollingMode.Size,
                MaximumFileSize = "5MB",
                MaxSizeRollBackups = 5,
                StaticLogFileName = true,
                Layout = layout
            };
            appender.ActivateOptions();
            hierarchy.Root.RemoveAllAppenders();
            hierarchy.Root.AddAppender(appender);
            hierarchy.Root.Level = Level.Info;
            hierarchy.Configured = true;
        }
    }

    /// <summary>The program's folder under the user's application data, made when first asked for.</summary>
    internal static class AppDataFolder
    {
        // Set by the tests only, to keep their files out of the user's folder.
        internal static string Override;

        internal static string Path
        {
            get
            {
                string path = Override ?? System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "eZPositivePay");
                Directory.CreateDirectory(path);
                return path;
            }
        }
    }
}
