/*
 * Adapts the Reference Library pipe client to IReferenceSource. CreateAsync asks the library for
 * its import status and keeps the documents that are ready to search; the instance then turns
 * searches, section lookups and page-image requests into client calls. Responses are mapped into
 * the shared reference types: page numbers of zero or below become null, a missing kind or origin
 * is filled with a default, and base64 images are decoded to bytes. Search failures other than
 * cancellation come back as a warning instead of an exception.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;

namespace Impression.References.Pipe
{
    /// <summary>
    /// The Reference Library, reached over a pipe channel.
    /// </summary>
    public sealed class LibraryReferenceSource : IReferenceSource
    {
        private readonly ReferencePipeClient _client;
        private readonly List<ReferenceDocument> _documents;

        public LibraryReferenceSource(ReferencePipeClient client, IEnumerable<ReferenceDocument> documents)
        {
            _client = client ?? throw new ArgumentNullException("client");
            // A null document list becomes empty. This list sets the default search scope and
            // decides which lookups CompositeReferenceSource routes here.
            _documents = (documents ?? Enumerable.Empty<ReferenceDocument>()).ToList();
        }

        /// <summary>Asks which documents the library holds and keeps those that are indexed or described.</summary>
        public static async Task<LibraryReferenceSource> CreateAsync(ReferencePipeClient client, CancellationToken token)
        {
            var status = await client.GetImportStatusAsync(token).ConfigureAwait(false);
            var documents = new List<ReferenceDocument>();
            foreach (var document in status?.Documents ?? new List<LibraryDocumentStatus>())
            {
                // Only these two stage values, compared exactly, mark a document as searchable;
                // any other stage leaves it out of Documents. A null status gives a source with no
                // documents.
                if (document.Stage == "indexed" || document.Stage == "described")
                {
                    documents.Add(new ReferenceDocument { Id = document.Id, Title = document.Title, Kind = "document" });
                }
            }
            return new LibraryReferenceSource(client, documents);
        }

        public string Name => "Reference Library";

        /// <summary>
        /// The library supplies citations, sections and page images.
        /// </summary>
        public ReferenceSourceCapabilities Capabilities =>
            ReferenceSourceCapabilities.Citations | ReferenceSourceCapabilities.Sections | ReferenceSourceCapabilities.PageImages;
        public IReadOnlyList<ReferenceDocument> Documents => _documents;

        public async Task<ReferenceSearchResult> SearchAsync(ReferenceQuery query, CancellationToken token)
        {
            var result = new ReferenceSearchResult();
            // A null query or blank text returns an empty result without a round trip to the
            // library.
            if (query == null || string.IsNullOrWhiteSpace(query.Text)) return result;

            // The scope is the caller's ids if any, else every known document id, else null, which
            // SearchRequest leaves out of the JSON.
            var scope = (query.DocumentIds != null && query.DocumentIds.Count > 0) ? query.DocumentIds.ToList()
                : _documents.Count > 0 ? _documents.Select(d => d.Id).ToList()
                : null;
            SearchResponse response;
            // Cancellation is rethrown so the caller can stop. Any other failure becomes a warning
            // and an empty result, which lets CompositeReferenceSource still return the other
            // sources' hits.
            try
            {
                response = await _client.SearchAsync(new SearchRequest
                {
                    Query = query.Text,
                    DocumentIds = scope,
                    MaxResults = Math.Max(1, query.MaxResults)
                }, token).ConfigureAwait(false);
            }
            catch (OperationCanceledException) { throw; }
            catch (Exception ex) { result.Warnings.Add("The Reference Library could not be searched: " + ex.Message); return result; }

            foreach (var warning in response?.Warnings ?? new List<string>()) result.Warnings.Add(warning);
            foreach (var hit in response?.Hits ?? new List<PipeHit>())
            {
                // A derived hit with a describer gets that name prefixed to its text: describer D
                // and text T give "[Description written by D] T". Native hits keep their text as
                // sent.
                result.Hits.Add(new ReferenceHit
                {
                    Id = hit.Id,
                    DocumentId = hit.DocumentId,
                    DocumentTitle = hit.DocumentTitle,
                    Version = hit.Version,
                    Page = hit.Page > 0 ? (int?)hit.Page : null,
                    PageLabel = hit.PageLabel,
                    SectionPath = hit.SectionPath,
                    Kind = hit.Kind ?? ReferenceKinds.Text,
                    Origin = hit.Origin ?? ReferenceOrigins.Native,
                    Text = hit.Origin == ReferenceOrigins.Derived && !string.IsNullOrEmpty(hit.DescribedBy)
                        ? "[Description written by " + hit.DescribedBy + "] " + hit.Text
                        : hit.Text,
                    Score = hit.Score,
                    FigureId = hit.FigureId
                });
            }
            return result;
        }

        public async Task<ReferenceSection> GetSectionAsync(string hitId, CancellationToken token)
        {
            // There is no catch here, so client and transport exceptions reach the caller. A null
            // response gives null.
            var response = await _client.GetSectionAsync(hitId, token).ConfigureAwait(false);
            if (response == null) return null;
            return new ReferenceSection
            {
                HitId = response.HitId,
                DocumentId = response.DocumentId,
                SectionPath = response.SectionPath,
                PageStart = response.PageStart > 0 ? (int?)response.PageStart : null,
                PageEnd = response.PageEnd > 0 ? (int?)response.PageEnd : null,
                Text = response.Text
            };
        }

        public async Task<ReferencePageImage> GetPageImageAsync(string documentId, int page, CancellationToken token)
        {
            // Invalid base64 in the page or in any figure makes Convert.FromBase64String throw a
            // FormatException. A null or empty string gives a null Png instead.
            var response = await _client.GetPageImageAsync(documentId, page, token).ConfigureAwait(false);
            if (response == null) return null;
            var image = new ReferencePageImage
            {
                DocumentId = response.DocumentId,
                Page = response.Page,
                Png = string.IsNullOrEmpty(response.PngBase64) ? null : Convert.FromBase64String(response.PngBase64)
            };
            // Figures keep the library's order, and a null list yields a page with no figures.
            foreach (var figure in response.Figures ?? new List<PageFigure>())
            {
                image.Figures.Add(new ReferenceFigure
                {
                    Id = figure.Id,
                    Description = figure.Description,
                    DescribedBy = figure.DescribedBy,
                    Png = string.IsNullOrEmpty(figure.PngBase64) ? null : Convert.FromBase64String(figure.PngBase64)
                });
            }
            return image;
        }
    }
}
