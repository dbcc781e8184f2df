// Stand-in for the Xceed.Zip library (not to be had): a zip archive seen as a folder of zipped
// files and folders, read and written through DotNetZip (Ionic.Zip), with passwords and progress
// events. Only what ACEIT Workspace calls; written from its callers.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Ionic.Zip;
using Xceed.FileSystem;

namespace Xceed.Zip
{
    /// <summary>Holds the library's licence key; this stand-in checks none.</summary>
    public static class Licenser
    {
        public static string LicenseKey { get; set; }
    }

    /// <summary>The progress events an archive raises while it is read or built.</summary>
    public class ZipEvents
    {
        public event EventHandler<ItemProgressionEventArgs> ReadingZipItemProgression;

        public event EventHandler<ByteProgressionEventArgs> BuildingZipByteProgression;

        internal void OnReading(object sender, long total, long processed)
        {
            var handler = ReadingZipItemProgression;
            if (handler != null) handler(sender, new ItemProgressionEventArgs(new ProgressionInfo(total, processed)));
        }

        internal void OnBuilding(object sender, long total, long processed)
        {
            var handler = BuildingZipByteProgression;
            if (handler != null) handler(sender, new ByteProgressionEventArgs(new ProgressionInfo(total, processed)));
        }
    }

    /// <summary>A zipped file could not be read with the password given.</summary>
    public class InvalidDecryptionPasswordException : Exception
    {
        public InvalidDecryptionPasswordException(string name, Exception inner)
            : base(string.Format("'{0}' could not be decrypted with the password given.", name), inner) { }
    }

    /// <summary>
    /// A zip archive kept in a file (on disk, in memory or itself zipped), seen as a folder. Changes
    /// stay in memory until Save writes the whole archive back to its file.
    /// </summary>
    public class ZipArchive : ZippedFolder
    {
        private readonly AbstractFile mZipFile;
        private ZipFile mZip;

        /// <summary>Where the archive keeps its work; this stand-in works in memory.</summary>
        public static AbstractFolder DefaultTempFolder { get; set; }

        public ZipArchive(AbstractFile zipFile) : this(null, zipFile) { }

        /// <summary>Reads the archive's entries (none when its file is not there yet).</summary>
        public ZipArchive(ZipEvents events, AbstractFile zipFile) : base(null, zipFile.Name)
        {
            mZipFile = zipFile;
            Events = events;
            Load();
        }

        /// <summary>Where the archive reports how far reading or saving it has come.</summary>
        public ZipEvents Events { get; set; }

        /// <summary>The password that zipped files without their own are read with.</summary>
        public string DefaultDecryptionPassword { get; set; }

        /// <summary>The password that changed zipped files are written with; none writes them plain.</summary>
        public string DefaultEncryptionPassword { get; set; }

        public override bool Exists { get { return mZipFile.Exists; } }

        public override void Create()
        {
            if (!mZipFile.Exists) Save();
        }

        public override void Delete()
        {
            Clear();
            mZipFile.Delete();
        }

        /// <summary>Writes every zipped file and folder into the archive's file.</summary>
        public void Save()
        {
            var files = GetItems(true);
            var contents = new Dictionary<ZippedFile, byte[]>();
            foreach (var file in files.OfType<ZippedFile>()) contents[file] = file.ReadAllBytes();
            long total = contents.Values.Sum(c => (long)c.Length), done = 0, entryDone = 0;

            using (var zip = new ZipFile())
            {
                foreach (var item in files)
                {
                    var file = item as ZippedFile;
                    if (file == null)
                    {
                        zip.AddDirectoryByName(((ZippedFolder)item).Path);
                        continue;
                    }
                    var entry = zip.AddEntry(file.Path, contents[file]);
                    var password = file.EncryptionPassword ?? DefaultEncryptionPassword;
                    if (!string.IsNullOrEmpty(password))
                    {
                        entry.Password = password;
                        entry.Encryption = EncryptionAlgorithm.WinZipAes256;
                    }
                }
                zip.SaveProgress += (sender, e) =>
                {
                    if (e.EventType == ZipProgressEventType.Saving_EntryBytesRead && Events != null)
                    {
                        Events.OnBuilding(this, total, done + e.BytesTransferred);
                        entryDone = e.BytesTransferred;
                    }
                    else if (e.EventType == ZipProgressEventType.Saving_AfterWriteEntry)
                    {
                        done += entryDone;
                        entryDone = 0;
                    }
                };
                var stream = new MemoryStream();
                zip.Save(stream);
                mZipFile.WriteAllBytes(stream.ToArray());
            }
            if (Events != null) Events.OnBuilding(this, total, total);
            Load();
        }

