// Stand-in for Xceed.FileSystem (Xceed Zip for .NET): disk files and folders, the copy events and the
// exceptions that the restore engine handles. The component works only under a valid licence key; no key is
// known here, so it accepts none, and a copy fails as the component fails under an invalid key.
using System;
using System.ComponentModel;
using System.IO;

namespace Xceed.FileSystem
{
    public static class Licenser
    {
        public static string LicenseKey { get; set; }

        // The component's answer to its licence key: no key is valid here, so every key is refused.
        internal static void Refuse(Type component, string key)
        {
            throw new LicenseException(component, null, "The license key '" + key + "' is not valid for " + component.FullName + ".");
        }
    }

    public abstract class FileSystemItem
    {
        public abstract string FullName { get; }
        public abstract string Name { get; }
        public abstract bool Exists { get; }
        public abstract FileAttributes Attributes { get; set; }
        public abstract void Delete();
        public override string ToString() { return FullName; }
    }

    public abstract class AbstractFile : FileSystemItem
    {
        public abstract Stream OpenRead();
        public abstract long Size { get; }

        // Copies this file to destination: to that file, or into that folder under this file's name.
        public virtual void CopyTo(FileSystemEvents events, object userData, FileSystemItem destination, bool replaceExistingFiles)
        {
            string target = destination is AbstractFolder ? Path.Combine(destination.FullName, Name) : destination.FullName;
            FileCopy.Copy(this, target, events, userData, replaceExistingFiles);
        }
    }

    public abstract class AbstractFolder : FileSystemItem
    {
    }

    public class DiskFile : AbstractFile
    {
        private readonly string path;
        public DiskFile(string fullName) { path = fullName; }
        public override string FullName { get { return path; } }
        public override string Name { get { return Path.GetFileName(path); } }
        public override bool Exists { get { return File.Exists(path); } }
        public override long Size { get { return new FileInfo(path).Length; } }
        public override FileAttributes Attributes
        {
            get { return File.GetAttributes(path); }
            set { File.SetAttributes(path, value); }
        }
        public override void Delete() { File.Delete(path); }
        public override Stream OpenRead() { return File.OpenRead(path); }
    }

    public class DiskFolder : AbstractFolder
    {
        private readonly string path;
        public DiskFolder(string fullName) { path = fullName; }
        public override string FullName { get { return path; } }
        public override string Name { get { return Path.GetFileName(path.TrimEnd('\\', '/')); } }
        public override bool Exists { get { return Directory.Exists(path); } }
        public override FileAttributes Attributes
        {
            get { return File.GetAttributes(path); }
            set { File.SetAttributes(path, value); }
        }
        public override void Delete() { Directory.Delete(path, true); }
    }

    public struct ByteProgression
    {
        public long Processed;
        public long Total;
    }

    public class ByteProgressionEventArgs : EventArgs
    {
        public FileSystemItem CurrentItem { get; internal set; }
        public FileSystemItem TargetItem { get; internal set; }
        public object UserData { get; internal set; }
        public ByteProgression CurrentFileBytes { get; internal set; }
    }

    public class ItemProgressionEventArgs : EventArgs
    {
        public FileSystemItem CurrentItem { get; internal set; }
        public FileSystemItem TargetItem { get; internal set; }
        public object UserData { get; internal set; }
    }

    public enum ItemExceptionAction { Abort, Ignore, Retry }

    public class ItemExceptionEventArgs : EventArgs
    {
        public FileSystemItem CurrentItem { get; internal set; }
        public FileSystemItem TargetItem { get; internal set; }
        public object UserData { get; internal set; }
        public Exception Exception { get; internal set; }
        public ItemExceptionAction Action { get; set; }
    }

    public class ItemIsReadOnlyException : IOException
    {
        public ItemIsReadOnlyException(string message) : base(message) { }
    }

    public delegate void ByteProgressionEventHandler(object sender, ByteProgressionEventArgs e);
    public delegate void ItemProgressionEventHandler(object sender, ItemProgressionEventArgs e);
    public delegate void ItemExceptionEventHandler(object sender, ItemExceptionEventArgs e);

    public class FileSystemEvents
    {
        public event ByteProgressionEventHandler ByteProgression;
        public event ItemProgressionEventHandler ItemProgression;
        public event ItemExceptionEventHandler ItemException;

        internal void OnByteProgression(ByteProgressionEventArgs e) { ByteProgression?.Invoke(this, e); }
        internal void OnItemProgression(ItemProgressionEventArgs e) { ItemProgression?.Invoke(this, e); }
        internal ItemExceptionAction OnItemException(ItemExceptionEventArgs e)
        {
            e.Action = ItemExceptionAction.Abort;
            ItemException?.Invoke(this, e);
            return e.Action;
        }
    }

    internal static class FileCopy
    {
        // Copies source to the target path, reporting items and bytes to events. A read-only target raises
        // ItemException with ItemIsReadOnlyException; the handler's Retry copies again, Ignore skips the item.
        internal static void Copy(AbstractFile source, string target, FileSystemEvents events, object userData, bool replace)
        {
            // This call always throws a LicenseException, so no target folder is made, no event
            // fires and no byte is copied; with Xceed the copy goes ahead once a valid LicenseKey
            // has been set.
            Licenser.Refuse(typeof(AbstractFile), Licenser.LicenseKey);
            var targetItem = new DiskFile(target);
            while (true)
            {
                try
                {
                    if (File.Exists(target))
                    {
                        if (!replace) return;
                        if ((File.GetAttributes(target) & FileAttributes.ReadOnly) != 0)
                            throw new ItemIsReadOnlyException("The target file is read-only: " + target);
                    }
                    string dir = Path.GetDirectoryName(target);
                    if (!string.IsNullOrEmpty(dir)) Directory.CreateDirectory(dir);
                    events?.OnItemProgression(new ItemProgressionEventArgs { CurrentItem = source, TargetItem = targetItem, UserData = userData });
                    long total = source.Size, done = 0;
                    using (Stream input = source.OpenRead())
                    using (Stream output = File.Create(target))
                    {
                        byte[] buffer = new byte[81920];
                        int n;
                        while ((n = input.Read(buffer, 0, buffer.Length)) > 0)
                        {
                            output.Write(buffer, 0, n);
                            done += n;
                            events?.OnByteProgression(new ByteProgressionEventArgs
                            {
                                CurrentItem = source, TargetItem = targetItem, UserData = userData,
                                CurrentFileBytes = new ByteProgression { Processed = n, Total = total }
                            });
                        }
                    }
                    return;
                }
                catch (Exception ex)
                {
                    if (events == null) throw;
                    var action = events.OnItemException(new ItemExceptionEventArgs { CurrentItem = source, TargetItem = targetItem, UserData = userData, Exception = ex });
                    if (action == ItemExceptionAction.Retry) continue;
                    if (action == ItemExceptionAction.Ignore) return;
                    throw;
                }
            }
        }
    }
}
