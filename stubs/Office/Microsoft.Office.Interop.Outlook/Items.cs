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

        /// <summary>The items that match a filter. The stand-in takes the DASL form
        /// "@SQL=(NOT("schema name" IS NULL))" or "@SQL=("schema name" IS NULL)", matched against an item's
        /// properties and, for a name in the public strings property set, its user properties.</summary>
        Items Restrict(string Filter);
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

        public Items Restrict(string Filter)
        {
            var match = System.Text.RegularExpressions.Regex.Match(Filter ?? "", "^\\s*@SQL=\\s*\\(?\\s*(NOT\\s*\\()?\\s*\"([^\"]+)\"\\s+IS\\s+NULL\\s*\\)?\\s*\\)?\\s*$", System.Text.RegularExpressions.RegexOptions.IgnoreCase);
            if (!match.Success)
                throw new COMException("The stand-in does not understand the filter " + Filter + ".");
            bool wantPresent = match.Groups[1].Success;
            string schemaName = match.Groups[2].Value;
            string userProperty = schemaName.Substring(schemaName.LastIndexOf('/') + 1);
            bool isPublicString = schemaName.IndexOf("/mapi/string/", StringComparison.OrdinalIgnoreCase) >= 0;
            var restricted = new ItemsClass(_folder);
            foreach (var item in List)
            {
                var state = ((IItem)item).State;
                bool present = (isPublicString && state.UserProperties.Find(userProperty) != null) || HasProperty(state.PropertyAccessor, schemaName);
                if (present == wantPresent)
                    restricted.List.Add(item);
            }
            return restricted;
        }

        private static bool HasProperty(PropertyAccessorClass accessor, string schemaName)
        {
            try
            {
                accessor.GetProperty(schemaName);
                return true;
            }
            catch (COMException)
            {
                return false;
            }
        }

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
