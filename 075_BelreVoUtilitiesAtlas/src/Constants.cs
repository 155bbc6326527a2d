/*
 * Holds the port and driver names for the PDF and XPS virtual printers, plus printer error-message
 * templates.
 */
namespace BelreVo.Utilities.Atlas
{
    internal static class Constants
    {
        public const string PdfPort = "PORTPROMPT";
        public const string XpsPort = "XPSPort";
        public const string PdfDriverName = "Microsoft Print To PDF:";
        public const string XpsDriverName = "Microsoft XPS Document Writer";
        public const string XpsDriverShortName = "XPSWriter";

        /// <summary>
        /// The {0} and {1} placeholders are meant to be filled with string.Format: {0} is the
        /// printer or error text and {1} is the failure detail.
        /// </summary>
        public const string ErrorPrinterCheck = "Error checking printer installation: {0}";
        public const string ErrorPrinterAccess = "Failed to access printer {0}: {1}";
        public const string ErrorNoPrinters = "No printers found in the system";
    }
}
