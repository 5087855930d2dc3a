/*
 * Read-only pairing of lock description text with an optional database lock. The parameterless
 * constructor gives empty text, and every constructor without a DBLock argument leaves Lock null,
 * so callers must handle a null lock.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Forms;

namespace ImpressionScribe.Dialogs
{
    public class LockDescription
    {
        protected string _lockInfo;
        protected Impression.DB.DBLock _lock;

        public LockDescription()
        {
            _lockInfo = "";
            _lock = null;
        }

        public LockDescription(string lockInfo)
        {
            _lockInfo = lockInfo;
            _lock = null;
        }

        public LockDescription(string lockInfo, Impression.DB.DBLock dbLock)
        {
            _lockInfo = lockInfo;
            _lock = dbLock;
        }

        public string LockInfo
        {
            get { return _lockInfo; }
        }

        public Impression.DB.DBLock Lock
        {
            get { return _lock; }
        }

    }
}
