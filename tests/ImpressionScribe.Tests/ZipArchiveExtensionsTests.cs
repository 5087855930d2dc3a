/*
 * Checks that extracting with overwrite on creates the nested folders for an entry whose path
 * names subfolders, though the archive holds no separate folder entries. Each test instance uses
 * its own temporary folder, deleted on dispose.
 */
using System;
using System.IO;
using System.IO.Compression;
using Xunit;

namespace ImpressionScribe.Tests
{
    public sealed class ZipArchiveExtensionsTests : IDisposable
    {
        private readonly string _folder = Path.Combine(Path.GetTempPath(), "scribe-zip-" + Guid.NewGuid().ToString("N"));

        public void Dispose() { if (Directory.Exists(_folder)) Directory.Delete(_folder, true); }

        [Fact]
        public void OverwriteExtractsFileInSubfolderWithoutDirectoryEntry()
        {
            var zip = new MemoryStream();
            using (var archive = new ZipArchive(zip, ZipArchiveMode.Create, true))
            using (var writer = new StreamWriter(archive.CreateEntry("media/images/a.txt").Open()))
                writer.Write("a");
            // The first archive left the stream open, so it can be rewound and read back by a
            // second archive.
            zip.Position = 0;

            using (var archive = new ZipArchive(zip, ZipArchiveMode.Read))
                ZipArchiveExtensions.ExtractToDirectory(archive, _folder, true);

            Assert.Equal("a", File.ReadAllText(Path.Combine(_folder, "media", "images", "a.txt")));
        }
    }
}
