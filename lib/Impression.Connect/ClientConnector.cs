using System;
using System.Net;
using System.Text;
using System.Threading;
using Impression.Persistence;

namespace Impression.Connect
{
    public class LessonEventArgs : EventArgs
    {
        public LessonEventArgs(string lessonID) { LessonID = lessonID; }
        public string LessonID { get; }
    }

    public class StoryboardEventArgs : EventArgs
    {
        public StoryboardEventArgs(string lessonID, string sbid) { LessonID = lessonID; SBID = sbid; }
        public string LessonID { get; }
        public string SBID { get; }
    }

    /// <summary>The active lesson as the connect server describes it: its tokens and its media folder.</summary>
    public class LessonInformation
    {
        public string LessonID { get; set; }
        public string MediaPath { get; set; }
        public PersistedPropertiesCollection Tokens { get; set; }
    }

    /// <summary>What Scribe is showing: the active lesson and storyboard.</summary>
    public class CoreInformation
    {
        public string ActiveLessonID { get; set; }
        public string ActiveSBID { get; set; }
        /// <summary>Null when no lesson is active.</summary>
        public LessonInformation ActiveLesson { get; set; }
        internal int LastNotice { get; set; }
    }

    /// <summary>
    /// A companion program's connection to Scribe's connect server. Scribe starts the program with
    /// the port, the application ID and its window handle as arguments; Initialize reads them unless
    /// Port is set. Events are raised on the thread that made the connector when it has a
    /// synchronization context (a window's), otherwise on the listening thread.
    /// </summary>
    public class ClientConnector
    {
        private readonly SynchronizationContext _context = SynchronizationContext.Current;
        private int _lastNotice;
        private Thread _listening;

        public event EventHandler Initialized;
        public event EventHandler<LessonEventArgs> LessonUpdated;
        public event EventHandler<StoryboardEventArgs> StoryboardUpdated;
        public event EventHandler<LessonEventArgs> ActiveLessonChanged;
        public event EventHandler<StoryboardEventArgs> ActiveStoryboardChanged;
        /// <summary>Scribe closed this program's project, or its server went away.</summary>
        public event EventHandler Shutdown;

        public int Port { get; set; }
        public string ApplicationID { get; set; } = "";

        /// <summary>True once Scribe has asked this program to close.</summary>
        public bool CloseReceived { get; private set; }

        public void Initialize()
        {
            var args = Environment.GetCommandLineArgs();
            if (Port <= 0 && args.Length >= 3 && int.TryParse(args[1], out var port))
            {
                Port = port;
                ApplicationID = args[2];
            }
            if (Port <= 0) throw new InvalidOperationException("The program was not started by Impression Scribe.");
            _lastNotice = GetCoreInformation().LastNotice;
            Raise(() => Initialized?.Invoke(this, EventArgs.Empty));
        }

        /// <summary>Starts taking the server's change notices.</summary>
        public void Subscribe()
        {
            if (_listening != null) return;
            _listening = new Thread(Listen) { IsBackground = true, Name = "Connect client" };
            _listening.Start();
        }

        public CoreInformation GetCoreInformation()
        {
            var core = PersistedPropertiesCollection.FromXml(Call("core"));
            var lesson = core.GetPPC("ActiveLesson");
            return new CoreInformation
            {
                ActiveLessonID = core.GetString("ActiveLessonID", ""),
                ActiveSBID = core.GetString("ActiveSBID", ""),
                LastNotice = core.GetInt("LastNotice", 0),
                ActiveLesson = lesson == null ? null : new LessonInformation
                {
                    LessonID = lesson.GetString("LessonID", ""),
                    MediaPath = lesson.GetString("MediaPath", ""),
                    Tokens = lesson.GetPPC("Tokens", new PersistedPropertiesCollection("tokens"))
                }
            };
        }

        /// <summary>The open project's properties; null when Scribe has none open.</summary>
        public PersistedPropertiesCollection GetProjectProperties() => PersistedPropertiesCollection.FromXml(Call("properties"));

