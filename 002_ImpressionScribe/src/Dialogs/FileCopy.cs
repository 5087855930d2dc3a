/*
 * Copies one file to another in 1 MiB chunks, reading each chunk while the previous one is still
 * being written asynchronously, and reports whole-number percentages through a callback only when
 * the value changes.
 */
namespace ImpressionScribe.Dialogs
{
    using System;
    using System.IO;
    using System.Threading.Tasks;

    public static class FileCopy
    {
        /// <summary>
        /// File copy with double-buffered asynchronous writes and progress reporting
        /// </summary>
        public static void Copyfile (this FileInfo file, FileInfo destination, Action<int> progressCallback)
        {
            // Two buffers are needed because one may still be in use by a pending write while the
            // next chunk is read into the other.
            byte[] buffer1 = new byte[0x100000];
            byte[] buffer2 = new byte[0x100000];
            bool shouldSwitch = false;
            int newProgress = 0;
            int lastReportedProgress = 0;
            int readSize = 0;
            long fileLength = file.Length;
            float fProgress = (float) fileLength;
            Task writer = null;
            using (var read = file.OpenRead())
            {
                using (var write = destination.OpenWrite())
                {
                    // OpenWrite does not truncate an existing file, so setting the length to the
                    // source's size also trims a longer old destination.
                    write.SetLength(read.Length);

                    for (long pos = 0; pos < fileLength;)
                    {
                        // Progress is taken before each read. For a 3 MiB file, positions 0, 1 and
                        // 2 MiB give 0, 33 and 66; 0 equals the initial value, so only 33 and 66
                        // are reported.
                        if ((newProgress = (int) (((float) pos / fProgress) * 100)) != lastReportedProgress)
                        {
                            progressCallback(lastReportedProgress = newProgress);
                        }

                        readSize = read.Read(shouldSwitch ? buffer1 : buffer2, 0, 0x100000);
                        // Waiting here keeps at most one write in flight and the writes in order,
                        // so the buffer just filled is never the one still being written.
                        writer?.Wait();
                        writer = write.WriteAsync(shouldSwitch ? buffer1 : buffer2, 0, readSize);
                        shouldSwitch = !shouldSwitch;
                        pos += readSize;
                    }
                    // The last chunk's write is awaited before the streams are disposed; a
                    // zero-length file skips the loop, so writer is still null here.
                    writer?.Wait();
                }
            }
        }
    }
}
