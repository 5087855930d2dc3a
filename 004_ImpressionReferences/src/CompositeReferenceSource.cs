/*
 * Merges several reference sources into one library. A search is split per source, with any
 * document-id scope narrowed to the ids each source holds, and all of those searches run at once.
 * Their ranked hits are then dealt out round-robin up to the result cap, and every
 * keyword-research hit is appended after them. Section and page-image lookups go to the first
 * source, in list order, that has the needed capability and holds the matching document.
 * Capabilities are the intersection of every source's flags, so the merged library claims only
 * what all of its sources can do.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;

namespace Impression.References
{
    /// <summary>
    /// Presents several sources as one library. All sources are searched together
    /// and their hits are interleaved by rank.
    /// </summary>
    public sealed class CompositeReferenceSource : IReferenceSource
    {
        private readonly List<IReferenceSource> _sources;

        public CompositeReferenceSource(IEnumerable<IReferenceSource> sources)
        {
            // Null entries and a null sequence are dropped, so later loops can use each source
            // without checks. List order decides both routing and the order in which hits are
            // interleaved.
            _sources = (sources ?? Enumerable.Empty<IReferenceSource>()).Where(s => s != null).ToList();
        }

        public IReadOnlyList<IReferenceSource> Sources => _sources;

        public string Name => string.Join(" + ", System.Linq.Enumerable.Select(_sources, source => source.Name));

        /// <summary>
        /// What every source in the library can do.
        /// </summary>
        public ReferenceSourceCapabilities Capabilities
        {
            get
            {
                if (_sources.Count == 0) return ReferenceSourceCapabilities.None;
                var all = _sources[0].Capabilities;
                // This is a bitwise AND across all sources. If one source offers Sections |
                // PageImages and another offers only Sections, the result is Sections.
                foreach (var source in _sources.Skip(1)) all &= source.Capabilities;
                return all;
            }
        }

        /// <summary>
        /// The list is built fresh on each read by concatenating every source's documents in source
        /// order.
        /// </summary>
        public IReadOnlyList<ReferenceDocument> Documents =>
            _sources.SelectMany(s => s.Documents).ToList();

        public async Task<ReferenceSearchResult> SearchAsync(ReferenceQuery query, CancellationToken token)
        {
            var searches = new List<Task<ReferenceSearchResult>>();
            foreach (var source in _sources)
            {
                var scoped = query;
                // When the caller names documents, each source receives only the ids it holds,
                // matched ignoring case and kept in the query's order. A source holding none of
                // them is not searched at all. With a null or empty scope the query goes to every
                // source unchanged, including a null query.
                if (query?.DocumentIds != null && query.DocumentIds.Count > 0)
                {
                    var sourceIds = new HashSet<string>(source.Documents.Select(d => d.Id), System.StringComparer.OrdinalIgnoreCase);
                    var forSource = query.DocumentIds.Where(sourceIds.Contains).ToList();
                    if (forSource.Count == 0) continue;
                    scoped = new ReferenceQuery
                    {
                        Text = query.Text,
                        DocumentIds = forSource,
                        MaxResults = query.MaxResults,
                        MaxSummaryResults = query.MaxSummaryResults
                    };
                }
                searches.Add(source.SearchAsync(scoped, token));
            }
            var results = await Task.WhenAll(searches).ConfigureAwait(false);
            var combined = new ReferenceSearchResult();
            foreach (var result in results) combined.Warnings.AddRange(result.Warnings);

            // Interleave by rank so each source is represented, then cap.
            var lists = results.Select(r => r.Hits.Where(h => h.Kind != ReferenceKinds.KeywordResearch).ToList()).ToList();
            // The cap is at least 1, and 6 when the query is null. Hits are dealt by rank: with a
            // cap of 3 and non-keyword hits A=[a0,a1,a2] and B=[b0], rank 0 adds a0 and b0, rank 1
            // adds a1, and the loop stops at the cap, so a2 is dropped.
            int cap = Math.Max(1, query?.MaxResults ?? 6);
            for (int rank = 0; combined.Hits.Count < cap && lists.Any(list => rank < list.Count); rank++)
            {
                foreach (var list in lists)
                {
                    if (rank < list.Count && combined.Hits.Count < cap) combined.Hits.Add(list[rank]);
                }
            }
            // Keyword hits follow the ranked hits and are not counted against the cap.
            foreach (var result in results)
            {
                combined.Hits.AddRange(result.Hits.Where(h => h.Kind == ReferenceKinds.KeywordResearch));
            }
            return combined;
        }

        /// <summary>
        /// Routes by prefix. A hit id such as "doc7-12" goes to the first Sections-capable source
        /// holding a document whose id is "doc7", ignoring case. A null id or no match yields a
        /// completed task with a null result.
        /// </summary>
        public Task<ReferenceSection> GetSectionAsync(string hitId, CancellationToken token)
        {
            foreach (var source in _sources)
            {
                if (source.Capabilities.HasFlag(ReferenceSourceCapabilities.Sections) &&
                    source.Documents.Any(d => hitId != null && hitId.StartsWith(d.Id + "-", StringComparison.OrdinalIgnoreCase)))
                {
                    return source.GetSectionAsync(hitId, token);
                }
            }
            return Task.FromResult<ReferenceSection>(null);
        }

        public Task<ReferencePageImage> GetPageImageAsync(string documentId, int page, CancellationToken token)
        {
            foreach (var source in _sources)
            {
                if (source.Capabilities.HasFlag(ReferenceSourceCapabilities.PageImages) &&
                    source.Documents.Any(d => string.Equals(d.Id, documentId, StringComparison.OrdinalIgnoreCase)))
                {
                    return source.GetPageImageAsync(documentId, page, token);
                }
            }
            return Task.FromResult<ReferencePageImage>(null);
        }
    }
}
