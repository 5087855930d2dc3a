// Stand-in for the Reference Library engine's library: the documents of one project, read as plain
// text, split into pages (form feeds) and sections (headings), searched by their words. Kept in
// <projectRoot>/ReferenceLibrary/library.json with each document's words file beside it.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using System.Text.Json;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using Impression.References.Pipe;

namespace Impression.ReferenceLibrary
{
    /// <summary>
    /// Keeps one project's document list in library.json. Each non-excerpt document is read as
    /// UTF-8 text, split into pages at form feeds and into sections at heading lines, and its pages
    /// are written to a words file named after its id. The constructor reloads the saved entries,
    /// reads every document again, and only then rebuilds each excerpt from the sections of its
    /// parent that lie on the excerpt's pages. Add and Retry answer at once and read on a
    /// background task, raising Changed as each document becomes indexed or fails. Remove also
    /// drops the document's excerpts and takes them out of every lesson list. Search scores indexed
    /// sections by word counts weighted toward words that few sections hold. Figures are never
    /// found: each figure call reports none, and a page-image answer carries only the document id
    /// and page.
    /// </summary>
    public sealed class Library
    {
        private static readonly Regex Word = new Regex(@"[\p{L}\p{N}]+", RegexOptions.CultureInvariant);
        private static readonly Regex Heading = new Regex(@"^(?:(?<hashes>#{1,6})\s+(?<title>\S.*)|(?<number>\d+(?:\.\d+)*)\s+(?<title>[^\d\s].{0,78}(?<!\.)))$", RegexOptions.CultureInvariant);

        private readonly object _gate = new object();
        private readonly string _stateFile;
        private State _state = new State();
        private readonly Dictionary<string, Document> _documents = new Dictionary<string, Document>(StringComparer.OrdinalIgnoreCase);

        public Library(string projectRoot)
        {
            Folder = Path.Combine(Path.GetFullPath(projectRoot), "ReferenceLibrary");
            Directory.CreateDirectory(Folder);
            _stateFile = Path.Combine(Folder, "library.json");
            if (File.Exists(_stateFile)) _state = JsonSerializer.Deserialize<State>(File.ReadAllText(_stateFile)) ?? new State();
            foreach (var entry in _state.Documents) _documents[entry.Id] = new Document { Entry = entry, Stage = "registered" };
            foreach (var document in _documents.Values.Where(d => d.Entry.ParentId == null).ToList()) Read(document);
            foreach (var excerpt in _documents.Values.Where(d => d.Entry.ParentId != null).ToList()) CutExcerpt(excerpt);
        }

        public string Folder { get; }

        /// <summary>Raised after the library has read, indexed or removed something.</summary>
        public event Action<LibraryChangedNotice> Changed;

        public ImportStatusResponse Status()
        {
            lock (_gate)
            {
                var status = new ImportStatusResponse { LibraryRoot = Folder };
                foreach (var d in _state.Documents.Select(e => _documents[e.Id]))
                {
                    status.Documents.Add(new LibraryDocumentStatus
                    {
                        Id = d.Entry.Id, Name = Path.GetFileName(d.Entry.Path), FileName = Path.GetFileName(d.Entry.Path), Title = d.Entry.Title,
                        Stage = d.Stage, Error = d.Error, RevisionCount = 1, ContentHash = d.ContentHash,
                        CompanionFile = d.Entry.ParentId == null && d.Stage == "indexed" ? CompanionOf(d) : null,
                        ParentId = d.Entry.ParentId, Pages = d.Entry.ParentId == null ? null : d.Entry.Pages.ToList(),
                        PagesText = d.Entry.ParentId == null ? null : PagesText(d.Entry.Pages), Topic = d.Entry.Topic
                    });
                }
                return status;
            }
        }

