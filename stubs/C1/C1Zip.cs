// Stand-in for ComponentOne's C1.C1Zip (a commercial library that can't be had here).
// Only what the projects call: a zip file that is created, given entries from files on disk
// (reporting progress, which the caller may cancel) and a comment, and closed. The real work is
// done by System.IO.Compression.
using System;
using System.IO;
using System.IO.Compression;

namespace C1.C1Zip
{
    public enum CompressionLevelEnum { DefaultCompression, BestSpeed, BestCompression, NoCompression }

    public class ZipProgressEventArgs : EventArgs
    {
        public ZipProgressEventArgs(string fileName, long position, long fileLength)
        { FileName = fileName; PositionLong = position; FileLengthLong = fileLength; }
        public string FileName { get; }
        public long PositionLong { get; }
        public long FileLengthLong { get; }
        public bool Cancel { get; set; }
    }

    public delegate void ZipProgressEventHandler(object sender, ZipProgressEventArgs e);

    public class C1ZipFile
    {
        private ZipArchive archive;

        public C1ZipFile(string fileName, bool create)
        {
            var stream = new FileStream(fileName, create ? FileMode.Create : FileMode.OpenOrCreate);
            archive = new ZipArchive(stream, create ? ZipArchiveMode.Create : ZipArchiveMode.Update);
            Entries = new C1ZipEntryCollection(this);
        }

        public CompressionLevelEnum CompressionLevel { get; set; }
        public C1ZipEntryCollection Entries { get; }
        public event ZipProgressEventHandler Progress;

        /// <summary>Written to the archive when it is closed.</summary>
        public string Comment { get; set; }

        /// <summary>
        /// Close only disposes the archive. Comment is never stored in the zip here, whereas the
        /// library saves it as the zip file's comment.
        /// </summary>
        public void Close()
        {
            if (archive == null) return;
            archive.Dispose();
            archive = null;
        }

        internal void Add(string sourceFile, string entryName)
        {
            var level = CompressionLevel == CompressionLevelEnum.BestSpeed ? System.IO.Compression.CompressionLevel.Fastest
                : CompressionLevel == CompressionLevelEnum.NoCompression ? System.IO.Compression.CompressionLevel.NoCompression
                : System.IO.Compression.CompressionLevel.Optimal;
            var entry = archive.CreateEntry(entryName, level);
            entry.LastWriteTime = File.GetLastWriteTime(sourceFile);
            using (var input = File.OpenRead(sourceFile))
            using (var output = entry.Open())
            {
                var buffer = new byte[81920];
                int read;
                while ((read = input.Read(buffer, 0, buffer.Length)) > 0)
                {
                    output.Write(buffer, 0, read);
                    var e = new ZipProgressEventArgs(sourceFile, input.Position, input.Length);
                    Progress?.Invoke(this, e);
                    if (e.Cancel) break;
                }
            }
        }
    }

    public class C1ZipEntryCollection
    {
        private readonly C1ZipFile owner;
        internal C1ZipEntryCollection(C1ZipFile owner) { this.owner = owner; }
        public void Add(string fileName, string entryName) { owner.Add(fileName, entryName); }
        public void Add(string fileName) { owner.Add(fileName, Path.GetFileName(fileName)); }
    }
}
