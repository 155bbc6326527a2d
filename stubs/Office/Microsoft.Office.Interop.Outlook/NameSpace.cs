// Stands in for Office (Outlook): the MAPI namespace and its one local store, and the class behind it.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Outlook
{
    /// <summary>
    /// The session is one in-memory store: a root folder holding the six default folders the
    /// constructor adds, items and folders looked up by EntryID through the root's Find, and
    /// EntryIDs taken from a running counter.
    /// </summary>
    [ComImport, Guid("5C0D3AB3-02D6-45D6-83B5-2BFEAEC81DEF")]
    public interface _NameSpace
    {
        Application Application { get; }

        /// <summary>The stores' root folders.</summary>
        Folders Folders { get; }

        MAPIFolder GetDefaultFolder(OlDefaultFolders FolderType);

        /// <summary>A saved item or a folder by its EntryID.</summary>
        dynamic GetItemFromID(string EntryIDItem, [Optional] object EntryIDStore);

        MAPIFolder GetFolderFromID(string EntryIDFolder, [Optional] object EntryIDStore);

        /// <summary>True when both EntryIDs name the same object.</summary>
        bool CompareEntryIDs(string FirstEntryID, string SecondEntryID);

        Recipient CreateRecipient(string RecipientName);

        /// <summary>The profile's user: the account of this machine's user.</summary>
        Recipient CurrentUser { get; }

        /// <summary>The store of the stand-in's one local mailbox.</summary>
        Store DefaultStore { get; }

        Accounts Accounts { get; }

        /// <summary>The send/receive groups of the session.</summary>
        SyncObjects SyncObjects { get; }

        /// <summary>Logs on to the profile; the stand-in's one local profile is always logged on.</summary>
        void Logon([Optional] object Profile, [Optional] object Password, [Optional] object ShowDialog, [Optional] object NewSession);
    }

    [ComImport, Guid("B324B8B0-24C8-458B-8DDB-9B248772B4DC")]
    public interface NameSpace : _NameSpace
    {
    }

    public class NameSpaceClass : NameSpace
    {
        internal const string StoreId = "0000000038A1BB1005E5101AA1BB08002B2A56C2";

        private readonly ApplicationClass _app;
        private readonly FolderClass _root;
        private readonly Dictionary<OlDefaultFolders, FolderClass> _defaults = new Dictionary<OlDefaultFolders, FolderClass>();
        private int _lastId;

        internal NameSpaceClass(ApplicationClass app)
        {
            _app = app;
            _root = new FolderClass(this, null, "Outlook", OlItemType.olMailItem);
            AddDefault(OlDefaultFolders.olFolderInbox, "Inbox", OlItemType.olMailItem);
            AddDefault(OlDefaultFolders.olFolderDrafts, "Drafts", OlItemType.olMailItem);
            AddDefault(OlDefaultFolders.olFolderOutbox, "Outbox", OlItemType.olMailItem);
            AddDefault(OlDefaultFolders.olFolderSentMail, "Sent Items", OlItemType.olMailItem);
            AddDefault(OlDefaultFolders.olFolderDeletedItems, "Deleted Items", OlItemType.olMailItem);
            AddDefault(OlDefaultFolders.olFolderCalendar, "Calendar", OlItemType.olAppointmentItem);
        }

        private void AddDefault(OlDefaultFolders type, string name, OlItemType itemType)
        {
            _defaults[type] = (FolderClass)_root.Folders.Add(name, itemType);
        }

        internal ApplicationClass App => _app;

        internal FolderClass Default(OlDefaultFolders type) => _defaults[type];

        /// <summary>A new EntryID, unique in the store.</summary>
        internal string NewEntryId() => "00000000" + (++_lastId).ToString("X8", CultureInfo.InvariantCulture);

        public Application Application => _app;
        public Folders Folders => new FoldersClass(this, null, new List<FolderClass> { _root });

        public MAPIFolder GetDefaultFolder(OlDefaultFolders FolderType)
        {
            // Only the six folders added in the constructor exist, so contacts, tasks and
            // Outlook's other default folders throw here.
            return _defaults.TryGetValue(FolderType, out FolderClass folder) ? folder : throw new COMException("No default folder " + FolderType + ".");
        }

        public MAPIFolder GetFolderFromID(string EntryIDFolder, [Optional] object EntryIDStore)
        {
            return _root.Find(EntryIDFolder) as FolderClass ?? throw new COMException("No folder has the EntryID " + EntryIDFolder + ".");
        }

        /// <summary>
        /// This stub compares the text alone, ignoring case, whereas Outlook can find two different
        /// EntryIDs equal when they name the same object.
        /// </summary>
        public bool CompareEntryIDs(string FirstEntryID, string SecondEntryID)
        {
            return string.Equals(FirstEntryID, SecondEntryID, StringComparison.OrdinalIgnoreCase);
        }

        public Recipient CreateRecipient(string RecipientName)
        {
            return new RecipientClass(this, RecipientName);
        }

        public Recipient CurrentUser => CreateRecipient(Environment.UserName);

        public Store DefaultStore => _store ?? (_store = new StoreClass());
        private StoreClass _store;

        public Accounts Accounts { get; } = new AccountsClass();

        public SyncObjects SyncObjects { get; } = new SyncObjectsClass();

        public void Logon([Optional] object Profile, [Optional] object Password, [Optional] object ShowDialog, [Optional] object NewSession)
        {
        }

        public dynamic GetItemFromID(string EntryIDItem, [Optional] object EntryIDStore)
        {
            // The store argument is ignored, since the stub has only one store.
            return _root.Find(EntryIDItem) ?? throw new COMException("No item has the EntryID " + EntryIDItem + ".");
        }
    }
}
