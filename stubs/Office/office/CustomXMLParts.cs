// Stands in for Office (Office): a document's custom XML parts, and the classes behind them. A part
// added is kept as its XML text, its namespace that of its root element.
using System.Collections;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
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

        /// <summary>The part's XML.</summary>
        string XML { get; }

        /// <summary>Office's own parts (the document's properties) can't be deleted; the stand-in keeps none.</summary>
        bool BuiltIn { get; }
    }

    [ComImport, Guid("0388B764-577E-48CF-9603-E5C782CC4DFA")]
    public interface CustomXMLParts : IEnumerable
    {
        /// <summary>The document's parts whose root element is in the namespace.</summary>
        CustomXMLParts SelectByNamespace(string NamespaceURI);

        int Count { get; }

        /// <summary>A part by its 1-based position.</summary>
        [IndexerName("_Default")]
        CustomXMLPart this[object Index] { get; }

        /// <summary>Adds a part of the XML to the document.</summary>
        CustomXMLPart Add([Optional] object XML, [Optional] object SchemaCollection);
    }

    public class CustomXMLPartClass : CustomXMLPart
    {
        private readonly List<CustomXMLPartClass> _document;

        internal CustomXMLPartClass(List<CustomXMLPartClass> document, string namespaceUri)
        {
            _document = document;
            NamespaceURI = namespaceUri;
        }

        internal CustomXMLPartClass(List<CustomXMLPartClass> document, string namespaceUri, string xml) : this(document, namespaceUri)
        {
            XML = xml;
        }

        public string NamespaceURI { get; }
        public string XML { get; } = "";
        public bool BuiltIn => false;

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

        private List<CustomXMLPartClass> Parts => _selected ?? Document;

        public int Count => Parts.Count;

        [IndexerName("_Default")]
        public CustomXMLPart this[object Index] => Index is int position && position >= 1 && position <= Parts.Count
            ? Parts[position - 1] : throw new COMException("No custom XML part " + Index + ".");

        public CustomXMLPart Add([Optional] object XML, [Optional] object SchemaCollection)
        {
            var xml = XML as string ?? "";
            var part = new CustomXMLPartClass(Document, xml.Length == 0 ? "" : System.Xml.Linq.XDocument.Parse(xml).Root.Name.NamespaceName, xml);
            Document.Add(part);
            return part;
        }

        /// <summary>A copy, so a part can delete itself while the parts are enumerated.</summary>
        public IEnumerator GetEnumerator() => new List<CustomXMLPartClass>(_selected ?? Document).GetEnumerator();
    }
}
