// Stand-in for the mshtml interop library (Internet Explorer's HTML document object model), which no
// registry serves: only the interfaces that the parts name, with the members they call.
namespace mshtml
{
    public interface IHTMLElement
    {
        /// <summary>The element's position in the document's elements.</summary>
        int sourceIndex { get; }

        IHTMLElement parentElement { get; }

        string tagName { get; }

        /// <summary>The document the element belongs to (an HTMLDocument).</summary>
        object document { get; }

        string innerText { get; set; }

        /// <summary>The element's child elements (an IHTMLElementCollection).</summary>
        object children { get; }
    }

    /// <summary>A list of a page's elements.</summary>
    public interface IHTMLElementCollection : System.Collections.IEnumerable
    {
        int length { get; }

        /// <summary>The element by name or id, or by its index.</summary>
        object item(object name = null, object index = null);
    }

    public interface IHTMLElement2
    {
        int clientWidth { get; }

        int clientTop { get; }

        int clientLeft { get; }

        int scrollTop { get; set; }

        int scrollLeft { get; set; }

        int clientHeight { get; }

        /// <summary>The height of the element's content, scrolled or not.</summary>
        int scrollHeight { get; }
    }

    public interface IHTMLTableCell
    {
        /// <summary>The cell's position in its row.</summary>
        int cellIndex { get; }
    }

    /// <summary>
    /// A range of a document's text.
    /// </summary>
    public interface IHTMLTxtRange
    {
        string text { get; set; }

        /// <summary>Moves the range's start by count units ("character", "word", ...); gives the units moved.</summary>
        int moveStart(string Unit, int Count = 1);

        /// <summary>Moves the range's end by count units; gives the units moved.</summary>
        int moveEnd(string Unit, int Count = 1);

        /// <summary>Moves the whole range (collapsed) by count units; gives the units moved.</summary>
        int move(string Unit, int Count = 1);

        /// <summary>Makes the range empty at its start (true) or its end.</summary>
        void collapse(bool Start = true);

        /// <summary>Widens the range to take in the whole unit it is in.</summary>
        bool expand(string Unit);

        /// <summary>
        /// Finds the text within count characters from the range (backward when count is negative);
        /// the range becomes the text found.
        /// </summary>
        bool findText(string String, int count = 1073741823, int Flags = 0);

        /// <summary>Sets one end of the range to an end of another ("StartToEnd", "EndToEnd", ...).</summary>
        void setEndPoint(string how, IHTMLTxtRange SourceRange);

        IHTMLTxtRange duplicate();

        /// <summary>The range covers the text of the element (and nothing else).</summary>
        void moveToElementText(IHTMLElement element);

        bool isEqual(IHTMLTxtRange range);

        /// <summary>
        /// Compares an end of this range with an end of another ("StartToEnd": this start with its
        /// end): -1 before, 0 at, 1 after.
        /// </summary>
        int compareEndPoints(string how, IHTMLTxtRange SourceRange);

        /// <summary>The element that holds the whole range.</summary>
        IHTMLElement parentElement();

        bool execCommand(string cmdID, bool showUI = false, object value = null);

        /// <summary>The range's position from its document's top and left.</summary>
        int offsetTop { get; }

        int offsetLeft { get; }
    }

    /// <summary>
    /// A page's document (036's HTML page holds one).
    /// </summary>
    public interface HTMLDocument
    {
        /// <summary>The window (or frame) that shows the document.</summary>
        IHTMLWindow2 parentWindow { get; }

        IHTMLElement body { get; }

        /// <summary>What the user selected on the page.</summary>
        IHTMLSelectionObject selection { get; }

        /// <summary>The element that has the focus.</summary>
        IHTMLElement activeElement { get; }

        void focus();
    }

    /// <summary>A page's selection.</summary>
    public interface IHTMLSelectionObject
    {
        /// <summary>"None", "Text" or "Control".</summary>
        string type { get; }

        /// <summary>The selected text as a range (an IHTMLTxtRange).</summary>
        object createRange();
    }

    /// <summary>
    /// A browser window or frame.
    /// </summary>
    public interface IHTMLWindow2
    {
        string name { get; set; }
    }

    /// <summary>A table of a page.</summary>
    public interface IHTMLTable
    {
        object border { get; set; }

        object borderColor { get; set; }

        /// <summary>The table's header section, if any.</summary>
        object tHead { get; }

        IHTMLElementCollection rows { get; }
    }

    /// <summary>A row of a table.</summary>
    public interface IHTMLTableRow
    {
        /// <summary>The row's position in its table.</summary>
        int rowIndex { get; }

        IHTMLElementCollection cells { get; }
    }

    /// <summary>The page's body.</summary>
    public interface IHTMLBodyElement
    {
        IHTMLTxtRange createTextRange();
    }

    /// <summary>An event of the page, as its handlers get it.</summary>
    public interface IHTMLEventObj
    {
        IHTMLElement srcElement { get; }

        /// <summary>Where the event happened, in the window.</summary>
        int x { get; }

        int y { get; }

        /// <summary>True stops the event from reaching the page's other handlers.</summary>
        bool cancelBubble { get; set; }
    }
}
