// Stand-in for SevenZipSharp's SevenZipExtractor (not served): extracts with the managed SharpCompress reader.
using System;
using System.IO;
using System.Linq;
using SharpCompress.Archives;
using SharpCompress.Common;
using SharpCompress.Readers;

namespace SevenZip
{
    public sealed class ProgressEventArgs : EventArgs
    {
        public ProgressEventArgs(byte percentDone) { PercentDone = percentDone; }
        public byte PercentDone { get; }
    }

    public class SevenZipException : Exception
    {
        public SevenZipException(string message, Exception inner) : base(message, inner) { }
    }

    public sealed class SevenZipExtractor : IDisposable
    {
        private readonly string _archiveFile;

        public SevenZipExtractor(string archiveFile) { _archiveFile = archiveFile; }

        public event EventHandler<ProgressEventArgs> Extracting;
        public event EventHandler<EventArgs> ExtractionFinished;

        /// <summary>No native 7-zip library is loaded: SharpCompress is managed, so the path is not needed.</summary>
        public static void SetLibraryPath(string libraryPath) { }

        /// <summary>The archive is opened and closed inside ExtractArchive: nothing to release here.</summary>
        public void Dispose() { }

        public void ExtractArchive(string directory)
        {
            try
            {
                Directory.CreateDirectory(directory);
                using (var archive = ArchiveFactory.Open(_archiveFile))
                {
                    long total = archive.Entries.Where(e => !e.IsDirectory).Sum(e => e.Size), done = 0;
                    using (var reader = archive.ExtractAllEntries())
                    {
                        while (reader.MoveToNextEntry())
                        {
                            if (reader.Entry.IsDirectory) continue;
                            reader.WriteEntryToDirectory(directory, new ExtractionOptions { ExtractFullPath = true, Overwrite = true });
                            done += reader.Entry.Size;
                            Extracting?.Invoke(this, new ProgressEventArgs((byte)(total == 0 ? 100 : done * 100 / total)));
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                throw new SevenZipException("Archive extraction failed: " + _archiveFile, ex);
            }
            ExtractionFinished?.Invoke(this, EventArgs.Empty);
        }
    }
}
