/*
 * Writes timestamped plain-text trace lines to one fixed file. Output needs both the mode given at
 * construction and the global diagnostics switch, which forces Off while it is disabled. A SHA-256
 * hex helper is also provided.
 */
using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;

namespace ImpressionScribe.AI.OpenAI
{
    // Appends timestamped trace lines to a file while AI diagnostics are enabled.
    internal sealed class AiTraceLogger
    {
        private readonly string _path;
        private readonly AiTraceMode _mode;
        private readonly object _gate = new object();

        public AiTraceLogger(string path, AiTraceMode mode)
        {
            _path = path;
            _mode = mode;
        }

        public AiTraceMode Mode
        {
            // Evaluated on every call, so turning diagnostics off silences existing loggers at
            // once.
            get { return AiDiagnosticsLog.Enabled ? _mode : AiTraceMode.Off; }
        }

        public void WriteLine(string line)
        {
            if(Mode == AiTraceMode.Off)
                return;

            lock(_gate)
            {
                Directory.CreateDirectory(Path.GetDirectoryName(_path));
                File.AppendAllText(_path, DateTime.Now.ToString("O") + " " + line + Environment.NewLine);
            }
        }

        /// <summary>
        /// Null hashes the same as the empty string; the result is 64 lowercase hex characters.
        /// </summary>
        public static string Sha256(string text)
        {
            if(text == null) text = string.Empty;

            using(var sha = SHA256.Create())
            {
                var bytes = Encoding.UTF8.GetBytes(text);
                var hash = sha.ComputeHash(bytes);
                var sb = new StringBuilder(hash.Length * 2);
                for(int i = 0; i < hash.Length; i++) sb.Append(hash[i].ToString("x2"));
                return sb.ToString();
            }
        }
    }
}