        public WorkResponse Add(List<string> paths)
        {
            var added = new List<Document>();
            lock (_gate)
            {
                foreach (var path in (paths ?? new List<string>()).Where(p => !string.IsNullOrWhiteSpace(p)).Select(Path.GetFullPath))
                {
                    if (_state.Documents.Any(e => e.ParentId == null && string.Equals(e.Path, path, StringComparison.Ordinal))) continue;
                    var entry = new Entry { Id = "d" + (++_state.LastId), Path = path, Title = Path.GetFileNameWithoutExtension(path) };
                    _state.Documents.Add(entry);
                    added.Add(_documents[entry.Id] = new Document { Entry = entry, Stage = "registered" });
                }
                if (added.Count > 0) Save();
            }
            if (added.Count == 0) return new WorkResponse { Accepted = false, Message = "No new files were given." };
            // Read after answering, as the engine does: the notices tell when each one is ready.
            Task.Run(() => { foreach (var document in added) ReadAndTell(document); });
            return new WorkResponse { Accepted = true, Message = "Reading " + added.Count + (added.Count == 1 ? " document." : " documents.") };
        }

        public WorkResponse Remove(string documentId)
        {
            string title;
            lock (_gate)
            {
                if (documentId == null || !_documents.TryGetValue(documentId, out var document)) return new WorkResponse { Accepted = false, Message = "No document " + documentId + " in the library." };
                title = document.Entry.Title;
                var gone = new HashSet<string>(_state.Documents.Where(e => e.Id == document.Entry.Id || e.ParentId == document.Entry.Id).Select(e => e.Id), StringComparer.OrdinalIgnoreCase);
                _state.Documents.RemoveAll(e => gone.Contains(e.Id));
                foreach (var id in gone) _documents.Remove(id);
                foreach (var lesson in _state.Lessons.Values) lesson.RemoveAll(gone.Contains);
                File.Delete(CompanionOf(document));
                Save();
            }
            Tell("Removed " + title + ".");
            return new WorkResponse { Accepted = true };
        }

        public WorkResponse Retry()
        {
            List<Document> failed;
            lock (_gate) failed = _documents.Values.Where(d => d.Stage == "failed").ToList();
            Task.Run(() => { foreach (var document in failed) ReadAndTell(document); });
            return new WorkResponse { Accepted = true, Message = failed.Count == 0 ? "Nothing to retry." : "Reading " + failed.Count + (failed.Count == 1 ? " document again." : " documents again.") };
        }

        /// <summary>Plain text holds no figures, so there is never one to describe.</summary>
        public WorkResponse Describe(string documentId, List<string> figureIds)
        {
            var document = Find(documentId);
            if (figureIds != null && figureIds.Count > 0) return NoFigure(documentId, figureIds[0]);
            Tell(document.Entry.Title + ": Described 0 figures.");
            return new WorkResponse { Accepted = true };
        }

        public WorkResponse NoFigure(string documentId, string figureId) =>
            new WorkResponse { Accepted = false, Message = "No figure " + figureId + " in " + Find(documentId).Entry.Title + "." };

        public FiguresResponse Figures(string documentId)
        {
            Find(documentId);
            return new FiguresResponse();
        }

        public FigureImageResponse FigureImage(string documentId, string figureId) =>
            throw new InvalidOperationException(NoFigure(documentId, figureId).Message);

        public PageImageResponse GetPageImage(string documentId, int page)
        {
            var document = Find(documentId);
            if (page < 1 || page > document.PageCount) throw new InvalidOperationException(document.Entry.Title + " has no page " + page + ".");
            return new PageImageResponse { DocumentId = document.Entry.Id, Page = page };
        }

