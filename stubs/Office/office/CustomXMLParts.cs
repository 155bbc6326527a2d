// Stands in for Office (Office): a document's custom XML parts, and the classes behind them.
using System.Collections;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Core
{
    [ComImport, Guid("2488AB33-5A01-4685-A237-F15BC3BD8AEA")]
    public interface CustomXMLPart
    {
        /// <summary>The namespace of the part's root element.</summary>
        string NamespaceURI { get; }

        /// <summary>Removes the part from its document.</summary>
        void Delete();
    }

    [ComImport, Guid("0388B764-577E-48CF-9603-E5C782CC4DFA")]
    public interface CustomXMLParts : IEnumerable
    {
        /// <summary>The document's parts whose root element is in the namespace.</summary>
        CustomXMLParts SelectByNamespace(string NamespaceURI);
    }

    public class CustomXMLPartClass : CustomXMLPart
    {
        private readonly List<CustomXMLPartClass> _document;

        internal CustomXMLPartClass(List<CustomXMLPartClass> document, string namespaceUri)
        {
            _document = document;
            NamespaceURI = namespaceUri;
        }

        public string NamespaceURI { get; }

        public void Delete() => _document.Remove(this);
    }

    public class CustomXMLPartsClass : CustomXMLParts
    {
        /// <summary>The document's parts, which its parts remove themselves from.</summary>
        internal readonly List<CustomXMLPartClass> Document;
        private readonly List<CustomXMLPartClass> _selected;

        public CustomXMLPartsClass() : this(new List<CustomXMLPartClass>(), null)
        {
        }

        private CustomXMLPartsClass(List<CustomXMLPartClass> document, List<CustomXMLPartClass> selected)
        {
            Document = document;
            _selected = selected;
        }

        public CustomXMLParts SelectByNamespace(string NamespaceURI) =>
            new CustomXMLPartsClass(Document, Document.FindAll(part => part.NamespaceURI == NamespaceURI));

        /// <summary>A copy, so a part can delete itself while the parts are enumerated.</summary>
        public IEnumerator GetEnumerator() => new List<CustomXMLPartClass>(_selected ?? Document).GetEnumerator();
    }
}
