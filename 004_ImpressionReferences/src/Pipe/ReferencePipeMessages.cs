/*
 * Data contracts for the messages exchanged with the reference library. Each member's wire name is
 * set in its DataMember attribute. A member marked EmitDefaultValue = false is left out of the
 * message when it holds its default value. ReferencePipeClient sends the request types through its
 * channel under a PipeMethods name and returns the matching response types to its callers.
 * DescribeFiguresRequest, EmbedRequest and LibraryChangedNotice flow the other way: the library
 * sends them, and the handlers registered before ConnectAsync answer them. List members start as
 * empty lists on a new instance, so callers can add to them without checking for null.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace Impression.References.Pipe
{
    /// <summary>
    /// ConnectAsync stores this reply as Server only when its ProtocolVersion equals the client's
    /// ProtocolVersion; otherwise the client disposes itself and throws.
    /// </summary>
    [DataContract]
    public sealed class HelloResponse
    {
        /// <summary>
        /// An int, so a reply without this member leaves it at 0, which the version check rejects
        /// like any other mismatch.
        /// </summary>
        [DataMember(Name = "protocolVersion")] public int ProtocolVersion { get; set; }
        /// <summary>The library program's name and version.</summary>
        [DataMember(Name = "server")] public string Server { get; set; }
        [DataMember(Name = "libraryFolder")] public string LibraryFolder { get; set; }
    }

    /// <summary>
    /// Has no members; the ImportStatus method name alone selects the reply.
    /// </summary>
    [DataContract]
    public sealed class ImportStatusRequest
    {
    }

    /// <summary>
    /// Sent by the library when it has read, indexed or removed something, and while it works;
    /// it does not say which document changed.
    /// </summary>
    [DataContract]
    public sealed class LibraryChangedNotice
    {
        /// <summary>
        /// Because all three members are optional, a notice may carry any mix of message, error and
        /// status, including none at all.
        /// </summary>
        [DataMember(Name = "message", EmitDefaultValue = false)] public string Message { get; set; }
        [DataMember(Name = "error", EmitDefaultValue = false)] public string Error { get; set; }
        /// <summary>
        /// The same type that GetImportStatusAsync returns, so a notice can carry a fresh import
        /// status.
        /// </summary>
        [DataMember(Name = "status", EmitDefaultValue = false)] public ImportStatusResponse Status { get; set; }
    }

    /// <summary>The assistant's acknowledgement of a notice.</summary>
    [DataContract]
    public sealed class NoticeReceived
    {
    }

    /// <summary>
    /// Reaches the client only when a describe handler was registered before connecting;
    /// ConnectAsync then adds DescribeFigures to the hello's Answers.
    /// </summary>
    [DataContract]
    public sealed class DescribeFiguresRequest
    {
        [DataMember(Name = "documentTitle")] public string DocumentTitle { get; set; }
        /// <summary>
        /// Starts empty on a new instance, so the handler can read Figures without a null check on
        /// instances built in code.
        /// </summary>
        [DataMember(Name = "figures")] public List<FigureToDescribe> Figures { get; set; } = new List<FigureToDescribe>();
    }

    [DataContract]
    public sealed class FigureToDescribe
    {
        [DataMember(Name = "id")] public string Id { get; set; }
        [DataMember(Name = "kind")] public string Kind { get; set; }
        /// <summary>The printed page label, or the page number.</summary>
        [DataMember(Name = "page", EmitDefaultValue = false)] public string Page { get; set; }
        [DataMember(Name = "caption", EmitDefaultValue = false)] public string Caption { get; set; }
        [DataMember(Name = "printedText", EmitDefaultValue = false)] public string PrintedText { get; set; }
        [DataMember(Name = "context", EmitDefaultValue = false)] public string Context { get; set; }
        /// <summary>
        /// The figure's image as base64 text; it is left out of the message when null.
        /// </summary>
        [DataMember(Name = "pngBase64", EmitDefaultValue = false)] public string PngBase64 { get; set; }
    }

    /// <summary>
    /// Built by the registered describe handler and sent back to the library as the answer to its
    /// request.
    /// </summary>
    [DataContract]
    public sealed class DescribeFiguresResponse
    {
        [DataMember(Name = "provider")] public string Provider { get; set; }
        [DataMember(Name = "model")] public string Model { get; set; }
        [DataMember(Name = "descriptions")] public List<FigureDescription> Descriptions { get; set; } = new List<FigureDescription>();
    }

    /// <summary>One figure's description, or why there is none.</summary>
    [DataContract]
    public sealed class FigureDescription
    {
        /// <summary>
        /// Matches the Id of the FigureToDescribe it answers.
        /// </summary>
        [DataMember(Name = "id")] public string Id { get; set; }
        [DataMember(Name = "text", EmitDefaultValue = false)] public string Text { get; set; }
        /// <summary>
        /// Text and Error are each omitted when null, so an entry normally carries one or the
        /// other.
        /// </summary>
        [DataMember(Name = "error", EmitDefaultValue = false)] public string Error { get; set; }
    }

    /// <summary>
    /// Sent by the library; only an Embed handler registered before ConnectAsync answers it.
    /// </summary>
    [DataContract]
    public sealed class EmbedRequest
    {
        [DataMember(Name = "texts")] public List<string> Texts { get; set; } = new List<string>();
    }

    [DataContract]
    public sealed class EmbedResponse
    {
        /// <summary>
        /// Names what produced the vectors, alongside Model.
        /// </summary>
        [DataMember(Name = "provider")] public string Provider { get; set; }
        [DataMember(Name = "model")] public string Model { get; set; }
        /// <summary>One per text, each made by <see cref="ReferencePipe.EncodeVector"/>.</summary>
        [DataMember(Name = "vectors")] public List<string> Vectors { get; set; } = new List<string>();
    }

    /// <summary>The answer to a request that changes the library: taken on or not, and why.</summary>
    [DataContract]
    public sealed class WorkResponse
    {
        /// <summary>
        /// False means the library declined the work; Message may say why and is left out when
        /// null.
        /// </summary>
        [DataMember(Name = "accepted")] public bool Accepted { get; set; }
        [DataMember(Name = "message", EmitDefaultValue = false)] public string Message { get; set; }
    }

    [DataContract]
    public sealed class AddDocumentsRequest
    {
        /// <summary>
        /// AddDocumentsAsync fills this list with AddRange, which relies on the initializer; a null
        /// list there would throw.
        /// </summary>
        [DataMember(Name = "paths")] public List<string> Paths { get; set; } = new List<string>();
    }

    [DataContract]
    public sealed class RemoveDocumentRequest
    {
        [DataMember(Name = "documentId")] public string DocumentId { get; set; }
    }

    [DataContract]
    public sealed class RetryRequest
    {
    }

    [DataContract]
    public sealed class DescribeDocumentRequest
    {
        /// <summary>
        /// DescribeDocumentAsync copies the given figure ids into a new list, or leaves this null
        /// when none are given.
        /// </summary>
        [DataMember(Name = "documentId")] public string DocumentId { get; set; }
        /// <summary>Null describes every figure still to describe.</summary>
        [DataMember(Name = "figureIds", EmitDefaultValue = false)] public List<string> FigureIds { get; set; }
    }

    [DataContract]
    public sealed class SaveDescriptionRequest
    {
        [DataMember(Name = "documentId")] public string DocumentId { get; set; }
        [DataMember(Name = "figureId")] public string FigureId { get; set; }
        /// <summary>An empty text resets the figure to be described again.</summary>
        [DataMember(Name = "text")] public string Text { get; set; }
    }

    [DataContract]
    public sealed class SetFigureIgnoredRequest
    {
        [DataMember(Name = "documentId")] public string DocumentId { get; set; }
        [DataMember(Name = "figureId")] public string FigureId { get; set; }
        /// <summary>
        /// Not marked EmitDefaultValue = false, so false is sent explicitly and un-ignoring a
        /// figure reaches the library.
        /// </summary>
        [DataMember(Name = "ignored")] public bool Ignored { get; set; }
    }

    [DataContract]
    public sealed class FiguresRequest
    {
        [DataMember(Name = "documentId")] public string DocumentId { get; set; }
    }

    [DataContract]
    public sealed class FiguresResponse
    {
        [DataMember(Name = "figures")] public List<FigureInfo> Figures { get; set; } = new List<FigureInfo>();
    }

    /// <summary>One figure, table or symbol of a document, as the review list shows it.</summary>
    [DataContract]
    public sealed class FigureInfo
    {
        [DataMember(Name = "id")] public string Id { get; set; }
        /// <summary>"figure", "table", "symbol" or "page".</summary>
        [DataMember(Name = "kind")] public string Kind { get; set; }
        /// <summary>
        /// A number, while PageLabel holds the printed label when the document has one.
        /// </summary>
        [DataMember(Name = "page")] public int Page { get; set; }
        [DataMember(Name = "pageLabel", EmitDefaultValue = false)] public string PageLabel { get; set; }
        [DataMember(Name = "caption", EmitDefaultValue = false)] public string Caption { get; set; }
        [DataMember(Name = "description", EmitDefaultValue = false)] public string Description { get; set; }
        [DataMember(Name = "describedBy", EmitDefaultValue = false)] public string DescribedBy { get; set; }
        /// <summary>Round-trip UTC time text.</summary>
        [DataMember(Name = "describedUtc", EmitDefaultValue = false)] public string DescribedUtc { get; set; }
        /// <summary>"pending", "described", "edited", "reviewed", "ignored" or "unreadable".</summary>
        [DataMember(Name = "status")] public string Status { get; set; }
    }

    [DataContract]
    public sealed class FigureImageRequest
    {
        [DataMember(Name = "documentId")] public string DocumentId { get; set; }
        [DataMember(Name = "figureId")] public string FigureId { get; set; }
    }

    [DataContract]
    public sealed class FigureImageResponse
    {
        /// <summary>
        /// GetFigureImageAsync returns null when this is null or empty, and otherwise decodes it to
        /// bytes.
        /// </summary>
        [DataMember(Name = "pngBase64", EmitDefaultValue = false)] public string PngBase64 { get; set; }
    }

    [DataContract]
    public sealed class LessonReferencesRequest
    {
        [DataMember(Name = "lessonId")] public string LessonId { get; set; }
    }

    /// <summary>The documents ticked for one lesson.</summary>
    [DataContract]
    public sealed class LessonReferences
    {
        /// <summary>
        /// Serves as both the reply of GetLessonReferencesAsync and the request of
        /// SetLessonReferencesAsync, so a fetched value can be edited and sent back.
        /// </summary>
        [DataMember(Name = "lessonId")] public string LessonId { get; set; }
        /// <summary>
        /// The ids of the documents ticked for the lesson; an empty list means none are ticked.
        /// </summary>
        [DataMember(Name = "documentIds")] public List<string> DocumentIds { get; set; } = new List<string>();
    }

    [DataContract]
    public sealed class ProposeExcerptRequest
    {
        [DataMember(Name = "documentId")] public string DocumentId { get; set; }
        [DataMember(Name = "topic")] public string Topic { get; set; }
    }

    [DataContract]
    public sealed class ProposeExcerptResponse
    {
        /// <summary>
        /// Parts and Warnings both start empty on a new instance.
        /// </summary>
        [DataMember(Name = "parts")] public List<ExcerptPart> Parts { get; set; } = new List<ExcerptPart>();
        [DataMember(Name = "warnings")] public List<string> Warnings { get; set; } = new List<string>();
    }

    /// <summary>One part of a document that an excerpt on a topic may keep.</summary>
    [DataContract]
    public sealed class ExcerptPart
    {
        [DataMember(Name = "sectionPath", EmitDefaultValue = false)] public string SectionPath { get; set; }
        /// <summary>
        /// PageStart and PageEnd give the part's page range as numbers, and PagesText gives it as
        /// display text.
        /// </summary>
        [DataMember(Name = "pageStart")] public int PageStart { get; set; }
        [DataMember(Name = "pageEnd")] public int PageEnd { get; set; }
        [DataMember(Name = "pagesText")] public string PagesText { get; set; }
        /// <summary>How many passages of the part matched the topic.</summary>
        [DataMember(Name = "matches")] public int Matches { get; set; }
        /// <summary>True for the closest matches, which start ticked.</summary>
        [DataMember(Name = "suggested")] public bool Suggested { get; set; }
        [DataMember(Name = "snippet", EmitDefaultValue = false)] public string Snippet { get; set; }
        [DataMember(Name = "text", EmitDefaultValue = false)] public string Text { get; set; }
    }

    [DataContract]
    public sealed class CreateExcerptRequest
    {
        [DataMember(Name = "documentId")] public string DocumentId { get; set; }
        [DataMember(Name = "title")] public string Title { get; set; }
        [DataMember(Name = "topic", EmitDefaultValue = false)] public string Topic { get; set; }
        /// <summary>
        /// Starts empty; the caller fills it before passing the request to CreateExcerptAsync,
        /// which sends it unchanged.
        /// </summary>
        [DataMember(Name = "pages")] public List<int> Pages { get; set; } = new List<int>();
    }
}