        /// <summary>The lesson as Scribe holds it; null when Scribe does not have it open.</summary>
        public Lesson GetLesson(string lessonID)
        {
            var xml = Call("lesson?id=" + Uri.EscapeDataString(lessonID ?? ""));
            return string.IsNullOrEmpty(xml) ? null : Lesson.FromXml(xml);
        }

        /// <summary>A storyboard of the open lesson; null when it has none of that ID.</summary>
        public Storyboard GetStoryboard(string sbid)
        {
            var xml = Call("storyboard?id=" + Uri.EscapeDataString(sbid ?? ""));
            return string.IsNullOrEmpty(xml) ? null : Storyboard.FromXml(xml);
        }

        /// <summary>Hands Scribe an edited lesson.</summary>
        public void UpdateLessonXML(string lessonXML) => Call("lesson", lessonXML ?? "");

        /// <summary>Hands Scribe an edited storyboard of the open lesson.</summary>
        public void UpdateStoryboardXML(string storyboardXML) => Call("storyboard", storyboardXML ?? "");

        /// <summary>Asks Scribe to show a storyboard.</summary>
        public void SelectStoryboard(string sbid) => Call("select?sbid=" + Uri.EscapeDataString(sbid ?? ""));

        /// <summary>The file of the storyboard's canvas drawn by Scribe; empty when it could not draw it.</summary>
        public string GetCanvasImage(string lessonID, string sbID, int scale) =>
            Call("canvas?lesson=" + Uri.EscapeDataString(lessonID ?? "") + "&sbid=" + Uri.EscapeDataString(sbID ?? "") + "&scale=" + scale) ?? "";

        private void Listen()
        {
            int failures = 0;
            while (true)
            {
                PersistedPropertiesCollection answer;
                try
                {
                    // No answer under that name: whatever listens on the port now is not Scribe's server.
                    answer = PersistedPropertiesCollection.FromXml(Call("events?app=" + Uri.EscapeDataString(ApplicationID) + "&after=" + _lastNotice))
                        ?? throw new WebException("No connect server answers on port " + Port);
                    failures = 0;
                }
                catch (WebException)
                {
                    // Scribe is gone when it has not answered three times in a row.
                    if (++failures < 3) { Thread.Sleep(1000); continue; }
                    Raise(() => Shutdown?.Invoke(this, EventArgs.Empty));
                    return;
                }
                _lastNotice = answer.GetInt("LastNotice", _lastNotice);
                foreach (var notice in answer.GetCEC("Notices", new ChildElementCollection("Notices")))
                {
                    var lessonID = notice.GetString("LessonID", "");
                    var sbid = notice.GetString("SBID", "");
                    switch (notice.GetString("Kind", ""))
                    {
                        case "lessonUpdated": Raise(() => LessonUpdated?.Invoke(this, new LessonEventArgs(lessonID))); break;
                        case "storyboardUpdated": Raise(() => StoryboardUpdated?.Invoke(this, new StoryboardEventArgs(lessonID, sbid))); break;
                        case "activeLesson": Raise(() => ActiveLessonChanged?.Invoke(this, new LessonEventArgs(lessonID))); break;
                        case "activeStoryboard": Raise(() => ActiveStoryboardChanged?.Invoke(this, new StoryboardEventArgs(lessonID, sbid))); break;
                        case "close":
                            CloseReceived = true;
                            Raise(() => Shutdown?.Invoke(this, EventArgs.Empty));
                            return;
                        case "shutdown":
                            Raise(() => Shutdown?.Invoke(this, EventArgs.Empty));
                            return;
                    }
                }
            }
        }

        private void Raise(Action raise)
        {
            if (_context == null) raise();
            else _context.Post(_ => raise(), null);
        }

        /// <summary>A GET, or a POST when there is a body; null when the server has nothing under that name.</summary>
        private string Call(string call, string body = null)
        {
            using (var web = new WebClient { Encoding = Encoding.UTF8, Proxy = null })
            {
                var url = "http://localhost:" + Port + "/connect/" + call;
                try { return body == null ? web.DownloadString(url) : web.UploadString(url, body); }
                catch (WebException ex) when ((ex.Response as HttpWebResponse)?.StatusCode == HttpStatusCode.NotFound) { return null; }
            }
        }
    }
}