        public SearchResponse Search(SearchRequest request)
        {
            var response = new SearchResponse();
            var words = WordsOf(request?.Query).Distinct().ToList();
            if (words.Count == 0) { response.Warnings.Add("The query has no words to look for."); return response; }
            List<Document> scope;
            lock (_gate)
            {
                scope = new List<Document>();
                foreach (var id in request.DocumentIds ?? _state.Documents.Select(e => e.Id).ToList())
                {
                    if (!_documents.TryGetValue(id, out var document)) response.Warnings.Add("No document " + id + " in the library.");
                    else if (document.Stage == "indexed") scope.Add(document);
                    else response.Warnings.Add(document.Entry.Title + " is not ready to search (" + document.Stage + ").");
                }
            }
            var sections = scope.SelectMany(d => d.Sections.Select(s => new { Document = d, Section = s })).ToList();
            // Rarer words weigh more: each word counts 1 + ln(times in the section), times ln(1 + sections / sections holding it).
            var weight = words.ToDictionary(w => w, w => Math.Log(1.0 + sections.Count / (double)Math.Max(1, sections.Count(x => x.Section.Words.ContainsKey(w)))));
            var ranked = sections
                .Select(x => new { x.Document, x.Section, Score = words.Where(x.Section.Words.ContainsKey).Sum(w => (1 + Math.Log(x.Section.Words[w])) * weight[w]) })
                .Where(x => x.Score > 0).OrderByDescending(x => x.Score).Take(Math.Max(1, request.MaxResults));
            foreach (var x in ranked)
            {
                response.Hits.Add(new PipeHit
                {
                    Id = x.Document.Entry.Id + "-" + x.Section.Index, Kind = "text", Origin = "native",
                    DocumentId = x.Document.Entry.Id, DocumentTitle = x.Document.Entry.Title, Page = x.Section.PageStart,
                    FirstPage = x.Section.PageStart.ToString(), LastPage = x.Section.PageEnd.ToString(),
                    SectionPath = x.Section.Path, Text = x.Section.Text, Score = Math.Round(x.Score, 4)
                });
            }
            return response;
        }

        /// <summary>A hit id is the document id, "-", and the section's number in it.</summary>
        public SectionResponse GetSection(string hitId)
        {
            var dash = (hitId ?? string.Empty).LastIndexOf('-');
            Document document = null;
            if (dash > 0) lock (_gate) _documents.TryGetValue(hitId.Substring(0, dash), out document);
            var section = document != null && int.TryParse(hitId.Substring(dash + 1), out var index) ? document.Sections.FirstOrDefault(s => s.Index == index) : null;
            if (section == null) throw new InvalidOperationException("No section " + hitId + " in the library.");
            return new SectionResponse { HitId = hitId, DocumentId = document.Entry.Id, SectionPath = section.Path, PageStart = section.PageStart, PageEnd = section.PageEnd, Text = section.Text };
        }

        public WorkResponse SetLessonReferences(LessonReferences references)
        {
            if (string.IsNullOrEmpty(references?.LessonId)) return new WorkResponse { Accepted = false, Message = "No lesson was named." };
            lock (_gate)
            {
                _state.Lessons[references.LessonId] = (references.DocumentIds ?? new List<string>()).Distinct(StringComparer.OrdinalIgnoreCase).ToList();
                Save();
            }
            return new WorkResponse { Accepted = true };
        }

        public LessonReferences GetLessonReferences(string lessonId)
        {
            var references = new LessonReferences { LessonId = lessonId };
            lock (_gate) if (lessonId != null && _state.Lessons.TryGetValue(lessonId, out var ids)) references.DocumentIds.AddRange(ids);
            return references;
        }

