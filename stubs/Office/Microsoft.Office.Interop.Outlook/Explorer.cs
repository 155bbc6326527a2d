// Stands in for Office (Outlook): an explorer window on a folder, and the class behind it.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Outlook
{
    [ComImport, Guid("B0778AC2-A172-4FA7-84AD-18293F1F5BE4")]
    public interface _Explorer
    {
        /// <summary>The folder shown; set, the selection is cleared.</summary>
        MAPIFolder CurrentFolder { get; set; }

        Selection Selection { get; }

        /// <summary>"Inbox - Outlook": the folder's name and the application's.</summary>
        string Caption { get; }

        void Close();

        /// <summary>The stand-in's explorers show no navigation pane.</summary>
        NavigationPane NavigationPane { get; }
    }

    public delegate void ExplorerEvents_10_ActivateEventHandler();

    public delegate void ExplorerEvents_10_CloseEventHandler();

    public delegate void ExplorerEvents_10_SelectionChangeEventHandler();

    [ComImport, Guid("4F925D54-AAAA-4796-A9EA-5250605AC080")]
    public interface ExplorerEvents_10_Event
    {
        event ExplorerEvents_10_ActivateEventHandler Activate;
        event ExplorerEvents_10_CloseEventHandler Close;
        event ExplorerEvents_10_SelectionChangeEventHandler SelectionChange;
    }

    [ComImport, Guid("143D522F-A71A-474A-9D80-FB210DB0326C")]
    public interface Explorer : _Explorer, ExplorerEvents_10_Event
    {
    }

    public class ExplorerClass : Explorer
    {
        private readonly ExplorersClass _explorers;
        private MAPIFolder _folder;

        internal ExplorerClass(ExplorersClass explorers, MAPIFolder folder)
        {
            _explorers = explorers;
            _folder = folder;
        }

        public MAPIFolder CurrentFolder
        {
            get => _folder;
            set
            {
                _folder = value;
                Selection = new SelectionClass();
            }
        }

        public Selection Selection { get; private set; } = new SelectionClass();
        public string Caption => _folder.Name + " - Outlook";

        /// <summary>
        /// Always null in this stub; Outlook's Explorer.NavigationPane returns the explorer's
        /// NavigationPane object, so code that walks its modules gets a NullReferenceException
        /// here.
        /// </summary>
        public NavigationPane NavigationPane => null;

        private ExplorerEvents_10_ActivateEventHandler _activate;
        private ExplorerEvents_10_CloseEventHandler _close;
        private ExplorerEvents_10_SelectionChangeEventHandler _selectionChange;

        event ExplorerEvents_10_ActivateEventHandler ExplorerEvents_10_Event.Activate { add => _activate += value; remove => _activate -= value; }
        event ExplorerEvents_10_CloseEventHandler ExplorerEvents_10_Event.Close { add => _close += value; remove => _close -= value; }
        event ExplorerEvents_10_SelectionChangeEventHandler ExplorerEvents_10_Event.SelectionChange { add => _selectionChange += value; remove => _selectionChange -= value; }

        internal void OnActivate() => _activate?.Invoke();

        internal void OnSelectionChange() => _selectionChange?.Invoke();

        public void Close()
        {
            _close?.Invoke();
            _explorers.List.Remove(this);
        }
    }
}
