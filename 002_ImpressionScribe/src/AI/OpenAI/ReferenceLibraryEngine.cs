using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using Impression.DB;

namespace ImpressionScribe.AI.OpenAI
{
    /// <summary>
    /// Finds and starts the Reference Library engine. Nothing asks for it: it is started along
    /// the way and stays out of the way the rest of the time.
    /// </summary>
    public static class ReferenceLibraryEngine
    {
        public const string PathVariable = "IMPRESSION_REFERENCE_LIBRARY_ENGINE";
        public const string ProgramName = "Impression.ReferenceLibrary.exe";

        public static readonly TimeSpan RestartInterval = TimeSpan.FromMinutes(1);

        /// <summary>The last time each database's engine was started here, so Scribe opening does not start two.</summary>
        private static readonly Dictionary<string, DateTime> LastStart = new Dictionary<string, DateTime>(StringComparer.OrdinalIgnoreCase);

        /// <summary>Where the engine sits: named explicitly, then beside Scribe, then for a developer running from source.</summary>
        public static string Locate()
        {
            var explicitPath = Environment.GetEnvironmentVariable(PathVariable);
            // A variable naming a file that does not exist is ignored and the search goes on.
            if (!string.IsNullOrWhiteSpace(explicitPath) && File.Exists(explicitPath)) return explicitPath;

            var dir = AppDomain.CurrentDomain.BaseDirectory;
            var beside = Path.Combine(dir, "ReferenceLibrary", ProgramName);
            if (File.Exists(beside)) return beside;
            // Walks up from Scribe's folder to the drive root, trying Debug before Release at each
            // level.
            for (var candidate = new DirectoryInfo(dir); candidate != null; candidate = candidate.Parent)
                foreach (var configuration in new[] { "Debug", "Release" })
                {
                    var built = Path.Combine(candidate.FullName, "Impression.ReferenceLibrary", "Impression.ReferenceLibrary", "bin", configuration, "net48", "win-x64", ProgramName);
                    if (File.Exists(built)) return built;
                }

            return null;
        }

        /// <summary>
        /// The project's own folder, which a library inside it is found from. Scribe works out
        /// where the project sits itself rather than asking the program, so that it does not
        /// have to start that program just to do that. A root that still holds an unresolved
        /// token is not trusted here.
        /// </summary>
        public static string ProjectRootOf(ContentDatabase database)
        {
            if (database == null) return null;
            try
            {
                var root = new Impression.Components.Detokenizer(database).DetokenizePath("%PROJECT_ROOT%");
                // A root still holding '%' means the token was not replaced, so the database
                // file's folder is tried instead.
                if (!string.IsNullOrWhiteSpace(root) && root.IndexOf('%') < 0 && Directory.Exists(root)) return root;
            }
            catch (Exception ex)
            {
                System.Diagnostics.Trace.TraceWarning("[ReferenceLibrary] Project root: " + ex.Message);
            }

            // Only an MDB database has a file to fall back on; an SQL database gives null here.
            if (database is MDBContentDatabase mdb && !string.IsNullOrEmpty(mdb.Filename))
            {
                var directory = Path.GetDirectoryName(Path.GetFullPath(mdb.Filename));
                if (Directory.Exists(directory)) return directory;
            }
            return null;
        }

        /// <summary>Runs the engine for this project, unless it was started here within the last minute.</summary>
        public static bool Start(string projectIdentity, string projectRoot, out string problem)
        {
            problem = null;
            if (string.IsNullOrWhiteSpace(projectIdentity) || string.IsNullOrWhiteSpace(projectRoot))
            {
                problem = "The project's folder is not known.";
                return false;
            }
            var path = Locate();
            if (path == null)
            {
                problem = "The Reference Library engine is not installed (" + ProgramName + " was not found beside Scribe).";
                return false;
            }

            lock (LastStart)
            {
                DateTime last;
                // Returning true when started less than a minute ago lets the caller go on waiting
                // for that same engine instead of starting a second one.
                if (LastStart.TryGetValue(projectIdentity, out last) && DateTime.UtcNow - last < RestartInterval) return true;
                // Recorded before the process is started, so a start that fails still blocks
                // retries for a minute.
                LastStart[projectIdentity] = DateTime.UtcNow;
            }

            try
            {
                // The parent process id is passed along with the project identity and root.
                var info = new System.Diagnostics.ProcessStartInfo(path, "--engine " + Quote(projectIdentity) + " --root " + Quote(projectRoot) + " --parent " + System.Diagnostics.Process.GetCurrentProcess().Id)
                {
                    UseShellExecute = false,
                    CreateNoWindow = true,
                    WorkingDirectory = Path.GetDirectoryName(path),
                };
                // The handle is released at once; the engine is not watched from here.
                using (System.Diagnostics.Process.Start(info)) { }
                System.Diagnostics.Trace.TraceInformation("[ReferenceLibrary] Started the engine for " + projectRoot);
                return true;
            }
            catch (Exception ex)
            {
                problem = "The Reference Library engine could not be started: " + ex.Message;
                return false;
            }
        }

        /// <summary>
        /// A project's path may contain spaces or quotes, and this has to be handed as one
        /// argument, quoted so that Windows splits the command line back into the same value.
        /// </summary>
        private static string Quote(string value)
        {
            // A value without spaces, tabs or quotes goes as it is; an empty one still needs "" to
            // stay an argument.
            if (value.IndexOfAny(new[] { ' ', '\t', '"' }) < 0 && value.Length > 0) return value;
            var sb = new StringBuilder("\"");
            int slashes = 0;
            foreach (var c in value)
            {
                // Backslashes are counted rather than written, because how many are needed depends
                // on what follows them.
                if (c == '\\') { slashes++; continue; }
                // Backslashes before a quote are doubled and one more escapes the quote: a\"b
                // becomes a\\\"b.
                if (c == '"') { sb.Append('\\', slashes * 2 + 1); sb.Append('"'); slashes = 0; continue; }
                sb.Append('\\', slashes); slashes = 0; sb.Append(c);
            }
            // Trailing backslashes are doubled so the closing quote is not escaped: C:\dir\
            // becomes "C:\dir\\".
            sb.Append('\\', slashes * 2);
            return sb.Append('"').ToString();
        }
    }
}
