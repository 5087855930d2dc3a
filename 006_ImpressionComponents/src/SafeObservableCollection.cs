using System;
using System.Collections.ObjectModel;
using System.Threading;
using System.Windows.Threading;

namespace Impression.Components
{
    /// <summary>
    /// An observable collection that may be changed from any thread: each change, and so its
    /// CollectionChanged event, runs on the thread of the dispatcher (or synchronization context)
    /// the collection belongs to, so bound UI lists are only touched from their own thread.
    /// </summary>
    public class SafeObservableCollection<T> : ObservableCollection<T>
    {
        // Null when made on a thread without a context: changes then run on the caller's thread.
        private readonly SynchronizationContext _context;

        /// <summary>
        /// Belongs to the synchronization context of the thread that makes it (the UI thread's
        /// dispatcher when made there).
        /// </summary>
        public SafeObservableCollection()
        {
            _context = SynchronizationContext.Current;
        }

        public SafeObservableCollection(Dispatcher dispatcher)
        {
            _context = new DispatcherSynchronizationContext(dispatcher);
        }

        protected override void InsertItem(int index, T item)
        {
            Run(() => base.InsertItem(index, item));
        }

        protected override void RemoveItem(int index)
        {
            Run(() => base.RemoveItem(index));
        }

        protected override void SetItem(int index, T item)
        {
            Run(() => base.SetItem(index, item));
        }

        protected override void MoveItem(int oldIndex, int newIndex)
        {
            Run(() => base.MoveItem(oldIndex, newIndex));
        }

        protected override void ClearItems()
        {
            Run(() => base.ClearItems());
        }

        /// <summary>
        /// Runs the change at once on the owning thread, else waits while the owner runs it.
        /// </summary>
        private void Run(Action change)
        {
            if (_context == null || _context == SynchronizationContext.Current)
                change();
            else
                _context.Send(state => change(), null);
        }
    }
}
