// Stand-in for the page Internet Explorer hands its add-ons (no browser or renderer runs here): a
// document parsed from plain, well-formed HTML into elements, and text ranges over its text. There
// is no layout: positions and scrolling are zero, and moveToPoint is not offered.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;

namespace mshtml
{
    /// <summary>A page's document, made from its HTML.</summary>
    public class HTMLDocumentClass : HTMLDocument
    {
        internal string Text = "";
        internal readonly List<HTMLElementClass> All = new List<HTMLElementClass>();

        public string url { get; set; } = "";
        public IHTMLElement body { get; private set; }
        public IHTMLWindow2 parentWindow { get; } = new HTMLWindowClass();
        /// <summary>
        /// No selection object is kept in this stub, so this is null; Internet Explorer's document
        /// gives a selection object instead.
        /// </summary>
        public IHTMLSelectionObject selection => null;
        /// <summary>
        /// This is always the body here, whatever has focus. In Internet Explorer it is the element
        /// that has focus.
        /// </summary>
        public IHTMLElement activeElement => body;
        public void focus() { }

        /// <summary>The commands run on ranges ("BackColor", "ForeColor"), with their values, in order.</summary>
        public readonly List<KeyValuePair<string, object>> Commands = new List<KeyValuePair<string, object>>();

        /// <summary>
        /// Reads tags and text; the elements outside a BODY tag go into one. Void tags (br, img, ...)
        /// hold nothing.
        /// </summary>
        public static HTMLDocumentClass Parse(string html, string url = "")
        {
            var doc = new HTMLDocumentClass { url = url };
            var bodyElement = new HTMLElementClass(doc, "BODY", null);
            doc.body = bodyElement;
            var current = bodyElement;
            var text = new System.Text.StringBuilder();
            foreach (Match m in Regex.Matches(html, @"<(/?)([A-Za-z][A-Za-z0-9]*)[^>]*?(/?)>|[^<]+"))
            {
                if (!m.Value.StartsWith("<"))
                {
                    var chunk = System.Net.WebUtility.HtmlDecode(Regex.Replace(m.Value, @"\s+", " "));
                    current.Nodes.Add(chunk);
                    text.Append(chunk);
                    continue;
                }
                var tag = m.Groups[2].Value.ToUpperInvariant();
                if (tag == "BODY" || tag == "HTML" || tag == "HEAD") continue;
                if (m.Groups[1].Value == "/")
                {
                    var open = current;
                    while (open != null && open.tagName != tag) open = (HTMLElementClass)open.parentElement;
                    if (open != null && open != bodyElement) current = (HTMLElementClass)open.parentElement;
                    continue;
                }
                var element = new HTMLElementClass(doc, tag, current);
                current.Nodes.Add(element);
                if (m.Groups[3].Value != "/" && !new[] { "BR", "IMG", "HR", "INPUT", "META", "LINK" }.Contains(tag)) current = element;
            }
            doc.Text = text.ToString();
            var offset = 0;
            bodyElement.Place(ref offset);
            return doc;
        }

        internal HTMLElementClass ElementHolding(int start, int end)
        {
            HTMLElementClass found = (HTMLElementClass)body;
            foreach (var e in All)
                if (e.Start <= start && end <= e.End && (e.End - e.Start) <= (found.End - found.Start) && (start < e.End || e.Start == e.End || end == e.End)) found = e;
            return found;
        }
    }

    public class HTMLWindowClass : IHTMLWindow2
    {
        public string name { get; set; } = "";
    }

    /// <summary>An element's inline style.</summary>
    public class HTMLStyleClass
    {
        public string backgroundColor { get; set; } = "";
    }

    /// <summary>An element of the page; tables, rows, cells and the body answer as such.</summary>
    public class HTMLElementClass : IHTMLElement, IHTMLElement2, IHTMLTable, IHTMLTableRow, IHTMLTableCell, IHTMLBodyElement
    {
        private readonly HTMLDocumentClass _document;
        private readonly HTMLElementClass _parent;
        internal readonly List<object> Nodes = new List<object>();
        internal int Start, End;

        internal HTMLElementClass(HTMLDocumentClass document, string tag, HTMLElementClass parent)
        {
            _document = document;
            _parent = parent;
            tagName = tag;
            document.All.Add(this);
        }

        internal void Place(ref int offset)
        {
            Start = offset;
            foreach (var node in Nodes)
                if (node is string s) offset += s.Length;
                else ((HTMLElementClass)node).Place(ref offset);
            End = offset;
        }

