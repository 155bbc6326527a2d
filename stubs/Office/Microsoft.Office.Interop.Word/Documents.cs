// Stands in for Office (Word): the application's open documents, and the class behind it.
using System.Collections;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Word
{
    [ComImport, Guid("2305917C-830C-4712-9B2B-87B3586139B8")]
    public interface Documents : IEnumerable
    {
        int Count { get; }

        /// <summary>A document by its 1-based position or its name.</summary>
        [IndexerName("_Default")]
        Document this[object Index] { get; }

        /// <summary>A new, empty document, made the active one.</summary>
        Document Add([Optional] ref object Template, [Optional] ref object NewTemplate, [Optional] ref object DocumentType, [Optional] ref object Visible);
    }

    public class DocumentsClass : Documents
    {
        private readonly ApplicationClass _app;
        internal readonly List<DocumentClass> List = new List<DocumentClass>();
        private int _made;

        internal DocumentsClass(ApplicationClass app)
        {
            _app = app;
        }

        public int Count => List.Count;

        [IndexerName("_Default")]
        public Document this[object Index]
        {
            get
            {
                DocumentClass found = Index is string name
                    ? List.Find(d => d.Name == name)
                    : Index is int position && position >= 1 && position <= Count ? List[position - 1] : null;
                return found ?? throw new COMException("No document " + Index + ".");
            }
        }

        /// <summary>
        /// Every argument is ignored here, so the new document is always blank and becomes active,
        /// while Word bases it on the template named and keeps it hidden when Visible is false.
        /// </summary>
        public Document Add([Optional] ref object Template, [Optional] ref object NewTemplate, [Optional] ref object DocumentType, [Optional] ref object Visible)
        {
            var document = new DocumentClass(_app, "Document" + ++_made);
            List.Add(document);
            _app.Active = document;
            return document;
        }

        internal void Remove(DocumentClass document)
        {
            List.Remove(document);
            if (_app.Active == document)
                _app.Active = List.Count > 0 ? List[List.Count - 1] : null;
        }

        public IEnumerator GetEnumerator()
        {
            return List.ToArray().GetEnumerator();
        }
    }
}
