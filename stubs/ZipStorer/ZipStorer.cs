// Stand-in for ZipStorer, the outside single-file zip library the code was written against (not served).
// Only the members 010_SageEbSwiftPNP2 calls; the zip work is handed to System.IO.Compression.ZipArchive.
using System.Collections.Generic;

namespace System.IO.Compression
{
    /// <summary>
    /// Wraps a System.IO.Compression.ZipArchive over a FileStream it opens itself, and Close or
    /// Dispose releases the archive before the stream.
    /// </summary>
    public class ZipStorer : IDisposable
    {
        public enum Compression : ushort { Store = 0, Deflate = 8 }

        public struct ZipFileEntry
        {
            public Compression Method;
            public string FilenameInZip;
            public long FileSize;
            public long CompressedSize;
            public DateTime ModifyTime;
            public string Comment;
            public override string ToString() => FilenameInZip;
        }

        private FileStream _stream;
        private ZipArchive _archive;

        /// <summary>
        /// The comment argument is ignored here, whereas ZipStorer writes it into the archive as
        /// its comment.
        /// </summary>
        public static ZipStorer Create(string filename, string comment)
        {
            var fs = new FileStream(filename, FileMode.Create, FileAccess.ReadWrite);
            return new ZipStorer { _stream = fs, _archive = new ZipArchive(fs, ZipArchiveMode.Create) };
        }

        public static ZipStorer Open(string filename, FileAccess access)
        {
            var fs = new FileStream(filename, FileMode.Open, access == FileAccess.Read ? FileAccess.Read : FileAccess.ReadWrite);
            return new ZipStorer { _stream = fs, _archive = new ZipArchive(fs, access == FileAccess.Read ? ZipArchiveMode.Read : ZipArchiveMode.Update) };
        }

        public void AddFile(Compression method, string pathname, string filenameInZip, string comment)
        {
            var entry = _archive.CreateEntry(filenameInZip, method == Compression.Store ? CompressionLevel.NoCompression : CompressionLevel.Optimal);
            entry.LastWriteTime = File.GetLastWriteTime(pathname);
            using (var src = File.OpenRead(pathname))
            using (var dst = entry.Open())
                src.CopyTo(dst);
        }

        public List<ZipFileEntry> ReadCentralDir()
        {
            var list = new List<ZipFileEntry>();
            // Method is only guessed here from equal sizes, and Comment is always empty, unlike
            // ZipStorer, which reads both from the central directory.
            foreach (var e in _archive.Entries)
                list.Add(new ZipFileEntry
                {
                    Method = e.CompressedLength == e.Length ? Compression.Store : Compression.Deflate,
                    FilenameInZip = e.FullName,
                    FileSize = e.Length,
                    CompressedSize = e.CompressedLength,
                    ModifyTime = e.LastWriteTime.DateTime,
                    Comment = ""
                });
            return list;
        }

        public bool ExtractFile(ZipFileEntry entry, string filename)
        {
            var e = _archive.GetEntry(entry.FilenameInZip);
            if (e == null)
                return false;
            string dir = Path.GetDirectoryName(filename);
            if (!string.IsNullOrEmpty(dir))
                Directory.CreateDirectory(dir);
            using (var src = e.Open())
            using (var dst = new FileStream(filename, FileMode.Create, FileAccess.Write))
                src.CopyTo(dst);
            return true;
        }

        public void Close()
        {
            if (_archive != null) { _archive.Dispose(); _archive = null; }
            if (_stream != null) { _stream.Dispose(); _stream = null; }
        }

        public void Dispose() => Close();
    }
}