        private IEnumerable<HTMLElementClass> Children => Nodes.OfType<HTMLElementClass>();

        private IEnumerable<HTMLElementClass> Descendants(string tag, string stopAt) =>
            Children.SelectMany(c => c.tagName == tag ? new[] { c } : c.tagName == stopAt ? Enumerable.Empty<HTMLElementClass>() : c.Descendants(tag, stopAt));

        public string tagName { get; }
        public int sourceIndex => _document.All.IndexOf(this);
        public IHTMLElement parentElement => _parent;
        public object document => _document;
        public string innerText
        {
            get => _document.Text.Substring(Start, End - Start);
            // Setting innerText throws in this stub, whereas Internet Explorer replaces the
            // element's content with the given text.
            set => throw new NotSupportedException("The page stand-in's text is read only.");
        }
        public object children => new HTMLElementCollectionClass(Children);
        public HTMLStyleClass style { get; } = new HTMLStyleClass();
        public int offsetTop => 0;
        public int offsetLeft => 0;
        public object offsetParent => null;

        public int clientWidth => 0;
        public int clientTop => 0;
        public int clientLeft => 0;
        public int clientHeight => 0;
        public int scrollHeight => 0;
        public int scrollTop { get; set; }
        public int scrollLeft { get; set; }

        public object border { get; set; } = "";
        public object borderColor { get; set; } = "";
        /// <summary>
        /// Both tHead and caption are always null here, even for a table with a THEAD or CAPTION,
        /// which Internet Explorer would return.
        /// </summary>
        public object tHead => null;
        public object caption => null;
        public IHTMLElementCollection rows => new HTMLElementCollectionClass(Descendants("TR", "TABLE"));

        public int rowIndex
        {
            get
            {
                var table = _parent;
                while (table != null && table.tagName != "TABLE") table = table._parent;
                return table == null ? -1 : table.Descendants("TR", "TABLE").ToList().IndexOf(this);
            }
        }
        public IHTMLElementCollection cells => new HTMLElementCollectionClass(Children.Where(c => c.tagName == "TD" || c.tagName == "TH"));
        public int cellIndex => _parent == null ? -1 : _parent.Children.Where(c => c.tagName == "TD" || c.tagName == "TH").ToList().IndexOf(this);

        public IHTMLTxtRange createTextRange() => new HTMLTxtRangeClass(_document, Start, End);
    }

    public class HTMLElementCollectionClass : IHTMLElementCollection
    {
        private readonly List<HTMLElementClass> _items;
        internal HTMLElementCollectionClass(IEnumerable<HTMLElementClass> items) { _items = items.ToList(); }
        public int length => _items.Count;
        public object item(object name = null, object index = null)
        {
            if (name is int i) return i >= 0 && i < _items.Count ? _items[i] : null;
            // A name that is not an int is matched against tag names here, whereas Internet
            // Explorer's collections match it against an element's id or name attribute.
            return _items.FirstOrDefault(e => e.tagName == Convert.ToString(name));
        }
        public IEnumerator GetEnumerator() => _items.GetEnumerator();
    }

    /// <summary>A range of the page's text, from Start to End (characters of the document's text).</summary>
    public class HTMLTxtRangeClass : IHTMLTxtRange
    {
        private readonly HTMLDocumentClass _doc;
        internal int Start, End;

        internal HTMLTxtRangeClass(HTMLDocumentClass doc, int start, int end) { _doc = doc; Start = start; End = end; }

        private int Length => _doc.Text.Length;

        public string text
        {
            get => _doc.Text.Substring(Start, End - Start);
            // Setting a range's text throws here, whereas Internet Explorer replaces the range's
            // characters with the new text.
            set => throw new NotSupportedException("The page stand-in's text is read only.");
        }

        /// <summary>The position count units from pos (characters, words, sentences, or the whole text).</summary>
        private int Step(int pos, string unit, int count, out int moved)
        {
            moved = 0;
            var t = _doc.Text;
            for (var n = 0; n < Math.Abs(count); n++)
            {
                var before = pos;
                switch (unit)
                {
                    case "character": pos += Math.Sign(count); break;
                    case "word":
                        if (count > 0) { while (pos < t.Length && !char.IsWhiteSpace(t[pos])) pos++; while (pos < t.Length && char.IsWhiteSpace(t[pos])) pos++; }
                        else { while (pos > 0 && char.IsWhiteSpace(t[pos - 1])) pos--; while (pos > 0 && !char.IsWhiteSpace(t[pos - 1])) pos--; }
                        break;
                    case "sentence":
                        if (count > 0) { while (pos < t.Length && t[pos] != '.') pos++; if (pos < t.Length) pos++; while (pos < t.Length && t[pos] == ' ') pos++; }
                        else { if (pos > 0) pos--; while (pos > 0 && t[pos - 1] != '.') pos--; while (pos < t.Length && t[pos] == ' ' && pos < before) pos++; }
                        break;
                    default: pos = count > 0 ? t.Length : 0; break;
                }
                pos = Math.Max(0, Math.Min(t.Length, pos));
                if (pos == before) break;
                moved += Math.Sign(count);
            }
            return pos;
        }

