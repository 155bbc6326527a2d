using System;
using System.Printing;
using System.Windows;
using BelreVo.Platform.Application.ICS.Batching;
using BelreVo.Platform.Application.ICS.Core.Logging;

namespace BelreVo.Platform.Application.ICS.Printing
{
    public sealed class PrintJobInfo : BatchJobInfo
    {
        /// <summary>
        /// The page-resolution override is read once per process from a user-scope environment
        /// variable; only the exact value "1" enables it.
        /// </summary>
        private static readonly bool AllowPageResolutionOverride =
            "1" == Environment.GetEnvironmentVariable("ICS_ENABLE_PAGE_RESOLUTION_OVERRIDE", EnvironmentVariableTarget.User);

        public PrintQueue Printer { get; set; }
        /// <summary>
        /// Gets the `PrintTicket` that was selected by the user in the print-dialog.
        /// <remarks>If no `PrintTicket` has been selected in the print-dialog, the default `PrintTicket` is returned.</remarks>
        /// </summary>
        public PrintTicket Ticket { get; private set; }

        private Size GetPageSize()
        {
            // Media size is given in portrait terms, so landscape orientations swap width and
            // height. Unknown dimensions become 0.
            switch (Ticket.PageOrientation)
            {
                case PageOrientation.Portrait:
                case PageOrientation.ReversePortrait:
                    return new Size()
                    {
                        Width = (Ticket.PageMediaSize.Width ?? 0),
                        Height = (Ticket.PageMediaSize.Height ?? 0)
                    };
                default:
                    return new Size()
                    {
                        Width = (Ticket.PageMediaSize.Height ?? 0),
                        Height = (Ticket.PageMediaSize.Width ?? 0)
                    };
            }
        }

        private Rect GetPagePrintableRect()
        {
            try
            {
                // Asks the printer for its imageable area under this ticket. If the queue fails,
                // the whole page is used instead.
                PrintCapabilities printCaps = Printer.GetPrintCapabilities(Ticket);

                return new Rect()
                {
                    X = printCaps.PageImageableArea.OriginWidth,
                    Y = printCaps.PageImageableArea.OriginHeight,
                    Width = printCaps.PageImageableArea.ExtentWidth,
                    Height =
                        printCaps.PageImageableArea.ExtentHeight
                };
            }
            catch (PrintQueueException ex)
            {
                AtlasLogger.Warn(ex);
                return new Rect(GetPageSize());
            }
        }

        /// <summary>
        /// Uses the larger of the ticket's X and Y resolution when the override is on. For example,
        /// 600x1200 gives 1200. A missing or non-positive value falls back to the default.
        /// </summary>
        private int GetPageResolution()
        {
            if (!AllowPageResolutionOverride)
            {
                return PageSetupInfo.DefaultPageResolution;
            }

            PageResolution resolution = Ticket.PageResolution;
            if (resolution == null)
            {
                return PageSetupInfo.DefaultPageResolution;
            }

            int maxXY = Math.Max((resolution.X ?? 0), (resolution.Y ?? 0));

            return maxXY < 1 ? PageSetupInfo.DefaultPageResolution : maxXY;
        }

        public PrintJobInfo(BatchOptions batchOptions, PrintQueue printer, PrintTicket ticket)
            : base(batchOptions)
        {
            if (printer == null)
            {
                throw new ArgumentNullException("printer");
            }
            // Cached locally because `Printer.GetPrintCapabilities` makes calls to get info from the printer.
            // If the call receives an access violation, the expected Exeption will not be raised.
            // For example, using PrintQueue.UserPrintTicket will not throw an exception, but will impact
            // the ability to get a valid PageImageableArea from `Printer.GetPrintCapabilities`.
            Printer = printer;
            // A ticket chosen in the dialog wins; otherwise the user ticket, then the printer
            // default.
            Ticket = ticket ?? printer.UserPrintTicket ?? printer.DefaultPrintTicket;

            // PageSetup is built last because all three getters read Ticket and Printer, which
            // must already be assigned.
            PageSetup = new PageSetupInfo(GetPageSize())
            {
                PageResolution = GetPageResolution(), // NOTE: This is calculated from the ticket, so order in important.
                PageImageableArea = GetPagePrintableRect()
            };
        }
    }
}
