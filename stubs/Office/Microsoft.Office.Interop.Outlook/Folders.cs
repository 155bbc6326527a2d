// Stands in for Office (Outlook): the folders in a folder, and the class behind it.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Outlook
{
    [ComImport, Guid("28B6157A-A224-43BD-888B-6F5EA69CBF3C")]
    public interface Folders : IEnumerable
    {
        int Count { get; }

        /// <summary>A folder by its 1-based position or its name.</summary>
        [IndexerName("_Default")]
        MAPIFolder this[object Index] { get; }

        /// <summary>A new folder; Type is the OlItemType its items default to, mail when left out.</summary>
        MAPIFolder Add(string Name, [Optional] object Type);
    }

    public class FoldersClass : Folders
    {
        private readonly NameSpaceClass _session;
        private readonly FolderClass _parent;
        internal readonly List<FolderClass> List;

        internal FoldersClass(NameSpaceClass session, FolderClass parent, List<FolderClass> list)
        {
            _session = session;
            _parent = parent;
            List = list;
        }

        public int Count => List.Count;

        [IndexerName("_Default")]
        public MAPIFolder this[object Index]
        {
            get
            {
                FolderClass found = Index is string name
                    ? List.Find(f => string.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase))
                    : Index is int position && position >= 1 && position <= Count ? List[position - 1] : null;
                return found ?? throw new COMException("No folder " + Index + ".");
            }
        }

        public MAPIFolder Add(string Name, [Optional] object Type)
        {
            if (_parent == null)
                throw new COMException("A store can't be added here.");
            if (List.Exists(f => string.Equals(f.Name, Name, StringComparison.OrdinalIgnoreCase)))
                throw new COMException("A folder named " + Name + " already exists.");
            // Type is read as an OlItemType, with mail as the default; Outlook's Folders.Add takes
            // an OlDefaultFolders value and defaults to the parent folder's kind, so
            // olFolderCalendar (9) gives here a folder whose DefaultMessageClass is IPM.Note.
            var type = Type == null || Type is System.Reflection.Missing ? OlItemType.olMailItem : (OlItemType)Convert.ToInt32(Type);
            var folder = new FolderClass(_session, _parent, Name, type);
            List.Add(folder);
            return folder;
        }

        public IEnumerator GetEnumerator()
        {
            return List.ToArray().GetEnumerator();
        }
    }
}
