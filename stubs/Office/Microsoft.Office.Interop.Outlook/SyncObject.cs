// Stands in for Office (Outlook): a send/receive group and the session's groups, and the classes
// behind them. The stand-in's one local store has no server to send to or receive from: a group's
// Start raises SyncStart and SyncEnd at once.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Outlook
{
    public delegate void SyncObjectEvents_SyncStartEventHandler();

    public delegate void SyncObjectEvents_SyncEndEventHandler();

    [ComImport, Guid("6E5E3E4B-0E55-4C71-9F39-5A7B1C6D2E80")]
    public interface _SyncObject
    {
        string Name { get; }

        /// <summary>Runs the group's send/receive.</summary>
        void Start();
    }

    [ComImport, Guid("0C4A2F19-7D36-4B85-A1E0-3F8B6D29C514")]
    public interface SyncObjectEvents_Event
    {
        event SyncObjectEvents_SyncStartEventHandler SyncStart;
        event SyncObjectEvents_SyncEndEventHandler SyncEnd;
    }

    [ComImport, Guid("8D7F3A62-B1C4-4E09-95A2-6E1D4B7C08F3")]
    public interface SyncObject : _SyncObject, SyncObjectEvents_Event
    {
    }

    [ComImport, Guid("4B91E6D0-2A37-4F58-8C1B-D05E7A3F92C6")]
    public interface SyncObjects
    {
        int Count { get; }

        /// <summary>The group of the application folders.</summary>
        SyncObject AppFolders { get; }
    }

    public class SyncObjectClass : SyncObject
    {
        internal SyncObjectClass(string name)
        {
            Name = name;
        }

        public string Name { get; }

        public event SyncObjectEvents_SyncStartEventHandler SyncStart;
        public event SyncObjectEvents_SyncEndEventHandler SyncEnd;

        public void Start()
        {
            SyncStart?.Invoke();
            SyncEnd?.Invoke();
        }
    }

    public class SyncObjectsClass : SyncObjects
    {
        public int Count => 1;
        public SyncObject AppFolders { get; } = new SyncObjectClass("Application Folders");
    }
}
