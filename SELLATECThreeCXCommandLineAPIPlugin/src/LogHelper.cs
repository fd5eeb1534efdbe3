/*
 * Appends timestamped lines to a log file, creating its folder when it is missing, serialised by a
 * static lock, and never letting a failure reach the caller.
 */
using System;
using System.IO;

namespace SELLATEC.ThreeCX.CommandLineAPIPlugin
{
    public class LogHelper
    {
        private static object lockObj = new Object();

        public static void Log(string directoryName, string fileName, string text)
        {
            lock (lockObj)
            {
                try
                {
                    if (!Directory.Exists(directoryName))
                    {
                        Directory.CreateDirectory(directoryName);
                    }
                    // Each line is prefixed with local time to the millisecond. Any exception,
                    // including one from an empty directoryName, is swallowed and the line is
                    // lost.
                    File.AppendAllText(Path.Combine(directoryName, fileName),
                                        "[" + DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss.fff") + "] " + text + Environment.NewLine);
                }
                catch (Exception)
                {
                    // Pas de log alors !
                    return;
                }
            }
        }
    }
}
