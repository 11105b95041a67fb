// Stand-in for the commercial Xceed Zip for .NET library, which cannot be had here. It holds only
// the members that 006_VelroToCommon (Compression/Zip.vb) calls and does the real zipping with
// System.IO.Compression. It is not the vendor's code.
using System.IO;
using System.IO.Compression;

namespace Xceed.Zip
{
    /// <summary>Holds the key the caller sets; the stand-in has no licensing of its own.</summary>
    public static class Licenser
    {
        public static string LicenseKey { get; set; }
    }

    /// <summary>A zip archive stored in a disk file.</summary>
    public class ZipArchive
    {
        private readonly Xceed.FileSystem.DiskFile _file;

        public ZipArchive(Xceed.FileSystem.DiskFile file)
        {
            _file = file;
        }

        /// <summary>Adds a file under its name; the archive on disk is complete after each call.</summary>
        internal void Add(string path, bool replaceExisting)
        {
            using (var stream = new FileStream(_file.FullName, FileMode.Open, FileAccess.ReadWrite))
            using (var zip = new System.IO.Compression.ZipArchive(stream, ZipArchiveMode.Update))
            {
                string name = Path.GetFileName(path);
                ZipArchiveEntry existing = zip.GetEntry(name);
                if (existing != null)
                {
                    if (!replaceExisting) return;
                    existing.Delete();
                }
                ZipArchiveEntry entry = zip.CreateEntry(name, CompressionLevel.Optimal);
                entry.LastWriteTime = File.GetLastWriteTime(path);
                // ReadWrite sharing lets a log file still open for writing be read.
                using (var input = new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                using (var output = entry.Open())
                {
                    input.CopyTo(output);
                }
            }
        }
    }
}

namespace Xceed.FileSystem
{
    public class DiskFile
    {
        public DiskFile(string fullName)
        {
            FullName = fullName;
        }

        public string FullName { get; }

        /// <summary>Creates the file empty.</summary>
        public void Create()
        {
            File.Create(FullName).Dispose();
        }
    }

    public class DiskFolder
    {
        private readonly string _path;

        public DiskFolder(string path)
        {
            _path = path;
        }

        /// <summary>Copies the files of this folder that match the mask into the archive.</summary>
        public void CopyFilesTo(Xceed.Zip.ZipArchive destination, bool recursive, bool replaceExisting, string mask)
        {
            SearchOption option = recursive ? SearchOption.AllDirectories : SearchOption.TopDirectoryOnly;
            foreach (string file in Directory.GetFiles(_path, mask, option))
            {
                destination.Add(file, replaceExisting);
            }
        }
    }
}
