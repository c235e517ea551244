// Stand-in for the Dart PowerTCP FTP component's reply, listing, progress and trace types (Dart.PowerTCP.Ftp),
// written from what the backup, restore and catalogue-recovery parts read of them.
using System;
using System.Collections;
using System.Collections.Generic;

namespace Dart.PowerTCP.Ftp
{
    /// <summary>A server reply: its code and its text (without the code and the line ends).</summary>
    public class Response
    {
        public Response(int code, string text) { Code = code; Text = text; }
        public int Code { get; }
        public string Text { get; }
        public override string ToString() => Code + " " + Text;
    }

    /// <summary>The commands that <see cref="Ftp.Invoke"/> sends.</summary>
    public enum FtpCommand { Mkdir, Rmdir, Restart }

    /// <summary>How <see cref="Ftp.Put"/> stores a file: STOR (replace) or APPE (append).</summary>
    public enum StoreType { Replace, Append }

    public enum EntryType { File, Directory, Link }

    public class ListEntry
    {
        public string Name { get; set; }
        public long Size { get; set; }
        /// <summary>The listing's date columns as the server wrote them ("Mon DD HH:MM" or "Mon DD YYYY").</summary>
        public string TimeStamp { get; set; }
        public EntryType Type { get; set; }
        public string Text { get; set; }
        public override string ToString() => Text ?? Name;
    }

    public class Listing : IEnumerable<ListEntry>
    {
        private readonly List<ListEntry> entries = new List<ListEntry>();
        internal void Add(ListEntry e) => entries.Add(e);
        public int Count => entries.Count;
        public ListEntry this[int index] => entries[index];
        public IEnumerator<ListEntry> GetEnumerator() => entries.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => entries.GetEnumerator();
    }

    public enum FtpFileStatus { ftpStarting, ftpInProgress, ftpCompleted, ftpAborted }

    public class FtpProgressEventArgs : EventArgs
    {
        public FtpProgressEventArgs(string fileName, long position, long length, FtpFileStatus status)
        { FileName = fileName; Position = position; Length = length; Status = status; }
        /// <summary>The remote file's name without its folder.</summary>
        public string FileName { get; }
        /// <summary>Bytes of the file transferred so far, counting a resumed part.</summary>
        public long Position { get; }
        public long Length { get; }
        public FtpFileStatus Status { get; }
    }

    public delegate void FtpProgressEventHandler(object sender, FtpProgressEventArgs e);

    /// <summary>One line sent or received on the control connection.</summary>
    public class Segment
    {
        public Segment(string text, bool sent) { Text = text; Sent = sent; }
        public string Text { get; }
        public bool Sent { get; }
        public override string ToString() => Text;
    }

    public class SegmentEventArgs : EventArgs
    {
        public SegmentEventArgs(Segment segment) { Segment = segment; }
        public Segment Segment { get; }
    }

    public delegate void SegmentEventHandler(object sender, SegmentEventArgs e);

    /// <summary>Settings of the control connection.</summary>
    public class ControlConnection
    {
        /// <summary>Whether a blocking call pumps window messages while it waits (kept; calls here block a worker thread).</summary>
        public bool DoEvents { get; set; }
    }

    /// <summary>A reply of 400 or above to a command.</summary>
    public class FtpProtocolException : Exception
    {
        public FtpProtocolException(Response response)
            : base("Protocol error: server reply: " + response) { Response = response; }
        public Response Response { get; }
    }
}