        /// <summary>
        /// The sections that speak of the topic's words, in the document's order; a passage is a
        /// paragraph holding one of them, and the sections holding most of the words are suggested.
        /// </summary>
        public ProposeExcerptResponse ProposeExcerpt(string documentId, string topic)
        {
            var document = Find(documentId);
            var response = new ProposeExcerptResponse();
            var words = WordsOf(topic).Distinct().ToList();
            if (words.Count == 0) { response.Warnings.Add("The topic has no words to look for."); return response; }
            foreach (var section in document.Sections)
            {
                var passages = section.Text.Split(new[] { "\n\n" }, StringSplitOptions.RemoveEmptyEntries)
                    .Where(p => WordsOf(p).Intersect(words).Any()).ToList();
                if (passages.Count == 0) continue;
                var found = words.Count(section.Words.ContainsKey);
                response.Parts.Add(new ExcerptPart
                {
                    SectionPath = section.Path, PageStart = section.PageStart, PageEnd = section.PageEnd,
                    PagesText = PagesText(Enumerable.Range(section.PageStart, section.PageEnd - section.PageStart + 1)),
                    Matches = passages.Count, Suggested = found * 2 >= words.Count,
                    Snippet = passages[0].Length > 240 ? passages[0].Substring(0, 240) + "…" : passages[0], Text = section.Text
                });
            }
            if (response.Parts.Count == 0) response.Warnings.Add("Nothing in " + document.Entry.Title + " speaks of " + topic.Trim() + ".");
            return response;
        }

        public WorkResponse CreateExcerpt(CreateExcerptRequest request)
        {
            var parent = Find(request?.DocumentId);
            var pages = (request.Pages ?? new List<int>()).Where(p => p >= 1 && p <= parent.PageCount).Distinct().OrderBy(p => p).ToList();
            if (parent.Entry.ParentId != null || pages.Count == 0 || string.IsNullOrWhiteSpace(request.Title))
                return new WorkResponse { Accepted = false, Message = "An excerpt needs a title and pages of a document." };
            Document excerpt;
            lock (_gate)
            {
                var entry = new Entry { Id = "d" + (++_state.LastId), Path = parent.Entry.Path, Title = request.Title.Trim(), ParentId = parent.Entry.Id, Topic = request.Topic, Pages = pages };
                _state.Documents.Add(entry);
                _documents[entry.Id] = excerpt = new Document { Entry = entry };
                CutExcerpt(excerpt);
                Save();
            }
            Tell("Excerpt " + excerpt.Entry.Title + " saved.");
            return new WorkResponse { Accepted = true };
        }

        private Document Find(string documentId)
        {
            lock (_gate)
                if (documentId != null && _documents.TryGetValue(documentId, out var document)) return document;
            throw new InvalidOperationException("No document " + documentId + " in the library.");
        }

        private void ReadAndTell(Document document)
        {
            Read(document);
            if (document.Error != null) Tell(null, document.Entry.Title + " could not be read: " + document.Error);
            else Tell("Indexed " + document.Entry.Title + ".");
        }

        /// <summary>Reads a document's text, splits it into pages and sections, and writes its words file.</summary>
        private void Read(Document document)
        {
            try
            {
                var bytes = File.ReadAllBytes(document.Entry.Path);
                if (Array.IndexOf(bytes, (byte)0) >= 0) throw new InvalidDataException("This engine reads plain text only.");
                var pages = Encoding.UTF8.GetString(bytes).Replace("\r\n", "\n").Split('\f');
                var sections = Split(pages);
                var words = new StringBuilder();
                for (int i = 0; i < pages.Length; i++) words.Append("[Page ").Append(i + 1).Append("]\n").Append(pages[i].TrimEnd()).Append("\n\n");
                File.WriteAllText(CompanionOf(document), words.ToString());
                lock (_gate)
                {
                    document.Sections = sections;
                    document.PageCount = pages.Length;
                    document.ContentHash = Convert.ToHexString(SHA256.HashData(bytes));
                    document.Stage = "indexed";
                    document.Error = null;
                }
            }
            catch (Exception ex) when (ex is IOException || ex is UnauthorizedAccessException || ex is InvalidDataException)
            {
                lock (_gate) { document.Stage = "failed"; document.Error = ex.Message; }
            }
        }

        /// <summary>An excerpt searches the sections of its document that lie on its pages.</summary>
        private void CutExcerpt(Document excerpt)
        {
            var parent = _documents.TryGetValue(excerpt.Entry.ParentId, out var p) ? p : null;
            var pages = new HashSet<int>(excerpt.Entry.Pages);
            excerpt.Sections = parent?.Sections.Where(s => Enumerable.Range(s.PageStart, s.PageEnd - s.PageStart + 1).Any(pages.Contains)).ToList() ?? new List<Section>();
            excerpt.PageCount = parent?.PageCount ?? 0;
            excerpt.ContentHash = parent?.ContentHash;
            excerpt.Stage = parent?.Stage == "indexed" ? "indexed" : "failed";
            excerpt.Error = parent == null ? "Its document is gone." : parent.Error;
        }

