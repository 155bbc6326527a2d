// Stands in for Office (Outlook): the items in a folder, and the class behind it.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Outlook
{
    [ComImport, Guid("BE44F89F-2BCD-499F-9C50-902D72864C1F")]
    public interface Items : IEnumerable
    {
        int Count { get; }

        /// <summary>An item by its 1-based position.</summary>
        [IndexerName("_Default")]
        dynamic this[object Index] { get; }

        /// <summary>A new, unsaved item of the folder's kind, or of Type (an OlItemType).</summary>
        dynamic Add([Optional] object Type);
    }

    public class ItemsClass : Items
    {
        private readonly FolderClass _folder;
        internal readonly List<object> List = new List<object>();

        internal ItemsClass(FolderClass folder)
        {
            _folder = folder;
        }

        public int Count => List.Count;

        [IndexerName("_Default")]
        public dynamic this[object Index] => Index is int position && position >= 1 && position <= Count
            ? List[position - 1]
            : throw new COMException("No item " + Index + ".");

        public dynamic Add([Optional] object Type)
        {
            var type = Type == null || Type is System.Reflection.Missing ? _folder.DefaultItemType : (OlItemType)Convert.ToInt32(Type);
            NameSpaceClass session = _folder.Session;
            object item = type == OlItemType.olAppointmentItem ? (object)new AppointmentItemClass(session) : new MailItemClass(session);
            ((IItem)item).State.Folder = _folder;
            return item;
        }

        public IEnumerator GetEnumerator()
        {
            return List.ToArray().GetEnumerator();
        }
    }
}
