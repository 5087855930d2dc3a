/*
 * Builds zip packages in memory and extracts them with ZipArchiveExtensions.ExtractToDirectory
 * into a folder under a temporary directory owned by each test. The tests cover replacing files
 * from an earlier import, refusing to overwrite an existing file, and refusing an entry whose path
 * leaves the target folder. The constructor creates the temporary directory, and Dispose deletes
 * it with everything inside.
 */
using System;
using System.IO;
using System.IO.Compression;
using Xunit;

namespace ImpressionScribe.Tests
{
    /// <summary>
    /// A media package is unpacked into its folder under the media path by ZipArchiveExtensions
    /// (the Import Media Package dialog's extraction).
    /// </summary>
    public sealed class LessonPackageTests : IDisposable
    {
        private readonly string _folder = Path.Combine(Path.GetTempPath(), "scribe-package-" + Guid.NewGuid().ToString("N"));

        public LessonPackageTests() { Directory.CreateDirectory(_folder); }

        public void Dispose() { Directory.Delete(_folder, true); }

        /// <summary>
        /// Package writes each named entry with its text, then rewinds the same memory stream and
        /// reopens it as a read-only archive for the extraction.
        /// </summary>
        private static ZipArchive Package(params (string Name, string Text)[] entries)
        {
            var stream = new MemoryStream();
            // leaveOpen is true so that disposing the writing archive, which completes the zip,
            // does not also close the stream read back below.
            using (var zip = new ZipArchive(stream, ZipArchiveMode.Create, true))
                foreach (var (name, text) in entries)
                    using (var writer = new StreamWriter(zip.CreateEntry(name).Open()))
                        writer.Write(text);
            // Without this rewind the reading archive would start at the end of the written data.
            stream.Position = 0;
            return new ZipArchive(stream, ZipArchiveMode.Read);
        }

        [Fact]
        public void Import_WithOverwrite_ReplacesFilesOfAnEarlierImport()
        {
            string target = Path.Combine(_folder, "anim");
            using (var first = Package(("index.html", "v1"), ("js/", ""), ("js/app.js", "a1")))
                ZipArchiveExtensions.ExtractToDirectory(first, target, false);

            // The second package holds only index.html; extracting with overwrite replaces that
            // file while js/app.js from the first import is left in place.
            using (var second = Package(("index.html", "v2")))
                ZipArchiveExtensions.ExtractToDirectory(second, target, true);

            Assert.Equal("v2", File.ReadAllText(Path.Combine(target, "index.html")));
            Assert.Equal("a1", File.ReadAllText(Path.Combine(target, "js", "app.js")));
        }

        [Fact]
        public void Import_WithoutOverwrite_RefusesAnExistingFile()
        {
            string target = Path.Combine(_folder, "anim");
            Directory.CreateDirectory(target);
            File.WriteAllText(Path.Combine(target, "index.html"), "mine");

            // Without overwrite, an existing file makes the extraction throw IOException, and the
            // file keeps its earlier content.
            using (var package = Package(("index.html", "theirs")))
                Assert.Throws<IOException>(() => ZipArchiveExtensions.ExtractToDirectory(package, target, false));
            Assert.Equal("mine", File.ReadAllText(Path.Combine(target, "index.html")));
        }

        [Fact]
        public void Import_EntryOutsideTheFolder_IsRefusedAndNotWritten()
        {
            string target = Path.Combine(_folder, "anim");
            // An entry named ../evil.txt would resolve to the parent of the target folder;
            // extraction must throw and leave no file there.
            using (var package = Package(("../evil.txt", "x")))
                Assert.Throws<IOException>(() => ZipArchiveExtensions.ExtractToDirectory(package, target, true));
            Assert.False(File.Exists(Path.Combine(_folder, "evil.txt")));
        }
    }
}
