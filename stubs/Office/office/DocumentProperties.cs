// Stands in for Office (Office): a document's properties, by name or 1-based index, and the class behind them.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Core
{
    [ComImport, Guid("4AD03347-6B4F-4A68-9D5D-5A16B78F1D58")]
    public interface DocumentProperties : IEnumerable
    {
        int Count { get; }

        /// <summary>A property by name or 1-based index; a name that none has throws, as in Office.</summary>
        [IndexerName("_Default")]
        DocumentProperty this[object Index] { get; }

        DocumentProperty Add(string Name, bool LinkToContent, [Optional] object Type, [Optional] object Value, [Optional] object LinkSource);
    }

    public class DocumentPropertiesClass : DocumentProperties
    {
        internal readonly List<DocumentPropertyClass> List = new List<DocumentPropertyClass>();

        public int Count => List.Count;

        [IndexerName("_Default")]
        public DocumentProperty this[object Index]
        {
            get
            {
                if (Index is int position && position >= 1 && position <= List.Count)
                    return List[position - 1];
                var name = Index as string;
                var found = List.Find(p => string.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase));
                return found ?? throw new COMException("Invalid procedure call or argument", unchecked((int)0x80070057));
            }
        }

        /// <summary>
        /// LinkToContent and LinkSource are ignored, so the new property holds only Value; in
        /// Office, a true LinkToContent ties the property to the content named by LinkSource.
        /// </summary>
        public DocumentProperty Add(string Name, bool LinkToContent, [Optional] object Type, [Optional] object Value, [Optional] object LinkSource)
        {
            if (List.Exists(p => string.Equals(p.Name, Name, StringComparison.OrdinalIgnoreCase)))
                throw new COMException("A property of that name already exists.", unchecked((int)0x80070057));
            var type = Type is MsoDocProperties given ? given : MsoDocProperties.msoPropertyTypeString;
            var property = new DocumentPropertyClass(this, Name, type, Value);
            List.Add(property);
            return property;
        }

        public IEnumerator GetEnumerator() => List.GetEnumerator();
    }
}
