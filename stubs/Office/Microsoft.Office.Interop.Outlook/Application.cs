// Stands in for Office (Outlook): the application, and the class that `new Application()` and
// CreateObject("Outlook.Application") make.
using System;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Outlook
{
    [ComImport, Guid("21659A4A-46E3-496D-84DC-786F51A896B9")]
    public interface _Application
    {
        string Name { get; }
        string Version { get; }
        NameSpace Session { get; }

        /// <summary>The namespace of a kind of store; "MAPI" is the only one.</summary>
        NameSpace GetNamespace(string Type);

        /// <summary>A new, unsaved item: a MailItem or an AppointmentItem.</summary>
        dynamic CreateItem(OlItemType ItemType);

        Explorers Explorers { get; }
        Inspectors Inspectors { get; }
        Explorer ActiveExplorer();
        Inspector ActiveInspector();
        void Quit();
    }

    [ComImport, Guid("64DB1DA3-B7C9-44B2-A534-3BAD449E9879"), CoClass(typeof(ApplicationClass))]
    public interface Application : _Application
    {
    }

    /// <summary>Starts as Outlook does, with one explorer on the Inbox.</summary>
    [ProgId("Outlook.Application"), ComVisible(true), ClassInterface(ClassInterfaceType.None)]
    public class ApplicationClass : Application
    {
        private readonly NameSpaceClass _session;
        private readonly ExplorersClass _explorers;
        private readonly InspectorsClass _inspectors;

        public ApplicationClass()
        {
            _session = new NameSpaceClass(this);
            _explorers = new ExplorersClass();
            _inspectors = new InspectorsClass();
            _explorers.List.Add(new ExplorerClass(_explorers, _session.GetDefaultFolder(OlDefaultFolders.olFolderInbox)));
        }

        internal InspectorsClass InspectorList => _inspectors;

        public string Name => "Outlook";
        public string Version => "16.0";
        public NameSpace Session => _session;

        public NameSpace GetNamespace(string Type)
        {
            return string.Equals(Type, "MAPI", StringComparison.OrdinalIgnoreCase) ? _session : throw new COMException("No namespace " + Type + ".");
        }

        public dynamic CreateItem(OlItemType ItemType)
        {
            switch (ItemType)
            {
                case OlItemType.olMailItem:
                    return new MailItemClass(_session);
                case OlItemType.olAppointmentItem:
                    return new AppointmentItemClass(_session);
                // Any other type throws here, whereas Outlook also creates contacts, tasks, notes,
                // posts, journal entries and distribution lists.
                default:
                    throw new COMException("Items of type " + ItemType + " can't be made.");
            }
        }

        public Explorers Explorers => _explorers;
        public Inspectors Inspectors => _inspectors;
        public Explorer ActiveExplorer() => _explorers.List.Count > 0 ? _explorers.List[0] : null;
        public Inspector ActiveInspector() => _inspectors.List.Count > 0 ? _inspectors.List[_inspectors.List.Count - 1] : null;

        /// <summary>Closes every window; the store stays as it is.</summary>
        public void Quit()
        {
            _inspectors.List.Clear();
            _explorers.List.Clear();
        }
    }
}
