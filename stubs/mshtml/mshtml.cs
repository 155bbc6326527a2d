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
    }

    public interface IHTMLElement2
    {
        int clientWidth { get; }
    }

    public interface IHTMLTableCell
    {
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
    }

    /// <summary>
    /// A page's document (036's HTML page holds one).
    /// </summary>
    public interface HTMLDocument
    {
        /// <summary>The window (or frame) that shows the document.</summary>
        IHTMLWindow2 parentWindow { get; }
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
    }

    /// <summary>A row of a table.</summary>
    public interface IHTMLTableRow
    {
    }

    /// <summary>The page's body.</summary>
    public interface IHTMLBodyElement
    {
    }

    /// <summary>An event of the page, as its handlers get it.</summary>
    public interface IHTMLEventObj
    {
    }
}
