/*
 * Declares the JSON shapes exchanged with the Reference Library over PipeChannel: the import
 * status listing, the search request and hits, the section lookup, and the page image with its
 * figures. DataMember names fix the JSON field names, and EmitDefaultValue = false leaves a member
 * out of the JSON when it holds its default, such as null. DataContractJsonSerializer runs no
 * constructors or property initializers when reading. The list defaults here therefore apply only
 * to objects built in code, and a list missing from a response arrives as null.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace Impression.References.Pipe
{
    [DataContract]
    public sealed class ImportStatusResponse
    {
        [DataMember(Name = "libraryRoot")] public string LibraryRoot { get; set; }
        /// <summary>
        /// This can be null after deserializing when the field is absent.
        /// LibraryReferenceSource.CreateAsync guards against that with an empty list.
        /// </summary>
        [DataMember(Name = "documents")] public List<LibraryDocumentStatus> Documents { get; set; } = new List<LibraryDocumentStatus>();
        [DataMember(Name = "warnings")] public List<string> Warnings { get; set; } = new List<string>();
    }

    [DataContract]
    public sealed class LibraryDocumentStatus
    {
        [DataMember(Name = "id")] public string Id { get; set; }
        [DataMember(Name = "name")] public string Name { get; set; }
        [DataMember(Name = "title")] public string Title { get; set; }
        /// <summary>
        /// LibraryReferenceSource treats only "indexed" and "described" as searchable.
        /// </summary>
        [DataMember(Name = "stage")] public string Stage { get; set; }
        [DataMember(Name = "error")] public string Error { get; set; }
        [DataMember(Name = "currentRevision", EmitDefaultValue = false)] public string CurrentRevision { get; set; }
        [DataMember(Name = "revisionCount")] public int RevisionCount { get; set; }
        [DataMember(Name = "fileName", EmitDefaultValue = false)] public string FileName { get; set; }
        [DataMember(Name = "contentHash", EmitDefaultValue = false)] public string ContentHash { get; set; }
        [DataMember(Name = "figuresFound")] public int FiguresFound { get; set; }
        [DataMember(Name = "figuresDescribed")] public int FiguresDescribed { get; set; }
        /// <summary>The text file the reading wrote beside the library, with "[Page n]" lines.</summary>
        [DataMember(Name = "companionFile", EmitDefaultValue = false)] public string CompanionFile { get; set; }
        /// <summary>Set only on an excerpt: the document it was cut from, its pages and its topic.</summary>
        [DataMember(Name = "parentId", EmitDefaultValue = false)] public string ParentId { get; set; }
        [DataMember(Name = "pages", EmitDefaultValue = false)] public List<int> Pages { get; set; }
        [DataMember(Name = "pagesText", EmitDefaultValue = false)] public string PagesText { get; set; }
        [DataMember(Name = "topic", EmitDefaultValue = false)] public string Topic { get; set; }
    }

    [DataContract]
    public sealed class SearchRequest
    {
        [DataMember(Name = "query")] public string Query { get; set; }
        /// <summary>
        /// Null leaves documentIds out of the JSON. LibraryReferenceSource sends null only when it
        /// knows no documents and the query names none.
        /// </summary>
        [DataMember(Name = "documentIds", EmitDefaultValue = false)] public List<string> DocumentIds { get; set; }
        /// <summary>
        /// LibraryReferenceSource always sets this to at least 1.
        /// </summary>
        [DataMember(Name = "maxResults")] public int MaxResults { get; set; } = 6;
    }

    /// <summary>
    /// One search hit as the library sends it.
    /// </summary>
    [DataContract]
    public sealed class PipeHit
    {
        [DataMember(Name = "id")] public string Id { get; set; }
        /// <summary>
        /// A null kind becomes the text kind when mapped. CompositeReferenceSource keeps
        /// keyword-research hits outside its result cap.
        /// </summary>
        [DataMember(Name = "kind")] public string Kind { get; set; }
        [DataMember(Name = "documentId")] public string DocumentId { get; set; }
        [DataMember(Name = "documentTitle")] public string DocumentTitle { get; set; }
        [DataMember(Name = "version", EmitDefaultValue = false)] public string Version { get; set; }
        /// <summary>
        /// Because this is an int, an absent page reads as 0. LibraryReferenceSource maps values of
        /// 0 or below to a null Page.
        /// </summary>
        [DataMember(Name = "page")] public int Page { get; set; }
        [DataMember(Name = "pageLabel", EmitDefaultValue = false)] public string PageLabel { get; set; }
        [DataMember(Name = "firstPage", EmitDefaultValue = false)] public string FirstPage { get; set; }
        [DataMember(Name = "lastPage", EmitDefaultValue = false)] public string LastPage { get; set; }
        [DataMember(Name = "sectionPath")] public string SectionPath { get; set; }
        /// <summary>
        /// When the origin is "derived" and DescribedBy is set, LibraryReferenceSource prefixes the
        /// hit text with the describer. A null origin becomes native there.
        /// </summary>
        [DataMember(Name = "origin")] public string Origin { get; set; }
        [DataMember(Name = "text")] public string Text { get; set; }
        [DataMember(Name = "score")] public double Score { get; set; }
        [DataMember(Name = "figureId", EmitDefaultValue = false)] public string FigureId { get; set; }
        [DataMember(Name = "derivedNodeId", EmitDefaultValue = false)] public string DerivedNodeId { get; set; }
        [DataMember(Name = "describedBy", EmitDefaultValue = false)] public string DescribedBy { get; set; }
    }

    [DataContract]
    public sealed class SearchResponse
    {
        /// <summary>
        /// Hits and Warnings can be null when absent from the JSON. LibraryReferenceSource replaces
        /// them with empty lists.
        /// </summary>
        [DataMember(Name = "hits")] public List<PipeHit> Hits { get; set; } = new List<PipeHit>();
        [DataMember(Name = "warnings")] public List<string> Warnings { get; set; } = new List<string>();
    }

    [DataContract]
    public sealed class SectionRequest
    {
        /// <summary>The hit's Id.</summary>
        [DataMember(Name = "hitId")] public string HitId { get; set; }
    }

    [DataContract]
    public sealed class SectionResponse
    {
        [DataMember(Name = "hitId")] public string HitId { get; set; }
        [DataMember(Name = "documentId")] public string DocumentId { get; set; }
        [DataMember(Name = "sectionPath")] public string SectionPath { get; set; }
        /// <summary>
        /// PageStart and PageEnd are 0 for an unknown page and are mapped to null in
        /// ReferenceSection.
        /// </summary>
        [DataMember(Name = "pageStart")] public int PageStart { get; set; }
        [DataMember(Name = "pageEnd")] public int PageEnd { get; set; }
        [DataMember(Name = "text")] public string Text { get; set; }
    }

    [DataContract]
    public sealed class PageImageRequest
    {
        [DataMember(Name = "documentId")] public string DocumentId { get; set; }
        [DataMember(Name = "page")] public int Page { get; set; }
    }

    /// <summary>
    /// A figure on a page image.
    /// </summary>
    [DataContract]
    public sealed class PageFigure
    {
        [DataMember(Name = "id")] public string Id { get; set; }

        /// <summary>
        /// Decoded with Convert.FromBase64String. Null or empty gives a figure without image bytes.
        /// </summary>
        [DataMember(Name = "pngBase64", EmitDefaultValue = false)] public string PngBase64 { get; set; }
        [DataMember(Name = "description", EmitDefaultValue = false)] public string Description { get; set; }
        [DataMember(Name = "describedBy", EmitDefaultValue = false)] public string DescribedBy { get; set; }
    }

    /// <summary>
    /// One PDF page rendered as an image, with its figures.
    /// </summary>
    [DataContract]
    public sealed class PageImageResponse
    {
        [DataMember(Name = "documentId")] public string DocumentId { get; set; }
        [DataMember(Name = "page")] public int Page { get; set; }
        [DataMember(Name = "pngBase64", EmitDefaultValue = false)] public string PngBase64 { get; set; }
        /// <summary>
        /// This is null when absent from the JSON, despite the initializer. LibraryReferenceSource
        /// treats null as no figures.
        /// </summary>
        [DataMember(Name = "figures")] public List<PageFigure> Figures { get; set; } = new List<PageFigure>();
    }
}
