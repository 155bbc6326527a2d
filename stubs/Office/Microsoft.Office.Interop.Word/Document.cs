// Stands in for Office (Word): a document, its text and tables, and the class behind it.
using System;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Text;

namespace Microsoft.Office.Interop.Word
{
    [ComImport, Guid("DBFA36D0-06CB-4829-9242-BC7F6BDCC7C0")]
    public interface _Document
    {
        string Name { get; }
        string FullName { get; }
        Application Application { get; }

        /// <summary>The whole text, which always ends in a paragraph mark ("\r").</summary>
        Range Content { get; }

        /// <summary>The text between two character positions; left out, the whole text.</summary>
        Range Range([Optional] ref object Start, [Optional] ref object End);

        Tables Tables { get; }
        void Activate();

        /// <summary>Closes the document; nothing is saved.</summary>
        void Close([Optional] ref object SaveChanges, [Optional] ref object OriginalFormat, [Optional] ref object RouteDocument);

        /// <summary>The windows on the document: its one window in the stand-in.</summary>
        Windows Windows { get; }

        /// <summary>Writes the document's text to a file; as HTML, each paragraph is a p element.</summary>
        void SaveAs(object FileName, object FileFormat);

        /// <summary>The object that holds an embedded document; the stand-in's documents stand alone, so this fails.</summary>
        object Container { get; }

        /// <summary>The document's variables: names with text values kept in the document.</summary>
        Variables Variables { get; }

        PageSetup PageSetup { get; }
    }

    [ComImport, Guid("813B2BA3-E267-4E96-8AD7-D075E54C170B")]
    public interface Document : _Document
    {
    }

    public class DocumentClass : Document
    {
        private readonly ApplicationClass _app;

        internal DocumentClass(ApplicationClass app, string name)
        {
            _app = app;
            Name = name;
            Tables = new TablesClass();
            Window = new WindowClass(this) { Caption = name + " - Word" };
        }

        internal WindowClass Window { get; }

        public Windows Windows => new WindowsClass(new[] { Window });

        public void SaveAs(object FileName, object FileFormat)
        {
            var paragraphs = Text.ToString().Split('\r');
            string content = FileFormat is WdSaveFormat format && format == WdSaveFormat.wdFormatHTML
                ? "<html><body>" + string.Concat(Array.ConvertAll(paragraphs, p => "<p>" + System.Net.WebUtility.HtmlEncode(p) + "</p>")) + "</body></html>"
                : Text.ToString();
            System.IO.File.WriteAllText(Convert.ToString(FileName), content, Encoding.UTF8);
        }

        /// <summary>The document's text before its last paragraph mark; a table's cells hold their own.</summary>
        internal readonly StringBuilder Text = new StringBuilder();

        public string Name { get; }

        /// <summary>A document that was never saved has no path: its full name is its name.</summary>
        public string FullName => Name;

        public Application Application => _app;
        public Range Content => new RangeClass(Text, "\r", 0, Text.Length + 1, this);

        /// <summary>The pictures in the text, each at its character position.</summary>
        internal readonly System.Collections.Generic.List<InlineShapeClass> Pictures = new System.Collections.Generic.List<InlineShapeClass>();

        public Range Range([Optional] ref object Start, [Optional] ref object End)
        {
            int start = Start == null || Start is Missing ? 0 : Convert.ToInt32(Start);
            int end = End == null || End is Missing ? Text.Length + 1 : Convert.ToInt32(End);
            return new RangeClass(Text, "\r", start, end, this);
        }

        public Tables Tables { get; }

        public Variables Variables { get; } = new VariablesClass();

        public PageSetup PageSetup { get; } = new PageSetupClass();

        public object Container => throw new COMException("This document is not embedded in another.");

        public void Activate()
        {
            _app.Active = this;
        }

        public void Close([Optional] ref object SaveChanges, [Optional] ref object OriginalFormat, [Optional] ref object RouteDocument)
        {
            ((DocumentsClass)_app.Documents).Remove(this);
        }
    }
}