        private void Load()
        {
            Clear();
            if (mZip != null) mZip.Dispose();
            mZip = null;
            if (!mZipFile.Exists) return;
            mZip = ZipFile.Read(new MemoryStream(mZipFile.ReadAllBytes()));
            var entries = mZip.Entries.ToList();
            for (int i = 0; i < entries.Count; i++)
            {
                var parts = entries[i].FileName.TrimEnd('/').Split('/');
                ZippedFolder folder = this;
                for (int p = 0; p < parts.Length - 1; p++) folder = (ZippedFolder)folder.CreateFolder(parts[p]);
                if (entries[i].IsDirectory) folder.CreateFolder(parts.Last());
                else folder.Add(new ZippedFile(folder, parts.Last(), entries[i]));
                if (Events != null) Events.OnReading(this, entries.Count, i + 1);
            }
        }
    }

    /// <summary>A folder inside a zip archive.</summary>
    public class ZippedFolder : AbstractFolder
    {
        private readonly List<FileSystemItem> mItems = new List<FileSystemItem>();

        internal ZippedFolder(ZippedFolder parent, string name)
        {
            ParentFolder = parent;
            Name = name;
        }

        /// <summary>The archive that holds this folder.</summary>
        public ZipArchive Archive
        {
            get { return this as ZipArchive ?? ((ZippedFolder)ParentFolder).Archive; }
        }

        /// <summary>The folder's path in the archive, such as "a/b/".</summary>
        internal string Path
        {
            get { return this is ZipArchive ? string.Empty : ((ZippedFolder)ParentFolder).Path + Name + "/"; }
        }

        public override bool Exists { get { return true; } }

        public override FileSystemItem[] GetItems(bool recursive) { return WithSubItems(mItems, recursive); }

        public override AbstractFile CreateFile(string name)
        {
            var file = Find(name) as AbstractFile;
            if (file == null)
            {
                var zipped = new ZippedFile(this, name, null);
                zipped.WriteAllBytes(new byte[0]);
                Add(zipped);
                file = zipped;
            }
            return file;
        }

        public override AbstractFolder CreateFolder(string name)
        {
            var folder = Find(name) as AbstractFolder;
            if (folder == null)
            {
                folder = new ZippedFolder(this, name);
                Add(folder);
            }
            return folder;
        }

        public override void Create() { }

        public override void Delete() { ((ZippedFolder)ParentFolder).mItems.Remove(this); }

        internal void Add(FileSystemItem item) { mItems.Add(item); }

        internal void Remove(FileSystemItem item) { mItems.Remove(item); }

        internal void Clear() { mItems.Clear(); }

        private FileSystemItem Find(string name)
        {
            return mItems.FirstOrDefault(i => string.Equals(i.Name, name, StringComparison.OrdinalIgnoreCase));
        }
    }

    /// <summary>A file inside a zip archive: read from its entry until it is written anew.</summary>
    public class ZippedFile : AbstractFile
    {
        private readonly ZipEntry mEntry;
        private byte[] mData;

        internal ZippedFile(ZippedFolder folder, string name, ZipEntry entry)
        {
            ParentFolder = folder;
            Name = name;
            mEntry = entry;
        }

        /// <summary>True when the file is stored encrypted in the archive.</summary>
        public bool Encrypted { get { return mData == null && mEntry != null && mEntry.UsesEncryption; } }

        /// <summary>The password to read this file with, in place of the archive's.</summary>
        public string DecryptionPassword { get; set; }

        /// <summary>The password to write this file with, in place of the archive's.</summary>
        public string EncryptionPassword { get; set; }

        internal string Path { get { return ((ZippedFolder)ParentFolder).Path + Name; } }

        public override bool Exists { get { return true; } }

        public override byte[] ReadAllBytes()
        {
            if (mData != null) return mData;
            if (mEntry == null) return new byte[0];
            var stream = new MemoryStream();
            try
            {
                if (mEntry.UsesEncryption)
                    mEntry.ExtractWithPassword(stream, DecryptionPassword ?? ((ZippedFolder)ParentFolder).Archive.DefaultDecryptionPassword);
                else
                    mEntry.Extract(stream);
            }
            catch (BadPasswordException ex)
            {
                throw new InvalidDecryptionPasswordException(Path, ex);
            }
            catch (ZipException ex) when (mEntry.UsesEncryption)
            {
                throw new InvalidDecryptionPasswordException(Path, ex);
            }
            return stream.ToArray();
        }

        public override void WriteAllBytes(byte[] data) { mData = data ?? new byte[0]; }

        public override void Delete() { ((ZippedFolder)ParentFolder).Remove(this); }
    }
}
