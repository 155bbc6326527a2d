// Stands in for Office (Outlook): an item's custom properties, and the classes behind them.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Outlook
{
    /// <summary>
    /// Each item's custom properties are kept in an in-memory list, found by name ignoring case and
    /// removed by the property's own Delete.
    /// </summary>
    [ComImport, Guid("0E3B7C92-6A14-4F58-B2D9-81C5E7F0A346")]
    public interface UserProperty
    {
        string Name { get; }
        OlUserPropertyType Type { get; }
        dynamic Value { get; set; }
        void Delete();
    }

    [ComImport, Guid("D3A1F684-27C5-4B90-8E6D-5F0B2A9C7E13")]
    public interface UserProperties : IEnumerable
    {
        int Count { get; }

        [IndexerName("_Default")]
        UserProperty this[object Index] { get; }

        UserProperty Add(string Name, OlUserPropertyType Type, [Optional] object AddToFolderFields, [Optional] object DisplayFormat);

        /// <summary>The property of that name, or null.</summary>
        UserProperty Find(string Name, [Optional] object Custom);
    }

    public class UserPropertyClass : UserProperty
    {
        private readonly UserPropertiesClass _owner;

        internal UserPropertyClass(UserPropertiesClass owner, string name, OlUserPropertyType type)
        {
            _owner = owner;
            Name = name;
            Type = type;
            Value = type == OlUserPropertyType.olText ? "" : null;
        }

        public string Name { get; }
        public OlUserPropertyType Type { get; }
        public dynamic Value { get; set; }

        public void Delete() => _owner.List.Remove(this);
    }

    public class UserPropertiesClass : UserProperties
    {
        internal readonly List<UserPropertyClass> List = new List<UserPropertyClass>();

        public int Count => List.Count;

        [IndexerName("_Default")]
        public UserProperty this[object Index] => Index is int i && i >= 1 && i <= List.Count ? List[i - 1]
            : (UserProperty)Find(Convert.ToString(Index)) ?? throw new COMException("No property " + Index + ".");

        public UserProperty Add(string Name, OlUserPropertyType Type, [Optional] object AddToFolderFields, [Optional] object DisplayFormat)
        {
            var existing = Find(Name);
            if (existing != null)
                return existing;
            var property = new UserPropertyClass(this, Name, Type);
            List.Add(property);
            return property;
        }

        public UserProperty Find(string Name, [Optional] object Custom)
        {
            return List.Find(p => string.Equals(p.Name, Name, StringComparison.OrdinalIgnoreCase));
        }

        public IEnumerator GetEnumerator() => List.ToArray().GetEnumerator();
    }
}
