using System;
using System.Collections.Concurrent;
using System.Threading;

namespace ImpressionScribe.AI.OpenAI
{
    /// <summary>
    /// Process-wide, per-lane cancellation and version register for assistant operations, so a
    /// newer operation on a lane supersedes an older one and stale results can be recognised.
    /// </summary>
    public sealed class AiOperationHub
    {
        public static AiOperationHub Instance { get; } = new AiOperationHub();

        private sealed class Lane
        {
            public int Version;
            public CancellationTokenSource Cts;
        }

        private readonly ConcurrentDictionary<string, Lane> _lanes
            = new ConcurrentDictionary<string, Lane>(StringComparer.OrdinalIgnoreCase);

        private AiOperationHub() { }

        /// <summary>
        /// Begins a new operation on <paramref name="laneKey"/>, cancelling any prior operation on
        /// that lane and bumping its version. The caller MUST dispose the returned scope.
        /// </summary>
        public OperationScope Begin(string laneKey, CancellationToken external = default(CancellationToken))
        {
            if (string.IsNullOrWhiteSpace(laneKey))
                laneKey = "default";

            // A new lane starts at version 0; each later Begin cancels the running CTS, replaces
            // it and adds one to the version.
            var lane = _lanes.AddOrUpdate(laneKey,
                _ => new Lane { Version = 0, Cts = new CancellationTokenSource() },
                (_, existing) =>
                {
                    // Errors from cancel callbacks or an already-disposed CTS are swallowed so
                    // starting a new operation never fails.
                    try { existing.Cts.Cancel(); existing.Cts.Dispose(); } catch { }
                    existing.Cts = new CancellationTokenSource();
                    existing.Version++;
                    return existing;
                });

            var expected = lane.Version;
            // The token fires on the caller's cancellation or on lane supersession. Disposing the
            // scope frees the link but not lane.Cts.
            var linked = CancellationTokenSource.CreateLinkedTokenSource(external, lane.Cts.Token);
            return new OperationScope(laneKey, expected, linked);
        }

        /// <summary>
        /// True only when <paramref name="expectedVersion"/> is still the latest generation on the
        /// lane, its CancellationTokenSource has not been signalled, and the lesson can still be edited.
        /// </summary>
        public bool IsCurrent(string laneKey, int expectedVersion)
        {
            Lane lane;
            // An unknown lane, meaning Begin was never called for it, is never current.
            if (!_lanes.TryGetValue(laneKey, out lane))
                return false;
            // The version alone would not catch CancelLane or CancelAll, because those leave the
            // version unchanged, so the CTS state is checked too.
            return StateData.CanEditLesson && lane.Version == expectedVersion && !lane.Cts.IsCancellationRequested;
        }

        public void CancelLane(string laneKey)
        {
            Lane lane;
            if (_lanes.TryGetValue(laneKey, out lane))
            {
                // Cancels without bumping the version; IsCurrent still turns false through the CTS
                // check.
                try { lane.Cts.Cancel(); } catch { }
            }
        }

        public void CancelAll()
        {
            foreach (var kv in _lanes)
            {
                try { kv.Value.Cts.Cancel(); } catch { }
            }
        }

        public sealed class OperationScope : IDisposable
        {
            private readonly CancellationTokenSource _linked;

            public string LaneKey { get; }
            public int ExpectedVersion { get; }
            public CancellationToken Token => _linked.Token;

            internal OperationScope(string key, int ver, CancellationTokenSource linked)
            {
                LaneKey = key;
                ExpectedVersion = ver;
                _linked = linked;
            }

            /// <summary>True when this operation may still touch shared lesson state.</summary>
            public bool IsCurrent()
            {
                return AiOperationHub.Instance.IsCurrent(LaneKey, ExpectedVersion);
            }

            public void Dispose()
            {
                _linked.Dispose();
            }
        }
    }
}
