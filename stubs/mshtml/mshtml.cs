// Stand-in for the mshtml interop library (Internet Explorer's HTML document object model), which no
// registry serves: only the interfaces that the parts name, with the members they call.
namespace mshtml
{
    public interface IHTMLElement
    {
    }

    public interface IHTMLElement2
    {
    }

    public interface IHTMLTableCell
    {
    }

    public interface IHTMLTxtRange
    {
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
}
