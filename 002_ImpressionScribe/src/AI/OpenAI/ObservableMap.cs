/*
 * Wraps a Dictionary so that each write (indexer set, Add, Remove, Clear) raises CollectionChanged
 * and then PropertyChanged for Count, Keys and Values. Writes go through RunOnSync. RunOnSync
 * either runs them inline or hands them synchronously to a captured SynchronizationContext, so the
 * events fire on that context's thread. Reads go straight to the dictionary on the caller's
 * thread. Event indexes are positions in the dictionary's Values enumeration, found by a linear
 * scan. Enumerating through the non-generic IEnumerable or IEnumerable<TValue> yields values,
 * while the public GetEnumerator yields key/value pairs.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Threading;

namespace ImpressionScribe.AI.OpenAI
{
    /// <summary>
    /// Dictionary-like collection that exposes change notifications for
    /// both keys and values. Use this in XAML (instead of HashMap) when you
    /// need bindings to update automatically.
    /// </summary>
    public class ObservableMap<TKey, TValue> :
        IDictionary<TKey, TValue>,
        INotifyCollectionChanged,
        INotifyPropertyChanged,
        IEnumerable<TValue>
    {
        private readonly Dictionary<TKey, TValue> _dict;
        /// <summary>
        /// Context that writes are sent to; null means writes run inline on whatever thread calls
        /// them. It is captured from the constructing thread and can be replaced later through the
        /// two methods below.
        /// </summary>
        private SynchronizationContext _sync;

        public ObservableMap() : this(null) { }

        public ObservableMap(IEqualityComparer<TKey> comparer)
        {
            // A null comparer makes the dictionary use the default equality comparer for TKey;
            // this comparer governs key lookups only, not the value comparisons in IndexOfValue or
            // Contains.
            _dict = new Dictionary<TKey, TValue>(comparer);
            _sync = SynchronizationContext.Current;
        }

        /// <summary>
        /// Call this from the thread whose context should receive later writes, for example when
        /// the map was created on a thread that had no context.
        /// </summary>
        public void BindToCurrentSynchronizationContext() => _sync = SynchronizationContext.Current;
        public void SetSynchronizationContext(SynchronizationContext ctx) => _sync = ctx;

        public event NotifyCollectionChangedEventHandler CollectionChanged;
        public event PropertyChangedEventHandler PropertyChanged;

        public int Count => _dict.Count;
        public bool IsReadOnly => false;

        public ICollection<TKey> Keys => _dict.Keys;
        public ICollection<TValue> Values => _dict.Values;

        public TValue this[TKey key]
        {
            get => _dict[key];
            set => RunOnSync(() =>
            {
                if (_dict.TryGetValue(key, out var old))
                {
                    // The index is taken before the write; overwriting an existing key's value
                    // keeps its position in Values, so the same index is reported for the new
                    // value.
                    var idx = IndexOfValue(old);
                    _dict[key] = value;
                    // object.Equals compares the two values, so assigning an equal value still
                    // updates the entry but raises no events.
                    if (!Equals(old, value))
                    {
                        RaiseCollectionChanged(
                            new NotifyCollectionChangedEventArgs(
                                NotifyCollectionChangedAction.Replace,
                                value,
                                old,
                                Math.Max(idx, 0)));

                        // Count unchanged on replace, but empty/non-empty can flip if we ever
                        // insert a value when old didn't exist; do it defensively anyway.
                        RaiseCountProps();
                    }
                }
                else
                {
                    _dict[key] = value;
                    // For a new key the index can only be found after insertion, since the value
                    // is not in Values before then; a -1 result is reported as 0.
                    var idx = IndexOfValue(value);
                    RaiseCollectionChanged(
                        new NotifyCollectionChangedEventArgs(
                            NotifyCollectionChangedAction.Add,
                            value,
                            Math.Max(idx, 0)));
                    RaiseCountProps();
                }
            });
        }

        public void Add(TKey key, TValue value)
        {
            RunOnSync(() =>
            {
                // Dictionary.Add throws on a duplicate key before any event is raised; use the
                // indexer to overwrite an existing key.
                _dict.Add(key, value);
                var idx = IndexOfValue(value);
                RaiseCollectionChanged(
                    new NotifyCollectionChangedEventArgs(
                        NotifyCollectionChangedAction.Add,
                        value,
                        Math.Max(idx, 0)));
                RaiseCountProps();
            });
        }

        public bool Remove(TKey key)
        {
            bool removed = false;
            // removed is written inside the delegate; this works because both the inline path and
            // SynchronizationContext.Send finish the delegate before returning.
            RunOnSync(() =>
            {
                if (_dict.TryGetValue(key, out var value))
                {
                    // The index must be read before removal, because afterwards the value can no
                    // longer be found in Values.
                    var idx = IndexOfValue(value);
                    removed = _dict.Remove(key);
                    if (removed)
                    {
                        RaiseCollectionChanged(
                            new NotifyCollectionChangedEventArgs(
                                NotifyCollectionChangedAction.Remove,
                                value,
                                Math.Max(idx, 0)));
                        RaiseCountProps();
                    }
                }
            });
            return removed;
        }

        public bool ContainsKey(TKey key) => _dict.ContainsKey(key);
        public bool TryGetValue(TKey key, out TValue value) => _dict.TryGetValue(key, out value);
        public void Clear()
        {
            RunOnSync(() =>
            {
                // Clearing an empty map raises nothing; otherwise a single Reset stands in for
                // per-item Remove events.
                if (_dict.Count == 0)
                    return;

                _dict.Clear();
                RaiseCollectionChanged(
                    new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset));
                RaiseCountProps();
            });
        }

        // ICollection<KeyValuePair<,>> overloads
        public void Add(KeyValuePair<TKey, TValue> item) => Add(item.Key, item.Value);
        /// <summary>
        /// The key is matched with the dictionary's comparer and the value with TValue's default
        /// comparer, so a present key holding a different value returns false.
        /// </summary>
        public bool Contains(KeyValuePair<TKey, TValue> item) =>
            _dict.TryGetValue(item.Key, out var v) && EqualityComparer<TValue>.Default.Equals(v, item.Value);
        public void CopyTo(KeyValuePair<TKey, TValue>[] array, int arrayIndex) =>
            ((ICollection<KeyValuePair<TKey, TValue>>)_dict).CopyTo(array, arrayIndex);
        /// <summary>
        /// Removes only when both key and value match, and delegates to Remove(TKey) so the usual
        /// notifications fire.
        /// </summary>
        public bool Remove(KeyValuePair<TKey, TValue> item) =>
            Contains(item) && Remove(item.Key);

        // Enumerator over KeyValuePair<,>
        public IEnumerator<KeyValuePair<TKey, TValue>> GetEnumerator() => _dict.GetEnumerator();

        // Consumers expect IEnumerable<TValue> / IList-like behavior, so enumerate Values
        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() => Values.GetEnumerator();
        /// <summary>
        /// A binding engine that enumerates the map as a plain IEnumerable sees its values. A C#
        /// foreach over an ObservableMap-typed variable binds to the public pair enumerator
        /// instead.
        /// </summary>
        IEnumerator<TValue> IEnumerable<TValue>.GetEnumerator() => Values.GetEnumerator();

        /// <summary>
        /// Finds the index of the specific value instance when adding/removing/replacing.
        /// NOTE: If multiple entries reference the same instance (e.g., same value added
        /// under different keys), this matches the first occurrence. It is O(n) by design.
        /// </summary>
        private int IndexOfValue(TValue value)
        {
            int i = 0;
            foreach (var kv in _dict.Values)
            {
                // Prefer reference equality for perf/not-null types, fallback to Equals for value types/custom equals.
                if (ReferenceEquals(kv, value) || EqualityComparer<TValue>.Default.Equals(kv, value))
                    return i;
                i++;
            }
            return -1;
        }

        private void RaiseCollectionChanged(NotifyCollectionChangedEventArgs e)
            => CollectionChanged?.Invoke(this, e);

        /// <summary>
        /// Runs after every write that changes something, including replacements where Count stays
        /// the same.
        /// </summary>
        private void RaiseCountProps()
        {
            // Typical INPC that lets XAML bind to Count/Keys/Values indirectly
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(Count)));
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(Keys)));
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(Values)));
        }

        // Post change events to the captured (UI) SynchronizationContext
        private void RunOnSync(Action action)
        {
            var ctx = _sync;
            // Comparing with Current avoids sending work back to the context the caller is already
            // running on.
            if (ctx == null || SynchronizationContext.Current == ctx)
            {
                action();
                return;
            }

            // Send blocks the calling thread until the context has run the write, so when the call
            // returns the dictionary is updated and the events have fired.
            ctx.Send(_ => action(), null);
        }
    }
}
