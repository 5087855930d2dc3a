/*
 * Writes failure reports to a fixed folder under the user's local application data, and can also
 * show an error dialog that names that folder. Crash and recoverable reports share one writer,
 * which produces a timestamped file plus a fixed-name copy of the newest report. Free-form
 * messages are appended one per line to a daily file. Every entry point catches its own failures,
 * so logging never throws to the caller.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Text;
using System.Windows;

namespace ImpressionScribe {
    internal class Logger {

        /// <summary>
        /// Exception reports and text appends both take this static lock, so threads in this
        /// process never interleave their writes.
        /// </summary>
        private static readonly object _logGate = new object();

        /// <summary>
        /// The crash log is written before any dialog, so the report exists even if the dialog
        /// cannot be shown.
        /// </summary>
        public static void LogAndMaybeTellUser(string source, Exception ex, bool showMessageBox) {
            LogException(source, ex);

            if (!showMessageBox)
                return;

            try {
                string folder = GetLogFolder();
                MessageBox.Show("Impression Scribe encountered an unexpected error.\r\n\r\nA diagnostic log was saved to:\r\n" + folder + "\r\n\r\nPlease send the newest crash_*.log file to support.", "Impression Scribe", MessageBoxButton.OK, MessageBoxImage.Error);
            } catch {
                // Never let logging/dialog failures crash the app.
            }
        }

        public static void LogException(string source, Exception ex) {
            WriteExceptionLog(source, ex, "crash", "crash_latest.log");
        }

        public static void LogRecoverableException(string source, Exception ex) {
            WriteExceptionLog(source, ex, "recoverable", "recoverable_latest.log");
        }

        /// <summary>
        /// The same report is written twice. It goes to a new file named from the prefix and the
        /// time to the millisecond, such as crash_&lt;yyyyMMdd_HHmmss_fff&gt;.log, and it
        /// overwrites the fixed latest file. Two calls in the same millisecond get the same name,
        /// and the later one overwrites.
        /// </summary>
        private static void WriteExceptionLog(string source, Exception ex, string filePrefix, string latestFilename) {
            try {
                string folder = GetLogFolder();
                Directory.CreateDirectory(folder);

                string path = Path.Combine(folder, string.Format("{0}_{1:yyyyMMdd_HHmmss_fff}.log", filePrefix, DateTime.Now));
                string latestPath = Path.Combine(folder, latestFilename);

                StringBuilder sb = new StringBuilder();
                // The round-trip "O" format gives the full local timestamp with its offset.
                sb.AppendLine(DateTime.Now.ToString("O"));
                sb.AppendLine("SOURCE: " + source);
                sb.AppendLine("PROCESS: " + Process.GetCurrentProcess().ProcessName);
                sb.AppendLine("EXE: " + Assembly.GetEntryAssembly()?.Location);
                sb.AppendLine("OS: " + Environment.OSVersion?.ToString());
                sb.AppendLine(".NET: " + Environment.Version?.ToString());
                sb.AppendLine("VERSION: " + (Assembly.GetEntryAssembly()?.GetName().Version?.ToString() ?? "(unknown)"));
                sb.AppendLine("64BIT: " + Environment.Is64BitProcess.ToString());
                sb.AppendLine("USER: " + Environment.UserName);
                sb.AppendLine("CURRENT DIR: " + Environment.CurrentDirectory);
                sb.AppendLine("CMD: " + Environment.CommandLine);
                sb.AppendLine();

                // A null exception still produces a report with the environment header.
                if (ex == null)
                    sb.AppendLine("(Exception was null)");
                else
                    sb.AppendLine(ex.ToString());

                // Simple locking to reduce risk if many background threads die at once.
                lock (_logGate) {
                    File.WriteAllText(path, sb.ToString(), Encoding.UTF8);
                    File.WriteAllText(latestPath, sb.ToString(), Encoding.UTF8);
                }
            } catch {
                // intentionally swallowed
            }
        }

        public static void LogText(string message) {
            try {
                string folder = GetLogFolder();
                Directory.CreateDirectory(folder);

                // There is one file per local calendar day, and it is appended to across calls and
                // across runs.
                string path = Path.Combine(folder, "log_" + DateTime.Now.ToString("yyyyMMdd") + ".txt");
                // Line breaks become spaces so each message stays on one line. "\r\n" is replaced
                // first, so it becomes a single space. A null message logs only the timestamp.
                string cleaned = (message ?? string.Empty).Replace("\r\n", " ").Replace("\n", " ");
                string line = DateTime.Now.ToString("O") + " " + cleaned + Environment.NewLine;

                lock (_logGate) {
                    File.AppendAllText(path, line, Encoding.UTF8);
                }
            } catch {
            }
        }

        /// <summary>
        /// This only builds the path. Callers create the directory before they write.
        /// </summary>
        public static string GetLogFolder() {
            string localAppData = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData);
            return Path.Combine(localAppData, "Sybemex", "Impression", "Scribe", "Logs");
        }
    }
}
