/*
 * A single, lazily created, process-wide instance that serves as an event hub: subscribers attach
 * to LayoutDataUpdated, and any caller can notify them through RaiseLayoutDataUpdated.
 */
using System;

namespace ReportGenerator
{
    public sealed class Singleton
    {
        /// <summary>
        /// Lazy&lt;T&gt; is thread-safe by default and creates the instance on the first read of
        /// Instance.
        /// </summary>
        private static readonly Lazy<Singleton> lazy = new Lazy<Singleton>(() => new Singleton());

        public static Singleton Instance { get { return lazy.Value; } }

        private Singleton()
        {
        }

        public event EventHandler LayoutDataUpdated; 

        public void RaiseLayoutDataUpdated()

        {
            LayoutDataUpdated?.Invoke(this, EventArgs.Empty);
        }
    }
}
