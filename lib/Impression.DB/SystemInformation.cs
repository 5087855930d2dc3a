using System;

namespace Impression.DB
{
    /// <summary>Who and where this program runs: the user, the machine and this run's session id.</summary>
    public static class SystemInformation
    {
        private static readonly string _sessionID = Guid.NewGuid().ToString();

        public static string CurrentUser { get { return Environment.UserName; } }

        public static string MachineName { get { return Environment.MachineName; } }

        /// <summary>One id for the whole run of the program; locks taken in this run carry it.</summary>
        public static string SessionID { get { return _sessionID; } }
    }
}
