using BelreVo.SDM.BeldeRix;
using BelreVo.SDM.Lib.Models;
using BelreVo.SDM.WPF.ViewModels;

namespace BelreVo.SDM.WPF.Model.Interface
{
    /// <summary>
    /// Provides a set of services required to ensure a <see cref="PdfBrowserSubDocument"/> to support LinkLibB functionality.
    /// </summary>
    public interface IPdfLinkable
    {
        /// <summary>
        /// Gets or sets the highlighted text extent on the PDF document.
        /// </summary>
        TextExtent SelectedTextExtent { get; set; }

        /// <summary>
        /// Gets the highlighted table definition on the PDF document.
        /// </summary>
        string CurrentHighlightedTableXmlString { get; }

        /// <summary>
        /// Creates a <see cref="SourceWrapper"/> object to the originating PDF document.
        /// </summary>
        /// <param name="block">The <see cref="TextExtent"/> on the PDF document with the source of the data.</param>
        /// <param name="text">The normalized <see cref="string"/> value of the <see cref="TextExtent"/>.</param>
        /// <param name="docDefn">The <see cref="DocDefnWrapper"/> object used to retrieve the PDF document characteristics.</param>
        /// <returns>A <see cref="SourceWrapper"/> object to the originating PDF document.</returns>
        SourceWrapper CreatePdfSourceToSend(TextExtent block, string text, DocDefnWrapper docDefn);

        /// <summary>
        /// Creates a <see cref="SourceWrapper"/> object to the originating PDF document.
        /// </summary>
        /// <param name="block">The <see cref="TextExtent"/> on the PDF document with the source of the data.</param>
        /// <param name="text">The normalized <see cref="string"/> value of the <see cref="TextExtent"/>.</param>
        /// <param name="docDefn">The <see cref="DocDefnWrapper"/> object used to retrieve the PDF document characteristics.</param>
        /// <param name="context">Context.</param>
        /// <param name="attemptNumeric">Attempt numeric.</param>
        /// <returns>A <see cref="SourceWrapper"/> object to the originating PDF document.</returns>
        SourceWrapper CreatePdfSourceToSend(TextExtent block, string text, string context, bool attemptNumeric, DocDefnWrapper docDefn);

        /// <summary>
        /// Gets a <see cref="DMTableWrapper"/> object for the Pdf table as represented in xml format.
        /// </summary>
        /// <param name="pdfTableXmlString">String representation, in xml format, of  the <see cref="string"/> table to compute the <see cref="DMTableWrapper"/>.</param>
        /// <returns>A <see cref="DMTableWrapper"/> object for the Pdf table as represented in xml format.</returns>
        DMTableWrapper GetDmTableForPdfTable(string pdfTableXmlString);

        /// <summary>
        /// Returns a <see cref="DocDefnWrapper"/> object for the current document loaded in the Pdf viewer.
        /// </summary>
        /// <returns>A <see cref="DocDefnWrapper"/> object for the current document loaded in the Pdf viewer.</returns>
        DocDefnWrapper GetCurrentPdfDocDefn();
    }
}
