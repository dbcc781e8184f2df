// Stand-in for the Xceed.FileSystem library (not to be had): files and folders on disk and in
// memory behind one abstract item, with the progression event arguments the zip library raises.
// Only what ACEIT Workspace calls; written from its callers.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace Xceed.FileSystem
{
    public abstract class FileSystemItem
    {
        public string Name { get; protected internal set; }

        /// <summary>The folder holding this item, when it is known.</summary>
        public AbstractFolder ParentFolder { get; protected internal set; }

        public abstract bool Exists { get; }

        public abstract void Delete();
    }

    public abstract class AbstractFile : FileSystemItem
    {
        public abstract byte[] ReadAllBytes();

        public abstract void WriteAllBytes(byte[] data);
    }

    public abstract class AbstractFolder : FileSystemItem
    {
        /// <summary>The items of the folder; with recursive, those of its subfolders too.</summary>
        public abstract FileSystemItem[] GetItems(bool recursive);

        /// <summary>The file of that name in the folder, made empty if it is not there.</summary>
        public abstract AbstractFile CreateFile(string name);

        /// <summary>The subfolder of that name, made if it is not there.</summary>
        public abstract AbstractFolder CreateFolder(string name);

        /// <summary>Makes the folder itself if it is not there.</summary>
        public abstract void Create();

        protected static FileSystemItem[] WithSubItems(IEnumerable<FileSystemItem> items, bool recursive)
        {
            var result = new List<FileSystemItem>();
            foreach (var item in items)
            {
                result.Add(item);
                var folder = item as AbstractFolder;
                if (recursive && folder != null) result.AddRange(folder.GetItems(true));
            }
            return result.ToArray();
        }
    }

    public class DiskFile : AbstractFile
    {
        public DiskFile(string fullName)
        {
            FullName = fullName;
            Name = Path.GetFileName(fullName);
        }

        public string FullName { get; private set; }

        public override bool Exists { get { return File.Exists(FullName); } }

        public override byte[] ReadAllBytes() { return File.ReadAllBytes(FullName); }

        public override void WriteAllBytes(byte[] data)
        {
            var folder = Path.GetDirectoryName(FullName);
            if (!string.IsNullOrEmpty(folder)) Directory.CreateDirectory(folder);
            File.WriteAllBytes(FullName, data ?? new byte[0]);
        }

        public override void Delete() { File.Delete(FullName); }
    }

    public class DiskFolder : AbstractFolder
    {
        public DiskFolder(string fullName)
        {
            FullName = fullName;
            Name = Path.GetFileName(fullName.TrimEnd('/', '\\'));
        }

        public string FullName { get; private set; }

        public override bool Exists { get { return Directory.Exists(FullName); } }

        public override FileSystemItem[] GetItems(bool recursive)
        {
            if (!Exists) return new FileSystemItem[0];
            var items = Directory.GetDirectories(FullName).OrderBy(p => p, StringComparer.OrdinalIgnoreCase)
                .Select(p => (FileSystemItem)new DiskFolder(p) { ParentFolder = this })
                .Concat(Directory.GetFiles(FullName).OrderBy(p => p, StringComparer.OrdinalIgnoreCase)
                .Select(p => (FileSystemItem)new DiskFile(p) { ParentFolder = this }));
            return WithSubItems(items, recursive);
        }

        public override AbstractFile CreateFile(string name)
        {
            var file = new DiskFile(Path.Combine(FullName, name)) { ParentFolder = this };
            if (!file.Exists) file.WriteAllBytes(new byte[0]);
            return file;
        }

        public override AbstractFolder CreateFolder(string name)
        {
            var folder = new DiskFolder(Path.Combine(FullName, name)) { ParentFolder = this };
            folder.Create();
            return folder;
        }

        public override void Create() { Directory.CreateDirectory(FullName); }

        public override void Delete() { if (Exists) Directory.Delete(FullName, true); }
    }

    public class MemoryFile : AbstractFile
    {
        private byte[] mData;

        public MemoryFile() : this(string.Empty) { }

        public MemoryFile(string name) { Name = name; }

        public override bool Exists { get { return mData != null; } }

        public override byte[] ReadAllBytes() { return mData ?? new byte[0]; }

        public override void WriteAllBytes(byte[] data) { mData = data ?? new byte[0]; }

        public override void Delete()
        {
            mData = null;
            var folder = ParentFolder as MemoryFolder;
            if (folder != null) folder.Remove(this);
        }
    }

    public class MemoryFolder : AbstractFolder
    {
        private readonly List<FileSystemItem> mItems = new List<FileSystemItem>();
        private bool mExists;

        public MemoryFolder() : this(string.Empty) { }

        public MemoryFolder(string name) { Name = name; }

        public override bool Exists { get { return mExists; } }

        public override FileSystemItem[] GetItems(bool recursive) { return WithSubItems(mItems, recursive); }

        public override AbstractFile CreateFile(string name)
        {
            var file = mItems.OfType<AbstractFile>().FirstOrDefault(i => string.Equals(i.Name, name, StringComparison.OrdinalIgnoreCase));
            if (file != null) return file;
            var created = new MemoryFile(name) { ParentFolder = this };
            created.WriteAllBytes(new byte[0]);
            mItems.Add(created);
            mExists = true;
            return created;
        }

        public override AbstractFolder CreateFolder(string name)
        {
            var folder = mItems.OfType<AbstractFolder>().FirstOrDefault(i => string.Equals(i.Name, name, StringComparison.OrdinalIgnoreCase));
            if (folder != null) return folder;
            var created = new MemoryFolder(name) { ParentFolder = this, mExists = true };
            mItems.Add(created);
            mExists = true;
            return created;
        }

        public override void Create() { mExists = true; }

        public override void Delete()
        {
            mItems.Clear();
            mExists = false;
            var folder = ParentFolder as MemoryFolder;
            if (folder != null) folder.Remove(this);
        }

        internal void Remove(FileSystemItem item) { mItems.Remove(item); }
    }

    /// <summary>How far an operation has come: a count of bytes or items.</summary>
    public class ProgressionInfo
    {
        public ProgressionInfo(long total, long processed)
        {
            Total = total;
            Processed = processed;
        }

        public long Total { get; private set; }

        public long Processed { get; private set; }

        /// <summary>The whole percent done, 0 to 100.</summary>
        public byte Percent { get { return Total <= 0 ? (byte)100 : (byte)Math.Min(100, Processed * 100 / Total); } }
    }

    public class ByteProgressionEventArgs : EventArgs
    {
        public ByteProgressionEventArgs(ProgressionInfo allFilesBytes) { AllFilesBytes = allFilesBytes; }

        public ProgressionInfo AllFilesBytes { get; private set; }
    }

    public class ItemProgressionEventArgs : EventArgs
    {
        public ItemProgressionEventArgs(ProgressionInfo allItems) { AllItems = allItems; }

        public ProgressionInfo AllItems { get; private set; }
    }
}
