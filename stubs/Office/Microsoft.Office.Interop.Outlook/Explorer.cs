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
    }

    [ComImport, Guid("143D522F-A71A-474A-9D80-FB210DB0326C")]
    public interface Explorer : _Explorer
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

        public void Close()
        {
            _explorers.List.Remove(this);
        }
    }
}
