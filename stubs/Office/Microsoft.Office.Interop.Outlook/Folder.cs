// Stands in for Office (Outlook): a folder of items and folders (MAPIFolder, Folder), and the class behind it.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Outlook
{
    /// <summary>
    /// Only some of Outlook's folder members are declared; Delete, CopyTo, MoveTo and Display, for
    /// example, are not.
    /// </summary>
    [ComImport, Guid("67FE36F8-CAE6-426F-93BD-5BF1B4C9791F")]
    public interface MAPIFolder
    {
        string Name { get; set; }
        string EntryID { get; }
        string StoreID { get; }

        /// <summary>The folder's path from its store: "\\Outlook\Inbox".</summary>
        string FolderPath { get; }

        OlItemType DefaultItemType { get; }
        Items Items { get; }
        Folders Folders { get; }
        dynamic Parent { get; }
        Application Application { get; }
        NameSpace Session { get; }
        Store Store { get; }

        /// <summary>"IPM.Appointment" for a calendar, "IPM.Note" for a mail folder.</summary>
        string DefaultMessageClass { get; }

        string FullFolderPath { get; }
        bool IsSharePointFolder { get; }
        PropertyAccessor PropertyAccessor { get; }
    }

    [ComImport, Guid("2F1142A4-237B-44A0-821E-224A8AE9B47F")]
    public interface Folder : MAPIFolder
    {
    }

    public class FolderClass : Folder
    {
        private readonly NameSpaceClass _session;
        private readonly FolderClass _parent;
        private readonly FoldersClass _folders;

        internal FolderClass(NameSpaceClass session, FolderClass parent, string name, OlItemType defaultItemType)
        {
            _session = session;
            _parent = parent;
            Name = name;
            DefaultItemType = defaultItemType;
            EntryID = session.NewEntryId();
            ItemList = new ItemsClass(this);
            _folders = new FoldersClass(session, this, new System.Collections.Generic.List<FolderClass>());
        }

        internal ItemsClass ItemList { get; }
        internal NameSpaceClass Session => _session;

        public string Name { get; set; }
        public string EntryID { get; }
        public string StoreID => NameSpaceClass.StoreId;
        public string FolderPath => (_parent == null ? "\\" : _parent.FolderPath) + "\\" + Name;
        public OlItemType DefaultItemType { get; }
        public Items Items => ItemList;
        public Folders Folders => _folders;
        public dynamic Parent => (object)_parent ?? _session;
        public Application Application => _session.App;
        NameSpace MAPIFolder.Session => _session;
        public Store Store => _session.DefaultStore;
        public string DefaultMessageClass => DefaultItemType == OlItemType.olAppointmentItem ? "IPM.Appointment" : "IPM.Note";
        public string FullFolderPath => FolderPath;
        /// <summary>
        /// Always false in this stub; Outlook gives true for a folder linked from a SharePoint
        /// list.
        /// </summary>
        public bool IsSharePointFolder => false;
        public PropertyAccessor PropertyAccessor { get; } = new PropertyAccessorClass();

        /// <summary>This folder, an item in it or a folder below it, by EntryID.</summary>
        internal object Find(string entryId)
        {
            if (EntryID == entryId)
                return this;
            object item = ItemList.List.Find(i => ((IItem)i).State.EntryID == entryId);
            if (item != null)
                return item;
            foreach (FolderClass folder in _folders.List)
                if (folder.Find(entryId) is object found)
                    return found;
            return null;
        }
    }
}
