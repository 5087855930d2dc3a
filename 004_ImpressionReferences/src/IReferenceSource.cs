using System;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;

namespace Impression.References
{
    /// <summary>
    /// A source of technical references.
    /// </summary>
    public interface IReferenceSource
    {
        /// <summary>A human-readable name, shown when more than one source is connected.</summary>
        string Name { get; }

        /// <summary>What this source can supply.</summary>
        ReferenceSourceCapabilities Capabilities { get; }

        /// <summary>
        /// Ids are expected to be unique within a source; composite routing picks the first source
        /// that holds one.
        /// </summary>
        IReadOnlyList<ReferenceDocument> Documents { get; }

        /// <summary>
        /// A source may report a failure as a warning and an empty result instead of throwing.
        /// </summary>
        Task<ReferenceSearchResult> SearchAsync(ReferenceQuery query, CancellationToken token);

        /// <summary>The section-level text behind a hit.</summary>
        Task<ReferenceSection> GetSectionAsync(string hitId, CancellationToken token);

        /// <summary>The source page with its figures.</summary>
        Task<ReferencePageImage> GetPageImageAsync(string documentId, int page, CancellationToken token);
    }

    /// <summary>
    /// A document a source can search; its Id scopes queries and routes section and page lookups.
    /// </summary>
    public sealed class ReferenceDocument
    {
        public string Id { get; set; }
        public string Title { get; set; }
        public string Version { get; set; }
        public string Kind { get; set; }
    }

    /// <summary>A search: text plus the scope.</summary>
    public sealed class ReferenceQuery
    {
        public string Text { get; set; }

        /// <summary>When empty or null, every document the source holds is in scope.</summary>
        public IReadOnlyList<string> DocumentIds { get; set; }

        /// <summary>
        /// Defaults to 6; the composite treats values below 1 as 1.
        /// </summary>
        public int MaxResults { get; set; } = 6;

        /// <summary>
        /// Defaults to 2; nothing shown here reads it besides the copy made when scoping a query.
        /// </summary>
        public int MaxSummaryResults { get; set; } = 2;
    }

    /// <summary>
    /// Both lists start empty and are never null.
    /// </summary>
    public sealed class ReferenceSearchResult
    {
        public List<ReferenceHit> Hits { get; } = new List<ReferenceHit>();
        public List<string> Warnings { get; } = new List<string>();
    }

    /// <summary>
    /// One search hit: provenance plus its text. Absent fields stay null.
    /// </summary>
    public sealed class ReferenceHit
    {
        /// <summary>
        /// Section lookups match this id against a document id followed by "-", e.g. a hit in
        /// "spec" starts with "spec-".
        /// </summary>
        public string Id { get; set; }
        public string DocumentId { get; set; }
        public string DocumentTitle { get; set; }
        public string Version { get; set; }

        /// <summary>The PDF page the text sits on (1-based), when known.</summary>
        public int? Page { get; set; }

        /// <summary>The printed page label when it differs from the PDF page (front matter, revised pagination).</summary>
        public string PageLabel { get; set; }

        public string SectionPath { get; set; }
        public string Text { get; set; }
        /// <summary>
        /// Scores come from each source; the composite orders hits by rank, not by comparing scores
        /// across sources.
        /// </summary>
        public double Score { get; set; }

        /// <summary>"summary", "keyword", or "text".</summary>
        public string Kind { get; set; } = "text";

        /// <summary>"native" or "derived".</summary>
        public string Origin { get; set; } = "native";

        /// <summary>
        /// Null unless the hit is tied to a figure.
        /// </summary>
        public string FigureId { get; set; }
    }

    /// <summary>The text of the section behind a hit.</summary>
    public sealed class ReferenceSection
    {
        public string HitId { get; set; }
        public string DocumentId { get; set; }
        public string SectionPath { get; set; }
        /// <summary>
        /// Null when the library sends 0 or less.
        /// </summary>
        public int? PageStart { get; set; }
        public int? PageEnd { get; set; }
        public string Text { get; set; }
    }

    /// <summary>
    /// One page rendered as an image, with its figures.
    /// </summary>
    public sealed class ReferencePageImage
    {
        public string DocumentId { get; set; }
        public int Page { get; set; }
        /// <summary>
        /// Null when the library sends no image.
        /// </summary>
        public byte[] Png { get; set; }
        public List<ReferenceFigure> Figures { get; } = new List<ReferenceFigure>();
    }

    public sealed class ReferenceFigure
    {
        public string Id { get; set; }
        public byte[] Png { get; set; }

        /// <summary>Null when the library holds no description.</summary>
        public string Description { get; set; }

        /// <summary>
        /// Null when the description comes from the document itself.
        /// </summary>
        public string DescribedBy { get; set; }
    }
}
