// Stands in for Office (Outlook): what every item (mail, appointment) has: its folder, EntryID and inspector.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Outlook
{
    internal interface IItem
    {
        ItemState State { get; }
    }

    /// <summary>
    /// An item is saved into its folder (Drafts for mail, Calendar for appointments, unless made in another
    /// folder); only then has it an EntryID. Displayed, it has an inspector among the application's.
    /// </summary>
    internal sealed class ItemState
    {
        private readonly object _item;
        private InspectorClass _inspector;

        public ItemState(object item, NameSpaceClass session, OlDefaultFolders folder)
        {
            _item = item;
            Session = session;
            Folder = session.Default(folder);
            // The user's own item in the one local store: PidTagAccess read, modify and delete,
            // PidTagAccessLevel read-write.
            PropertyAccessor.SetProperty("http://schemas.microsoft.com/mapi/proptag/0x0FF40003", 0x07);
            PropertyAccessor.SetProperty("http://schemas.microsoft.com/mapi/proptag/0x0FF70003", 1);
        }

        public NameSpaceClass Session { get; }
        public ItemEvents Events { get; } = new ItemEvents();
        public PropertyAccessorClass PropertyAccessor { get; } = new PropertyAccessorClass();
        public UserPropertiesClass UserProperties { get; } = new UserPropertiesClass();
        public AttachmentsClass Attachments { get; } = new AttachmentsClass();
        public bool Saved { get; set; }

        /// <summary>Removes the item from its folder unless a BeforeDelete handler cancels.</summary>
        public void Delete()
        {
            if (!Events.OnBeforeDelete(_item))
                return;
            Folder.ItemList.List.Remove(_item);
            if (_inspector != null)
                Session.App.InspectorList.List.Remove(_inspector);
        }
        public FolderClass Folder { get; set; }
        public string EntryID { get; private set; } = "";

        public void Save()
        {
            if (!Events.OnWrite())
                return;
            Saved = true;
            if (EntryID.Length == 0)
                EntryID = Session.NewEntryId();
            if (!Folder.ItemList.List.Contains(_item))
                Folder.ItemList.List.Add(_item);
        }

        /// <summary>Moves the saved item to another folder.</summary>
        public void MoveTo(FolderClass folder)
        {
            Folder.ItemList.List.Remove(_item);
            Folder = folder;
            Save();
        }

        public Inspector GetInspector => _inspector ?? (_inspector = new InspectorClass(Session.App.InspectorList, _item));

        public void Display()
        {
            Session.App.InspectorList.Open((InspectorClass)GetInspector);
        }

        public void Close(OlInspectorClose SaveMode)
        {
            if (!Events.OnClose())
                return;
            if (SaveMode == OlInspectorClose.olSave)
                Save();
            if (_inspector != null)
                Session.App.InspectorList.List.Remove(_inspector);
        }
    }
}
