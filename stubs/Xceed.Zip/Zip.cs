// Stand-in for Xceed.Zip (Xceed Zip for .NET): a zip archive on a file, read through DotNetZip (Ionic.Zip),
// which decrypts ZipCrypto and WinZip AES entries with the archive's default decryption password. The component
// works only under a valid licence key; no key is known here, so it accepts none: a ZipArchive is refused with
// the exception that the component throws under an invalid key.
using System;
using System.Collections.Generic;
using System.IO;
using Ionic.Zip;
using Xceed.FileSystem;

namespace Xceed.Zip
{
    public static class Licenser
    {
        public static string LicenseKey { get; set; }
    }

    public class ZipEvents : FileSystemEvents
    {
    }

    public class ZipArchive : AbstractFolder
    {
        private readonly AbstractFile zipFile;
        private int updateLevel;

        public ZipArchive(AbstractFile zipFile)
        {
            Xceed.FileSystem.Licenser.Refuse(typeof(ZipArchive), Licenser.LicenseKey);
            this.zipFile = zipFile;
        }

        public string DefaultDecryptionPassword { get; set; }
        public override string FullName { get { return zipFile.FullName; } }
        public override string Name { get { return zipFile.Name; } }
        public override bool Exists { get { return zipFile.Exists; } }
        public override FileAttributes Attributes { get { return zipFile.Attributes; } set { zipFile.Attributes = value; } }
        public override void Delete() { zipFile.Delete(); }

        public string Comment
        {
            get { using (ZipFile zip = Open()) return zip.Comment ?? ""; }
        }

        /// <summary>
        /// In this stub BeginUpdate and EndUpdate only count nesting; in Xceed Zip they hold back
        /// changes so the archive is written once, at the last EndUpdate.
        /// </summary>
        public void BeginUpdate() { updateLevel++; }
        public void EndUpdate() { if (updateLevel > 0) updateLevel--; }

        internal ZipFile Open()
        {
            return ZipFile.Read(zipFile.FullName);
        }

        // The files of the archive; recursive takes those in sub-folders too.
        public AbstractFile[] GetFiles(bool recursive)
        {
            var files = new List<AbstractFile>();
            using (ZipFile zip = Open())
            {
                foreach (ZipEntry entry in zip.Entries)
                {
                    if (entry.IsDirectory) continue;
                    string name = entry.FileName.Replace('\\', '/');
                    if (!recursive && name.Contains("/")) continue;
                    files.Add(new ZippedFile(this, entry.FileName, entry.Comment, entry.UncompressedSize));
                }
            }
            return files.ToArray();
        }

        public void CopyFilesTo(AbstractFolder destinationFolder, bool recursive, bool replaceExistingFiles, params object[] filters)
        {
            // The filters argument is ignored here, so every file is copied; in Xceed Zip the
            // filters limit which files are copied.
            CopyFilesTo(null, null, destinationFolder, recursive, replaceExistingFiles);
        }

        // Extracts every file, keeping its folders inside the archive, under destinationFolder.
        public void CopyFilesTo(FileSystemEvents events, object userData, AbstractFolder destinationFolder, bool recursive, bool replaceExistingFiles)
        {
            foreach (ZippedFile file in GetFiles(recursive))
            {
                string relative = file.EntryName.Replace('\\', '/').Replace('/', Path.DirectorySeparatorChar);
                file.CopyTo(events, userData, new DiskFile(Path.Combine(destinationFolder.FullName, relative)), replaceExistingFiles);
            }
        }
    }

    public class ZippedFile : AbstractFile
    {
        private readonly ZipArchive archive;
        private readonly long size;

        internal ZippedFile(ZipArchive archive, string entryName, string comment, long size)
        {
            this.archive = archive;
            EntryName = entryName;
            Comment = comment ?? "";
            this.size = size;
        }

        internal string EntryName { get; }
        public string Comment { get; }
        public override string FullName { get { return "/" + EntryName.Replace('\\', '/'); } }
        public override string Name { get { return Path.GetFileName(EntryName.Replace('\\', '/')); } }
        public override bool Exists { get { return true; } }
        public override long Size { get { return size; } }
        /// <summary>
        /// Attributes always read as Normal and the setter drops its value here, unlike Xceed Zip,
        /// which keeps each entry's stored attributes.
        /// </summary>
        public override FileAttributes Attributes { get { return FileAttributes.Normal; } set { } }
        public override void Delete() { throw new NotSupportedException("The archive is opened for reading."); }

        public override Stream OpenRead()
        {
            ZipFile zip = archive.Open();
            ZipEntry entry = zip[EntryName];
            var buffer = new MemoryStream();
            if (string.IsNullOrEmpty(archive.DefaultDecryptionPassword) || entry.Encryption == EncryptionAlgorithm.None)
                entry.Extract(buffer);
            else
                entry.ExtractWithPassword(buffer, archive.DefaultDecryptionPassword);
            zip.Dispose();
            buffer.Position = 0;
            return buffer;
        }
    }
}
