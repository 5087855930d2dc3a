/*
 * Adds an overwrite option to `ZipArchive` extraction. Without overwrite it defers to the
 * framework's own extraction. With overwrite it extracts entry by entry, creating folders as
 * needed and refusing any entry whose resolved path leaves the destination.
 */
using System;
using System.IO;
using System.IO.Compression;

namespace ImpressionScribe
{
    public static class ZipArchiveExtensions
    {
        public static void ExtractToDirectory(this ZipArchive archive, string destinationDirectoryName, bool overwrite)
        {
            if (!overwrite)
            {
                archive.ExtractToDirectory(destinationDirectoryName);
                return;
            }

            DirectoryInfo di = Directory.CreateDirectory(destinationDirectoryName);
            string destinationDirectoryFullPath = di.FullName;
            // The trailing separator stops the prefix check from accepting a sibling folder, for
            // example C:\out2 when the destination is C:\out.
            if (!destinationDirectoryFullPath.EndsWith(Path.DirectorySeparatorChar.ToString()))
                destinationDirectoryFullPath += Path.DirectorySeparatorChar;

            foreach (ZipArchiveEntry file in archive.Entries)
            {
                // `GetFullPath` resolves ".." segments, so an entry like "../x" is caught by the
                // check below.
                string completeFileName = Path.GetFullPath(Path.Combine(destinationDirectoryFullPath, file.FullName));

                if (!completeFileName.StartsWith(destinationDirectoryFullPath, StringComparison.OrdinalIgnoreCase))
                {
                    throw new IOException("Trying to extract file outside of destination directory. See this link for more info: https://snyk.io/research/zip-slip-vulnerability");
                }

                // An entry with an empty Name has a FullName ending in a separator, so only its
                // folder is created.
                if (file.Name == "")
                {
                    // Assuming Empty for Directory
                    Directory.CreateDirectory(Path.GetDirectoryName(completeFileName));
                    continue;
                }
                Directory.CreateDirectory(Path.GetDirectoryName(completeFileName));
                // Passing true replaces any existing file at that path.
                file.ExtractToFile(completeFileName, true);
            }
        }
    }
} 
