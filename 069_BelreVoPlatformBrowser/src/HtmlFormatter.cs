namespace BelreVo.Platform.Browser
{
    /// <summary>
    /// Turns raw HTML into content the browser can load from a given location.
    /// </summary>
    public interface HtmlFormatter
    {
        /// <summary>
        /// Formats the provided html with a mime content type header line and and a
        /// content-location url header line where we are loading the content from.
        /// </summary>
        /// <param name="html">the html to format</param>
        /// <returns>the formatted html</returns>
        string Format(string html);
    }
}
