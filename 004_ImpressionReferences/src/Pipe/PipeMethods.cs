/*
 * Names every method carried over the reference pipe as a wire string, used both to send requests
 * and to register handlers. Most are requests the assistant sends to the library. DescribeFigures
 * and Embed run the other way, and LibraryChanged is a notice the library sends, which the client
 * acknowledges.
 */
namespace Impression.References.Pipe
{
    public static class PipeMethods
    {
        /// <summary>
        /// ConnectAsync sends this first, carrying the list of callback methods the client answers,
        /// and checks the protocol version in the reply.
        /// </summary>
        public const string Hello = "hello";

        public const string ImportStatus = "importStatus";

        public const string Search = "search";

        public const string GetSection = "getSection";

        public const string GetPageImage = "getPageImage";

        public const string AddDocuments = "addDocuments";

        public const string RemoveDocument = "removeDocument";

        public const string Retry = "retry";

        public const string DescribeDocument = "describeDocument";

        public const string SaveDescription = "saveDescription";

        public const string SetFigureIgnored = "setFigureIgnored";

        public const string GetFigures = "getFigures";

        public const string GetFigureImage = "getFigureImage";

        public const string GetLessonReferences = "getLessonReferences";

        public const string SetLessonReferences = "setLessonReferences";

        public const string ProposeExcerpt = "proposeExcerpt";

        public const string CreateExcerpt = "createExcerpt";

        /// <summary>The library is the client, the assistant answers.</summary>
        public const string DescribeFigures = "describeFigures";

        /// <summary>The library is the client, the assistant answers.</summary>
        public const string Embed = "embed";

        /// <summary>
        /// The client registers for this notice only when a handler is set, and answers each one
        /// with an empty NoticeReceived.
        /// </summary>
        public const string LibraryChanged = "libraryChanged";
    }
}