        public int moveStart(string Unit, int Count = 1)
        {
            Start = Step(Start, Unit, Count, out var moved);
            if (Start > End) End = Start;
            return moved;
        }

        public int moveEnd(string Unit, int Count = 1)
        {
            End = Step(End, Unit, Count, out var moved);
            if (End < Start) Start = End;
            return moved;
        }

        public int move(string Unit, int Count = 1)
        {
            collapse(Count < 0);
            Start = End = Step(Start, Unit, Count, out var moved);
            return moved;
        }

        public void collapse(bool Start = true)
        {
            if (Start) End = this.Start; else this.Start = End;
        }

        public bool expand(string Unit)
        {
            // Only the word unit expands here. Internet Explorer also takes character, sentence
            // and textedit, which here return false and leave the range unchanged.
            if (Unit != "word") return false;
            var t = _doc.Text;
            int s = Start, e = End;
            while (s > 0 && !char.IsWhiteSpace(t[s - 1])) s--;
            while (e < t.Length && !char.IsWhiteSpace(t[e])) e++;
            while (e < t.Length && t[e] == ' ') e++;
            var changed = s != Start || e != End;
            Start = s; End = e;
            return changed;
        }

        public bool findText(string String, int count = 1073741823, int Flags = 0)
        {
            if (string.IsNullOrEmpty(String)) return false;
            var comparison = (Flags & 4) != 0 ? StringComparison.Ordinal : StringComparison.OrdinalIgnoreCase;
            var t = _doc.Text;
            int from = count >= 0 ? Start : Math.Max(0, End + count);
            int to = count >= 0 ? (int)Math.Min((long)Start + count, t.Length) : End;
            var candidates = new List<int>();
            for (var i = t.IndexOf(String, from, comparison); i >= 0 && i + String.Length <= to; i = t.IndexOf(String, i + 1, comparison))
            {
                var whole = (Flags & 2) == 0 || ((i == 0 || !char.IsLetterOrDigit(t[i - 1])) && (i + String.Length == t.Length || !char.IsLetterOrDigit(t[i + String.Length])));
                if (whole) candidates.Add(i);
                if (i + 1 >= t.Length) break;
            }
            if (candidates.Count == 0) return false;
            Start = count >= 0 ? candidates.First() : candidates.Last();
            End = Start + String.Length;
            return true;
        }

        public void setEndPoint(string how, IHTMLTxtRange SourceRange)
        {
            var other = (HTMLTxtRangeClass)SourceRange;
            var point = how.EndsWith("ToStart") ? other.Start : other.End;
            if (how.StartsWith("Start")) { Start = point; if (End < Start) End = Start; }
            else { End = point; if (Start > End) Start = End; }
        }

        public IHTMLTxtRange duplicate() => new HTMLTxtRangeClass(_doc, Start, End);

        public IHTMLElement parentElement() => _doc.ElementHolding(Start, End);

        public bool execCommand(string cmdID, bool showUI = false, object value = null)
        {
            // This only records the command and its value and reports success, so the page's text
            // and style stay as they were. Internet Explorer applies the formatting to the range.
            _doc.Commands.Add(new KeyValuePair<string, object>(cmdID, value));
            return true;
        }

        public void moveToElementText(IHTMLElement element)
        {
            var e = (HTMLElementClass)element;
            Start = e.Start;
            End = e.End;
        }

        public bool isEqual(IHTMLTxtRange range) => range is HTMLTxtRangeClass r && r.Start == Start && r.End == End;

        public int compareEndPoints(string how, IHTMLTxtRange SourceRange)
        {
            var other = (HTMLTxtRangeClass)SourceRange;
            var mine = how.StartsWith("Start") ? Start : End;
            var theirs = how.EndsWith("ToStart") ? other.Start : other.End;
            return Math.Sign(mine - theirs);
        }

        public int offsetTop => 0;
        public int offsetLeft => 0;
    }
}
