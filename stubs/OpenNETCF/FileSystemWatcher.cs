// Replacement for OpenNETCF.IO.FileSystemWatcher and its event types: the members the file dialogs
// call, handed on to System.IO.FileSystemWatcher. Events are raised on the thread that made the
// watcher, as on the device.
using System;
using System.Windows.Forms;

namespace OpenNETCF.IO
{
    /// <summary>
    /// Wraps a System.IO.FileSystemWatcher and posts its Created, Deleted and Renamed events
    /// through BeginInvoke on a hidden Control, whose handle the constructor creates; events that
    /// arrive after that control is disposed are dropped. The inner watcher runs only while
    /// EnableRaisingEvents is set and Path names an existing folder.
    /// </summary>
    [Flags]
    public enum NotifyFilters
    {
        FileName = 1,
        DirectoryName = 2,
    }

    public delegate void FileSystemEventHandler(object sender, FileSystemEventArgs e);
    public delegate void RenamedEventHandler(object sender, RenamedEventArgs e);

    public class FileSystemEventArgs : EventArgs
    {
        public FileSystemEventArgs(string fullPath, string name)
        {
            FullPath = fullPath;
            Name = name;
        }

        public string FullPath { get; private set; }
        public string Name { get; private set; }
    }

    public class RenamedEventArgs : FileSystemEventArgs
    {
        public RenamedEventArgs(string fullPath, string name, string oldFullPath)
            : base(fullPath, name)
        {
            OldFullPath = oldFullPath;
        }

        public string OldFullPath { get; private set; }
    }

    public class FileSystemWatcher : IDisposable
    {
        private readonly System.IO.FileSystemWatcher watcher = new System.IO.FileSystemWatcher();
        private readonly Control owner = new Control();

        public event FileSystemEventHandler Created;
        public event FileSystemEventHandler Deleted;
        public event RenamedEventHandler Renamed;

        public FileSystemWatcher()
        {
            IntPtr handle = owner.Handle;
            watcher.Created += (s, e) => Raise(Created, e);
            watcher.Deleted += (s, e) => Raise(Deleted, e);
            watcher.Renamed += (s, e) => Post(() => { if (Renamed != null) Renamed(this, new RenamedEventArgs(e.FullPath, e.Name, e.OldFullPath)); });
        }

        public NotifyFilters NotifyFilter
        {
            get { return (NotifyFilters)watcher.NotifyFilter; }
            set { watcher.NotifyFilter = (System.IO.NotifyFilters)value; }
        }

        public string Filter
        {
            get { return watcher.Filter; }
            set { watcher.Filter = value; }
        }

        public bool IncludeSubdirectories
        {
            get { return watcher.IncludeSubdirectories; }
            set { watcher.IncludeSubdirectories = value; }
        }

        /// <summary>Events are raised only while this is set and Path names a folder.</summary>
        public bool EnableRaisingEvents
        {
            get { return watcher.EnableRaisingEvents; }
            set
            {
                enabled = value;
                if (!disposed) watcher.EnableRaisingEvents = value && path.Length > 0 && watcher.Path == path;
            }
        }
        private bool enabled, disposed;
        private string path = string.Empty;

        /// <summary>A folder that does not exist is taken too: no events come until one that does is set.</summary>
        public string Path
        {
            get { return path; }
            set
            {
                if (disposed || value == path)
                    return;
                path = value;
                watcher.EnableRaisingEvents = false;
                if (!System.IO.Directory.Exists(value))
                    return;
                watcher.Path = value;
                watcher.EnableRaisingEvents = enabled;
            }
        }

        private void Raise(FileSystemEventHandler handler, System.IO.FileSystemEventArgs e)
        {
            Post(() => { if (handler != null) handler(this, new FileSystemEventArgs(e.FullPath, e.Name)); });
        }

        private void Post(MethodInvoker call)
        {
            if (!owner.IsDisposed) owner.BeginInvoke(call);
        }

        public void Dispose()
        {
            if (disposed)
                return;
            disposed = true;
            watcher.EnableRaisingEvents = false;
            watcher.Dispose();
            owner.Dispose();
        }
    }
}
