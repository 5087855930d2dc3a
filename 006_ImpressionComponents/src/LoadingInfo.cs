/*
 * Holds loading state shared by the whole process in static members: a status message that
 * defaults to "Loading Project" and an observable collection of task strings. The nested
 * StatusMessages class supplies fixed message texts.
 */
using System.Windows.Threading;

namespace Impression.Components
{
    public class LoadingInfo
    {
        private static string _message = "Loading Project";
        private static SafeObservableCollection<string> _tasks = new SafeObservableCollection<string>();

        public static void Initialize(Dispatcher uiDispatcher)
        {
            // Only do this once
            if(_tasks == null)
                _tasks = new SafeObservableCollection<string>(uiDispatcher);
        }

        public static string Message
        {
            get { return _message;}
            set { _message = value; }
        }

        /// <summary>
        /// Returns the one shared collection itself, so every caller adds to and observes the same
        /// task list.
        /// </summary>
        public static SafeObservableCollection<string> Tasks
        {
            get { return _tasks; }
        }

        /// <summary>
        /// These constants exist only as fixed strings; nothing here assigns them.
        /// </summary>
        public class StatusMessages
        {
            public const string CONNECTOR_ERROR = "Connector database not found.";
            public const string LOAD_LAST = "Loading most recently used project.";
            public const string DISPLAY_LOCK_MANAGER = "Displaying Lock Manager.";
            public const string CHECKING_MEDIA = "Checking media path.";
        }
    }
}