        /// <summary>A section starts at a heading ("# Title", or "2.1 Title" without a closing full stop) and runs to the next one.</summary>
        private static List<Section> Split(string[] pages)
        {
            var sections = new List<Section>();
            var trail = new List<KeyValuePair<int, string>>();
            Section current = null;
            for (int page = 1; page <= pages.Length; page++)
            {
                foreach (var line in pages[page - 1].Split('\n'))
                {
                    var heading = Heading.Match(line.Trim());
                    if (heading.Success || current == null)
                    {
                        if (heading.Success)
                        {
                            int level = heading.Groups["hashes"].Success ? heading.Groups["hashes"].Length : heading.Groups["number"].Value.Split('.').Length;
                            trail.RemoveAll(t => t.Key >= level);
                            trail.Add(new KeyValuePair<int, string>(level, heading.Groups["title"].Value.Trim()));
                        }
                        current = new Section { Index = sections.Count + 1, Path = trail.Count == 0 ? null : string.Join(" > ", trail.Select(t => t.Value)), PageStart = page };
                        sections.Add(current);
                    }
                    current.PageEnd = page;
                    current.Builder.Append(line).Append('\n');
                }
            }
            sections.RemoveAll(s => s.Builder.ToString().Trim().Length == 0);
            foreach (var s in sections)
            {
                s.Text = s.Builder.ToString().Trim();
                s.Words = WordsOf(s.Text).GroupBy(w => w).ToDictionary(g => g.Key, g => g.Count());
            }
            return sections;
        }

        private static IEnumerable<string> WordsOf(string text) =>
            Word.Matches(text ?? string.Empty).Select(m => m.Value.ToLowerInvariant()).Where(w => w.Length > 1);

        /// <summary>Pages as people write them: 3-5, 8.</summary>
        private static string PagesText(IEnumerable<int> pages)
        {
            var runs = new List<string>();
            foreach (var page in pages.OrderBy(p => p))
            {
                var last = runs.Count == 0 ? null : runs[runs.Count - 1].Split('-');
                if (last != null && int.Parse(last[last.Length - 1]) == page - 1) runs[runs.Count - 1] = last[0] + "-" + page;
                else runs.Add(page.ToString());
            }
            return string.Join(", ", runs);
        }

        private string CompanionOf(Document document) => Path.Combine(Folder, document.Entry.Id + ".txt");

        private void Tell(string message, string error = null) =>
            Changed?.Invoke(new LibraryChangedNotice { Message = message, Error = error, Status = Status() });

        private void Save() => File.WriteAllText(_stateFile, JsonSerializer.Serialize(_state));

        public sealed class State
        {
            public int LastId { get; set; }
            public List<Entry> Documents { get; set; } = new List<Entry>();
            public Dictionary<string, List<string>> Lessons { get; set; } = new Dictionary<string, List<string>>(StringComparer.OrdinalIgnoreCase);
        }

        public sealed class Entry
        {
            public string Id { get; set; }
            public string Path { get; set; }
            public string Title { get; set; }
            public string ParentId { get; set; }
            public string Topic { get; set; }
            public List<int> Pages { get; set; } = new List<int>();
        }

        private sealed class Document
        {
            public Entry Entry;
            public string Stage, Error, ContentHash;
            public int PageCount;
            public List<Section> Sections = new List<Section>();
        }

        private sealed class Section
        {
            public int Index, PageStart, PageEnd;
            public string Path, Text;
            public StringBuilder Builder = new StringBuilder();
            public Dictionary<string, int> Words;
        }
    }
}
