using System.Globalization;

namespace SDMUtilities.Models
{
    /// <summary>
    /// Gives the culture a document's numbers are read in (the document viewer's chosen culture).
    /// </summary>
    public interface ICultureResolver
    {
        CultureInfo ResolveCulture();
    }
}
