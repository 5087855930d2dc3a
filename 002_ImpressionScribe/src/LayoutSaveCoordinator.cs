/*
 * Stops two layout saves from running at once for the same database object; the weak table lets
 * entries vanish with their database, and TryBegin returns false while one is active.
 */
using System.Runtime.CompilerServices;
using ImpressionScribe;

namespace ImpressionScribe
{
    internal static class LayoutSaveCoordinator
    {
        static readonly ConditionalWeakTable<object, object> Active = new ConditionalWeakTable<object, object>();
        internal static bool TryBegin(object database) { lock (Active) { if (Active.TryGetValue(database, out _)) return false; Active.Add(database, new object()); return true; } }
        internal static void End(object database)
        {
            lock (Active)
            {
                Active.Remove(database);
            }
        }
    }
}
